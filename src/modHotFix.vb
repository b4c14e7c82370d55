''' <summary>
''' Fetches pending hotfix SQL scripts for this clinic from a support web service, runs each one
''' marked for SQL Server against the local database in a fixed order, and reports each outcome back
''' to the service. A script that fails is logged, reported with its error message and emailed; if
''' that script is flagged to fail on error, the loop stops and Process returns False. An error
''' outside a single script's run is caught by the outer handler, which logs it, emails it and
''' returns False.
''' </summary>
Module modHotFix
    Public Function Process() As Boolean
        Const PROCNAME As String = "Process"

        Dim sEmailSubject As String = "CS5 Backups Errored during HotFix processing!"
        Try
            Dim bProcessSuccessful As Boolean = True
            Dim lIdx As Integer
            Dim lHotFixID As Long
            Dim sHotFixDesc As String = ""
            Dim sHotFixSQL As String = ""
            Dim bFailOnError As Boolean = False
            Dim dsHotFixRecs As DataSet
            Dim dtHotFix As DataTable

            'Add clinic name and reg num to the email subj to help in identifying which clinic is sending the mail notification.
            Dim clicRegNum As String = modINI.IniSettingRead("v5", "CSRegNum")
            Dim sClinicName As String = modINI.IniSettingRead("v5", "CSClinicName")
            sEmailSubject &= " " & sClinicName & " (" & clicRegNum & ")"

            'Get any Hot Fix Records ready for processing
            '-------------------------------------------------------------------------------
            LogEntryAdd(StrDup(80, "-"))
            LogEntryAdd("Checking for HotFix scripts")
            ' CStr(CLng(...)) turns the INI value into a plain number string, so "00123" is sent
            ' as "123"; a non-numeric value throws and goes to the outer Catch.
            dsHotFixRecs = clsws_wsSupport.wsm_HotFixGet_v2ds(CStr(CLng(clicRegNum)))

            If dsHotFixRecs.Tables(0).Rows.Count > 0 Then
                'Process the Hot Fix Record(s) - Process in order
                '-------------------------------------------------------------------------------
                dtHotFix = dsHotFixRecs.Tables(0)
                ' The loop reads rows through DefaultView rather than Rows so that this sort sets
                ' the run order: by RecNum first, then by ProcOrder within each RecNum.
                dtHotFix.DefaultView.Sort = "RecNum ASC, ProcOrder ASC"
                For lIdx = 0 To dtHotFix.DefaultView.Count - 1
                    Dim drvHotFix As DataRowView = dtHotFix.DefaultView(lIdx)
                    lHotFixID = CLng(drvHotFix.Item("HotFixId").ToString)
                    sHotFixDesc = drvHotFix.Item("HotFixDesc").ToString
                    sHotFixSQL = drvHotFix.Item("HotFixSQL").ToString
                    ' This value and the one below are converted from text. A value that is not a
                    ' boolean throws into the outer Catch, which skips all remaining hotfixes.
                    bFailOnError = CBool(drvHotFix.Item("FailOnErrorYN").ToString)
                    ' Rows not flagged for SQL Server are skipped without being reported back.
                    If CBool(drvHotFix.Item("IsSqlSrvYN").ToString) Then
                        LogEntryAdd("Processing HotFixID (" & lHotFixID & ") | " & sHotFixDesc)
                        Try
                            Using oConn As New SqlClient.SqlConnection(fenrobexSQLODBC(""))
                                oConn.Open()
                                Using oComm As SqlClient.SqlCommand = oConn.CreateCommand
                                    oComm.CommandText = sHotFixSQL
                                    ' The second argument is 600, which as a CommandTimeout means
                                    ' ten minutes.
                                    oComm.CommandTimeout = fenrobexNzInt(gCommandTimeout, 10 * 60)
                                    oComm.ExecuteNonQuery()
                                End Using
                            End Using
                            LogEntryAdd("Successful")

                            'Read the hotfix so it won't get processed again
                            '--Temporary variable use - so it will print on the next line.
                            Dim strWorkstationUser = Left(System.Environment.MachineName & "." & System.Environment.UserName, 50)
                            ' This runs only after the script executed. If this call throws, the
                            ' Catch below reports the hotfix as an error even though its SQL
                            ' already ran.
                            clsws_wsSupport.wsm_HotFixRead(lHotFixID, strWorkstationUser, "SyneTec")
                        Catch ex As Exception
                            LogEntryAdd("An error occurred executing HotFixID  (" & lHotFixID & "): ", ex)

                            '--Temporary variable use - so it will print on the next line.
                            Dim strWorkstationUser = Left(System.Environment.MachineName & "." & System.Environment.UserName, 50)
                            ' On failure the hotfix is reported with an "ERROR" status and the
                            ' exception message instead of the success call above.
                            clsws_wsSupport.wsm_HotFixReadv2(lHotFixID, strWorkstationUser, "ERROR", ex.Message)

                            EmailSend(CStr(My.Settings("ErrorsEmailAddrTo")), sEmailSubject, ex.Message, CStr(My.Settings("BackupIssuesEmailAddrFrom")), "", "", gLogFileName)

                            ' Without the fail flag, the error is only logged, reported and
                            ' emailed, the loop moves on, and the overall result stays True.
                            If bFailOnError = True Then
                                bProcessSuccessful = False
                                Exit For
                            End If
                        End Try
                    End If

                Next
            Else
                LogEntryAdd("No HotFix to process")
            End If

            Return bProcessSuccessful
        Catch ex As Exception
            ' This Catch has no Return, so assigning to the function name sets the value returned.
            Process = False
            LogEntryAdd("An error occurred during processing of HotFix: ", ex)

            EmailSend(CStr(My.Settings("ErrorsEmailAddrTo")), sEmailSubject, ex.Message, CStr(My.Settings("BackupIssuesEmailAddrFrom")), "", "", gLogFileName)
        Finally
            ' Runs on every path, including after the Return above, so each run's log block ends
            ' with a divider.
            LogEntryAdd(StrDup(80, "-"))
        End Try

    End Function   'Process

End Module
