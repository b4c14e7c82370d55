' A stand-in for SQL Server for this project's runs and tests.
' This file: the databases (SQLite files <data>/<name>.mdf), the server's own state
' (recovery model, log size), and the execution of T-SQL statements, system procedures,
' BACKUP, DBCC and the clinic database's own procedures and functions.
Imports System.IO
Imports System.Text
Imports Mono.Data.Sqlite

Public Class SessionState
    Public Database As String
    Public LoginDatabase As String
    Public NoCount As Boolean
    Public FmtOnly As Boolean
    Public Conn As SqliteConnection
    Public Attached As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public PeerPort As Integer
End Class

Partial Public Class Engine
    Private Class DbState
        Public Recovery As String = "SIMPLE"
        Public LogSize As Long = MinLog
        Public LogUsed As Long
    End Class

    Private Const MinLog As Long = 512 * 1024
    Public ReadOnly DataDir As String
    Public ReadOnly RootDir As String
    Private ReadOnly _lock As New Object()
    Private ReadOnly _backupLock As New Object()
    Private ReadOnly _state As New Dictionary(Of String, DbState)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _masterConn As SqliteConnection

    Public Sub New(dataDir As String, schemaPath As String, rootDir As String, Optional vars As Dictionary(Of String, String) = Nothing)
        Me.DataDir = Path.GetFullPath(dataDir)
        Me.RootDir = rootDir
        Directory.CreateDirectory(Me.DataDir)
        SqlFunctions.RegisterAll()
        Dim newMaster = Not File.Exists(DbPath("master"))
        _masterConn = OpenConn(DbPath("master"))
        Exec(_masterConn, "CREATE TABLE IF NOT EXISTS standin_databases (name TEXT PRIMARY KEY COLLATE NOCASE, database_id INTEGER, recovery_model TEXT, log_size INTEGER, log_used INTEGER, create_date TEXT)")
        Using c = _masterConn.CreateCommand()
            c.CommandText = "SELECT name, recovery_model, log_size, log_used FROM standin_databases"
            Using r = c.ExecuteReader()
                While r.Read()
                    _state(r.GetString(0)) = New DbState With {.Recovery = r.GetString(1), .LogSize = r.GetInt64(2), .LogUsed = r.GetInt64(3)}
                End While
            End Using
        End Using
        RegisterDb("master", "SIMPLE")
        If Not File.Exists(DbPath("msdb")) Then
            Using c = OpenConn(DbPath("msdb"))
                Exec(c, "CREATE TABLE backupset (backup_set_id INTEGER PRIMARY KEY AUTOINCREMENT, media_set_id int, name nvarchar(128), description nvarchar(255), database_name nvarchar(128) COLLATE NOCASE, type char(1), backup_start_date datetime, backup_finish_date datetime, backup_size decimal(20,0), recovery_model nvarchar(60), server_name nvarchar(128), machine_name nvarchar(128), user_name nvarchar(128), physical_device_name nvarchar(260))")
                Exec(c, "CREATE TABLE backupmediafamily (media_set_id int, family_sequence_number tinyint, physical_device_name nvarchar(260), device_type tinyint)")
                Exec(c, "CREATE TABLE sysjobhistory (instance_id INTEGER PRIMARY KEY AUTOINCREMENT, job_id nvarchar(36), step_id int, message nvarchar(4000), run_status int, run_date int, run_time int)")
            End Using
        End If
        RegisterDb("msdb", "SIMPLE")
        If Not File.Exists(DbPath("cs5")) AndAlso schemaPath <> "" Then
            If Not File.Exists(schemaPath) Then Throw New FileNotFoundException("schema script not found", schemaPath)
            Program.Log("creating cs5 from " & schemaPath)
            OpenConn(DbPath("cs5")).Dispose()
            RegisterDb("cs5", "SIMPLE")
            Dim s As New SessionState()
            OpenSession(s, "cs5")
            Try
                ExecuteBatch(s, SchemaScript(schemaPath, vars), New Dictionary(Of String, Object)(), Nothing)
            Catch
                CloseSession(s)
                File.Delete(DbPath("cs5"))
                Throw
            End Try
            CloseSession(s)
        End If
        For Each f In Directory.GetFiles(Me.DataDir, "*.mdf")
            RegisterDb(Path.GetFileNameWithoutExtension(f), "SIMPLE")
        Next
    End Sub

    ''' <summary>
    ''' The schema script with its sqlcmd scripting variables $(NAME) replaced, as sqlcmd -v does
    ''' (--var NAME=VALUE). ClinicRoot, the clinic's folder the seeded system paths lie in, defaults
    ''' to &lt;data&gt;/clinic; when missing it is made with the seeded backup folders and a few files.
    ''' </summary>
    Private Function SchemaScript(schemaPath As String, vars As Dictionary(Of String, String)) As String
        Dim v As New Dictionary(Of String, String)(If(vars, New Dictionary(Of String, String)), StringComparer.OrdinalIgnoreCase)
        If Not v.ContainsKey("ClinicRoot") Then v("ClinicRoot") = Path.Combine(DataDir, "clinic")
        Dim clinic = Path.GetFullPath(v("ClinicRoot"))
        v("ClinicRoot") = clinic
        If Not Directory.Exists(clinic) Then
            Directory.CreateDirectory(Path.Combine(clinic, "Backups"))
            For Each f In {"Docs/Referral Lindqvist.txt", "Docs/Consent Haddad.txt", "Images/P4/Posture front.txt", "Images/P5/Intake.txt"}
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(clinic, f)))
                File.WriteAllText(Path.Combine(clinic, f), Path.GetFileNameWithoutExtension(f) & vbLf)
            Next
        End If
        Return Text.RegularExpressions.Regex.Replace(File.ReadAllText(schemaPath), "\$\((\w+)\)",
            Function(m)
                If Not v.ContainsKey(m.Groups(1).Value) Then Throw New TsqlException(50000, 16, "'" & m.Groups(1).Value & "' scripting variable not defined.")
                Return v(m.Groups(1).Value)
            End Function)
    End Function

#Region "Databases and sessions"
    Public Function DbPath(name As String) As String
        Return Path.Combine(DataDir, name & ".mdf")
    End Function
    Public Function LogPath(name As String) As String
        Return Path.Combine(DataDir, name & "_log.ldf")
    End Function

    Private Sub RegisterDb(name As String, recovery As String)
        SyncLock _lock
            If Not _state.ContainsKey(name) Then
                _state(name) = New DbState With {.Recovery = recovery}
                SaveState(name)
            End If
        End SyncLock
    End Sub

    Private Sub SaveState(name As String)
        SyncLock _lock
            Dim st = _state(name)
            Using c = _masterConn.CreateCommand()
                c.CommandText = "INSERT OR REPLACE INTO standin_databases (name, database_id, recovery_model, log_size, log_used, create_date) VALUES (@n, @id, @r, @s, @u, COALESCE((SELECT create_date FROM standin_databases WHERE name=@n), " & NowExpr & "))"
                c.Parameters.AddWithValue("@n", name)
                c.Parameters.AddWithValue("@id", DatabaseId(name))
                c.Parameters.AddWithValue("@r", st.Recovery)
                c.Parameters.AddWithValue("@s", st.LogSize)
                c.Parameters.AddWithValue("@u", st.LogUsed)
                c.ExecuteNonQuery()
            End Using
        End SyncLock
    End Sub

    Private Function DatabaseId(name As String) As Integer
        Select Case name.ToLowerInvariant()
            Case "master" : Return 1
            Case "tempdb" : Return 2
            Case "model" : Return 3
            Case "msdb" : Return 4
        End Select
        Dim names = DatabaseNames().Where(Function(n) DatabaseId0(n) = 0).OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList()
        Return 5 + Math.Max(0, names.FindIndex(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase)))
    End Function
    Private Shared Function DatabaseId0(n As String) As Integer
        Return If({"master", "tempdb", "model", "msdb"}.Contains(n.ToLowerInvariant()), 1, 0)
    End Function

    Public Function DatabaseNames() As List(Of String)
        Return Directory.GetFiles(DataDir, "*.mdf").Select(Function(f) Path.GetFileNameWithoutExtension(f)).ToList()
    End Function

    Public Function CanonicalDb(name As String) As String
        Return DatabaseNames().FirstOrDefault(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function IsDatabase(name As String) As Boolean
        Return CanonicalDb(name) IsNot Nothing
    End Function

    Public Shared Function OpenConn(file As String) As SqliteConnection
        Dim c As New SqliteConnection("Data Source=" & file & ";Version=3;")
        c.Open()
        Exec(c, "PRAGMA busy_timeout = 20000")
        Return c
    End Function

    Public Shared Sub Exec(c As SqliteConnection, sql As String)
        Using cmd = c.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub OpenSession(sess As SessionState, db As String)
        Dim canon = CanonicalDb(db)
        If canon Is Nothing Then Throw New TsqlException(4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed.")
        If sess.Conn IsNot Nothing Then sess.Conn.Dispose()
        sess.Conn = OpenConn(DbPath(canon))
        sess.Attached.Clear()
        sess.Database = canon
        If sess.LoginDatabase Is Nothing Then sess.LoginDatabase = canon
    End Sub

    Public Sub ResetSession(sess As SessionState)
        sess.NoCount = False : sess.FmtOnly = False
        If Not sess.Database.Equals(sess.LoginDatabase, StringComparison.OrdinalIgnoreCase) Then OpenSession(sess, sess.LoginDatabase)
    End Sub

    Public Sub CloseSession(sess As SessionState)
        If sess.Conn IsNot Nothing Then sess.Conn.Dispose() : sess.Conn = Nothing
    End Sub

    Private Sub UseDatabase(sess As SessionState, name As String, sink As TdsSession)
        Dim canon = CanonicalDb(name)
        If canon Is Nothing Then Throw New TsqlException(911, 16, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
        Dim old = sess.Database
        OpenSession(sess, canon)
        sink?.SendEnvDatabase(canon, old)
    End Sub

    Public Function EnsureAttached(sess As SessionState, db As String) As String
        Dim canon = CanonicalDb(db)
        If canon Is Nothing Then Throw New TsqlException(911, 16, "Database '" & db & "' does not exist. Make sure that the name is entered correctly.")
        If Not sess.Attached.Contains(canon) Then
            Exec(sess.Conn, "ATTACH DATABASE " & QuoteStr(DbPath(canon)) & " AS " & QuoteId(canon))
            sess.Attached.Add(canon)
        End If
        Return canon
    End Function

    Public Function DataFileBytes(db As String) As Long
        Dim f As New FileInfo(DbPath(If(CanonicalDb(db), db)))
        Return If(f.Exists, f.Length, 0)
    End Function

    Public Function LogFileBytes(db As String) As Long
        SyncLock _lock
            Dim st As DbState = Nothing
            Return If(_state.TryGetValue(db, st), st.LogSize, MinLog)
        End SyncLock
    End Function

    ''' <summary>Writes go to the database's log journal; the log grows with them.</summary>
    Private Sub Journal(db As String, sql As String, prms As Dictionary(Of String, Object), rows As Long)
        SyncLock _lock
            Dim st As DbState = Nothing
            If Not _state.TryGetValue(db, st) Then Return
            Dim sb As New StringBuilder()
            sb.Append("-- ").Append(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")).Append(" rows=").Append(rows).Append(vbLf).Append(sql.Trim()).Append(vbLf)
            For Each kv In prms
                sb.Append("--   ").Append(kv.Key).Append(" = ").Append(If(kv.Value Is Nothing, "NULL", TdsSession.ValueToString(kv.Value))).Append(vbLf)
            Next
            File.AppendAllText(LogPath(db), sb.ToString())
            st.LogUsed += 1024 + rows * 512 + sb.Length
            Dim needed = MinLog + ((st.LogUsed + 65535) \ 65536) * 65536
            If needed > st.LogSize Then st.LogSize = needed
            SaveState(db)
        End SyncLock
    End Sub

    Public Function ServerProperty(name As String) As String
        ' Every property is a constant except the machine and server names, which come from the
        ' local machine; SQL Server reports its own build, edition and settings.
        Select Case name.ToLowerInvariant()
            Case "productversion" : Return "15.0.2000.5"
            Case "productlevel" : Return "RTM"
            Case "edition" : Return "Express Edition (64-bit)"
            Case "engineedition" : Return "4"
            Case "machinename" : Return Environment.MachineName
            Case "servername" : Return Environment.MachineName.ToUpperInvariant() & "\CS5EXPRESS"
            Case "instancename" : Return "CS5EXPRESS"
            Case "collation" : Return "SQL_Latin1_General_CP1_CI_AS"
            Case "isintegratedsecurityonly", "isclustered", "isfulltextinstalled" : Return "0"
            Case "version" : Return "Microsoft SQL Server 2019 (RTM) - 15.0.2000.5 (X64) Express Edition (64-bit) (stand-in over SQLite)"
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>sys.* and INFORMATION_SCHEMA views, answered from the stand-in's own state.</summary>
    Private Function SysView(sess As SessionState, schema As String, name As String, db As String) As String
        Dim target = If(db IsNot Nothing AndAlso Not schema.Equals("sys"), CanonicalDb(db), sess.Database)
        If schema = "information_schema" Then
            Dim prefix = If(target.Equals(sess.Database, StringComparison.OrdinalIgnoreCase), "", QuoteId(EnsureAttached(sess, target)) & ".")
            Select Case name
                Case "tables"
                    Return "SELECT " & QuoteStr(target) & " AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name COLLATE NOCASE AS TABLE_NAME, CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM " & prefix & "sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite%' AND name NOT LIKE 'standin%'"
                Case "columns"
                    Return "SELECT " & QuoteStr(target) & " AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, m.name COLLATE NOCASE AS TABLE_NAME, p.name COLLATE NOCASE AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION, p.type AS DATA_TYPE, CASE p.""notnull"" WHEN 1 THEN 'NO' ELSE 'YES' END AS IS_NULLABLE FROM " & prefix & "sqlite_master m, pragma_table_info(m.name" & If(prefix = "", "", ", " & QuoteStr(target)) & ") p WHERE m.type = 'table' AND m.name NOT LIKE 'sqlite%'"
            End Select
            Return Nothing
        End If
        Dim rows As New List(Of String)
        Select Case name
            Case "databases", "sysdatabases"
                For Each n In DatabaseNames()
                    Dim st As DbState = Nothing
                    SyncLock _lock : _state.TryGetValue(n, st) : End SyncLock
                    Dim rec = If(st Is Nothing, "SIMPLE", st.Recovery)
                    ' State, user access, read-only flag, compatibility level, collation and log
                    ' reuse wait are fixed here for every database; SQL Server reports each
                    ' database's actual values.
                    rows.Add(String.Format("SELECT {0} COLLATE NOCASE AS name, {1} AS database_id, 0 AS state, 'ONLINE' AS state_desc, {2} AS recovery_model, {3} AS recovery_model_desc, 'MULTI_USER' AS user_access_desc, 0 AS is_read_only, 150 AS compatibility_level, 'SQL_Latin1_General_CP1_CI_AS' AS collation_name, 'NOTHING' AS log_reuse_wait_desc, {4} AS filename",
                        QuoteStr(n), DatabaseId(n), If(rec = "FULL", 1, If(rec = "BULK_LOGGED", 2, 3)), QuoteStr(rec), QuoteStr(DbPath(n))))
                Next
            Case "database_files", "master_files", "sysfiles"
                Dim dbs = If(name = "master_files", DatabaseNames(), New List(Of String) From {target})
                For Each n In dbs
                    Dim dataPages = (DataFileBytes(n) + 8191) \ 8192, logPages = (LogFileBytes(n) + 8191) \ 8192
                    Dim usedLog As Long
                    SyncLock _lock : usedLog = If(_state.ContainsKey(n), _state(n).LogUsed, 0) : End SyncLock
                    ' Each database shows exactly one data file (file_id 1) and one log file
                    ' (file_id 2), with sizes in 8 KB pages from the .mdf length and the tracked
                    ' log size; SQL Server lists each real file.
                    rows.Add(String.Format("SELECT {0} AS database_id, 1 AS file_id, 0 AS type, 'ROWS' AS type_desc, {1} COLLATE NOCASE AS name, {2} AS physical_name, 'ONLINE' AS state_desc, {3} AS size, -1 AS max_size, 128 AS growth, {3} AS used_pages", DatabaseId(n), QuoteStr(n), QuoteStr(DbPath(n)), dataPages))
                    rows.Add(String.Format("SELECT {0} AS database_id, 2 AS file_id, 1 AS type, 'LOG' AS type_desc, {1} COLLATE NOCASE AS name, {2} AS physical_name, 'ONLINE' AS state_desc, {3} AS size, 268435456 AS max_size, 10 AS growth, {4} AS used_pages", DatabaseId(n), QuoteStr(n & "_log"), QuoteStr(LogPath(n)), logPages, (usedLog + 8191) \ 8192))
                Next
            Case "tables", "objects"
                ' Only tables are listed, all with type 'U'; SQL Server's sys.objects also returns
                ' views, procedures, constraints and other objects.
                Return "SELECT name COLLATE NOCASE AS name, 'U' AS type, 'USER_TABLE' AS type_desc, 1 AS schema_id FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND name NOT LIKE 'standin%'"
            Case Else
                Return Nothing
        End Select
        Return String.Join(" UNION ALL ", rows)
    End Function
#End Region

#Region "Batches and statements"
    Public Sub ExecuteBatch(sess As SessionState, sql As String, prms As Dictionary(Of String, Object), sink As TdsSession)
        Dim shown = sql.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        Program.Log("[" & sess.Database & "] " & If(shown.Length > 300, shown.Substring(0, 300) & " ...", shown))
        For Each st In Parse(Lex(sql))
            ExecStmt(sess, st, prms, sink)
        Next
    End Sub

    Private Sub ExecStmt(sess As SessionState, st As Stmt, prms As Dictionary(Of String, Object), sink As TdsSession)
        If sink IsNot Nothing AndAlso sink.Cancelled() Then Throw New CancelledException()
        If TypeOf st Is BlockStmt Then
            For Each s In CType(st, BlockStmt).Body : ExecStmt(sess, s, prms, sink) : Next
        ElseIf TypeOf st Is IfStmt Then
            Dim ifs = CType(st, IfStmt)
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim cond = Tr(sess, ifs.Cond, used)
            Dim v = QueryScalar(sess, "SELECT CASE WHEN " & cond & " THEN 1 ELSE 0 END", prms, used)
            If Convert.ToInt64(v) = 1 Then
                ExecStmt(sess, ifs.ThenS, prms, sink)
            ElseIf ifs.ElseS IsNot Nothing Then
                ExecStmt(sess, ifs.ElseS, prms, sink)
            End If
        Else
            Dim toks = CType(st, SimpleStmt).Toks
            If toks.Count > 0 Then ExecSimple(sess, toks, prms, sink)
        End If
    End Sub

    Private Sub Done(sink As TdsSession, curCmd As Integer, count As Long, hasCount As Boolean)
        sink?.StatementDone(curCmd, count, hasCount)
    End Sub

    Private Sub Info(sink As TdsSession, number As Integer, msg As String)
        If sink IsNot Nothing Then sink.SendInfo(number, 0, msg) Else Program.Log("info: " & msg)
    End Sub

    Private Function Word(toks As List(Of Tok), i As Integer) As String
        Return If(i < toks.Count, If(toks(i).Kind = TK.Word, toks(i).Text.ToUpperInvariant(), toks(i).Text), "")
    End Function

    Private Sub ExecSimple(sess As SessionState, toks As List(Of Tok), prms As Dictionary(Of String, Object), sink As TdsSession)
        Dim first = toks(0).Up()
        Select Case first
            Case "SELECT"
                Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim hints As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim sql = Tr(sess, toks, used, hints)
                Dim rs = Query(sess, sql, prms, used, hints)
                If sink IsNot Nothing Then sink.SendResultSet(rs)
                Done(sink, &HC1, rs.Rows.Count, True)
            Case "INSERT", "UPDATE", "DELETE"
                ' UPDATE STATISTICS becomes SQLite ANALYZE on the token after the keyword,
                ' ignoring any index name or WITH options; SQL Server applies those.
                If first = "UPDATE" AndAlso Word(toks, 1) = "STATISTICS" Then
                    Exec(sess.Conn, "ANALYZE " & Tr(sess, toks.GetRange(2, Math.Min(1, toks.Count - 2)), Nothing))
                    Done(sink, &HC5, 0, False) : Return
                End If
                If sess.FmtOnly Then Done(sink, 0, 0, False) : Return
                If first = "UPDATE" Then toks = UnqualifySetTargets(toks)
                Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim sql = Tr(sess, toks, used)
                Dim n = NonQuery(sess, sql, prms, used)
                Journal(sess.Database, TokText(toks), prms.Where(Function(kv) used.Contains(kv.Key)).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value), n)
                Done(sink, If(first = "INSERT", &HC3, If(first = "UPDATE", &HC5, &HC4)), n, True)
            Case "CREATE"
                Dim what = Word(toks, 1)
                If what = "TABLE" Then
                    NonQuery(sess, TrCreateTable(sess, toks), prms, Nothing)
                ElseIf what = "DATABASE" Then
                    Dim name = toks(2).Text
                    If IsDatabase(name) Then Throw New TsqlException(1801, 16, "Database '" & name & "' already exists. Choose a different database name.")
                    OpenConn(DbPath(name)).Dispose()
                    RegisterDb(name, "FULL")
                ElseIf what = "PROCEDURE" OrElse what = "PROC" OrElse what = "FUNCTION" OrElse what = "TRIGGER" Then
                    Throw New TsqlException(2812, 16, "CREATE " & what & " is not supported by the stand-in; its procedures and functions are built in.")
                Else
                    Dim filtered = toks.Where(Function(x) Not x.IsWord("CLUSTERED", "NONCLUSTERED")).ToList()
                    NonQuery(sess, Tr(sess, filtered, Nothing), prms, Nothing)
                End If
                Journal(sess.Database, TokText(toks), New Dictionary(Of String, Object), 0)
                Done(sink, &HC6, 0, False)
            Case "DROP"
                NonQuery(sess, Tr(sess, toks, Nothing), prms, Nothing)
                Done(sink, &HC6, 0, False)
            Case "TRUNCATE"
                ' TRUNCATE runs as DELETE FROM, so an AUTOINCREMENT counter in SQLite is not
                ' reset; SQL Server's TRUNCATE TABLE reseeds the identity.
                Dim n = NonQuery(sess, "DELETE FROM " & Tr(sess, toks.GetRange(2, toks.Count - 2), Nothing), prms, Nothing)
                Journal(sess.Database, TokText(toks), New Dictionary(Of String, Object), n)
                Done(sink, &HC4, 0, False)
            Case "ALTER"
                ExecAlter(sess, toks, prms, sink)
            Case "USE"
                UseDatabase(sess, toks(1).Text, sink)
                Done(sink, 0, 0, False)
            Case "SET"
                Dim opt = Word(toks, 1)
                Dim onOff = toks(toks.Count - 1).IsWord("ON")
                If toks(1).Kind = TK.Param Then Throw New TsqlException(137, 15, "Must declare the scalar variable """ & toks(1).Text & """.")
                ' Any SET option other than NOCOUNT and FMTONLY is accepted and ignored here,
                ' while SQL Server applies it or rejects an unknown one.
                If opt = "NOCOUNT" Then sess.NoCount = onOff
                If opt = "FMTONLY" Then sess.FmtOnly = onOff
                Done(sink, &HC0, 0, False)
            Case "EXEC", "EXECUTE"
                ExecText(sess, toks, prms, sink)
            Case "BACKUP"
                ExecBackup(sess, toks, prms, sink)
            Case "DBCC"
                ExecDbcc(sess, toks, sink)
            Case "PRINT"
                Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim v = QueryScalar(sess, "SELECT " & Tr(sess, toks.GetRange(1, toks.Count - 1), used), prms, used)
                Info(sink, 0, Convert.ToString(v))
                Done(sink, 0, 0, False)
            ' A BEGIN inside an open SQLite transaction fails and is swallowed, so the first
            ' COMMIT commits everything; SQL Server counts nested BEGINs in @@TRANCOUNT and
            ' commits only at the outermost.
            Case "BEGIN", "COMMIT", "ROLLBACK"
                Dim sql = If(first = "BEGIN", "BEGIN", first)
                Try
                    Exec(sess.Conn, sql)
                Catch ex As SqliteException
                    If first <> "BEGIN" Then Throw New TsqlException(3902, 16, "The " & first & " TRANSACTION request has no corresponding BEGIN TRANSACTION.")
                End Try
                Done(sink, 0, 0, False)
            ' These do nothing here: RETURN does not stop the batch, WAITFOR does not wait and
            ' CHECKPOINT writes nothing, unlike SQL Server.
            Case "DECLARE", "RETURN", "CHECKPOINT", "WAITFOR"
                Done(sink, 0, 0, False)
            Case Else
                Throw New TsqlException(156, 15, "Incorrect syntax near the keyword '" & toks(0).Text & "'.")
        End Select
    End Sub

    ''' <summary>UPDATE t SET t.col = ... : SQLite wants the bare column name on the left of each assignment.</summary>
    Private Shared Function UnqualifySetTargets(toks As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim depth = 0, inSet = False, atTarget = False
        Dim i = 0
        While i < toks.Count
            Dim t = toks(i)
            If t.Kind = TK.LParen Then depth += 1
            If t.Kind = TK.RParen Then depth -= 1
            If depth = 0 AndAlso t.IsWord("SET") Then inSet = True : atTarget = True : r.Add(t) : i += 1 : Continue While
            If depth = 0 AndAlso t.IsWord("WHERE", "FROM") Then inSet = False
            If inSet AndAlso depth = 0 AndAlso t.Kind = TK.Comma Then atTarget = True : r.Add(t) : i += 1 : Continue While
            If atTarget AndAlso t.IsName() Then
                Dim j = i
                While j + 2 < toks.Count AndAlso toks(j + 1).Kind = TK.Dot AndAlso toks(j + 2).IsName() : j += 2 : End While
                r.Add(toks(j)) : i = j + 1 : atTarget = False : Continue While
            End If
            atTarget = False
            r.Add(t) : i += 1
        End While
        Return r
    End Function

    Private Sub ExecAlter(sess As SessionState, toks As List(Of Tok), prms As Dictionary(Of String, Object), sink As TdsSession)
        Dim what = Word(toks, 1)
        If what = "DATABASE" Then
            Dim name = If(toks(2).Kind = TK.Word AndAlso toks(2).IsWord("CURRENT"), sess.Database, toks(2).Text)
            Dim canon = CanonicalDb(name)
            If canon Is Nothing Then Throw New TsqlException(5011, 14, "User does not have permission to alter database '" & name & "', the database does not exist, or the database is not in a state that allows access checks.")
            Dim k = toks.FindIndex(Function(x) x.IsWord("RECOVERY"))
            If k > 0 AndAlso k + 1 < toks.Count Then
                Dim model = toks(k + 1).Text.ToUpperInvariant()
                If model <> "FULL" AndAlso model <> "SIMPLE" AndAlso model <> "BULK_LOGGED" Then Throw New TsqlException(102, 15, "Incorrect syntax near '" & toks(k + 1).Text & "'.")
                ' Only the RECOVERY option is acted on; any other ALTER DATABASE SET option is
                ' accepted without effect, where SQL Server would apply it.
                SyncLock _lock
                    _state(canon).Recovery = model
                    SaveState(canon)
                End SyncLock
            End If
            Done(sink, 0, 0, False)
        ElseIf what = "INDEX" Then
            ' ALTER INDEX ALL|name ON table REBUILD|REORGANIZE
            Dim onIdx = toks.FindIndex(Function(x) x.IsWord("ON"))
            Dim endIdx = toks.FindIndex(onIdx + 1, Function(x) x.IsWord("REBUILD", "REORGANIZE", "DISABLE", "SET"))
            If endIdx < 0 Then endIdx = toks.Count
            Dim table = Tr(sess, toks.GetRange(onIdx + 1, endIdx - onIdx - 1), Nothing).Trim()
            ' REBUILD and REORGANIZE both reindex every index on the table whatever index was
            ' named, and DISABLE or SET do nothing; SQL Server acts on the named index only.
            If Word(toks, endIdx) = "REBUILD" OrElse Word(toks, endIdx) = "REORGANIZE" Then
                Exec(sess.Conn, "REINDEX " & table)
                Info(sink, 0, "Rebuilt all indexes on " & TokText(toks.GetRange(onIdx + 1, endIdx - onIdx - 1)) & ".")
            End If
            Done(sink, 0, 0, False)
        Else
            NonQuery(sess, Tr(sess, toks.Where(Function(x) Not x.IsWord("COLUMN")).ToList(), Nothing), prms, Nothing)
            Done(sink, 0, 0, False)
        End If
    End Sub

    Private Shared Function SqliteError(ex As SqliteException) As TsqlException
        Dim lines = ex.Message.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        Dim msg = lines(lines.Length - 1).Trim()
        Dim m As Text.RegularExpressions.Match
        m = Text.RegularExpressions.Regex.Match(msg, "no such table: (?:\w+\.)?(.+)")
        If m.Success Then Return New TsqlException(208, 16, "Invalid object name '" & m.Groups(1).Value & "'.")
        m = Text.RegularExpressions.Regex.Match(msg, "no such column: (.+)")
        If m.Success Then Return New TsqlException(207, 16, "Invalid column name '" & m.Groups(1).Value.Split("."c).Last() & "'.")
        m = Text.RegularExpressions.Regex.Match(msg, "no such function: (.+)")
        If m.Success Then Return New TsqlException(195, 15, "'" & m.Groups(1).Value & "' is not a recognized built-in function name.")
        m = Text.RegularExpressions.Regex.Match(msg, "NOT NULL constraint failed: (\w+)\.(\w+)")
        If m.Success Then Return New TsqlException(515, 16, "Cannot insert the value NULL into column '" & m.Groups(2).Value & "', table '" & m.Groups(1).Value & "'; column does not allow nulls. INSERT fails.")
        ' Every SQLite UNIQUE failure is reported as 2627; SQL Server gives 2601 for a duplicate
        ' in a unique index and 2627 only for a PRIMARY KEY or UNIQUE constraint.
        If msg.Contains("UNIQUE constraint failed") Then Return New TsqlException(2627, 14, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key (" & msg & ").")
        m = Text.RegularExpressions.Regex.Match(msg, "table (\w+) already exists")
        If m.Success Then Return New TsqlException(2714, 16, "There is already an object named '" & m.Groups(1).Value & "' in the database.")
        m = Text.RegularExpressions.Regex.Match(msg, "near ""(.*?)"": syntax error")
        If m.Success Then Return New TsqlException(102, 15, "Incorrect syntax near '" & m.Groups(1).Value & "'.")
        ' SQLite errors not matched above keep SQLite's text under number 50000, not the number
        ' SQL Server would raise.
        Return New TsqlException(50000, 16, msg)
    End Function

    Private Function Prepare(sess As SessionState, sql As String, prms As Dictionary(Of String, Object), used As HashSet(Of String)) As SqliteCommand
        Dim cmd = sess.Conn.CreateCommand()
        cmd.CommandText = sql
        If used IsNot Nothing Then
            For Each name In used
                Dim v As Object = Nothing
                If Not prms.TryGetValue(name, v) Then
                    cmd.Dispose()
                    Throw New TsqlException(137, 15, "Must declare the scalar variable """ & name & """.")
                End If
                cmd.Parameters.AddWithValue(name, ToSqlite(v))
            Next
        End If
        Return cmd
    End Function

    Public Shared Function ToSqlite(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff")
        If TypeOf v Is Decimal Then Return CDbl(v)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return Convert.ToInt64(v)
        Return v
    End Function

    Private Function NonQuery(sess As SessionState, sql As String, prms As Dictionary(Of String, Object), used As HashSet(Of String)) As Long
        Try
            Using cmd = Prepare(sess, sql, prms, used)
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As SqliteException
            Throw SqliteError(ex)
        End Try
    End Function

    Private Function QueryScalar(sess As SessionState, sql As String, prms As Dictionary(Of String, Object), used As HashSet(Of String)) As Object
        Try
            Using cmd = Prepare(sess, sql, prms, used)
                Return cmd.ExecuteScalar()
            End Using
        Catch ex As SqliteException
            Throw SqliteError(ex)
        End Try
    End Function

    Private Shared ReadOnly IsoDate As New Text.RegularExpressions.Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$")

    ''' <summary>Runs a query; columns are typed from the declared SQLite column types, else from the values.</summary>
    Public Function Query(sess As SessionState, sql As String, prms As Dictionary(Of String, Object), used As HashSet(Of String), hints As Dictionary(Of String, String)) As ResultSet
        Dim rs As New ResultSet()
        Try
            Using cmd = Prepare(sess, sql, prms, used)
                Using r = cmd.ExecuteReader()
                    Dim n = r.FieldCount
                    Dim declared(n - 1) As Boolean
                    For c = 0 To n - 1
                        Dim name = r.GetName(c)
                        If name.Contains("(") OrElse name.StartsWith("'") OrElse name.Contains(" ") Then name = ""
                        Dim hint As String = Nothing
                        If hints IsNot Nothing Then hints.TryGetValue(r.GetName(c), hint)
                        Dim ci = ColFromDecl(name, If(hint, r.GetDataTypeName(c)))
                        declared(c) = ci IsNot Nothing
                        rs.Columns.Add(If(ci, New ColInfo With {.Name = name}))
                    Next
                    If Not sess.FmtOnly Then
                        While r.Read()
                            Dim row(n - 1) As Object
                            For c = 0 To n - 1
                                Try
                                    row(c) = If(rs.Columns(c).SqlType = "bit", BitAsStored(r, c), r.GetValue(c))
                                Catch ex As FormatException
                                    row(c) = DBNull.Value
                                End Try
                            Next
                            rs.Rows.Add(row)
                        End While
                    End If
                    For c = 0 To n - 1
                        If Not declared(c) Then InferType(rs, c) Else FixValues(rs, c)
                    Next
                End Using
            End Using
        Catch ex As SqliteException
            Throw SqliteError(ex)
        End Try
        Return rs
    End Function

    Private Shared Sub FixValues(rs As ResultSet, c As Integer)
        Dim col = rs.Columns(c)
        For Each row In rs.Rows
            Dim v = row(c)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
            Select Case col.SqlType
                Case "datetime", "date", "time"
                    If TypeOf v Is String Then
                        Dim d As DateTime
                        row(c) = If(DateTime.TryParse(CStr(v), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d), CObj(d), DBNull.Value)
                    ElseIf Not TypeOf v Is DateTime Then
                        row(c) = DBNull.Value
                    End If
                Case "bit"
                    ' SQL Server takes the strings 'TRUE' and 'FALSE' for a bit as 1 and 0.
                    Dim b As Boolean, d As Double
                    If TypeOf v Is String Then row(c) = If(Boolean.TryParse(CStr(v), b), CObj(b), If(Double.TryParse(CStr(v), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d), CObj(d <> 0), DBNull.Value))
                Case "int", "bigint", "smallint", "tinyint", "float", "decimal", "money"
                    If TypeOf v Is String Then
                        Dim d As Double
                        row(c) = If(Double.TryParse(CStr(v), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d), CObj(d), DBNull.Value)
                    End If
                Case "varbinary"
                    If Not TypeOf v Is Byte() Then row(c) = Encoding.UTF8.GetBytes(TdsSession.ValueToString(v))
            End Select
        Next
    End Sub

    ' A bit as stored: 'True' text as well as 1 (the reader would take the text 'True' as 0).
    Private Shared Function BitAsStored(r As Mono.Data.Sqlite.SqliteDataReader, c As Integer) As Object
        If r.IsDBNull(c) Then Return DBNull.Value
        Try
            Return r.GetString(c)
        Catch ex As InvalidCastException
            Return r.GetValue(c)
        End Try
    End Function

    Private Shared Sub InferType(rs As ResultSet, c As Integer)
        Dim col = rs.Columns(c)
        Dim allInt = True, allNum = True, allDate = True, any = False, maxLen = 1
        For Each row In rs.Rows
            Dim v = row(c)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
            any = True
            If Not (TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Boolean) Then allInt = False
            If Not (TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Boolean) Then allNum = False
            If Not (TypeOf v Is DateTime OrElse (TypeOf v Is String AndAlso IsoDate.IsMatch(CStr(v)))) Then allDate = False
            If TypeOf v Is String Then maxLen = Math.Max(maxLen, CStr(v).Length)
            If TypeOf v Is Byte() Then col.SqlType = "varbinary" : col.Length = -1
        Next
        If col.SqlType = "varbinary" Then Return
        ' Columns without a declared type are typed from the returned values, not from the
        ' expression as SQL Server does: an empty column gives int, values 1 and 3000000000 give
        ' bigint, mixed text gives nvarchar(4000) or nvarchar(max) past 4000 characters.
        If Not any OrElse allInt Then
            Dim big = rs.Rows.Any(Function(rw) TypeOf rw(c) Is Long AndAlso (CLng(rw(c)) > Integer.MaxValue OrElse CLng(rw(c)) < Integer.MinValue))
            col.SqlType = If(big, "bigint", "int")
        ElseIf allNum Then
            col.SqlType = "float"
        ElseIf allDate Then
            col.SqlType = "datetime"
            FixValues(rs, c)
        Else
            col.SqlType = "nvarchar" : col.Length = If(maxLen > 4000, -1, 4000)
        End If
    End Sub
#End Region

End Class
