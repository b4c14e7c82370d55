Partial Module modINI
    '=====================================================================================================================
    Public Function IniSettingRead(ByVal sSection As String, ByVal sKeyName As String, Optional ByVal sIniFileName As String = gIniFileName) As String
        Const PROCNAME As String = "IniSettingRead"

        Try
            Dim lLen As Long
            Dim sFileName As String
            Dim sReturnString As String

            ' Setting the empty result first means a missing file, a blank section or key, or an
            ' absent entry all return "".
            IniSettingRead = ""

            'Build the ini filename with path
            sFileName = My.Application.Info.DirectoryPath & "\"
            ' Only an explicit "" reaches this branch, because the optional argument already
            ' defaults to gIniFileName; the file is always looked for in the executable's folder.
            If sIniFileName = "" Then
                sFileName = sFileName & "cs5.ini"
            Else
                sFileName = sFileName & sIniFileName
            End If

            If IO.File.Exists(sFileName) Then
                If sSection <> "" Then
                    If sKeyName <> "" Then
                        ' GetPrivateProfileString fills this 128-character buffer and returns the
                        ' number of characters copied, so longer values come back cut to fit the
                        ' buffer.
                        sReturnString = Space(128)
                        lLen = NativeMethods.GetPrivateProfileString(sSection, sKeyName, "", sReturnString, Len(sReturnString), sFileName)
                        If lLen > 0 Then
                            ' Left keeps only the returned count, dropping the space padding that
                            ' was not overwritten.
                            IniSettingRead = Left(sReturnString, CInt(lLen)) & ""
                        End If
                    End If
                End If
            Else
                ' A missing file is logged but still yields "", so callers cannot tell it apart
                ' from a blank entry.
                LogEntryAdd("Ini file missing.")
            End If

        Catch ex As Exception
            ' Any exception is logged with its details and turns into an empty result.
            IniSettingRead = ""
            LogEntryAdd("An error occurred reading the ini file.", ex)
        End Try
    End Function

    '=====================================================================================================================
    Public Function IniSettingWrite(ByVal sSection As String, ByVal sKeyName As String, ByVal sValue As String, Optional ByVal sIniFileName As String = gIniFileName) As Boolean
        Const PROCNAME As String = "IniSettingWrite"

        Try
            Dim sFileName As String
            Dim lResult As Long
            IniSettingWrite = False

            'Build the ini filename with path
            sFileName = My.Application.Info.DirectoryPath & "\"
            If sIniFileName = "" Then
                sFileName = sFileName & "cs5.ini"
            Else
                sFileName = sFileName & sIniFileName
            End If

            ' The write only happens when the file already exists; otherwise the result is False
            ' and nothing is logged.
            If IO.File.Exists(sFileName) Then
                If sSection <> "" Then
                    If sKeyName <> "" Then
                        lResult = NativeMethods.WritePrivateProfileString(sSection, sKeyName, sValue, sFileName)
                        ' A nonzero return from the API means success.
                        IniSettingWrite = lResult > 0
                    End If
                End If
            End If

        Catch
            ' Exceptions are swallowed here without logging.
            IniSettingWrite = False
        End Try
    End Function

    '=====================================================================================================================
    Public Function IniSettingDelete(ByVal sSection As String, ByVal sKeyName As String, Optional ByVal sIniFileName As String = gIniFileName) As Boolean
        Const PROCNAME As String = "IniSettingDelete"

        Try
            ' Passes Nothing as the value; WritePrivateProfileString removes the key when given a
            ' null string, so the result follows IniSettingWrite's rules, including False when the
            ' file is missing.
            IniSettingDelete = IniSettingWrite(sSection, sKeyName, Nothing, sIniFileName)

        Catch
            IniSettingDelete = False
        End Try
    End Function

    '=====================================================================================================================
    Public Function CheckIniSettings() As Boolean
        Const PROCNAME As String = "CheckIniSettings"
        ' The result becomes True only after every check passes with nothing collected in
        ' sHoldString1.
        CheckIniSettings = False

        LogEntryAdd("Starting cs5.ini file check.")
        Try
            ' Collects each failed entry as ", name" so the final message can list them all at
            ' once.
            Dim sHoldString1 As String = ""
            Dim sSQLServerMachine As String = ""

            If IO.File.Exists(My.Application.Info.DirectoryPath & "\cs5.ini") Then
                LogEntryAdd(vbTab & "Config file [" & My.Application.Info.DirectoryPath & "\cs5.ini] found")

                'SQL Server Machine Name
                'This is the name of the machine set in the ini file - NOT NECESSARILY this machines name.
                sSQLServerMachine = modINI.IniSettingRead("v5", "SQLServerMachine")
                ' A blank SQLServerMachine skips every later check, so only this entry is reported
                ' and gCommandTimeout is left unchanged.
                If String.IsNullOrWhiteSpace(sSQLServerMachine) Then
                    sHoldString1 &= ", SQLServerMachine"
                    LogEntryAdd(vbTab & "Warning: The config file is missing the SQLServerMachine entry.")
                Else
                    LogEntryAdd(vbTab & "v5 -> SQLServerMachine [" & sSQLServerMachine & "] found.")

                    'SQL Server Machine Name
                    '1.	Is this machine the cs5 server - if not complain - this utility must be run from the server machine (i.e. make sure the sqlservermachine variable matches a windows environment variable 'COMPUTERNAME') otherwise complain
                    '2.	check the other registration key values
                    If sSQLServerMachine.ToUpper = My.Computer.Name.ToUpper Then
                        LogEntryAdd(vbTab & "v5 -> SQLServerMachine [" & sSQLServerMachine & "] matches the current machine name, this machine can back up.")
                    Else
                        fenrobexMsgBox("The machine name in the config file [" & sSQLServerMachine & "] does not match this machine's name [" & My.Computer.Name & "]", vbExclamation, "")
                        LogEntryAdd(vbTab & "Warning: The machine name in the config file [" & sSQLServerMachine & "] does not match this machine's name [" & My.Computer.Name & "]")
                        sHoldString1 &= ", SQLServerMachine"
                    End If

                    'CSREGEMAIL
                    If String.IsNullOrWhiteSpace(modINI.IniSettingRead("v5", "CSRegEmail")) Then
                        sHoldString1 &= ", v5 -> CSRegEmail"
                    Else
                        LogEntryAdd(vbTab & "v5 -> CSRegEmail found.")
                    End If

                    'CSREGPWD
                    If String.IsNullOrWhiteSpace(modINI.IniSettingRead("v5", "CSRegPwd")) Then
                        sHoldString1 &= ", v5 -> CSRegPwd"
                    Else
                        LogEntryAdd(vbTab & "v5 -> CSRegPwd found.")
                    End If

                    'CSBetaExpiryDate
                    If String.IsNullOrWhiteSpace(modINI.IniSettingRead("v5", "CSExpiryD")) Then
                        sHoldString1 &= ", v5 -> CSExpiryD"
                    Else
                        LogEntryAdd(vbTab & "v5 -> CSExpiryDate found.")
                    End If

                    'CSREGNUM
                    If String.IsNullOrWhiteSpace(modINI.IniSettingRead("v5", "CSRegNum")) Then
                        sHoldString1 &= ", v5 -> CSRegNum"
                    Else
                        LogEntryAdd(vbTab & "v5 -> CSRegNum found.")
                    End If

                    ' A missing database name is written as "cs5" and does not fail the check; the
                    ' read on the next test picks up the written value.
                    If String.IsNullOrWhiteSpace(modINI.IniSettingRead("v5", "SQLServerDBName")) Then
                        LogEntryAdd(vbTab & "Warning: The config setting 'SQLServerDBName' is missing defaulting to [cs5]")
                        modINI.IniSettingWrite("v5", "SQLServerDBName", "cs5")
                    Else
                        LogEntryAdd(vbTab & "v5 -> SQLServerDBName found.")
                    End If
                    ' A value other than "cs5" only logs a warning and is not added to the failure
                    ' list.
                    If modINI.IniSettingRead("v5", "SQLServerDBName").ToLower <> "cs5" Then
                        LogEntryAdd(vbTab & "Warning: The config setting 'SQLServerDBName' is not [cs5] which is expected, this may cause you problems.")
                    End If
                    ' The instance name follows the same rule: a default is written and a mismatch
                    ' only warns.
                    If String.IsNullOrWhiteSpace(modINI.IniSettingRead("v5", "SQLServerInstance")) Then
                        LogEntryAdd(vbTab & "Warning: The config setting 'SQLServerInstance' is missing defaulting to [cs5express]")
                        modINI.IniSettingWrite("v5", "SQLServerInstance", "cs5express")
                    Else
                        LogEntryAdd(vbTab & "v5 -> SQLServerInstance found.")
                    End If
                    If modINI.IniSettingRead("v5", "SQLServerInstance").ToLower <> "cs5express" Then
                        LogEntryAdd(vbTab & "Warning: The config setting 'SQLServerInstance' is not [cs5express] which is expected, this may cause you problems.")
                    End If


                    If String.IsNullOrWhiteSpace(modINI.IniSettingRead("v5", "CommandTimeout")) Then
                        modINI.IniSettingWrite("v5", "CommandTimeout", "600")
                        gCommandTimeout = 600
                        LogEntryAdd(vbTab & "Added and set config setting 'CommandTimeout' = [600]")
                    Else
                        gCommandTimeout = fenrobexNzInt(modINI.IniSettingRead("v5", "CommandTimeout"), 600)
                        LogEntryAdd(vbTab & "Loaded 'CommandTimeout' = [" & gCommandTimeout & "]")
                    End If

                End If

                If Not String.IsNullOrWhiteSpace(sHoldString1) Then
                    ' Removes the leading ", ": for example ", SQLServerMachine, v5 -> CSRegPwd"
                    ' becomes "SQLServerMachine, v5 -> CSRegPwd".
                    sHoldString1 = Right(sHoldString1, Len(sHoldString1) - 2)
                    ' The message says the utility will close, but this function only returns
                    ' False and leaves closing to its caller.
                    fenrobexMsgBox("The following config file values are missing or invalid: " & vbCrLf & sHoldString1 & "." & vbCrLf & "Either add these entries manually or run JalneDex and update your keys and system path settings." & vbCrLf & "The backup utility will now close.", vbExclamation, "")
                    LogEntryAdd(vbTab & "Error: The following config file values are missing: " & vbCrLf & vbTab & sHoldString1 & vbCrLf & vbTab & "Either add these entries manually or run JalneDex and update your keys and system path settings.")
                Else
                    CheckIniSettings = True
                End If
            Else
                fenrobexMsgBox("The config file [" & My.Application.Info.DirectoryPath & "\cs5.ini] is missing.", vbExclamation, "")
                LogEntryAdd(vbTab & "Error: The config [" & My.Application.Info.DirectoryPath & "\cs5.ini] is missing.")
            End If

            ' These closing log lines are written whether or not the file was found, but are
            ' skipped when an exception occurs.
            LogEntryAdd("cs5.ini check complete.")
            LogEntryAdd(StrDup(80, "-"))
        Catch ex As Exception
            ' On an exception the result stays False from its first assignment, and the error is
            ' both shown and logged.
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred checking the ini settings.", ex)
        End Try

    End Function   'CheckIniSettings

End Module
