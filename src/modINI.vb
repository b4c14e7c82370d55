Option Compare Binary
Option Explicit On
Option Strict On

Partial Module modINI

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
    Public Function sSectionNames() As String
        '---------------------------------------------------------------------------------------
        ' Procedure : sSectionNames
        ' Purpose   : Getting a list of the section names within the INI file
        '---------------------------------------------------------------------------------------

        Dim iLen As Integer
        Dim sNames() As String
        Dim strBuffer As String
        Const constNameBufferSize As Integer = 1000

        strBuffer = Space(constNameBufferSize)

        ' Use this to get a list of sections in the ini file.  Can be anywhere, especially used for
        ' help dropdowns and forms
        iLen = GetPrivateProfileSectionNames(strBuffer, constNameBufferSize, "cs5.ini")
        ' iLen is the number of characters copied; the names end in a null each.
        sNames = Strings.Split(Strings.Left(strBuffer, iLen).TrimEnd(Chr(0)), Chr(0), -1)

        ' Return the last section in the list
        sSectionNames = sNames(sNames.Length - 1)

        Exit Function

    End Function

#End Region

End Module
