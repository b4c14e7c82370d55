' Builds the FTP connection settings for the backup from the [csbu] section of cs5.ini, using the
' Xceed.Ftp types for authentication, certificates and transfer options. SetVars reads each key,
' passes the read value together with a default to fenrobexNzStr, converts numeric and flag
' settings with CInt or CBool, and fills one Vars object that it returns from its Finally block.
' The enum lets a stored authentication number line up with the library's AuthenticationMethod
' values.
Imports Xceed.Ftp

''' <summary>
''' The FTP authentication methods as cs5.ini [csbu] ftpAuthenticationMethod stores them.
''' </summary>
Public Enum FtpCSFTPAuthType
    ''' <summary>
    ''' Each member takes its value from AuthenticationMethod, so the integer kept in
    ''' ftpAuthenticationMethod matches both enums without a lookup table.
    ''' </summary>
    auNone = AuthenticationMethod.None
    auSsl = AuthenticationMethod.Ssl
    auTls = AuthenticationMethod.Tls
End Enum

Public Class clsFTP

    ''' <summary>
    ''' Text that CInt or CBool cannot convert throws into the Catch, which reports and logs the
    ''' error. Because the result is assigned in Finally, the caller still gets res, with fields set
    ''' before the failure filled in and later ones left at Nothing, 0 or False.
    ''' </summary>
    Public Function SetVars() As Vars
        Dim ftpCertFileName As String = ""
        Dim ftpCertRawData As String = ""
        Dim ftpCertPwd As String = ""
        Dim res As New Vars
        Try
            'set ftp defaults
            res.ftpPort = _fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpPort", "cs5.ini"), gFtpPort)
            res.ftpHostName = _fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpHostName", "cs5.ini"), "ftp.storage.example")
            res.ftpUserName = _fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpUserName", "cs5.ini"), "cs5" & Format(Now(), "yyyyMM"))
            'note that the real prefix is the department number. for security it is left out of the INI. 
            res.ftpPwd = _fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpPwd", "cs5.ini"), Format(Now(), "yyyy") & "*" & Format(Now(), "MM") & "&")
            ' Enum-based settings are kept as their integer values, so an INI entry holding a
            ' member name instead of a number throws here and ends in the Catch.
            res.ftpAuthenticationMethod = CInt(_fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpAuthenticationMethod", "cs5.ini"), AuthenticationMethod.None))
            res.ftpVerificationFlags = CInt(_fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpVerificationFlags", "cs5.ini"), VerificationFlags.None))
            ftpCertFileName = _fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpCertFileName", "cs5.ini"), "")
            ftpCertRawData = modINI.IniSettingRead("csbu", "ftpCertRawData", "cs5.ini")
            ftpCertPwd = _fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpCertPwd", "cs5.ini"), "")
            ' A certificate file name takes precedence over raw data, and either source needs a
            ' non-empty password. With no usable pair, no client certificate is set.
            If ftpCertFileName <> "" And ftpCertPwd <> "" Then
                res.ftpCertificate = New Certificate(ftpCertFileName, ftpCertPwd)
            ElseIf ftpCertRawData <> "" And ftpCertPwd <> "" Then
                ' The raw data setting is read as text and turned into bytes with UTF-8 before it
                ' reaches the Certificate constructor.
                Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(ftpCertRawData)

                res.ftpCertificate = New Certificate(bytes, ftpCertPwd)
            Else
                res.ftpCertificate = Nothing

            End If
            res.ftpDataChannelProtection = CInt(_fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpDataChannelProtection", "cs5.ini"), DataChannelProtection.Private))
            ' CBool accepts text such as True, False or a number, where any non-zero number counts
            ' as True. A word like yes throws.
            res.ftpUseRemoteAddress = CBool(_fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpUseRemoteAddress", "cs5.ini"), True)) ' default True
            res.ftpPassiveTransfer = CBool(_fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpPassiveTransfer", "cs5.ini"), True)) ' default True
            res.ftpRepresentationType = CInt(_fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpRepresentationType", "cs5.ini"), RepresentationType.Binary))
            res.ftpSendTypeCommand = CBool(_fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpSendTypeCommand", "cs5.ini"), True)) 'default true
            res.ftpDirPrefix = _fenrobexDataManipulation.fenrobexNzStr(modINI.IniSettingRead("csbu", "ftpDirPrefix", "cs5.ini"), "")

        Catch ex As Exception
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical + vbOKOnly, "", "")
            _fenrobexGeneral.LogEntryAdd(vbTab & "An error occurred getting the backup path.")

        Finally
            SetVars = res
        End Try
    End Function

    ''' <summary>
    ''' Plain holder for the settings SetVars produces. The port stays a string, and the enum-based
    ''' options are stored as Integer, so consumers cast them back to the Xceed.Ftp enums.
    ''' </summary>
    Public Class Vars
        Public ftpPort As String
        Public ftpHostName As String
        Public ftpUserName As String
        Public ftpPwd As String
        Public ftpAuthenticationMethod As Integer
        Public ftpVerificationFlags As Integer
        Public ftpCertificate As Certificate
        Public ftpDataChannelProtection As Integer
        Public ftpUseRemoteAddress As Boolean
        Public ftpPassiveTransfer As Boolean
        Public ftpRepresentationType As Integer
        Public ftpSendTypeCommand As Boolean
        Public ftpDirPrefix As String
    End Class


End Class
