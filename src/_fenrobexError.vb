''' <summary>
''' Shows an error dialog built from a number, a description and an optional solution, and if
''' building or showing it fails, shows that failure, logs it and rethrows.
''' </summary>
Module _fenrobexError

	Public Function fenrobexErr(ErrNum As Long, ErrDesc As String, Optional ErrProperties As Long = MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, Optional ErrTitle As String = "", Optional ErrSolution As String = "") As Boolean
		Try
			ErrDesc = Trim(CStr(ErrNum)) + " -> " + ErrDesc
			If ErrSolution <> "" Then
				' With a solution the text becomes title@number -> description@solution; the title
				' passed in is then replaced by a fixed one.
				ErrDesc = ErrTitle & "@" & ErrDesc & "@" & ErrSolution
			End If
			ErrDesc = ErrDesc & vbCrLf & vbCrLf
			ErrTitle = "Toolbox"
			Call fenrobexMsgBox(ErrDesc, ErrProperties, ErrTitle)
		Catch ex As Exception
			Call fenrobexMsgBox(ex.ToString, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation)
			LogEntryAdd("", ex)
			Throw
		End Try
		Return True
	End Function

End Module
