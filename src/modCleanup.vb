' Collects log, error-report, image and earlier log-archive files from the ProgramData folder into
' one timestamped, password-protected zip in the backup path read from cs5.ini. It then moves
' DBChecks zips into that backup path, deletes db*.mdb files, and deletes every file matching the
' archived patterns. The deletions come only after EndUpdate has written the archive, so source
' files are removed only once the zip has been built. Any exception skips all remaining steps, is
' logged, and is emailed with gLogFileName attached.
Imports Xceed.Zip
Imports Xceed.FileSystem

Module modCleanup
	Public Sub LogFileCleanup()
		'*************************************************************************************************
		'DESCRIPTION:	Cleans up Log Files
		'NOTES:			Looks for log files and archives them to a backup file
		'*************************************************************************************************
		Dim cEmailSubject As String = "CS5 Backups Errored during Log File Cleanup"
		' Counts matching patterns, not files; three TU5 logs alone still give 1.
		Dim nAttachCount As Long = 0
		Dim cFileName As String
		Dim cDir As String = ""
		Dim cPathFileName As String, cPathFileNameToZip As String
		Dim objZipArchive As ZipArchive = Nothing
		Dim objDiskFolder As DiskFolder = Nothing
		Dim objDiskFile As DiskFile = Nothing
		Dim zEvents As New ZipEvents()

		Call _fenrobexGeneral.LogEntryAdd("Archiving Log Files...")

		Try
			' Set before any Xceed object is created below.
			Xceed.Zip.Licenser.LicenseKey = "XCEED_ZIP_LICENSE_KEY"
			' The file name is appended directly, so BackupPath must end with a separator, e.g.
			' "D:\Backups\" gives "D:\Backups\cs5.PC1Log.yyyyMMdd.HHmmss.zip". The same prefix is
			' the move target further down.
			cPathFileName = IniSettingRead("tb5", "BackupPath", "cs5.ini")
			cFileName = "cs5." & My.Computer.Name & "Log." & Format(Now, "yyyyMMdd.HHmmss") & ".zip"
			cPathFileNameToZip = cPathFileName & cFileName

			' ZIP ALL LOG FILES TO A PATHFILENAME
			objDiskFile = New DiskFile(cPathFileNameToZip)
			' An empty file is created first so the archive has something to open.
			If objDiskFile.Exists = False Then objDiskFile.Create()

			' Open archive 
			objZipArchive = New ZipArchive(objDiskFile)
			objZipArchive.DefaultCompressionMethod = Xceed.Compression.CompressionMethod.Deflated
			objZipArchive.DefaultCompressionLevel = Xceed.Compression.CompressionLevel.Normal
			objZipArchive.DefaultEncryptionMethod = EncryptionMethod.Compatible
			' The password is the archive's own name without its folder, e.g.
			' "cs5.PC1Log.yyyyMMdd.HHmmss.zip".
			objZipArchive.DefaultEncryptionPassword = System.IO.Path.GetFileName(cPathFileNameToZip)
			' With a trailing backslash, GetDirectoryName returns "C:\ProgramData\JalneDex 5", the
			' folder itself.
			objDiskFolder = New DiskFolder(System.IO.Path.GetDirectoryName("C:\ProgramData\JalneDex 5\"))

			' We are going to accumulate files in the archive.
			objZipArchive.BeginUpdate()

			' Jpg Error files (ErrReports)
			If Dir("C:\ProgramData\JalneDex 5\Err*.jpg") <> "" Then
				' Each pattern is first probed with Dir, so the count only rises when at least one
				' file matches. All copies fall between BeginUpdate and EndUpdate, which write the
				' archive once.
				objDiskFolder.CopyFilesTo(zEvents, "Zipping", objZipArchive, False, False, New NameFilter("Err*.jpg"))
				nAttachCount += 1
			End If
			' Log Error files (ErrReports)
			If Dir("C:\ProgramData\JalneDex 5\Err*.log") <> "" Then
				objDiskFolder.CopyFilesTo(zEvents, "Zipping", objZipArchive, False, False, New NameFilter("Err*.log"))
				nAttachCount += 1
			End If
			' Log files
			If Dir("C:\ProgramData\JalneDex 5\TU5*.log") <> "" Then
				objDiskFolder.CopyFilesTo(zEvents, "Zipping", objZipArchive, False, False, New NameFilter("TU5*.log"))
				nAttachCount += 1
			End If
			' Log files
			If Dir("C:\ProgramData\JalneDex 5\SyneTec*.log") <> "" Then
				objDiskFolder.CopyFilesTo(zEvents, "Zipping", objZipArchive, False, False, New NameFilter("SyneTec*.log"))
				nAttachCount += 1
			End If
			' Email Log
			If Dir("C:\ProgramData\JalneDex 5\EmailLog*.txt") <> "" Then
				objDiskFolder.CopyFilesTo(zEvents, "Zipping", objZipArchive, False, False, New NameFilter("EmailLog*.txt"))
				nAttachCount += 1
			End If
			' Threadi/BackupDestPath Logs
			If Dir("C:\ProgramData\JalneDex 5\tb5*.log") <> "" Then
				objDiskFolder.CopyFilesTo(zEvents, "Zipping", objZipArchive, False, False, New NameFilter("tb5*.log"))
				nAttachCount += 1
			End If

			' Jpg files
			If Dir("C:\ProgramData\JalneDex 5\Supp*.jpg") <> "" Then
				objDiskFolder.CopyFilesTo(zEvents, "Zipping", objZipArchive, False, False, New NameFilter("Supp*.jpg"))
				nAttachCount += 1
			End If

			' Zip files
			If Dir("C:\ProgramData\JalneDex 5\cs5.*log.*.zip") <> "" Then
				' This pattern picks up earlier log archives in the folder, nesting them in the
				' new zip before they are deleted below.
				objDiskFolder.CopyFilesTo(zEvents, "Zipping", objZipArchive, False, False, New NameFilter("cs5.*log.*.zip"))
				nAttachCount += 1
			End If

			'Now, were done with updating the archive.
			objZipArchive.EndUpdate()

			' No pattern matched, so the empty file created above is removed.
			If nAttachCount = 0 Then
				' We didn't collect any attachment pathfilenames so the archive is removed.
				System.IO.File.Delete(cPathFileNameToZip)
			End If

			'Lets cleanup the rest of the local directory
			cDir = Dir("C:\ProgramData\JalneDex 5\*.DBChecks.*.zip") & ""
			If cDir <> "" Then
				' Dir with a pattern starts the search and Dir() returns each next match, ending
				' with "". Appending "" turns Nothing into "".
				Do Until cDir = ""
					' File.Move throws if the name already exists in the backup path, which sends
					' control to the Catch.
					System.IO.File.Move("C:\ProgramData\JalneDex 5\" & cDir, cPathFileName & cDir)
					cDir = Dir() & ""
				Loop
			End If
			cDir = Dir("C:\ProgramData\JalneDex 5\db*.mdb") & ""
			If cDir <> "" Then
				Do Until cDir = ""
					System.IO.File.Delete("C:\ProgramData\JalneDex 5\" & cDir)
					cDir = Dir() & ""
				Loop
			End If

			' These patterns mirror the archived ones. Each runs even when nothing matched, which
			' is harmless because the enumeration is then empty.
			For Each cFile As String In System.IO.Directory.EnumerateFiles(System.IO.Path.GetDirectoryName("C:\ProgramData\JalneDex 5\"), "Err*.jpg")
				System.IO.File.Delete(cFile)
			Next
			For Each cFile As String In System.IO.Directory.EnumerateFiles(System.IO.Path.GetDirectoryName("C:\ProgramData\JalneDex 5\"), "Err*.log")
				System.IO.File.Delete(cFile)
			Next
			For Each cFile As String In System.IO.Directory.EnumerateFiles(System.IO.Path.GetDirectoryName("C:\ProgramData\JalneDex 5\"), "TU5*.log")
				System.IO.File.Delete(cFile)
			Next
			For Each cFile As String In System.IO.Directory.EnumerateFiles(System.IO.Path.GetDirectoryName("C:\ProgramData\JalneDex 5\"), "SyneTec*.log")
				System.IO.File.Delete(cFile)
			Next
			For Each cFile As String In System.IO.Directory.EnumerateFiles(System.IO.Path.GetDirectoryName("C:\ProgramData\JalneDex 5\"), "EmailLog*.txt")
				System.IO.File.Delete(cFile)
			Next

			For Each cFile As String In System.IO.Directory.EnumerateFiles(System.IO.Path.GetDirectoryName("C:\ProgramData\JalneDex 5\"), "tb5*.log")
				System.IO.File.Delete(cFile)
			Next

			For Each cFile As String In System.IO.Directory.EnumerateFiles(System.IO.Path.GetDirectoryName("C:\ProgramData\JalneDex 5\"), "Supp*.jpg")
				System.IO.File.Delete(cFile)
			Next

			For Each cFile As String In System.IO.Directory.EnumerateFiles(System.IO.Path.GetDirectoryName("C:\ProgramData\JalneDex 5\"), "cs5.*log.*.zip")
				System.IO.File.Delete(cFile)
			Next

			Call _fenrobexGeneral.LogEntryAdd("Archiving Log Files Completed Successfully!")

		Catch ex As Exception
			' EmailSend returns False on failure, and that result is not checked here.
			Call _fenrobexGeneral.LogEntryAdd(vbTab & "Failed: ", ex)
			Call EmailSend(CStr(My.Settings("ErrorsEmailAddrTo")), cEmailSubject, ex.Message, CStr(My.Settings("BackupIssuesEmailAddrFrom")), , , gLogFileName)
		End Try
	End Sub

End Module
