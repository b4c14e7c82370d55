' Provides dialogs, cursor state, lookup of a machine name from a path, and a run log. Dialogs
' depend on the shared bInteractive flag. The log depends on the shared gLogFileName, which the
' first log write fills in so later entries of the run go to the same file. Logging failures go to
' fenrobexErr, and fenrobexErr logs its own failures through LogEntryAdd.
Imports System.IO
Imports System.Windows.Forms
Module _fenrobexGeneral

	''' <summary>
	''' Returns Cancel without showing anything when bInteractive is off.
	''' </summary>
	Public Function fenrobexMsgBox(sMsg As String, Optional lImgCmd As Long = MsgBoxStyle.OkOnly, Optional sTitle As String = "") As Long
		' Without interaction the caller receives Cancel, so code that branches on the answer
		' takes its cancel path.
		Dim lRetVal As Long = MsgBoxResult.Cancel
		'***Check for missing title***
		If sTitle = "" Then
			sTitle = Application.ProductName
		End If

		If bInteractive Then 'Any message boxes that don"t use this variable are critical.
			lRetVal = MsgBox(sMsg, CType(lImgCmd, MsgBoxStyle), sTitle)
		End If
		Return lRetVal
	End Function

#Region " RUN_TIME MODE PROCEDURES "
	Public Function fenrobexBusy(Optional bBusy As Boolean = True, Optional bEcho As Boolean = False) As Boolean
		If bBusy Then
			Cursor.Current = Cursors.WaitCursor
		Else
			Cursor.Current = Cursors.Default
		End If
		Return True
	End Function

	Public Function GetDayPicture() As String
		Dim sTemp As String = ""
		Try
			' Picks an image named by the zero-padded day of month, such as 05.jpg, in the
			' tbimages folder beside the executable; whether the file exists is not checked.
			sTemp = Application.StartupPath & "\tbimages\" & Format(DateValue(Now), "dd") & ".jpg"
			Return sTemp
		Catch ex As Exception
			Call fenrobexErr(0, ex.Message)
			LogEntryAdd("An error occurred determining the daily picture to load.", ex)
			Throw
		Finally
			GetDayPicture = sTemp
		End Try
	End Function

	''' <summary>
	''' A leading backslash marks a UNC path; anything else is treated as a drive-letter path.
	''' Errors are shown and logged but not rethrown, and the Finally assignment returns whatever
	''' sTemp held, normally empty.
	''' </summary>
	Public Function GetSysNameFromPath(sPath As String) As String
		Dim sTemp As String = ""
		Try
			If Left(sPath, 1) = "\" Then
				sTemp = GetSysNameFromUNCPath(sPath)
			Else
				sTemp = GetSysNameFromMappedPath(sPath)
			End If
			Return sTemp
		Catch ex As Exception
			Call fenrobexErr(Err.Number, ex.ToString())
			LogEntryAdd("Error getting the machine name from the path: ", ex)
		Finally
			GetSysNameFromPath = sTemp
		End Try
	End Function

	Public Function GetSysNameFromMappedPath(sPath As String) As String

		Dim sComputerName As String = "."
		Dim sTemp As String = ""
		Try
			' Asks WMI on the local machine for the Win32_LogicalDisk whose DeviceId is the first
			' two characters, such as Z:; a path starting with a backslash returns empty.
			If Left(sPath, 1) <> "\" Then
				'*** Path is mapped and need root drive ***
				Dim strDrivePath As String = Left(sPath, 2)

				'*** Connect to target computer ***
				Dim objRemote As Object = GetObject("winmgmts:\\" & sComputerName & "\root\cimv2")

				'*** Query for the drive and get the remote UNC path ***
				Dim objSelectedDrives As Object = objRemote.ExecQuery _
				   ("Select * From Win32_LogicalDisk Where DeviceId = '" &
				  strDrivePath & "'")

				'*** Check the results ***
				For Each DriveItem In objSelectedDrives
					' A mapped drive reports its network path, such as \\fileserv\data, which
					' reduces to fileserv; a drive with an empty provider name yields this
					' computer's name.
					If DriveItem.ProviderName.ToString <> "" Then
						'*** If the drive does map to a network path ***
						sTemp = DriveItem.ProviderName
						sTemp = Replace(sTemp, "\\", "")
						sTemp = Left(sTemp, InStr(sTemp, "\") - 1)
					Else
						'*** Else the drive is local ***
						sTemp = My.Computer.Name 'This may not be the real machine name if different than hostname.
					End If
				Next
			End If
			Return sTemp
		Catch ex As Exception
			Call fenrobexErr(Err.Number, ex.ToString())
			LogEntryAdd("Error getting the machine name from the mapped drive path: ", ex)
		Finally
			GetSysNameFromMappedPath = sTemp
		End Try

	End Function

	Public Function GetSysNameFromUNCPath(sPath As String) As String
		Dim sTemp As String = ""
		Try
			If Left(sPath, 1) = "\" Then
				' Removes every double backslash and keeps the text before the next backslash:
				' \\host\share\file gives host, \\host gives host, and a single-backslash path
				' like \folder\x gives empty.
				sTemp = Replace(sPath, "\\", "")
				If InStr(sTemp, "\") > 0 Then
					sTemp = Left(sTemp, InStr(sTemp, "\") - 1)
				End If
			End If
			Return sTemp
		Catch ex As Exception
			Call fenrobexErr(Err.Number, ex.ToString())
			LogEntryAdd("Error getting the machine name from the UNC path: ", ex)
		Finally
			GetSysNameFromUNCPath = sTemp
		End Try
	End Function

	Public Function LogEntryAdd(sLogEntryMsg As String, ex As Exception) As Boolean
		Dim blnSuccess As Boolean = False
		Try
			If String.IsNullOrWhiteSpace(gLogFileName) Then
				' The name is set once per run from the executable's folder and the current time,
				' and the empty file is created and closed so its handle is released before the
				' append below.
				gLogFileName = My.Application.Info.DirectoryPath & "\SyneTec" & Format(Now, "yyyyMMdd.HHmmss") & ".log"
				Try
					System.IO.File.Create(gLogFileName).Close()
				Catch nestedex As Exception
					fenrobexErr(0, nestedex.Message)
				End Try
			End If

			If System.IO.File.Exists(gLogFileName) Then
				' Continuation lines are indented 19 spaces, the width of the timestamp text, so
				' the error detail sits under the message.
				System.IO.File.AppendAllText(gLogFileName, "[" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "]" & vbTab & sLogEntryMsg & vbCrLf & Space(19) & "Error: " & ex.ToString & vbCrLf)
				blnSuccess = True
			End If
		Catch nestedex As Exception
			fenrobexErr(0, nestedex.Message)
		End Try

		Return blnSuccess
	End Function

	Public Function LogEntryAdd(sLogEntryMsg As String) As Boolean
		Dim blnSuccess As Boolean = False

		Try
			If String.IsNullOrWhiteSpace(gLogFileName) Then
				gLogFileName = My.Application.Info.DirectoryPath & "\SyneTec" & Format(Now, "yyyyMMdd.HHmmss") & ".log"
				Try
					System.IO.File.Create(gLogFileName).Close()
				Catch nestedex As Exception
					fenrobexErr(0, nestedex.Message)
				End Try
			End If

			If System.IO.File.Exists(gLogFileName) Then
				System.IO.File.AppendAllText(gLogFileName, "[" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "]" & vbTab & sLogEntryMsg & vbCrLf)
				blnSuccess = True
			End If
		Catch nestedex As Exception
			fenrobexErr(0, nestedex.Message)
		End Try

		Return blnSuccess
	End Function

	Public Function LogFileOpen(sLogFilePathFileName As String) As Boolean
		Dim blnSuccess As Boolean = False

		' Opens the file in its associated program only when not interactive; existence is checked
		' on gLogFileName, while the path opened is the argument.
		If Not bInteractive Then 'If running from the UI, let the UI open the file, if logging enabled.
			If File.Exists(gLogFileName) Then
				System.Diagnostics.Process.Start(sLogFilePathFileName)
				blnSuccess = True
			End If
		End If

		Return blnSuccess
	End Function

#End Region


End Module
