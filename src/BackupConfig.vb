' Loads the single backup configuration row from tblBackupConfig into a cached, process-wide
' object and writes edits back to that same row. Callers get the object through Instance. The
' first call to Instance runs the private constructor, which opens a connection, reads the first
' row, fills the properties (with defaults for some NULL columns) and logs the load. The
' connection string is kept on the instance so that Save can later open its own connection and run
' a parameterised UPDATE keyed on BackupConfigId. The four path properties make sure their values
' end with a backslash whenever they are set, whether on load or by callers.
Option Explicit On

''' <summary>
''' The class is NotInheritable and its constructor is private, so Instance is the only way to
''' obtain an object.
''' </summary>
Public NotInheritable Class BackupConfig

  ''' <summary>
  ''' Shared cache filled by the first Instance call. It stays set for the life of the process, even
  ''' after a load that failed inside the constructor.
  ''' </summary>
  Private Shared _BackupConfig As BackupConfig
  ''' <summary>
  ''' Connection string given to the first Instance call, reused by Save to open a fresh connection.
  ''' </summary>
  Private _ConnectionString As String

  ''' <summary>
  ''' Key of the loaded row, which Save uses in its WHERE clause. It stays 0 when the table had no
  ''' rows.
  ''' </summary>
  Public Property BackupConfigId As Long
  Public Property ManualYN As Boolean
  Public Property AutomaticYN As Boolean
  Public Property UserName As String
  Public Property UserPwd As String
  ''' <summary>
  ''' Holds the date the object was built plus the stored time of day. Only the time part is ever
  ''' written back.
  ''' </summary>
  Public Property BackupTime As Date
  Public Property DataLocalYN As Boolean
  Public Property CopyToDataPath1YN As Boolean
  Public Property CopyToDataPath2YN As Boolean
  Public Property DataRetentionNum As Long
  Public Property DataOnlineYN As Boolean
  Public Property DataFTPFileChunkSize As Integer
  Public Property DataDeleteOnSuccessYN As Boolean
  Public Property FileLocalYN As Boolean
  Public Property FileLocalIntervalType As String
  Public Property CopyToFilePath1YN As Boolean
  Public Property CopyToFilePath2YN As Boolean
  Public Property FileOnlineYN As Boolean
  Public Property FileOnlineIntervalType As String
  Public Property FileFTPFileChunkSize As Integer
  Public Property LoggedInEmailAddrTo As String
  Public Property LoggedInEmailAddrCC As String
  Public Property LoggedInEmailAddrBCC As String
  Public Property LoggedInEmailSubject As String
  Public Property LoggedInEmailBody As String

  ''' <summary>
  ''' Only the first returned row is read and any extra rows are ignored. If the table is empty,
  ''' every property keeps its type default (False, 0, Nothing), because all defaulting below sits
  ''' inside the row-count check. Exceptions are caught at the bottom and not rethrown, so the
  ''' object is still created and cached with whatever was set before the failure.
  ''' </summary>
  Private Sub New(ByVal connectionString As String)

    Dim mySqlDataAdapter As SqlClient.SqlDataAdapter = Nothing

    Try

      _ConnectionString = connectionString

      ' create the SQL connection
      Using mySqlConnection As New SqlClient.SqlConnection(_ConnectionString)

        ' Open the database
        mySqlConnection.Open()

        ' This inner Try lets the Finally dispose the adapter even when the command or fill
        ' throws. The adapter is declared outside so it is visible there, and it is still Nothing
        ' if its construction failed.
        Try

          ' Create the data adapter
          mySqlDataAdapter = New SqlClient.SqlDataAdapter

          ' Create a select command to read the backup configuration
          Dim mySqlCommand As New SqlClient.SqlCommand("SELECT * FROM tblBackupConfig", mySqlConnection)
          mySqlDataAdapter.SelectCommand = mySqlCommand

          Using mySqlDataSet As New DataSet("Config")
            ' FillSchema first creates the table with the source column types, so the conversions
            ' below see typed values. Fill then loads the rows into that table.
            mySqlDataAdapter.FillSchema(mySqlDataSet, SchemaType.Source, "tblBackupConfig")
            mySqlDataAdapter.Fill(mySqlDataSet, "tblBackupConfig")

            If mySqlDataSet.Tables("tblBackupConfig").Rows.Count > 0 Then

              ' Each column follows the same pattern: a NULL leaves the property at its current
              ' value unless an Else branch supplies a default.
              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("BackupConfigId")) Then
                BackupConfigId = CLng(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("BackupConfigId"))
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("ManualYN")) Then
                ManualYN = CBool(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("ManualYN"))
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("AutomaticYN")) Then
                AutomaticYN = CBool(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("AutomaticYN"))
              End If

              ' Reset to empty before the check, so a NULL column still yields a string that the
              ' fallback below can replace.
              UserName = ""
              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("UserName")) Then
                UserName = mySqlDataSet.Tables("tblBackupConfig").Rows(0)("UserName").ToString()
              End If

              If UserName = "" Then
                ' Empty or NULL user names fall back to the account name of the running process.
                ' Save then writes that name back to the table.
                UserName = Environment.UserName
              End If

              UserPwd = ""
              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("UserPwd")) Then
                UserPwd = mySqlDataSet.Tables("tblBackupConfig").Rows(0)("UserPwd").ToString()
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("BackupTime")) Then
                ' The column value is added to Today, so a stored time of 02:30 becomes today's
                ' date at 02:30. The date is the day the object was created and does not move
                ' forward while the cached instance lives.
                BackupTime = CDate(Today + mySqlDataSet.Tables("tblBackupConfig").Rows(0)("BackupTime"))
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataRetentionNum")) Then
                DataRetentionNum = CLng(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataRetentionNum"))
              Else
                ' A NULL retention value falls back to 28.
                DataRetentionNum = 28
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataLocalYN")) Then
                DataLocalYN = CBool(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataLocalYN"))
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("CopyToDataPath1YN")) Then
                CopyToDataPath1YN = CBool(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("CopyToDataPath1YN"))
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("CopyToDataPath2YN")) Then
                CopyToDataPath2YN = CBool(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("CopyToDataPath2YN"))
              End If

              ' Assigning through the DataPath1 setter already appends the backslash, so
              ' D:\Backups becomes D:\Backups\ at assignment and the check below finds it present.
              DataPath1 = ""
              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataPath1")) Then
                DataPath1 = mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataPath1").ToString()

                If Not String.IsNullOrWhiteSpace(DataPath1) Then
                  If Right(DataPath1, 1) <> "\" Then
                    DataPath1 &= "\"
                  End If
                End If
              End If

              ' Same load and normalisation as DataPath1.
              DataPath2 = ""
              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataPath2")) Then
                DataPath2 = mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataPath2").ToString()

                If Not String.IsNullOrWhiteSpace(DataPath2) Then
                  If Right(DataPath2, 1) <> "\" Then
                    DataPath2 &= "\"
                  End If
                End If
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataOnlineYN")) Then
                DataOnlineYN = CBool(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataOnlineYN"))
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataFTPFileChunkSize")) Then
                DataFTPFileChunkSize = CInt(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataFTPFileChunkSize"))
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataDeleteOnSuccessYN")) Then
                DataDeleteOnSuccessYN = CBool(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("DataDeleteOnSuccessYN"))
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FileLocalYN")) Then
                FileLocalYN = CBool(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FileLocalYN"))
              End If

              ' NULL and whitespace-only interval types both end up as an empty string, so callers
              ' can test against an empty string rather than blanks.
              FileLocalIntervalType = ""
              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FileLocalIntervalType")) Then
                FileLocalIntervalType = mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FileLocalIntervalType").ToString()

                If String.IsNullOrWhiteSpace(FileLocalIntervalType) Then
                  FileLocalIntervalType = ""
                End If
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("CopyToFilePath1YN")) Then
                CopyToFilePath1YN = CBool(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("CopyToFilePath1YN"))
              End If

              ' File paths are loaded and normalised the same way as the data paths.
              FilePath1 = ""
              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FilePath1")) Then
                FilePath1 = mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FilePath1").ToString()

                If Not String.IsNullOrWhiteSpace(FilePath1) Then
                  If Right(FilePath1, 1) <> "\" Then
                    FilePath1 &= "\"
                  End If
                End If
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("CopyToFilePath2YN")) Then
                CopyToFilePath2YN = CBool(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("CopyToFilePath2YN"))
              End If

              FilePath2 = ""
              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FilePath2")) Then
                FilePath2 = mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FilePath2").ToString()

                If Not String.IsNullOrWhiteSpace(FilePath2) Then
                  If Right(FilePath2, 1) <> "\" Then
                    FilePath2 &= "\"
                  End If
                End If
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FileOnlineYN")) Then
                FileOnlineYN = CBool(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FileOnlineYN"))
              End If

              ' Same empty-string rule as FileLocalIntervalType.
              FileOnlineIntervalType = ""
              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FileOnlineIntervalType")) Then
                FileOnlineIntervalType = mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FileOnlineIntervalType").ToString()

                If String.IsNullOrWhiteSpace(FileOnlineIntervalType) Then
                  FileOnlineIntervalType = ""
                End If
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FileFTPFileChunkSize")) Then
                FileFTPFileChunkSize = CInt(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("FileFTPFileChunkSize"))
              End If

              ' Unlike the other email fields, a NULL To address gets a fixed default rather than
              ' an empty string.
              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("LoggedInEmailAddrTo")) Then
                LoggedInEmailAddrTo = CStr(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("LoggedInEmailAddrTo"))
              Else
                LoggedInEmailAddrTo = "backupadmin@mail.example"
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("LoggedInEmailAddrCC")) Then
                LoggedInEmailAddrCC = CStr(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("LoggedInEmailAddrCC"))
              Else
                LoggedInEmailAddrCC = ""
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("LoggedInEmailAddrBCC")) Then
                LoggedInEmailAddrBCC = CStr(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("LoggedInEmailAddrBCC"))
              Else
                LoggedInEmailAddrBCC = ""
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("LoggedInEmailSubject")) Then
                LoggedInEmailSubject = CStr(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("LoggedInEmailSubject"))
              Else
                LoggedInEmailSubject = ""
              End If

              If Not IsDBNull(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("LoggedInEmailBody")) Then
                LoggedInEmailBody = CStr(mySqlDataSet.Tables("tblBackupConfig").Rows(0)("LoggedInEmailBody"))
              Else
                LoggedInEmailBody = ""
              End If

              ' Both log lines are written only when a row was found, so an empty table produces
              ' no log entry.
              _fenrobexGeneral.LogEntryAdd("Backup config information loaded.")
              _fenrobexGeneral.LogEntryAdd(StrDup(80, "-"))
            End If
          End Using

        Finally
          ' Disposes the adapter whether or not the fill succeeded. The connection is closed by
          ' the enclosing Using.
          If mySqlDataAdapter IsNot Nothing Then
            mySqlDataAdapter.Dispose()
          End If
        End Try

      End Using

    Catch ex As Exception
      ' Errors are passed to both handlers and swallowed. Callers of Instance cannot tell a failed
      ' load from a successful one except by inspecting property values.
      _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
      _fenrobexGeneral.LogEntryAdd("An error occurred loading the configuration from the database.", ex)
    End Try

  End Sub

  ''' <summary>
  ''' Returns the cached object. connectionString is used only on the first call, so later calls
  ''' with a different string still get the object built from the first one.
  ''' </summary>
  Public Shared ReadOnly Property Instance(ByVal connectionString As String) As BackupConfig
    Get
      If _BackupConfig Is Nothing Then
        _BackupConfig = New BackupConfig(connectionString)
      End If
      Return _BackupConfig
    End Get
  End Property

  ''' <summary>
  ''' Returns True once the UPDATE executes without throwing, even if no row matched BackupConfigId.
  ''' Returns False after any exception, which is logged and not rethrown.
  ''' </summary>
  Public Function Save() As Boolean

    Dim success As Boolean = False

    Try

      Using mySqlConnection As New SqlClient.SqlConnection(_ConnectionString)

        mySqlConnection.Open()

        Using mySqlCommand As SqlClient.SqlCommand = mySqlConnection.CreateCommand()

          _fenrobexGeneral.LogEntryAdd("Saving the backup configuration to the database.")

          Dim strSQLStatement As String

          ' Only the settings columns are written; the LoggedInEmail fields are read on load but
          ' never updated here. Every save also sets AuditUserId to 1 and AuditDT to the server's
          ' current time.
          strSQLStatement = "UPDATE tblBackupConfig "
          strSQLStatement &= "SET "
          strSQLStatement &= "ManualYN = @ManualYN, "
          strSQLStatement &= "AutomaticYN = @AutomaticYN,"
          strSQLStatement &= "UserName = @UserName,"
          strSQLStatement &= "UserPwd = @UserPwd,"
          strSQLStatement &= "BackupTime = @BackupTime,"
          strSQLStatement &= "DataRetentionNum = @DataRetentionNum, "
          strSQLStatement &= "DataLocalYN = @DataLocalYN,"
          strSQLStatement &= "CopyToDataPath1YN = @CopyToDataPath1YN,"
          strSQLStatement &= "CopyToDataPath2YN = @CopyToDataPath2YN,"
          strSQLStatement &= "DataPath1 = @DataPath1,"
          strSQLStatement &= "DataPath2= @DataPath2,"
          strSQLStatement &= "DataOnlineYN = @DataOnlineYN,"
          strSQLStatement &= "DataFTPFileChunkSize = @DataFTPFileChunkSize,"
          strSQLStatement &= "DataDeleteOnSuccessYN  =@DataDeleteOnSuccessYN,"
          strSQLStatement &= "FileLocalYN = @FileLocalYN,"
          strSQLStatement &= "FileLocalIntervalType = @FileLocalIntervalType,"
          strSQLStatement &= "CopyToFilePath1YN = @CopyToFilePath1YN,"
          strSQLStatement &= "CopyToFilePath2YN = @CopyToFilePath2YN,"
          strSQLStatement &= "FilePath1 = @FilePath1,"
          strSQLStatement &= "FilePath2 = @FilePath2,"
          strSQLStatement &= "FileOnlineYN = @FileOnlineYN,"
          strSQLStatement &= "FileOnlineIntervalType = @FileOnlineIntervalType,"
          strSQLStatement &= "FileFTPFileChunkSize = @FileFTPFileChunkSize,"
          strSQLStatement &= "AuditUserId = 1,"
          strSQLStatement &= "AuditDT = GETDATE() "
          ' The target row is the one whose key was loaded in the constructor.
          strSQLStatement &= "WHERE ((tblBackupConfig.BackupConfigId = @BackupConfigId))"
          mySqlCommand.CommandText = strSQLStatement

          ' All values go in as parameters, so quotes or other characters in names, passwords or
          ' paths do not alter the SQL text.
          mySqlCommand.Parameters.Add("@ManualYN", SqlDbType.Bit).Value = ManualYN
          mySqlCommand.Parameters.Add("@AutomaticYN", SqlDbType.Bit).Value = AutomaticYN
          mySqlCommand.Parameters.Add("@UserName", SqlDbType.VarChar, 255).Value = UserName
          mySqlCommand.Parameters.Add("@UserPwd", SqlDbType.VarChar, 255).Value = UserPwd
          ' Only TimeOfDay is sent, dropping the date the constructor added, so today at 02:30 is
          ' stored as 02:30.
          mySqlCommand.Parameters.Add("@BackupTime", SqlDbType.Time, 0).Value = BackupTime.TimeOfDay
          mySqlCommand.Parameters.Add("@DataRetentionNum", SqlDbType.Int).Value = DataRetentionNum
          mySqlCommand.Parameters.Add("@DataLocalYN", SqlDbType.Bit).Value = DataLocalYN
          mySqlCommand.Parameters.Add("@CopyToDataPath1YN", SqlDbType.VarChar, 255).Value = CopyToDataPath1YN
          mySqlCommand.Parameters.Add("@CopyToDataPath2YN", SqlDbType.VarChar, 255).Value = CopyToDataPath2YN
          mySqlCommand.Parameters.Add("@DataPath1", SqlDbType.VarChar, 255).Value = DataPath1
          mySqlCommand.Parameters.Add("@DataPath2", SqlDbType.VarChar, 255).Value = DataPath2
          mySqlCommand.Parameters.Add("@DataOnlineYN", SqlDbType.Bit).Value = DataOnlineYN
          mySqlCommand.Parameters.Add("@DataFTPFileChunkSize", SqlDbType.Int).Value = DataFTPFileChunkSize
          mySqlCommand.Parameters.Add("@DataDeleteOnSuccessYN", SqlDbType.Bit).Value = DataDeleteOnSuccessYN
          mySqlCommand.Parameters.Add("@FileLocalYN", SqlDbType.Bit).Value = FileLocalYN
          ' Interval types are declared with a size of 4, so a longer string is cut to its first 4
          ' characters when sent.
          mySqlCommand.Parameters.Add("@FileLocalIntervalType", SqlDbType.VarChar, 4).Value = FileLocalIntervalType
          mySqlCommand.Parameters.Add("@CopyToFilePath1YN", SqlDbType.Bit).Value = CopyToFilePath1YN
          mySqlCommand.Parameters.Add("@CopyToFilePath2YN", SqlDbType.Bit).Value = CopyToFilePath2YN
          mySqlCommand.Parameters.Add("@FilePath1", SqlDbType.VarChar, 255).Value = FilePath1
          mySqlCommand.Parameters.Add("@FilePath2", SqlDbType.VarChar, 255).Value = FilePath2
          mySqlCommand.Parameters.Add("@FileOnlineYN", SqlDbType.Bit).Value = FileOnlineYN
          mySqlCommand.Parameters.Add("@FileOnlineIntervalType", SqlDbType.VarChar, 4).Value = FileOnlineIntervalType
          mySqlCommand.Parameters.Add("@FileFTPFileChunkSize", SqlDbType.Int).Value = FileFTPFileChunkSize
          mySqlCommand.Parameters.Add("@BackupConfigId", SqlDbType.Int).Value = BackupConfigId

          ' The rows-affected count returned here is ignored, so success does not depend on a row
          ' matching.
          mySqlCommand.ExecuteNonQuery()

          success = True

        End Using

      End Using

      ' Reached only when no exception occurred.
      _fenrobexGeneral.LogEntryAdd("Saved the backup configuration.")

    Catch ex As Exception
      _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
      _fenrobexGeneral.LogEntryAdd("An error occurred saving the configuration to the database.", ex)
    Finally
      ' The separator line is written after both success and failure.
      _fenrobexGeneral.LogEntryAdd(StrDup(80, "-"))
    End Try

    Return success

  End Function

#Region "DATA PATHS"

  ''' <summary>
  ''' Backing fields for the four path properties. They are Nothing until the constructor or a
  ''' caller assigns them.
  ''' </summary>
  Private _DataPath1 As String
  Private _DataPath2 As String
  Private _FilePath1 As String
  Private _FilePath2 As String

  Public Property DataPath1 As String
    Get
      Return _DataPath1
    End Get
    Set(value As String)
      _DataPath1 = value
      ' Appends a backslash when the value is non-empty and lacks one, so C:\Data becomes
      ' C:\Data\. Nothing and an empty string stay unchanged because VB compares Nothing equal to
      ' an empty string. And evaluates both sides, but Right returns an empty string for Nothing,
      ' so no exception follows.
      If _DataPath1 <> "" And Right(_DataPath1, 1) <> "\" Then
        _DataPath1 = value & "\"
      End If
    End Set
  End Property

  Public Property DataPath2 As String
    Get
      Return _DataPath2
    End Get
    Set(value As String)
      _DataPath2 = value
      ' Same trailing-backslash rule as DataPath1.
      If _DataPath2 <> "" And Right(_DataPath2, 1) <> "\" Then
        _DataPath2 = value & "\"
      End If
    End Set
  End Property

  Public Property FilePath1 As String
    Get
      Return _FilePath1
    End Get
    Set(value As String)
      _FilePath1 = value
      ' Same trailing-backslash rule as DataPath1.
      If _FilePath1 <> "" And Right(_FilePath1, 1) <> "\" Then
        _FilePath1 = value & "\"
      End If
    End Set
  End Property

  Public Property FilePath2 As String
    Get
      Return _FilePath2
    End Get
    Set(value As String)
      _FilePath2 = value
      ' Same trailing-backslash rule as DataPath1.
      If _FilePath2 <> "" And Right(_FilePath2, 1) <> "\" Then
        _FilePath2 = value & "\"
      End If
    End Set
  End Property

#End Region


End Class
