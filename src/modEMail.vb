Imports System.Net.Mail

Module modEMail
	Private c_host As String = ""
	Private c_port As String = ""
	Private c_userName As String = ""
	Private c_userPassword As String = ""

	Public Function EmailSend(cEmailAddrTo As String, cEmailSubject As String, cEmailBody As String _
	  , Optional cEmailAddrFrom As String = "" _
	  , Optional cEmailAddrCC As String = "" _
	  , Optional cEmailAddrBCC As String = "" _
	  , Optional cAttachPathFileName As String = "") As Boolean
		'*************************************************************************************************
		'DESCRIPTION:	Send an Email
		'INCOMING VARS:	cEmailTo	- email "To" string. Separate multiple address with ;
		'				cEmailFrom	- the email "From"
		'				cEmailCC	- email "CC" recipients. Separate multiple address with ;
		'				cEmailBCC	- email "BCC" recipients. Separate multiple address with ;
		'				cEmailSubject- the email Subject
		'				cEmailBody	- the email Body
		'				cAttachPathFileName - the email attached file pathfilename
		'RETURN VALUES:	True/False
		'*************************************************************************************************
		Try
			Dim nLoop As Integer = 0

			' All four fields are reset from settings on every call; SMTPPort must be integer
			' text, or CInt fails and the send returns False.
			c_host = CStr(My.Settings("SMTPHost"))
			c_port = CStr(My.Settings("SMTPPort"))
			c_userName = CStr(My.Settings("SMTPUserName"))
			c_userPassword = "SMTP_PASSWORD_PLACEHOLDER"

			If cEmailAddrFrom & "" = "" Then
				cEmailAddrFrom = "backupissues@backup.example"
			End If

			Call _fenrobexGeneral.LogEntryAdd(vbTab & "Sending Email " & cEmailSubject)
			Using eMail As New MailMessage()
				' To becomes a single MailAddress, so it must hold one address; only CC and BCC
				' are split on semicolons.
				eMail.To.Add(New MailAddress(cEmailAddrTo))
				eMail.From = New MailAddress(cEmailAddrFrom)

				' Add CC 
				If cEmailAddrCC & "" <> "" Then
					Dim cArrayCC() As String = cEmailAddrCC.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
					For nLoop = 0 To UBound(cArrayCC)
						eMail.CC.Add(New MailAddress(cArrayCC(nLoop)))
					Next
				End If

				' Add BCC 
				If cEmailAddrBCC & "" <> "" Then
					Dim cArrayBCC() As String = cEmailAddrBCC.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
					For nLoop = 0 To UBound(cArrayBCC)
						eMail.Bcc.Add(New MailAddress(cArrayBCC(nLoop)))
					Next
				End If

				' Set the Subject and its content
				eMail.Subject = cEmailSubject
				eMail.Body = cEmailBody

				' Attach a file
				If cAttachPathFileName & "" <> "" Then
					eMail.Attachments.Add(New Attachment(cAttachPathFileName))
				End If

				' Instantiate a new instance of the SmtpClient class
				Using mySmtpClient As New SmtpClient(c_host, CInt(c_port))
					mySmtpClient.Credentials = New System.Net.NetworkCredential(c_userName, c_userPassword)
					Try
						mySmtpClient.Send(eMail)
					Finally
						' Under Mono, disposing the message leaves attached files open; this releases the
						' log file that is attached, so logging can go on.
						eMail.Attachments.Dispose()
					End Try
				End Using
			End Using

			Return True

		Catch ex As Exception
			' Every failure, from address parsing to SMTP, ends here, so callers see False and
			' never an exception.
			Call _fenrobexGeneral.LogEntryAdd("An error occurred in modEmail.EmailSend: ", ex)
			Return False
		End Try
	End Function
End Module
