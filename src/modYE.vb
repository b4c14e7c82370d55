''' <summary>
''' Runs the automatic year-end rollover by executing the YERolloverAuto stored procedure as user 1,
''' logging the start and the outcome. On failure it logs the exception and emails its message along
''' with the log file name. The subject is built from the clinic name and registration number read
''' from cs5.ini. Those INI reads happen before the Try, so an error in them is not caught here.
''' </summary>
Module modYE
    Public Function RolloverAuto() As Boolean
        Dim pResult As Boolean
        Dim cESub As String = "CS5 Backups Errored during YERollover Processing"
        Dim cRegNum As String = modINI.IniSettingRead("v5", "CSRegNum", "cs5.ini")
        Dim cClinicName As String = modINI.IniSettingRead("v5", "CSClinicName", "cs5.ini")
        cESub = cESub & " " & cClinicName & " (" & cRegNum & ")"
        Try
            'rollover year end
            LogEntryAdd("Processing YERollover (Auto)")
            Using cn As New SqlClient.SqlConnection(_fenrobexSQL.fenrobexSQLODBC)
                cn.Open()
                Using cmd As SqlClient.SqlCommand = cn.CreateCommand
                    cmd.CommandText = "EXEC YERolloverAuto @UserId = 1 "
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            LogEntryAdd(vbTab & "Successful")
            pResult = True
        Catch ex As Exception
            pResult = False
            LogEntryAdd(vbTab & "Failed: ", ex)
            ' This call sits inside the Catch, so an exception thrown while sending leaves the
            ' function uncaught.
            modEMail.EmailSend(My.Settings("ErrorsEmailAddrTo"), cESub, ex.Message, My.Settings("BackupIssuesEmailAddrFrom"), "", "", modGlobal.gLogFileName)
        End Try

        Return pResult

    End Function
End Module
