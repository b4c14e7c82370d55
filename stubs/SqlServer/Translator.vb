' A stand-in for SQL Server for this project's runs and tests.
' This file: T-SQL lexing, statement splitting (IF / BEGIN ... END / ELSE) and the
' translation of T-SQL statements to SQLite SQL, only as far as the program's SQL needs.
Imports System.Text

''' <summary>
''' Splits T-SQL text into tokens, groups the tokens into simple, IF/ELSE and BEGIN…END statements,
''' and rewrites each statement's tokens as SQLite SQL, mapping built-in functions, system
''' variables, dotted names, CREATE TABLE column definitions and declared column types along the
''' way.
''' </summary>
Public Enum TK
    Word
    Quoted
    Str
    Num
    Param
    Op
    LParen
    RParen
    Comma
    Dot
    Semi
End Enum

Public Class Tok
    Public Kind As TK
    Public Text As String
    Public Sub New(k As TK, t As String)
        Kind = k : Text = t
    End Sub
    Public Function Up() As String
        Return If(Kind = TK.Word, Text.ToUpperInvariant(), "")
    End Function
    Public Function IsWord(ParamArray words As String()) As Boolean
        Return Kind = TK.Word AndAlso Array.IndexOf(words, Text.ToUpperInvariant()) >= 0
    End Function
    Public Function IsName() As Boolean
        Return Kind = TK.Word OrElse Kind = TK.Quoted
    End Function
End Class

Public MustInherit Class Stmt
End Class
Public Class SimpleStmt
    Inherits Stmt
    Public Toks As List(Of Tok)
End Class
Public Class IfStmt
    Inherits Stmt
    Public Cond As List(Of Tok)
    Public ThenS As Stmt
    Public ElseS As Stmt
End Class
Public Class BlockStmt
    Inherits Stmt
    Public Body As New List(Of Stmt)
End Class

Public Module TSql
    Public Function Lex(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder()
                i += 1
                While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then sb.Append("'"c) : i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    sb.Append(sql(i)) : i += 1
                End While
                r.Add(New Tok(TK.Str, sb.ToString()))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c)
                Dim sb As New StringBuilder()
                i += 1
                While i < n
                    If sql(i) = close Then
                        If i + 1 < n AndAlso sql(i + 1) = close Then sb.Append(close) : i += 2 : Continue While
                        i += 1 : Exit While
                    End If
                    sb.Append(sql(i)) : i += 1
                End While
                r.Add(New Tok(TK.Quoted, sb.ToString()))
            ElseIf c = "@"c Then
                Dim s = i
                i += 1
                If i < n AndAlso sql(i) = "@"c Then i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c) : i += 1 : End While
                r.Add(New Tok(TK.Param, sql.Substring(s, i - s)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim s = i
                If c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                    i += 2
                    While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : End While
                Else
                    While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                    If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) Then
                        i += 1
                        If i < n AndAlso (sql(i) = "-"c OrElse sql(i) = "+"c) Then i += 1
                        While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                    End If
                End If
                r.Add(New Tok(TK.Num, sql.Substring(s, i - s)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim s = i
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c) : i += 1 : End While
                r.Add(New Tok(TK.Word, sql.Substring(s, i - s)))
            Else
                Select Case c
                    Case "("c : r.Add(New Tok(TK.LParen, "("))
                    Case ")"c : r.Add(New Tok(TK.RParen, ")"))
                    Case ","c : r.Add(New Tok(TK.Comma, ","))
                    Case "."c : r.Add(New Tok(TK.Dot, "."))
                    Case ";"c : r.Add(New Tok(TK.Semi, ";"))
                    Case Else
                        Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                        If two = "<>" OrElse two = "!=" OrElse two = "<=" OrElse two = ">=" OrElse two = "!<" OrElse two = "!>" Then
                            r.Add(New Tok(TK.Op, If(two = "!=", "<>", two))) : i += 1
                        Else
                            r.Add(New Tok(TK.Op, c.ToString()))
                        End If
                End Select
                i += 1
            End If
        End While
        Return r
    End Function

    Private ReadOnly StartWords As New HashSet(Of String)({"SELECT", "INSERT", "UPDATE", "DELETE", "IF", "ELSE", "BEGIN", "END", "EXEC", "EXECUTE",
        "DECLARE", "USE", "PRINT", "RETURN", "BACKUP", "DBCC", "GO", "CREATE", "DROP", "TRUNCATE", "COMMIT", "ROLLBACK", "SET", "ALTER", "WHILE", "CHECKPOINT"})

    Private Function IsStart(t As Tok, first As String, prev As Tok) As Boolean
        Dim u = t.Up()
        If Not StartWords.Contains(u) Then Return False
        If first = "ALTER" OrElse first = "CREATE" Then
            If u = "SET" OrElse u = "DROP" OrElse u = "ROLLBACK" OrElse u = "DELETE" OrElse u = "UPDATE" OrElse u = "BEGIN" OrElse u = "END" Then Return False
        End If
        If first = "DBCC" AndAlso u = "END" Then Return False
        Select Case u
            Case "SELECT"
                If first = "INSERT" Then Return False
                If prev IsNot Nothing AndAlso prev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT") Then Return False
            Case "SET"
                If first = "UPDATE" Then Return False
        End Select
        Return True
    End Function

    Public Function Parse(toks As List(Of Tok)) As List(Of Stmt)
        Dim i = 0
        Return ParseBlock(toks, i, False)
    End Function

    Private Function ParseBlock(toks As List(Of Tok), ByRef i As Integer, untilEnd As Boolean) As List(Of Stmt)
        Dim list As New List(Of Stmt)
        While i < toks.Count
            Dim t = toks(i)
            If t.Kind = TK.Semi OrElse t.IsWord("GO") Then i += 1 : Continue While
            If untilEnd AndAlso t.IsWord("END") Then Exit While
            list.Add(ParseStatement(toks, i))
        End While
        Return list
    End Function

    Private Function IsBlockBegin(toks As List(Of Tok), i As Integer) As Boolean
        Return i < toks.Count AndAlso toks(i).IsWord("BEGIN") AndAlso Not (i + 1 < toks.Count AndAlso toks(i + 1).IsWord("TRAN", "TRANSACTION"))
    End Function

    Private Function ParseBranch(toks As List(Of Tok), ByRef i As Integer) As Stmt
        While i < toks.Count AndAlso toks(i).Kind = TK.Semi : i += 1 : End While
        If i >= toks.Count Then Return New BlockStmt()
        Return ParseStatement(toks, i)
    End Function

    Private Function ParseStatement(toks As List(Of Tok), ByRef i As Integer) As Stmt
        If toks(i).IsWord("IF") Then
            i += 1
            Dim s = i, depth = 0
            While i < toks.Count
                Dim t = toks(i)
                If t.Kind = TK.LParen Then depth += 1
                If t.Kind = TK.RParen Then depth -= 1
                If depth = 0 AndAlso t.Kind = TK.Word AndAlso IsStart(t, "IF", Nothing) Then Exit While
                i += 1
            End While
            Dim st As New IfStmt With {.Cond = toks.GetRange(s, i - s)}
            st.ThenS = ParseBranch(toks, i)
            Dim j = i
            While j < toks.Count AndAlso toks(j).Kind = TK.Semi : j += 1 : End While
            If j < toks.Count AndAlso toks(j).IsWord("ELSE") Then
                i = j + 1
                st.ElseS = ParseBranch(toks, i)
            End If
            Return st
        End If
        If IsBlockBegin(toks, i) Then
            i += 1
            Dim b As New BlockStmt With {.Body = ParseBlock(toks, i, True)}
            If i < toks.Count Then i += 1 ' END
            Return b
        End If
        Dim start = i
        Dim first = toks(i).Up()
        Dim d = 0, caseDepth = 0
        i += 1
        While i < toks.Count
            Dim t = toks(i)
            If t.Kind = TK.LParen Then d += 1
            If t.Kind = TK.RParen Then d -= 1
            If d = 0 Then
                If t.Kind = TK.Semi Then Exit While
                If t.IsWord("CASE") Then caseDepth += 1
                If t.IsWord("END") AndAlso caseDepth > 0 Then
                    caseDepth -= 1
                ElseIf t.Kind = TK.Word AndAlso IsStart(t, first, toks(i - 1)) Then
                    ' BEGIN TRAN after another statement, ELSE ends a branch, etc.
                    Exit While
                End If
            End If
            i += 1
        End While
        Return New SimpleStmt With {.Toks = toks.GetRange(start, i - start)}
    End Function

    ''' <summary>Index of the parenthesis closing the one at index open.</summary>
    Public Function Matching(toks As List(Of Tok), open As Integer) As Integer
        Dim d = 0
        For k = open To toks.Count - 1
            If toks(k).Kind = TK.LParen Then d += 1
            If toks(k).Kind = TK.RParen Then
                d -= 1
                If d = 0 Then Return k
            End If
        Next
        Return toks.Count - 1
    End Function

    ''' <summary>Splits toks (from..to exclusive) at top-level commas.</summary>
    Public Function SplitTop(toks As List(Of Tok), from As Integer, upto As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim d = 0
        For k = from To upto - 1
            Dim t = toks(k)
            If t.Kind = TK.LParen Then d += 1
            If t.Kind = TK.RParen Then d -= 1
            If d = 0 AndAlso t.Kind = TK.Comma Then
                r.Add(New List(Of Tok))
            Else
                r(r.Count - 1).Add(t)
            End If
        Next
        Return r
    End Function

    Public Function QuoteStr(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Public Function QuoteId(s As String) As String
        Return """" & s.Replace("""", """""") & """"
    End Function

    Public Function TokText(toks As IEnumerable(Of Tok)) As String
        Dim sb As New StringBuilder()
        For Each t In toks
            Select Case t.Kind
                Case TK.Str : sb.Append(QuoteStr(t.Text))
                Case TK.Quoted : sb.Append("[" & t.Text & "]")
                Case Else : sb.Append(t.Text)
            End Select
            sb.Append(" ")
        Next
        Return sb.ToString().Trim()
    End Function

    ''' <summary>Maps a declared column type to the TDS type used in COLMETADATA.</summary>
    Public Function ColFromDecl(name As String, decl As String) As ColInfo
        Dim c As New ColInfo With {.Name = name}
        Dim d = If(decl, "").Trim().ToLowerInvariant()
        Dim baseT = d, args As String() = {}
        Dim p = d.IndexOf("("c)
        If p >= 0 Then
            baseT = d.Substring(0, p).Trim()
            args = d.Substring(p + 1).TrimEnd(")"c, " "c).Split(","c)
        End If
        Dim n1 = -999
        If args.Length > 0 Then
            If args(0).Trim() = "max" Then n1 = -1 Else Integer.TryParse(args(0).Trim(), n1)
        End If
        Select Case baseT
            Case "int", "integer" : c.SqlType = "int"
            Case "bigint" : c.SqlType = "bigint"
            Case "smallint" : c.SqlType = "smallint"
            Case "tinyint" : c.SqlType = "tinyint"
            Case "bit", "boolean" : c.SqlType = "bit"
            ' SQL Server's timestamp is a binary(8) rowversion, not a date; here it maps to
            ' datetime.
            Case "datetime", "datetime2", "smalldatetime", "timestamp" : c.SqlType = "datetime"
            Case "date" : c.SqlType = "date"
            Case "time" : c.SqlType = "time"
            Case "money", "smallmoney" : c.SqlType = "money"
            Case "float", "real", "double" : c.SqlType = "float"
            Case "decimal", "numeric"
                c.SqlType = "decimal"
                c.Precision = CByte(If(n1 > 0, Math.Min(n1, 38), 18))
                Dim s = 0
                ' With no arguments the scale becomes 2, giving decimal(18,2), whereas SQL Server
                ' treats a bare decimal as decimal(18,0).
                If args.Length > 1 Then Integer.TryParse(args(1).Trim(), s) Else s = If(n1 > 0, 0, 2)
                c.Scale = CByte(Math.Min(s, c.Precision))
            Case "varchar", "char", "text"
                ' A varchar declared without a length gets 8000 here, while SQL Server gives it
                ' length 1 in a declaration; nvarchar likewise gets 4000 rather than 1.
                c.SqlType = "varchar" : c.Length = If(baseT = "text", -1, If(n1 = -999, 8000, n1))
            Case "varbinary", "binary", "image", "blob"
                c.SqlType = "varbinary" : c.Length = If(n1 = -999, -1, n1)
            Case "nvarchar", "nchar", "ntext", "sysname"
                c.SqlType = "nvarchar" : c.Length = If(baseT = "ntext", -1, If(baseT = "sysname", 128, If(n1 = -999, 4000, n1)))
            Case Else
                Return Nothing
        End Select
        Return c
    End Function
End Module

' The translation half of the engine: T-SQL tokens of one statement -> SQLite SQL.
Partial Public Class Engine
    Private Shared ReadOnly TableHints As New HashSet(Of String)({"NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "TABLOCK", "TABLOCKX", "READPAST", "NOWAIT", "PAGLOCK", "XLOCK", "READCOMMITTED", "SERIALIZABLE"})
    Private Shared ReadOnly Schemas As New HashSet(Of String)({"dbo", "sys", "information_schema", "guest"}, StringComparer.OrdinalIgnoreCase)
    Public Const NowExpr As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"

    ''' <summary>Translates T-SQL tokens to SQLite SQL; names of @parameters used are added to used.</summary>
    Public Function Tr(sess As SessionState, toks As List(Of Tok), used As HashSet(Of String), Optional hints As Dictionary(Of String, String) = Nothing) As String
        Dim sb As New StringBuilder()
        Dim depth = 0
        Dim limits As New Dictionary(Of Integer, String)
        Dim i = 0
        While i < toks.Count
            Dim t = toks(i)
            Dim nextT = If(i + 1 < toks.Count, toks(i + 1), Nothing)
            Select Case t.Kind
                Case TK.LParen : depth += 1 : sb.Append("(")
                Case TK.RParen
                    If limits.ContainsKey(depth) Then sb.Append(" LIMIT " & limits(depth)) : limits.Remove(depth)
                    depth -= 1 : sb.Append(")")
                Case TK.Str : sb.Append(" " & QuoteStr(t.Text) & " ")
                Case TK.Num
                    If t.Text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then sb.Append(" X'" & t.Text.Substring(2) & "' ") Else sb.Append(" " & t.Text & " ")
                Case TK.Param
                    If t.Text.StartsWith("@@") Then
                        Select Case t.Text.ToUpperInvariant()
                            Case "@@IDENTITY" : sb.Append(" last_insert_rowid() ")
                            ' SQLite's changes() counts only rows changed by the last INSERT,
                            ' UPDATE or DELETE, while SQL Server's @@ROWCOUNT also counts rows
                            ' returned by a SELECT.
                            Case "@@ROWCOUNT" : sb.Append(" changes() ")
                            Case "@@VERSION" : sb.Append(" " & QuoteStr(ServerProperty("version")) & " ")
                            Case "@@SERVERNAME" : sb.Append(" " & QuoteStr(ServerProperty("servername")) & " ")
                            ' @@SPID is always 51 here, whereas SQL Server returns the id of the
                            ' current session.
                            Case "@@SPID" : sb.Append(" 51 ")
                            ' Both are fixed at 0 here, while SQL Server gives the last error
                            ' number and the count of open transactions.
                            Case "@@ERROR", "@@TRANCOUNT" : sb.Append(" 0 ")
                            Case Else : Throw New TsqlException(137, 15, "Must declare the scalar variable """ & t.Text & """.")
                        End Select
                    Else
                        sb.Append(" " & t.Text & " ")
                        used?.Add(t.Text)
                    End If
                Case TK.Word, TK.Quoted
                    Dim u = t.Up()
                    Dim isCall = nextT IsNot Nothing AndAlso nextT.Kind = TK.LParen
                    If t.Kind = TK.Word Then
                        Select Case u
                            Case "TOP"
                                Dim lim As String
                                If nextT IsNot Nothing AndAlso nextT.Kind = TK.LParen Then
                                    Dim m = Matching(toks, i + 1)
                                    lim = Tr(sess, toks.GetRange(i + 2, m - i - 2), used)
                                    i = m + 1
                                Else
                                    lim = nextT.Text
                                    i += 2
                                End If
                                ' PERCENT is dropped, so TOP 10 PERCENT limits the result to 10
                                ' rows instead of 10 percent of the rows as in SQL Server.
                                If i < toks.Count AndAlso toks(i).IsWord("PERCENT") Then i += 1
                                limits(depth) = lim
                                Continue While
                            Case "ISNULL" : If isCall Then sb.Append(" ifnull") : i += 1 : Continue While
                            ' SQLite length counts trailing spaces, while SQL Server's LEN leaves
                            ' them out, so 'ab  ' gives 4 here but 2 in SQL Server.
                            Case "LEN" : If isCall Then sb.Append(" length") : i += 1 : Continue While
                            Case "GETDATE", "SYSDATETIME", "GETUTCDATE"
                                If isCall Then sb.Append(If(u = "GETUTCDATE", " strftime('%Y-%m-%d %H:%M:%f','now') ", " getdate() ")) : i = Matching(toks, i + 1) + 1 : Continue While
                            Case "CURRENT_TIMESTAMP" : sb.Append(" getdate() ") : i += 1 : Continue While
                            Case "SCOPE_IDENTITY"
                                If isCall Then sb.Append(" last_insert_rowid() ") : i = Matching(toks, i + 1) + 1 : Continue While
                            Case "DATEDIFF", "DATEADD", "DATEPART"
                                If isCall AndAlso i + 2 < toks.Count Then
                                    sb.Append(" tsql_" & u.ToLowerInvariant() & "(" & QuoteStr(toks(i + 2).Text.ToLowerInvariant()))
                                    depth += 1
                                    i += 3
                                    Continue While
                                End If
                            Case "YEAR", "MONTH", "DAY"
                                If isCall Then sb.Append(" tsql_datepart('" & u.ToLowerInvariant() & "',") : depth += 1 : i += 2 : Continue While
                            Case "SERVERPROPERTY"
                                If isCall Then
                                    Dim m = Matching(toks, i + 1)
                                    Dim v = ServerProperty(If(m > i + 2, toks(i + 2).Text, ""))
                                    sb.Append(If(v Is Nothing, " NULL ", " " & QuoteStr(v) & " "))
                                    i = m + 1 : Continue While
                                End If
                            Case "DB_NAME"
                                If isCall Then sb.Append(" " & QuoteStr(sess.Database) & " ") : i = Matching(toks, i + 1) + 1 : Continue While
                            Case "CONVERT"
                                If isCall Then
                                    Dim m = Matching(toks, i + 1)
                                    Dim args = SplitTop(toks, i + 2, m)
                                    If args.Count >= 2 Then
                                        ' Any third CONVERT argument (the style) is ignored, while
                                        ' SQL Server uses it to pick date and number formats.
                                        sb.Append(" CAST(" & Tr(sess, args(1), used) & " AS " & TypeText(args(0)) & ") ")
                                        i = m + 1 : Continue While
                                    End If
                                End If
                            Case "WITH"
                                ' Table hints such as NOLOCK are removed and have no locking
                                ' effect at all.
                                If isCall AndAlso i + 2 < toks.Count AndAlso TableHints.Contains(toks(i + 2).Up()) Then i = Matching(toks, i + 1) + 1 : Continue While
                        End Select
                    End If
                    ' A dotted name chain: db.schema.object.column and its shorter forms.
                    Dim parts As New List(Of Tok) From {t}
                    Dim j = i + 1
                    While j + 1 < toks.Count AndAlso toks(j).Kind = TK.Dot
                        If toks(j + 1).Kind = TK.Dot Then
                            parts.Add(New Tok(TK.Word, "dbo")) : j += 1 : Continue While
                        End If
                        If Not toks(j + 1).IsName() Then Exit While
                        parts.Add(toks(j + 1)) : j += 2
                    End While
                    i = j
                    Dim callNext = i < toks.Count AndAlso toks(i).Kind = TK.LParen
                    sb.Append(" " & ResolveName(sess, parts, callNext, toks, i, hints) & " ")
                    Continue While
                Case Else
                    sb.Append(" " & t.Text & " ")
            End Select
            i += 1
        End While
        If limits.ContainsKey(0) Then sb.Append(" LIMIT " & limits(0))
        Return sb.ToString()
    End Function

    Private Shared Function TypeText(toks As List(Of Tok)) As String
        Return TokText(toks).Replace("( max )", "(-1)").Replace(" ", "")
    End Function

    ''' <summary>Resolves a dotted name; i points after the chain and is moved past consumed call parentheses.</summary>
    Private Function ResolveName(sess As SessionState, parts As List(Of Tok), isCall As Boolean, toks As List(Of Tok), ByRef i As Integer, hints As Dictionary(Of String, String)) As String
        Dim names = parts.Select(Function(p) p.Text).ToList()
        Dim db As String = Nothing
        If names.Count >= 3 AndAlso IsDatabase(names(0)) Then db = names(0) : names.RemoveAt(0)
        Dim schema As String = Nothing
        If names.Count >= 2 AndAlso Schemas.Contains(names(0)) Then schema = names(0).ToLowerInvariant() : names.RemoveAt(0)
        If isCall Then
            Dim fn = names(names.Count - 1)
            Select Case fn.ToLowerInvariant()
                Case "fenrobexgetdbsizemb", "fenrobexgetdblogsizemb", "fenrobexgetdbfilename"
                    i = Matching(toks, i) + 1
                    Dim target = If(db, sess.Database)
                    If fn.ToLowerInvariant() = "fenrobexgetdbfilename" Then Return "(SELECT " & QuoteStr(DbPath(target)) & " AS FileName)"
                    If hints IsNot Nothing Then hints("DBSize") = "decimal(18,2)"
                    Dim bytes = If(fn.ToLowerInvariant() = "fenrobexgetdbsizemb", DataFileBytes(target), LogFileBytes(target))
                    Return "(SELECT " & Math.Round(bytes / 1048576.0, 2).ToString(Globalization.CultureInfo.InvariantCulture) & " AS DBSize)"
                Case Else
                    Return fn
            End Select
        End If
        If schema = "sys" OrElse schema = "information_schema" Then
            Dim src = SysView(sess, schema, names(0).ToLowerInvariant(), db)
            If src Is Nothing Then Throw New TsqlException(208, 16, "Invalid object name '" & schema & "." & names(0) & "'.")
            If names.Count > 1 Then Return QuoteId(names(0)) & "." & QuoteId(names(1))
            Dim nt = If(i < toks.Count, toks(i), Nothing)
            Dim hasAlias = nt IsNot Nothing AndAlso (nt.IsWord("AS") OrElse (nt.IsName() AndAlso Not nt.IsWord("WHERE", "ORDER", "GROUP", "INNER", "LEFT", "RIGHT", "JOIN", "ON", "UNION", "CROSS", "OUTER", "HAVING")))
            Return "(" & src & ")" & If(hasAlias, "", " " & QuoteId(names(0)))
        End If
        Dim prefix = ""
        If db IsNot Nothing AndAlso Not db.Equals(sess.Database, StringComparison.OrdinalIgnoreCase) Then
            prefix = QuoteId(EnsureAttached(sess, db)) & "."
        End If
        Return prefix & String.Join(".", names.Select(Function(n) If(IsPlainName(n), n, QuoteId(n))))
    End Function

    Private Shared Function IsPlainName(n As String) As Boolean
        If n.Length = 0 OrElse Char.IsDigit(n(0)) Then Return False
        For Each ch In n
            If Not (Char.IsLetterOrDigit(ch) OrElse ch = "_"c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>CREATE TABLE: IDENTITY columns become INTEGER PRIMARY KEY AUTOINCREMENT, text columns compare case-insensitively.</summary>
    Public Function TrCreateTable(sess As SessionState, toks As List(Of Tok)) As String
        Dim open = toks.FindIndex(Function(x) x.Kind = TK.LParen)
        Dim close = Matching(toks, open)
        Dim name = Tr(sess, toks.GetRange(2, open - 2), Nothing)
        Dim defs = SplitTop(toks, open + 1, close)
        Dim identityCols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim outDefs As New List(Of String)
        For Each d In defs
            If d.Count = 0 Then Continue For
            If d.Any(Function(x) x.IsWord("IDENTITY")) Then identityCols.Add(d(0).Text)
        Next
        For Each d In defs
            If d.Count = 0 Then Continue For
            d = d.Where(Function(x) Not x.IsWord("CLUSTERED", "NONCLUSTERED", "ASC")).ToList()
            If d(0).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX") Then
                Dim pk = d.FindIndex(Function(x) x.IsWord("PRIMARY"))
                If pk >= 0 Then
                    Dim cols = d.Where(Function(x) x.IsName() AndAlso identityCols.Contains(x.Text)).ToList()
                    If cols.Count > 0 Then Continue For
                End If
                outDefs.Add(Tr(sess, d, Nothing))
                Continue For
            End If
            Dim colName = QuoteId(d(0).Text)
            If identityCols.Contains(d(0).Text) Then
                ' The IDENTITY seed and increment are ignored, so IDENTITY(100,5) still numbers
                ' rows 1, 2, 3 and so on.
                outDefs.Add(colName & " INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL")
                Continue For
            End If
            ' type: word [ ( n [, m] ) ]
            Dim k = 2
            Dim typeToks As New List(Of Tok) From {d(1)}
            If k < d.Count AndAlso d(k).Kind = TK.LParen Then
                Dim m = Matching(d, k)
                typeToks.AddRange(d.GetRange(k, m - k + 1))
                k = m + 1
            End If
            Dim typeStr = TypeText(typeToks)
            Dim rest = d.GetRange(k, d.Count - k)
            Dim collIdx = rest.FindIndex(Function(x) x.IsWord("COLLATE"))
            ' The declared collation is removed and every text column gets NOCASE, so a
            ' case-sensitive collation that SQL Server would honour compares without regard to
            ' case here.
            If collIdx >= 0 Then rest.RemoveRange(collIdx, 2)
            Dim isText = {"varchar", "nvarchar", "char", "nchar", "text", "ntext", "sysname"}.Contains(d(1).Text.ToLowerInvariant())
            Dim restSql = Tr(sess, rest, Nothing).Replace(" getdate() ", " " & NowExpr & " ")
            outDefs.Add(colName & " " & typeStr & If(isText, " COLLATE NOCASE", "") & " " & restSql)
        Next
        Return "CREATE TABLE " & name & " (" & String.Join(", ", outDefs) & ")"
    End Function
End Class
