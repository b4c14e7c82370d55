Imports System.Data.SqlClient

Module _fenrobexSQL

	''' <summary>
	''' Connection string to the clinic's SQL Server: machine and instance from cs5.ini [v5], the
	''' fixed port, and the database sDB, or SQLServerDBName when sDB is empty.
	''' </summary>
	Public Function fenrobexSQLODBC(Optional sDB As String = "") As String
		If sDB = "" Then sDB = IniSettingRead("v5", "SQLServerDBName", gIniFileName)
		Return "Data Source=" & IniSettingRead("v5", "SQLServerMachine", gIniFileName) & "\" & IniSettingRead("v5", "SQLServerInstance", gIniFileName) & "," & lDefaultSQLPort & _
		  ";Initial Catalog=" & sDB & ";User ID=sa;Password=" & sPIDsa & ";"
	End Function

	''' <summary>
	''' True when a connection to the clinic's database opens.
	''' </summary>
	Public Function DBIsAvailable() As Boolean
		Try
			Using cn As New SqlConnection(fenrobexSQLODBC())
				cn.Open()
			End Using
			Return True
		Catch ex As Exception
			fenrobexErr(0, ex.Message)
			LogEntryAdd("The database could not be reached.", ex)
			Return False
		End Try
	End Function

	''' <summary>
	''' True when the backup tables that the toolbox reads and writes are in the database.
	''' </summary>
	Public Function DBTablesArePresent() As Boolean
		Try
			Using cn As New SqlConnection(fenrobexSQLODBC())
				cn.Open()
				Using cmd As New SqlCommand("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @TableName", cn)
					cmd.Parameters.Add("@TableName", SqlDbType.VarChar, 128)
					For Each sTable As String In {"tblBackupConfig", "tblBackupLog", "tblBackupDates", "tblBackupFolders", "tblTypeBackupInterval"}
						cmd.Parameters("@TableName").Value = sTable
						If CInt(cmd.ExecuteScalar()) = 0 Then
							LogEntryAdd("The table [" & sTable & "] is missing from the database.")
							Return False
						End If
					Next
				End Using
			End Using
			Return True
		Catch ex As Exception
			fenrobexErr(0, ex.Message)
			LogEntryAdd("An error occurred checking the database tables.", ex)
			Return False
		End Try
	End Function

	Public Function fenrobexSQLGetFileSizeMB() As Double
		Return fenrobexSQLGetSizeMB("SELECT DBSize FROM dbo.fenrobexGetDBSizeMB ()")
	End Function

	Public Function fenrobexSQLGetLogFileSizeMB() As Double
		Return fenrobexSQLGetSizeMB("SELECT DBSize FROM dbo.fenrobexGetDBLogSizeMB ()")
	End Function

	Private Function fenrobexSQLGetSizeMB(sSQL As String) As Double
		Try
			Using cn As New SqlConnection(fenrobexSQLODBC())
				cn.Open()
				Using cmd As New SqlCommand(sSQL, cn)
					Return fenrobexNzDbl(cmd.ExecuteScalar(), 0)
				End Using
			End Using
		Catch ex As Exception
			LogEntryAdd("An error occurred getting the database size.", ex)
			Return 0
		End Try
	End Function

End Module
