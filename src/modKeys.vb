''' <summary>
''' Refreshes a clinic's registration details and per-module license keys from a remote service,
''' after checking that the running program version is still accepted. UpdateKeys is the entry
''' point: it gates on VerifyProjectVer and uses fenrobexClinicId to learn the clinic id already
''' stored locally. It then pulls clinic details and module serials through the wsm_ calls and
''' writes them to the cs5 SQL database and to cs5.ini. fenrobexClinicId reads that id from MaxRecs
''' of the 'Chir' module row, which is why UpdateKeys finishes by overwriting MaxRecs with the new
''' registration number. Progress and status text go to frmToolbox throughout, and the log gets
''' entries along the way, closed by a dashed separator.
''' </summary>
Module modKeys
    ''' <summary>
    ''' Accept a valid support suite email address and pwd and update the key information
    ''' </summary>
    ''' <param name="sSupportEmail"></param>
    ''' <param name="sSupportPwd"></param>
    ''' <param name="bVerbose"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateKeys(ByVal sSupportEmail As String, ByVal sSupportPwd As String, Optional bVerbose As Boolean = False) As Boolean
        ' The result stays False on every path except the one that completes all database and ini
        ' writes; the Catch block sets it to False again.
        UpdateKeys = False 'assume failure

        ' Resets the shared progress bar and status label. Refresh repaints at once, so each stage
        ' shows while this method keeps running.
        With frmToolbox
            .pbrStatus.Value = 0
            .pbrStatus.Refresh()
            .lblStatus.Text = "Updating Keys..."
            .lblStatus.Refresh()
        End With

        LogEntryAdd("Updating the keys...")

        Try

            Dim iCtr As Integer
            Dim sClinicName As String
            Dim lRegNum As Long
            Dim sSQL As String
            Dim sAudit As String
            Dim lClinicId As Long
            Dim dsSpt As DataSet

            ' This is the clinic id already stored locally. It is 0 when no 'Chir' row exists or
            ' the lookup failed, and the check below treats 0 as accepting any registration.
            lClinicId = fenrobexClinicId()

            'make sure we even have the right project version
            If VerifyProjectVer() = True Then
                'double check that we have email/pwd
                If sSupportEmail <> "" Then
                    ' Reached only when VerifyProjectVer accepted the running version and the
                    ' email is non-empty. When the version is rejected, only the opening log entry
                    ' and the Finally block run, and the result stays False with no outcome
                    ' message.
                    If sSupportPwd <> "" Then
                        With frmToolbox
                            .lblStatus.Text = "Verifying email/password"
                            .lblStatus.Refresh()
                            ' The bar moves through fixed stages of 28, 42, 56, 70, 84 and 100
                            ' rather than being computed from the amount of work done.
                            .pbrStatus.Value = 28
                            .pbrStatus.Refresh()
                        End With
                        'verify that the email/pwd is valid
                        dsSpt = wsm_CustDemo(sSupportEmail, sSupportPwd)

                        ' wsm_CustDemo checks the credentials. The first row of its first table
                        ' carries RegId, ClinicName and the address fields used below, and an
                        ' empty table means the email/password pair was rejected.
                        If dsSpt.Tables(0).Rows.Count > 0 Then
                            ' RegId arrives as text and is converted implicitly to Long, so a
                            ' non-numeric value throws and ends in the Catch block.
                            lRegNum = dsSpt.Tables(0).Rows(0)("RegId").ToString
                            ' The update is accepted when the server's registration matches the
                            ' stored clinic id, when no id is stored (0), or when
                            ' isSunbakedMachine returns True. For example, stored 0 with RegId
                            ' 4711 passes, while stored 4711 with RegId 4712 fails unless
                            ' isSunbakedMachine is True.
                            If lRegNum = lClinicId Or lClinicId = 0 Or isSunbakedMachine() Then 'allow for a null clinicid in case we're in the proces of reconstructing it
                                With frmToolbox
                                    .lblStatus.Text = "Updating clinic name"
                                    .lblStatus.Refresh()
                                    .pbrStatus.Value = 42
                                    .pbrStatus.Refresh()
                                End With
                                ' sClinicName feeds tblCust, every module's ReportHeader and the
                                ' CSClinicName ini value.
                                sClinicName = dsSpt.Tables(0).Rows(0)("ClinicName").ToString

                                'update the CS5 database - using SQL

                                Using conData As New SqlClient.SqlConnection(fenrobexSQLODBC("cs5"))
                                    ' One connection and one command serve every statement that
                                    ' follows. No transaction wraps them, so an exception partway
                                    ' through leaves the changes already made in place.
                                    conData.Open()
                                    Using cmdData As SqlClient.SqlCommand = conData.CreateCommand
                                        'update tblCust
                                        sSQL = "UPDATE tblCust "
                                        sSQL &= "SET tblCust.LastName = @ClinicName "
                                        sSQL &= "WHERE ((tblCust.CustId = 1))"
                                        cmdData.CommandText = sSQL
                                        ' CustId 1 is the clinic's own row here and in
                                        ' tblCustAddress and tblCust_Clin below. The sized VarChar
                                        ' parameter cuts a longer clinic name to 40 characters.
                                        cmdData.Parameters.Add("@ClinicName", SqlDbType.VarChar, 40).Value = sClinicName
                                        cmdData.ExecuteNonQuery()

                                        'insert into the city table
                                        sSQL = "IF NOT EXISTS (SELECT * FROM tblCity WHERE ((tblCity.City = @City) "
                                        sSQL &= "AND (tblCity.ProvinceCode = @ProvCode) "
                                        sSQL &= "AND (tblCity.CountryCode = @CountryCode))) "
                                        sSQL &= "BEGIN "
                                        sSQL &= "INSERT INTO tblCity ( City, ProvinceCode, CountryCode ) "
                                        sSQL &= "VALUES (@City, @ProvCode, @CountryCode) "
                                        sSQL &= "END "
                                        ' Adds the city, province and country triple to tblCity
                                        ' only when it is absent, so repeated runs add no
                                        ' duplicate, and the triple exists before the address row
                                        ' below names it.
                                        cmdData.CommandText = sSQL
                                        ' Parameters are not cleared before this batch, so
                                        ' @ClinicName stays attached to the command; this batch
                                        ' does not refer to it.
                                        cmdData.Parameters.Add("@City", SqlDbType.VarChar, 25).Value = dsSpt.Tables(0).Rows(0)("City").ToString
                                        cmdData.Parameters.Add("@ProvCode", SqlDbType.VarChar, 4).Value = dsSpt.Tables(0).Rows(0)("ProvinceCode").ToString
                                        cmdData.Parameters.Add("@CountryCode", SqlDbType.VarChar, 4).Value = dsSpt.Tables(0).Rows(0)("CountryCode").ToString
                                        cmdData.ExecuteNonQuery()

                                        'update the clinic address table
                                        With frmToolbox
                                            .lblStatus.Text = "Updating clinic address"
                                            .lblStatus.Refresh()
                                            .pbrStatus.Value = 56
                                            .pbrStatus.Refresh()
                                        End With
                                        sSQL = "UPDATE tblCustAddress "
                                        sSQL &= "SET tblCustAddress.Address = @Address, "
                                        sSQL &= "tblCustAddress.Address2 = @Address2, "
                                        sSQL &= "tblCustAddress.City = @City, "
                                        sSQL &= "tblCustAddress.ProvinceCode = @ProvCode, "
                                        sSQL &= "tblCustAddress.CountryCode = @CountryCode, "
                                        sSQL &= "tblCustAddress.PostalCode = @PostalCode "
                                        sSQL &= "WHERE ((tblCustAddress.CustId = 1))"
                                        cmdData.CommandText = sSQL
                                        ' Clearing first drops the earlier statements' parameters,
                                        ' so the city, province and country values are attached
                                        ' only once for this update.
                                        cmdData.Parameters.Clear()
                                        cmdData.Parameters.Add("@Address", SqlDbType.VarChar, 40).Value = dsSpt.Tables(0).Rows(0)("Address").ToString
                                        cmdData.Parameters.Add("@Address2", SqlDbType.VarChar, 40).Value = dsSpt.Tables(0).Rows(0)("Address2").ToString
                                        cmdData.Parameters.Add("@City", SqlDbType.VarChar, 25).Value = dsSpt.Tables(0).Rows(0)("City").ToString
                                        cmdData.Parameters.Add("@ProvCode", SqlDbType.VarChar, 4).Value = dsSpt.Tables(0).Rows(0)("ProvinceCode").ToString
                                        cmdData.Parameters.Add("@CountryCode", SqlDbType.VarChar, 4).Value = dsSpt.Tables(0).Rows(0)("CountryCode").ToString
                                        cmdData.Parameters.Add("@PostalCode", SqlDbType.VarChar, 9).Value = dsSpt.Tables(0).Rows(0)("PostalCode").ToString
                                        cmdData.ExecuteNonQuery()

                                        ' Written before the key fetch, so the address reaches
                                        ' cs5.ini even if a later step throws.
                                        IniSettingWrite("v5", "CSClinicAddr", fenrobexSQLPrep(dsSpt.Tables(0).Rows(0)("Address").ToString, False), "cs5.ini")

                                        'get the key information
                                        With frmToolbox
                                            .lblStatus.Text = "Retrieving key information"
                                            .lblStatus.Refresh()
                                            .pbrStatus.Value = 70
                                            .pbrStatus.Refresh()
                                        End With

                                        ' dsSpt is reused for the serial list, where each row of
                                        ' the first table is one module with ModuleCode,
                                        ' ModuleSerialNum, ExpiryDT, VersionNum and VersionDT. An
                                        ' empty table skips the loop, but the MaxRecs and clinic
                                        ' id updates after it still run.
                                        dsSpt = wsm_CustSerial(sSupportEmail, sSupportPwd)

                                        For iCtr = 0 To dsSpt.Tables(0).Rows.Count - 1

                                            With frmToolbox
                                                .lblStatus.Text = "Updating " & dsSpt.Tables(0).Rows(iCtr)("ModuleCode").ToString
                                                .lblStatus.Refresh()
                                                ' The bar stays at 84 for every module; only the
                                                ' label names the module being processed.
                                                .pbrStatus.Value = 84
                                            End With

                                            'update the module
                                            sSQL = "UPDATE tblCust_Comp "
                                            sSQL &= "SET tblCust_Comp.ModuleSerialNum = @ModuleSerialNum, "
                                            sSQL &= "tblCust_Comp.ExpiryDT = @ExpiryDT, "
                                            sSQL &= "tblCust_Comp.ReportHeader = @ReportHeader "
                                            sSQL &= "WHERE ((tblCust_Comp.ModuleCode = @ModuleCode)) "
                                            ' Refreshes the existing row for this module code. If
                                            ' no such row exists, the update changes nothing and
                                            ' the insert below supplies the row.
                                            cmdData.CommandText = sSQL
                                            cmdData.Parameters.Clear()
                                            cmdData.Parameters.Add("@ModuleSerialNum", SqlDbType.VarChar, 25).Value = dsSpt.Tables(0).Rows(iCtr)("ModuleSerialNum").ToString
                                            ' ExpiryDT is passed as the raw field value, not as
                                            ' text.
                                            cmdData.Parameters.Add("@ExpiryDT", SqlDbType.Date).Value = dsSpt.Tables(0).Rows(iCtr)("ExpiryDT")
                                            cmdData.Parameters.Add("@ReportHeader", SqlDbType.VarChar, 50).Value = sClinicName
                                            cmdData.Parameters.Add("@ModuleCode", SqlDbType.VarChar, 4).Value = dsSpt.Tables(0).Rows(iCtr)("ModuleCode").ToString
                                            cmdData.ExecuteNonQuery()

                                            'Insert the module if it doesn't exist
                                            sSQL = "IF NOT EXISTS (SELECT * FROM tblCust_Comp WHERE ((tblCust_Comp.ModuleSerialNum = @ModuleSerialNum) "
                                            sSQL &= "AND (tblCust_Comp.ExpiryDT = @ExpiryDT) "
                                            sSQL &= "AND (tblCust_Comp.ReportHeader = @ReportHeader))) "
                                            sSQL &= "BEGIN "
                                            sSQL &= "INSERT INTO tblCust_Comp (CustId, ModuleCode, ModuleSerialNum, VersionNum, VersionDT, ExpiryDT, MaxRecs) "
                                            sSQL &= "VALUES (1, @ModuleCode, @ModuleSerialNum, @VersionNum, @VersionDT, @ExpiryDT, @ClinicId) "
                                            sSQL &= "END "
                                            ' The insert runs only when no row matches the serial,
                                            ' expiry and header just written. For example, module
                                            ' 'Data' already existed, so the update set those
                                            ' three columns, the check finds the row and the
                                            ' insert is skipped. A module code missing locally
                                            ' updated nothing, so the check fails and a new CustId
                                            ' 1 row is added.
                                            cmdData.CommandText = sSQL
                                            cmdData.Parameters.Clear()
                                            cmdData.Parameters.Add("@ModuleSerialNum", SqlDbType.VarChar, 25).Value = dsSpt.Tables(0).Rows(iCtr)("ModuleSerialNum").ToString
                                            cmdData.Parameters.Add("@ExpiryDT", SqlDbType.Date).Value = dsSpt.Tables(0).Rows(iCtr)("ExpiryDT")
                                            cmdData.Parameters.Add("@ReportHeader", SqlDbType.VarChar, 50).Value = sClinicName
                                            cmdData.Parameters.Add("@ModuleCode", SqlDbType.VarChar, 4).Value = dsSpt.Tables(0).Rows(iCtr)("ModuleCode").ToString
                                            cmdData.Parameters.Add("@VersionNum", SqlDbType.VarChar, 10).Value = dsSpt.Tables(0).Rows(iCtr)("VersionNum").ToString
                                            cmdData.Parameters.Add("@VersionDT", SqlDbType.Date).Value = dsSpt.Tables(0).Rows(iCtr)("VersionDT").ToString
                                            ' MaxRecs on a new row takes the locally stored clinic
                                            ' id, read again through fenrobexClinicId on a
                                            ' separate connection. The update after the loop
                                            ' replaces it with the registration number.
                                            cmdData.Parameters.Add("@ClinicId", SqlDbType.Int).Value = fenrobexClinicId()
                                            cmdData.ExecuteNonQuery()

                                            ' The Backup module also copies its serial and its
                                            ' expiry, formatted as M/d/yyyy, into cs5.ini.
                                            If dsSpt.Tables(0).Rows(iCtr)("ModuleCode").ToString = "Backup" Then
                                                IniSettingWrite("v5", "BackupKey", dsSpt.Tables(0).Rows(iCtr)("ModuleSerialNum").ToString, "cs5.ini")
                                                IniSettingWrite("v5", "BackupExp", Format(CDate(dsSpt.Tables(0).Rows(iCtr)("ExpiryDT").ToString), "M/d/yyyy"), "cs5.ini")

                                                'turn on the online backup if it's current
                                                If CDate(dsSpt.Tables(0).Rows(iCtr)("ExpiryDT").ToString) >= Date.Today Then
                                                    ' Reached only when the expiry is today or later; an
                                                    ' expired key does not switch online backup off
                                                    ' here.
                                                    frmToolbox.ToggleOnlineBackup(True)
                                                End If

                                            End If
                                            ' The Data module's expiry is copied to cs5.ini as
                                            ' CSExpiryD in the same M/d/yyyy form.
                                            If dsSpt.Tables(0).Rows(iCtr)("ModuleCode").ToString = "Data" Then
                                                IniSettingWrite("v5", "CSExpiryD", Format(CDate(dsSpt.Tables(0).Rows(iCtr)("ExpiryDT").ToString), "M/d/yyyy"), "cs5.ini")
                                            End If
                                        Next
                                        'MaxRecs is harcoded to 1 but we want it to be equal to their support center ID.
                                        sSQL = "UPDATE tblCust_Comp "
                                        ' With no WHERE clause, this sets MaxRecs on every
                                        ' tblCust_Comp row, including the 'Chir' row that
                                        ' fenrobexClinicId reads. The next run therefore compares
                                        ' against lRegNum.
                                        sSQL &= "SET tblCust_Comp.MaxRecs = @RegNum "
                                        cmdData.CommandText = sSQL
                                        cmdData.Parameters.Clear()
                                        cmdData.Parameters.Add("@RegNum", SqlDbType.Int).Value = lRegNum
                                        cmdData.ExecuteNonQuery()

                                        'update the clinic id after apply new keys
                                        sSQL = "UPDATE tblCust_Clin "
                                        sSQL &= "SET tblCust_Clin.ClinicId = @RegNum "
                                        sSQL &= "WHERE (tblCust_Clin.CustId = 1) "
                                        cmdData.CommandText = sSQL
                                        cmdData.Parameters.Clear()
                                        cmdData.Parameters.Add("@RegNum", SqlDbType.Int).Value = lRegNum
                                        cmdData.ExecuteNonQuery()

                                        ' Both branches record the update through
                                        ' wsm_RegLogByUser. This one sends the user name third and
                                        ' the machine name sixth, the reverse of the other branch,
                                        ' and passes a fixed detail string.
                                        If isSunbakedMachine() Then
                                            Call wsm_RegLogByUser(sSupportEmail, sSupportPwd, SystemInformation.UserName, "Update Keys", fenrobexProjectVerOnly("", False), My.Computer.Name, "SSI")
                                        Else
                                            'build the audit info
                                            cmdData.CommandText = "SELECT COUNT(*) AS Pracs FROM tblCust_Prac"
                                            ' Each COUNT(*) result is appended after its label in
                                            ' square brackets, giving text such as PsT[12] PsA[9]
                                            ' PsHS[1] PsHL[0] PsAHS[8]. ExecuteScalar returns an
                                            ' Object, which is joined to the string by implicit
                                            ' conversion.
                                            sAudit = "PsT[" & cmdData.ExecuteScalar & "] "
                                            cmdData.CommandText = "SELECT COUNT(*) AS PracsActive FROM tblCust_Prac INNER JOIN tblCust ON tblCust_Prac.PracID = tblCust.CustId WHERE ((tblCust.Active = 1))"
                                            sAudit &= "PsA[" & cmdData.ExecuteScalar & "] "
                                            cmdData.CommandText = "SELECT COUNT(*) AS PracsHideSchd FROM tblCust_Prac WHERE ((tblCust_Prac.HideFromSchdYN = 1))"
                                            sAudit &= "PsHS[" & cmdData.ExecuteScalar & "] "
                                            cmdData.CommandText = "SELECT COUNT(*) AS PracsHideRes FROM tblCust_Prac WHERE ((tblCust_Prac.HideFromResListYN = 1))"
                                            sAudit &= "PsHL[" & cmdData.ExecuteScalar & "] "
                                            ' Counts practitioners who are active, not hidden from
                                            ' the schedule, and whose customer type is not 'comp'.
                                            cmdData.CommandText = "SELECT COUNT(*) AS PracsANHS FROM tblCust_Prac INNER JOIN tblCust ON tblCust_Prac.PracID = tblCust.CustId WHERE ((tblCust.Active = 1) AND (tblCust_Prac.HideFromSchdYN = 0) AND (tblCust.CustTypeCode <> 'comp')) "
                                            sAudit &= "PsAHS[" & cmdData.ExecuteScalar & "]"
                                            'audit the update
                                            Call wsm_RegLogByUser(sSupportEmail, sSupportPwd, My.Computer.Name, "Update Keys", fenrobexProjectVerOnly("", False), SystemInformation.UserName, sAudit)
                                        End If

                                    End Using
                                End Using

                                'update the ini file
                                IniSettingWrite("v5", "CSRegEmail", sSupportEmail, "cs5.ini")
                                ' These ini writes run only after every database step has returned
                                ' and the connection has closed. A failure above therefore leaves
                                ' the previous email, password and registration number in cs5.ini.
                                IniSettingWrite("v5", "CSRegPwd", sSupportPwd, "cs5.ini")
                                IniSettingWrite("v5", "CSClinicName", sClinicName, "cs5.ini")
                                ' Trim turns the Long into its decimal text, so 4711 is written as
                                ' "4711".
                                IniSettingWrite("v5", "CSRegNum", Trim(lRegNum), "cs5.ini")
                                IniSettingWrite("v5", "CurrentVer", fenrobexProjectVerOnly("", True), "cs5.ini")
                                IniSettingWrite("v5", "DocRoot", GetSystemPath("PathRoot"), "cs5.ini")

                                UpdateKeys = True 'success!
                                With frmToolbox
                                    .lblStatus.Text = "Key Update Complete."
                                    .lblStatus.Refresh()
                                    .pbrStatus.Value = 100
                                    .pbrStatus.Refresh()
                                End With
                                If bVerbose = True Then
                                    fenrobexMsgBox("Success!  Clinic information & keys have been updated.", vbExclamation, "")
                                End If
                                LogEntryAdd("Update Keys completed.")
                                ' bKeyUpdateOk is set True only here; this method never sets it
                                ' back to False.
                                bKeyUpdateOk = True
                            Else
                                ' Each failure branch shows its message only when bVerbose is
                                ' True, always writes a log entry, and leaves the result False.
                                If bVerbose = True Then
                                    fenrobexMsgBox("The current reg id is not valid for the specified email/password.", vbExclamation, "")
                                End If
                                LogEntryAdd("Update Keys failed: Invalid Reg Id for the supplied email and pwd.")
                            End If
                        Else
                            If bVerbose = True Then
                                fenrobexMsgBox("Invalid Email/Password - please try again", vbExclamation, "")
                            End If
                            LogEntryAdd("Update Keys failed: Invalid Email/Password")
                        End If
                    Else
                        If bVerbose = True Then
                            fenrobexMsgBox("A Password is required", vbExclamation, "")
                        End If
                        LogEntryAdd("Update Keys failed: Missing Password")
                    End If
                Else
                    If bVerbose = True Then
                        fenrobexMsgBox("A SupportSuite Email is required", vbExclamation, "")
                    End If
                    LogEntryAdd("Update Keys failed: Missing Email")
                End If

            End If
        Catch ex As Exception
            ' Any exception from the web calls, the conversions or the SQL lands here, and the
            ' error dialog appears whether or not bVerbose is set.
            LogEntryAdd("Update Keys failed")
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            UpdateKeys = False
        Finally
            ' Runs on every path, including the silent return after a rejected version, so the bar
            ' and label are always cleared and fenrobexBusy(False, False) is always called.
            With frmToolbox
                .pbrStatus.Value = 0
                .lblStatus.Text = ""
                .lblStatus.Refresh()
            End With

            fenrobexBusy(False, False)
            ' An 80-character dash line closes each attempt's block in the log.
            LogEntryAdd(StrDup(80, "-"))
        End Try
    End Function
    ''' <summary>
    ''' Returns the clinic id stored locally as MaxRecs of the 'Chir' row in tblCust_Comp. When no
    ''' row matches, ExecuteScalar gives Nothing, which converts to 0. On an exception the error is
    ''' shown through fenrobexErr and logged, and 0 is returned.
    ''' </summary>
    Public Function fenrobexClinicId() As Long
        Dim sSQL As String = ""
        Dim lClinicId As Long = 0

        Try
            Using conData As New SqlClient.SqlConnection(fenrobexSQLODBC(""))
                Using cmdData As SqlClient.SqlCommand = conData.CreateCommand
                    conData.Open()
                    sSQL = "SELECT tblCust_Comp.MaxRecs FROM tblCust_Comp WHERE ((tblCust_Comp.ModuleCode = 'Chir'))"
                    cmdData.CommandText = sSQL
                    ' A DBNull MaxRecs cannot convert to Long, so it throws and lands in the Catch
                    ' block with lClinicId still 0.
                    lClinicId = cmdData.ExecuteScalar
                End Using
            End Using
        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred retrieving the Clinic Name.", ex)
        End Try
        Return lClinicId

    End Function
    ''' <summary>
    ''' Asks the server, through wsm_Version, which versions it accepts, and returns whether the
    ''' running version from fenrobexProjectVerOnly("", True) may proceed. The version passes when
    ''' it equals CurVerNum, when it compares greater than ReqVerNum, or, failing both, while
    ''' ReqVerDT is still in the future, in which case a warning is shown. Otherwise a lockout
    ''' message is shown and the function returns False.
    ''' </summary>
    Public Function VerifyProjectVer() As Boolean

        'function to verify with the server to see if the project version that the chiro is running is still valid
        Dim sCurVer As String
        Dim sReqVer As String
        Dim sReqNotes As String
        Dim dReqVerDT As Date

        VerifyProjectVer = False    'assume failure
        Dim bValid As Boolean = False


        Try

            Dim dsVer As DataSet = wsm_Version()

            ' Only the first row of the first table is read. An empty result throws into the Catch
            ' block, and the function returns False.
            sCurVer = dsVer.Tables(0).Rows(0).Item("CurVerNum").ToString
            sReqVer = dsVer.Tables(0).Rows(0).Item("ReqVerNum").ToString
            ' The round trip through ToShortDateString and CDate drops the time of day, so the
            ' comparison with Today below works on whole dates.
            dReqVerDT = CDate(CDate(dsVer.Tables(0).Rows(0).Item("ReqVerDT")).ToShortDateString)
            sReqNotes = dsVer.Tables(0).Rows(0).Item("ReqVerNotes").ToString
            'the current version the chiro is running is the latest one
            If fenrobexProjectVerOnly("", True) = sCurVer Then
                bValid = True
            Else
                'compare the project version with the required version number
                'if the project version is greater than the required version number then it's ok.
                If fenrobexProjectVerOnly("", True) > sReqVer Then
                    bValid = True
                Else
                    ' Grace period: while the required date is still after today, the user is
                    ' warned but allowed to continue. On or after that date the version is
                    ' rejected.
                    If dReqVerDT > Today Then
                        Dim sMsg As String
                        sMsg = "Version Warning@"
                        sMsg = sMsg & "You are currently running v" & fenrobexProjectVerOnly("", True) & " - you need to be running v" & sReqVer & " by " & Format(dReqVerDT, "ddd MMM d, yyyy") & ".@"
                        sMsg = sMsg & "Your processing will continue but please make sure you get updated as soon as possible, especially by the date indicated." & vbNewLine & vbNewLine & sReqNotes
                        fenrobexMsgBox(sMsg, vbInformation, "")
                        bValid = True
                    Else
                        Dim sMsg As String
                        sMsg = "Invalid Version Number@"
                        sMsg = sMsg & "You are currently running v" & fenrobexProjectVerOnly("", True) & " but you need to be running v" & sReqVer & ".  As of " & Format(dReqVerDT, "ddd MMM d, yyyy") & " we have had to lock this version out.@"
                        sMsg = sMsg & "You will need to get updated before being able to continue with JalneDex." & vbNewLine & vbNewLine & sReqNotes
                        fenrobexMsgBox(sMsg, vbExclamation, "")
                    End If
                End If
            End If


        Catch
            ' The VB runtime fills Err.Number and Err.Description from the caught exception.
            ' bValid keeps whatever value it held when the exception occurred.
            fenrobexErr(Err.Number, "clsws | VerifyProjectVer" & vbNewLine & Err.Description, vbCritical, "", "")
        Finally
            ' Assigning in Finally makes bValid the return value on every path, including after an
            ' exception.
            VerifyProjectVer = bValid
        End Try

    End Function
End Module
