Option Compare Binary
Option Explicit On
Option Strict On

Module modINI

#Region "** Holders for the INI values"

    Private strTempString As String

    Private bolEchoToScreen As Boolean      'echo text to the screen?

#End Region

#Region "** Windows INI functions"


    Private Declare Function GetPrivateProfileSectionNames Lib "kernel32" Alias "GetPrivateProfileSectionNamesA" (ByVal lpszReturnBuffer As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function GetPrivateProfileInt Lib "kernel32" Alias "GetPrivateProfileIntA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer

#End Region


#Region "** sSectionNames"
    ' WARNING - THIS FUNCTION SEEMS TO HAVE PROBLEMS WORKING - USE
    ' CAUTION.
    Public Function sSectionNames() As String
        '---------------------------------------------------------------------------------------
        ' Procedure : sSectionNames
        ' Purpose   : Getting a list of the section names within the INI file
        '---------------------------------------------------------------------------------------

        Dim x As Integer
        Dim sNames() As String
        Dim strBuffer As String
        Const constNameBufferSize As Integer = 1000

        strBuffer = Space(constNameBufferSize)

        ' Use this to get a list of sections in the ini file.  Can be anywhere, especially used for
        ' help dropdowns and forms
        x = GetPrivateProfileSectionNames(strBuffer, constNameBufferSize, "cs5.ini")
        sNames = Strings.Split(strBuffer, Chr(0), -1)

        ' Return the last section in the list
        sSectionNames = sNames(x - 1).ToString

        Exit Function

    End Function

#End Region

#Region "** IniSettingRead method"

    Public Function IniSettingRead(ByVal strSection As String, _
                                   ByVal sKey As String, ByVal strININame As String) As String

        '--------------------------------------------------------------------------------------
        ' Procedure : IniSettingRead
        ' Purpose   : Read from the charting INI file(barch.ini)
        '--------------------------------------------------------------------------------------

        strTempString = ""

        Try

            Case_Proper(strSection)

            strTempString = New String(Chr(0), 256)

            Dim strAppPath As String = System.Windows.Forms.Application.StartupPath

            GetPrivateProfileString(strSection, sKey, "", strTempString, strTempString.Length, strAppPath & "\" & strININame)

            ' Copy the null-terminated string into a String
            IniSettingRead = Mid(strTempString, 1, InStr(strTempString, Chr(0)) - 1)

            ' Reset the variable
            strTempString = ""

            Exit Function

        Catch ex As Exception

            _fenrobexError.fenrobexErr(Err.Number, Err.Description, vbCritical, "", "")

            strTempString = ""      ' Make sure it is empty
            IniSettingRead = ""     ' Return an empty string

            Exit Function

        End Try

    End Function

#End Region

#Region "** IniSettingWrite method"

    Public Sub IniSettingWrite(ByVal strSection As String, _
                               ByVal strKey As String, _
                               ByVal strValue As String, _
                               ByVal strININame As String)

        '--------------------------------------------------------------------------------------
        ' Procedure : IniSettingWrite
        ' Purpose   : Write to the charting INI file(barch.ini)
        '--------------------------------------------------------------------------------------

        Try

            Case_Proper(strSection)

            Dim strAppPath As String = System.Windows.Forms.Application.StartupPath

            ' Write the info out
            WritePrivateProfileString(strSection, strKey, strValue, strAppPath & "\" & strININame)

            Exit Sub

        Catch ex As Exception

            _fenrobexError.fenrobexErr(Err.Number, Err.Description, vbCritical, "", "")

            Exit Sub

        End Try

    End Sub

#End Region

End Module
