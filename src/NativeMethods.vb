' Exposes Win32 functions from advapi32 and kernel32 to the rest of the program as public shared
' methods. Each native entry point is declared privately with Declare Unicode and an Alias naming
' the wide-character export. A public wrapper of the same name forwards its arguments and returns
' the native result. FormatMessage is the one wrapper that adapts a parameter: it builds a
' StringBuilder buffer for the native call and hands the caller a plain String.
Imports System.Runtime.InteropServices

Public Class NativeMethods
#Region "Advapi32.dll"
    Private Declare Unicode Function _LogonUser Lib "advapi32.dll" Alias "LogonUser" ( _
          ByVal lpszUsername As String, _
          ByVal lpszDomain As String, _
          ByVal lpszPassword As String, _
          ByVal dwLogonType As Integer, _
          ByVal dwLogonProvider As Integer, _
          ByRef phToken As IntPtr) As Boolean
    ''' <summary>
    ''' Forwards to the native logon call. On success phToken receives a token handle that nothing
    ''' in this class closes, so the caller holds it from then on.
    ''' </summary>
    Public Shared Function LogonUser( _
          ByVal lpszUsername As String, _
          ByVal lpszDomain As String, _
          ByVal lpszPassword As String, _
          ByVal dwLogonType As Integer, _
          ByVal dwLogonProvider As Integer, _
          ByRef phToken As IntPtr) As Boolean
        Return _LogonUser(lpszUsername, lpszDomain, lpszPassword, _
           dwLogonType, dwLogonProvider, phToken)
    End Function
#End Region
#Region "Kernel32.dll"
    Private Declare Unicode Function _FormatMessageW Lib "kernel32" Alias "FormatMessageW" (ByVal dwFlags As Integer, ByRef lpSource As IntPtr, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As System.Text.StringBuilder, ByVal nSize As Integer, ByRef Arguments As IntPtr) As Integer
    ''' <summary>
    ''' lpBuffer receives the text, at most nSize characters; the caller's flags must not hold
    ''' FORMAT_MESSAGE_ALLOCATE_BUFFER.
    ''' </summary>
    Public Shared Function FormatMessage(ByVal dwFlags As Integer, ByRef lpSource As IntPtr, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByRef lpBuffer As String, ByVal nSize As Integer, ByRef Arguments As IntPtr) As Integer
        ' Capacity nSize gives the native call room for the nSize characters it is told it may
        ' write.
        Dim sbBuffer As New System.Text.StringBuilder(nSize)
        ' Assigning to the function name sets the return value to the native count of characters
        ' written, which is zero when the call fails; the buffer is still copied out below either
        ' way.
        FormatMessage = _FormatMessageW(dwFlags, lpSource, dwMessageId, dwLanguageId, sbBuffer, nSize, Arguments)
        lpBuffer = sbBuffer.ToString()
    End Function
    Private Declare Unicode Function _GetPrivateProfileStringW Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Public Shared Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Return _GetPrivateProfileStringW(lpApplicationName, lpKeyName, lpDefault, lpReturnedString, nSize, lpFileName)
    End Function
    Private Declare Unicode Function _WritePrivateProfileStringW Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Forwards unchanged, so the native return value reaches the caller as an Integer with no
    ''' interpretation here.
    ''' </summary>
    Public Shared Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Return _WritePrivateProfileStringW(lpApplicationName, lpKeyName, lpString, lpFileName)
    End Function
#End Region

End Class
