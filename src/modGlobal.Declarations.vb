Partial Module modGlobal
    Public gLogFileName As String
    Public bInteractive As Boolean = False, bKeyUpdateOk As Boolean = False, sConnectionString As String
    ''' <summary>
    ''' Set only by CheckIniSettings, and only when SQLServerMachine is present: 600 when the
    ''' CommandTimeout entry is blank (it is also written back), otherwise the stored entry read
    ''' through fenrobexNzInt with 600 as its fallback argument.
    ''' </summary>
    Public gCommandTimeout As Integer     '--Load from cs5.ini
    Public Const sPIDsa As String = "<SQL_SA_PASSWORD>"
    Public Const sPID As String = "<SQL_USER_PASSWORD>"
    ''' <summary>
    ''' CheckIniSettings writes the literal "cs5express" as its default rather than this constant,
    ''' so editing this value does not change that default.
    ''' </summary>
    Public Const gInstanceName As String = "cs5express"
    ''' <summary>
    ''' CheckIniSettings likewise writes and compares the literal "cs5", not this constant.
    ''' </summary>
    Public Const gDefaultDBName As String = "cs5"
    Public Const gDfltBackupPath As String = "C:\csv5data\Backups\"
    Public Const lDefaultSQLPort As Integer = 42396
    ''' <summary>
    ''' This is the default for the optional file argument of IniSettingRead, IniSettingWrite and
    ''' IniSettingDelete, while CheckIniSettings builds its own path with the literal "cs5.ini".
    ''' </summary>
    Public Const gIniFileName As String = "cs5.ini"
    Public Const sZipLicense As String = "<XCEED_ZIP_LICENSE_KEY>"       '2017jul18
    Public Const sFTPLicense As String = "<XCEED_FTP_LICENSE_KEY>"       '2017jul18
    Public Const sBackupIssuesEmailAddrFrom As String = "issues@vendor.example"
    ''' <summary>
    ''' With no As clause each constant takes the type of its literal, so gFtpPort is Integer and
    ''' the other two are String.
    ''' </summary>
    Public Const gFtpPort = 221, gFtpHostName = "ftp.example", gCS5Path = "C:\ProgramData\JalneDex 5\"
    Public ReadOnly dtBackupMinDate As Date = #1/1/1990#
    Public ReadOnly dtMaxDate As Date = #2/2/2079#

    '=====================================================================================================================
    '--Global ENUM values
    '=====================================================================================================================
    Enum FormState
        fsStarting = 0
        fsProcessing = 1
        fsIdle = 2
        fsCompleted = 3
        fsCancelling = 4
    End Enum   'FormState

    Enum BackupOption
        bkManual = 0
        bkAutomatic = 1
    End Enum    'BackupOption

    ''' <summary>
    ''' Values grow in steps of seven from Weekly onward: Monthly 28 = 4 × 7, BiMonthly 56 = 8 × 7,
    ''' Quarterly 84 = 12 × 7.
    ''' </summary>
    Enum BackupInterval
        Daily = 1
        Weekly = 7
        Monthly = 28
        BiMonthly = 56
        Quarterly = 84
    End Enum

End Module
