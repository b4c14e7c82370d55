' Turns possibly empty values into typed results or DBNull, and escapes or strips quote and
' punctuation characters in strings. Each Nz function treats a value as empty when appending an
' empty string to it gives an empty string, as with Nothing. It then converts the value or the
' replacement with the matching VB conversion function, which throws on input it cannot convert.
' The two string routines report failures through fenrobexErr and LogEntryAdd before rethrowing.
Imports System.Text.RegularExpressions 'namespace for Regular Expression Matching'


Module _fenrobexDataManipulation
#Region " Null Conversions "
	''' <summary>
	''' Maps an empty value to DBNull.Value, for example for a database parameter; any other value
	''' is returned unchanged.
	''' </summary>
	Public Function fenrobexNzNull(varValue As Object) As Object
		If (varValue & "") = "" Then
			Return DBNull.Value
		Else
			Return varValue
		End If
	End Function
	Public Function fenrobexNzDate(varValue As Object, varRepl As Object) As Date
		If (varValue & "") = "" Then
			Return CDate(varRepl)
		Else
			Return CDate(varValue)
		End If
	End Function
	Public Function fenrobexNzDbl(varValue As Object, varRepl As Object) As Double
		If (varValue & "") = "" Then
			Return CDbl(varRepl)
		Else
			Return CDbl(varValue)
		End If
	End Function
	Public Function fenrobexNzBool(varValue As Object, varRepl As Object) As Boolean
		If (varValue & "") = "" Then
			Return CBool(varRepl)
		Else
			Return CBool(varValue)
		End If
	End Function
	Public Function fenrobexNzLng(varValue As Object, varRepl As Object) As Long
		If (varValue & "") = "" Then
			' Unlike the other Nz functions, an empty replacement here also yields 0 instead of
			' being converted.
			If (varRepl & "") <> "" Then
				Return CLng(varRepl)
			Else
				Return 0
			End If

		Else
			Return CLng(varValue)
		End If
	End Function
	Public Function fenrobexNzStr(varValue As Object, varRepl As Object) As String
		' Only this function trims before testing, so a whitespace-only value such as "   " also
		' takes the replacement.
		If Trim(varValue & "") = "" Then
			Return CStr(varRepl)
		Else
			Return CStr(varValue)
		End If
	End Function
	Public Function fenrobexNzSng(varValue As Object, varRepl As Object) As Single
		If (varValue & "") = "" Then
			Return CSng(varRepl)
		Else
			Return CSng(varValue)
		End If
	End Function
	Public Function fenrobexNzSngDiv(varValue As Object, varRepl As Object) As Single 'A division version of above which protects against division by zero'
		Dim sngTemp As Single
		If (varValue & "") = "" Then
			sngTemp = CSng(varRepl)
		Else
			sngTemp = CSng(varValue)
		End If
		' Zero from either source becomes 1: an empty value with replacement 0 returns 1, while
		' 2.5 stays 2.5.
		If sngTemp = 0 Then
			sngTemp = 1
		End If
		Return sngTemp
	End Function
	Public Function fenrobexNzInt(varValue As Object, varRepl As Object) As Integer
		If (varValue & "") = "" Then
			Return CInt(varRepl)
		Else
			' CInt rounds halves to even, so "2.5" gives 2 and "3.5" gives 4.
			Return CInt(varValue)
		End If
	End Function
#End Region
	''' <summary>
	''' Doubles every apostrophe and then every double quote, so it's becomes it''s, the escaped
	''' form inside a quoted SQL literal.
	''' </summary>
	Public Function fenrobexSQLPrep(sOldValue As String, Optional bDispMsg As Boolean = False) As String

		Dim sTemp As String
		Dim sTempQ As String
		Try
			sTemp = If(sOldValue IsNot Nothing, sOldValue, "")
			sTempQ = ""
			'first start with an apostrophe
			Do While InStr(1, sTemp, "'", CompareMethod.Binary) <> 0
				' Copies the text through the first remaining apostrophe, adds one more, and keeps
				' the rest for the next pass, so an existing '' becomes ''''.
				sTempQ = sTempQ & Left(sTemp, InStr(1, sTemp, "'", CompareMethod.Binary)) & "'"
				sTemp = Right(sTemp, Len(sTemp) - InStr(1, sTemp, "'", CompareMethod.Binary))
			Loop
			sTempQ = sTempQ & sTemp
			sTemp = sTempQ
			sTempQ = ""
			'next check for a quote
			Do While InStr(1, sTemp, Chr(34), CompareMethod.Binary) <> 0
				sTempQ = sTempQ & Left(sTemp, InStr(1, sTemp, Chr(34), CompareMethod.Binary)) & Chr(34)
				sTemp = Right(sTemp, Len(sTemp) - InStr(1, sTemp, Chr(34), CompareMethod.Binary))
			Loop
			sTempQ = sTempQ & sTemp
			'return the article to the caller
			If Not (Len(sTempQ) = Len(sOldValue)) And bDispMsg Then
				fenrobexMsgBox("String Value Cannot Contain An Apostrophe Or Quote, They Were Removed!", MsgBoxStyle.Exclamation, "fenrobexSqlPrep")
			End If
			Return sTempQ
		Catch ex As Exception
			fenrobexSQLPrep = ""
			Call fenrobexErr(0, ex.Message)
			LogEntryAdd("An error occurred preparing a SQL statement", ex)
			Throw
		End Try

	End Function
	''' <summary>
	''' Removes every occurrence of each punctuation character in the list, including the space and
	''' the apostrophe, and then every double quote; for example "A-B 'C'" becomes "ABC".
	''' </summary>
	Public Function fenrobexStripSpecChars(ByVal TheVal As String) As String
		Try
			Dim TestVal As String = TheVal
			Dim CurVal As String
			Dim CurPos As Integer
			'*** remove spaces and special chars ***
			For cnt As Integer = 1 To Len(".,&~!@#$%^()*_=+\|[{]};:<>?/-' ")
				CurVal = Mid(".,&~!@#$%^()*_=+\|[{]};:<>?/-' ", cnt, 1)
				CurPos = InStr(1, TestVal, CurVal)
				Do While CurPos > 0
					If Left(TestVal, 1) <> CurVal Then
						TestVal = Left(TestVal, CurPos - 1) & Mid(TestVal, CurPos + 1)
					Else
						TestVal = Mid(TestVal, 2)
					End If
					CurPos = InStr(1, TestVal, CurVal)
				Loop
			Next
			'*** check for quote ***
			CurPos = InStr(1, TestVal, """")
			Do While CurPos > 0
				If Left(TestVal, 1) <> """" Then
					TestVal = Left(TestVal, CurPos - 1) & Mid(TestVal, CurPos + 1)
				Else
					TestVal = Mid(TestVal, 2)
				End If
				CurPos = InStr(1, TestVal, """")
			Loop
			Return TestVal
		Catch ex As Exception
			Call fenrobexErr(0, ex.Message)
			fenrobexStripSpecChars = ""
			LogEntryAdd("An error occurred removing special characters from a string.", ex)
			Throw
		End Try
	End Function
End Module
