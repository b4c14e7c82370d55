' A stand-in for SQL Server for this project's runs and tests.
' This file: stored procedures (system ones and the clinic database's own), BACKUP, DBCC,
' and the mapping of client file paths (C:\x\y.bak) to files on this machine.
Imports System.IO
Imports System.Text
Imports Mono.Data.Sqlite

Partial Public Class Engine

#Region "EXEC and procedures"
    ''' <summary>EXEC [db.][schema.]proc [@name =] value, ... (values: @params, literals).</summary>
    Private Sub ExecText(sess As SessionState, toks As List(Of Tok), prms As Dictionary(Of String, Object), sink As TdsSession)
        Dim i = 1
        Dim nameParts As New List(Of String)
        While i < toks.Count AndAlso toks(i).IsName()
            nameParts.Add(toks(i).Text) : i += 1
            If i < toks.Count AndAlso toks(i).Kind = TK.Dot Then i += 1 Else Exit While
        End While
        Dim args As New List(Of KeyValuePair(Of String, Object))
        If i < toks.Count Then
            For Each a In SplitTop(toks, i, toks.Count)
                If a.Count = 0 Then Continue For
                Dim pname = ""
                If a.Count >= 3 AndAlso a(0).Kind = TK.Param AndAlso a(1).Text = "=" Then pname = a(0).Text : a = a.GetRange(2, a.Count - 2)
                a = a.Where(Function(x) Not x.IsWord("OUTPUT", "OUT")).ToList()
                Dim v As Object = Nothing
                Dim t = a(0)
                Select Case t.Kind
                    Case TK.Param
                        If Not prms.TryGetValue(t.Text, v) Then Throw New TsqlException(137, 15, "Must declare the scalar variable """ & t.Text & """.")
                    Case TK.Str : v = t.Text
                    Case TK.Num : v = If(t.Text.Contains("."), CObj(Double.Parse(t.Text, Globalization.CultureInfo.InvariantCulture)), CObj(Long.Parse(t.Text)))
                    Case TK.Op
                        If t.Text = "-" AndAlso a.Count > 1 Then v = -Double.Parse(a(1).Text, Globalization.CultureInfo.InvariantCulture)
                    Case Else
                        v = If(t.IsWord("NULL", "DEFAULT"), Nothing, CObj(t.Text))
                End Select
                args.Add(New KeyValuePair(Of String, Object)(pname, v))
            Next
        End If
        Dim db As String = Nothing
        If nameParts.Count >= 3 Then db = nameParts(0)
        ExecuteProcedure(sess, String.Join(".", nameParts), args, sink, db)
        Done(sink, &HE0, 0, False)
    End Sub

    Public Sub ExecuteProcedure(sess As SessionState, procName As String, args As List(Of KeyValuePair(Of String, Object)), sink As TdsSession, Optional db As String = Nothing)
        Dim parts = procName.Replace("[", "").Replace("]", "").Split("."c)
        Dim name = parts(parts.Length - 1).ToLowerInvariant()
        If db Is Nothing AndAlso parts.Length >= 3 Then db = parts(0)
        Program.Log("[" & sess.Database & "] EXEC " & procName & " " & String.Join(", ", args.Select(Function(a) a.Key & "=" & If(a.Value Is Nothing, "NULL", TdsSession.ValueToString(a.Value)))))
        Dim arg = Function(pname As String, pos As Integer) As Object
                      For Each a In args
                          If a.Key.TrimStart("@"c).Equals(pname, StringComparison.OrdinalIgnoreCase) Then Return a.Value
                      Next
                      If pos >= 0 AndAlso pos < args.Count AndAlso args(pos).Key = "" Then Return args(pos).Value
                      Return Nothing
                  End Function
        Dim useSess = sess
        Dim temp As SessionState = Nothing
        If db IsNot Nothing AndAlso Not db.Equals(sess.Database, StringComparison.OrdinalIgnoreCase) Then
            temp = New SessionState()
            OpenSession(temp, db)
            useSess = temp
        End If
        Try
            Select Case name
                Case "sp_updatestats" : SpUpdateStats(useSess, sink)
                Case "sp_msforeachtable"
                    ' Only @command1 runs, and ? always becomes the table under dbo. SQL Server's
                    ' sp_MSforeachtable also runs @command2 and @command3, honours @replacechar
                    ' and @whereand, and names each table by its own schema.
                    Dim cmd = Convert.ToString(arg("command1", 0))
                    For Each t In UserTables(useSess)
                        ExecuteBatch(useSess, cmd.Replace("?", "[dbo].[" & t & "]"), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), sink)
                    Next
                Case "sp_purge_jobhistory"
                    ' @job_name and @job_id are ignored, so every job's history is purged. SQL
                    ' Server's sp_purge_jobhistory limits the purge to the named job when one is
                    ' given.
                    Dim oldest = arg("oldest_date", -1)
                    Using c = OpenConn(DbPath("msdb"))
                        Using cmd = c.CreateCommand()
                            cmd.CommandText = "DELETE FROM sysjobhistory" & If(oldest Is Nothing, "", " WHERE (run_date * 1000000 + run_time) < @d")
                            If oldest IsNot Nothing Then cmd.Parameters.AddWithValue("@d", CLng(DateTime.Parse(CStr(oldest), Globalization.CultureInfo.InvariantCulture).ToString("yyyyMMddHHmmss")))
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                Case "sp_delete_backuphistory"
                    ' Only backupset and backupmediafamily are cleared, and a missing date deletes
                    ' every row. SQL Server's sp_delete_backuphistory requires @oldest_date and
                    ' also removes the matching backupfile, backupfilegroup and restore history
                    ' rows.
                    Dim oldest = arg("oldest_date", 0)
                    Using c = OpenConn(DbPath("msdb"))
                        Dim where = If(oldest Is Nothing, "", " WHERE backup_finish_date < @d")
                        For Each stmtSql In {"DELETE FROM backupmediafamily WHERE media_set_id IN (SELECT media_set_id FROM backupset" & where & ")", "DELETE FROM backupset" & where}
                            Using cmd = c.CreateCommand()
                                cmd.CommandText = stmtSql
                                If oldest IsNot Nothing Then cmd.Parameters.AddWithValue("@d", ToSqlite(oldest))
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                    End Using
                Case "fenrobexapptarchive"
                    Dim days = Convert.ToInt64(If(arg("ArchiveOlderThan", 0), 365))
                    ApptArchive(useSess, days, sink)
                Case "yerolloverauto"
                    YERollover(useSess, Convert.ToInt64(If(arg("UserId", 0), 1)), sink)
                Case "sp_executesql"
                    Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    ' The @params definition in the second argument is skipped, and values are
                    ' never checked against it. SQL Server's sp_executesql rejects values for
                    ' parameters not declared there.
                    For k = 2 To args.Count - 1 : d(args(k).Key) = args(k).Value : Next
                    ExecuteBatch(useSess, Convert.ToString(args(0).Value), d, sink)
                Case Else
                    Throw New TsqlException(2812, 16, "Could not find stored procedure '" & procName & "'.")
            End Select
        Finally
            If temp IsNot Nothing Then CloseSession(temp)
        End Try
    End Sub

    Private Function UserTables(sess As SessionState) As List(Of String)
        Dim r As New List(Of String)
        Using c = sess.Conn.CreateCommand()
            c.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' AND name NOT LIKE 'standin%' ORDER BY name"
            Using rd = c.ExecuteReader()
                While rd.Read() : r.Add(rd.GetString(0)) : End While
            End Using
        End Using
        Return r
    End Function

    Private Sub SpUpdateStats(sess As SessionState, sink As TdsSession)
        For Each t In UserTables(sess)
            ' Each user table is run through SQLite ANALYZE and reported with all its indexes
            ' updated and none skipped. SQL Server's sp_updatestats, by contrast, skips statistics
            ' whose rows have not changed.
            Exec(sess.Conn, "ANALYZE " & QuoteId(t))
            Dim idx = Convert.ToInt64(QueryScalar(sess, "SELECT COUNT(*) FROM sqlite_master WHERE type = 'index' AND tbl_name = " & QuoteStr(t), Nothing, Nothing))
            Info(sink, 15651, "Updating [dbo].[" & t & "]")
            Info(sink, 15652, "    " & (idx + 1) & " index(es)/statistic(s) have been updated, 0 did not require update.")
        Next
        Info(sink, 15005, "Statistics for all tables have been updated.")
    End Sub

    ''' <summary>fenrobexApptArchive: moves appointments older than N days into tblApptArchive.</summary>
    Private Sub ApptArchive(sess As SessionState, days As Long, sink As TdsSession)
        Dim cutoff = DateTime.Now.AddDays(-days).ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim cols As New List(Of String)
        Dim archCols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each pair In {"tblApptArchive", "tblAppt"}
            Using c = sess.Conn.CreateCommand()
                c.CommandText = "SELECT name FROM pragma_table_info('" & pair & "')"
                Using r = c.ExecuteReader()
                    While r.Read()
                        If pair = "tblApptArchive" Then archCols.Add(r.GetString(0)) Else If archCols.Contains(r.GetString(0)) Then cols.Add(QuoteId(r.GetString(0)))
                    End While
                End Using
            End Using
        Next
        If cols.Count = 0 Then Throw New TsqlException(208, 16, "Invalid object name 'tblApptArchive'.")
        Dim prm As New Dictionary(Of String, Object) From {{"@cutoff", cutoff}}
        Dim used As New HashSet(Of String) From {"@cutoff"}
        Dim n As Long
        Using tx = sess.Conn.BeginTransaction()
            Dim list = String.Join(", ", cols)
            n = NonQuery(sess, "INSERT INTO tblApptArchive (" & list & ", ArchivedDT) SELECT " & list & ", getdate() FROM tblAppt WHERE ApptDT < @cutoff", prm, used)
            NonQuery(sess, "DELETE FROM tblAppt WHERE ApptDT < @cutoff", prm, used)
            tx.Commit()
        End Using
        Journal(sess.Database, "EXEC dbo.fenrobexApptArchive @ArchiveOlderThan = " & days, New Dictionary(Of String, Object), n * 2)
        Info(sink, 0, n & " appointment(s) archived.")
    End Sub

    ''' <summary>YERolloverAuto: records a year-end rollover for each year ended since the last one.</summary>
    Private Sub YERollover(sess As SessionState, userId As Long, sink As TdsSession)
        Dim thisYear = DateTime.Now.Year
        Dim lastObj = QueryScalar(sess, "SELECT MAX(YearEnded) FROM tblYERollover", Nothing, Nothing)
        Dim last = If(lastObj Is Nothing OrElse TypeOf lastObj Is DBNull, thisYear - 2, Convert.ToInt32(lastObj))
        Dim n = 0
        For y = last + 1 To thisYear - 1
            Dim prm As New Dictionary(Of String, Object) From {{"@y", CLng(y)}, {"@u", userId}}
            Dim used As New HashSet(Of String) From {"@y", "@u"}
            NonQuery(sess, "INSERT INTO tblYERollover (YearEnded, RolloverDT, UserId, AutoYN) VALUES (@y, getdate(), @u, 1)", prm, used)
            NonQuery(sess, "UPDATE tblSystem SET CurrentYear = @y + 1, AuditUserId = @u, AuditDT = getdate()", prm, used)
            n += 1
        Next
        If n > 0 Then
            Journal(sess.Database, "EXEC YERolloverAuto @UserId = " & userId, New Dictionary(Of String, Object), n * 2)
            Info(sink, 0, "Year end rollover to " & thisYear & " complete.")
        Else
            Info(sink, 0, "No year end rollover needed.")
        End If
    End Sub
#End Region

#Region "BACKUP"
    ''' <summary>BACKUP DATABASE|LOG name TO DISK = N'path' [WITH opt, ...].</summary>
    Private Sub ExecBackup(sess As SessionState, toks As List(Of Tok), prms As Dictionary(Of String, Object), sink As TdsSession)
        Dim isLog = Word(toks, 1) = "LOG"
        If Word(toks, 1) <> "DATABASE" AndAlso Not isLog Then Throw New TsqlException(155, 15, "'" & toks(1).Text & "' is not a recognized BACKUP option.")
        Dim valueOf = Function(t As Tok) As String
                          If t.Kind = TK.Param Then
                              Dim v As Object = Nothing
                              If Not prms.TryGetValue(t.Text, v) Then Throw New TsqlException(137, 15, "Must declare the scalar variable """ & t.Text & """.")
                              Return Convert.ToString(v)
                          End If
                          Return t.Text
                      End Function
        Dim dbName = valueOf(toks(2))
        Dim disks As New List(Of String)
        Dim stats = 0
        Dim setName = "", desc = ""
        Dim k = 3
        Dim inWith = False
        While k < toks.Count
            Dim w = Word(toks, k)
            If w = "WITH" Then inWith = True
            If w = "DISK" AndAlso Not inWith AndAlso k + 2 < toks.Count Then disks.Add(valueOf(toks(k + 2))) : k += 3 : Continue While
            If inWith Then
                Dim hasVal = k + 2 < toks.Count AndAlso toks(k + 1).Text = "="
                ' WITH options other than STATS, NAME and DESCRIPTION are ignored, and the target
                ' file is always replaced. SQL Server by default (NOINIT) appends a new backup set
                ' to existing media and honours INIT, FORMAT, COPY_ONLY and the rest.
                Select Case w
                    Case "STATS" : stats = If(hasVal, CInt(valueOf(toks(k + 2))), 10)
                    Case "NAME" : If hasVal Then setName = valueOf(toks(k + 2))
                    Case "DESCRIPTION" : If hasVal Then desc = valueOf(toks(k + 2))
                End Select
            End If
            k += 1
        End While
        Dim canon = CanonicalDb(dbName)
        If canon Is Nothing Then Throw New TsqlException(911, 16, "Database '" & dbName & "' does not exist. Make sure that the name is entered correctly.")
        If disks.Count = 0 Then Throw New TsqlException(102, 15, "Incorrect syntax near '" & dbName & "'.")
        Dim kind = If(isLog, "LOG", "DATABASE")
        Dim recovery As String
        SyncLock _lock : recovery = _state(canon).Recovery : End SyncLock
        If isLog AndAlso recovery = "SIMPLE" Then
            Throw New TsqlException(4208, 16, "The statement BACKUP LOG is not allowed while the recovery model is SIMPLE. Use BACKUP DATABASE or change the recovery model using ALTER DATABASE." & vbCrLf & "BACKUP LOG is terminating abnormally.")
        End If
        ' Only the first TO DISK device is written and recorded, while SQL Server splits one
        ' backup across every device listed.
        Dim target = MapClientPath(sess, disks(0))
        Dim dir = Path.GetDirectoryName(target)
        If dir <> "" AndAlso Not Directory.Exists(dir) Then
            Throw New TsqlException(3201, 16, "Cannot open backup device '" & disks(0) & "'. Operating system error 3(The system cannot find the path specified.)." & vbCrLf & "BACKUP " & kind & " is terminating abnormally.")
        End If
        Program.Log("BACKUP " & kind & " " & canon & " -> " & target)
        Dim started = DateTime.Now
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Dim content As Byte()
        SyncLock _backupLock
            ' The file written is a SQLite copy made with VACUUM INTO, or the journal text for a
            ' log backup, not Microsoft Tape Format, so SQL Server's RESTORE could not read it.
            If isLog Then
                SyncLock _lock
                    Dim journalText = If(File.Exists(LogPath(canon)), File.ReadAllText(LogPath(canon)), "")
                    content = Encoding.UTF8.GetBytes("-- stand-in transaction log backup of database '" & canon & "' taken " & started.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbLf & journalText)
                End SyncLock
            Else
                Dim tmp = Path.Combine(DataDir, canon & ".backup-" & Guid.NewGuid().ToString("N") & ".tmp")
                Try
                    Using c = OpenConn(DbPath(canon))
                        Exec(c, "VACUUM INTO " & QuoteStr(tmp))
                    End Using
                    content = File.ReadAllBytes(tmp)
                Finally
                    If File.Exists(tmp) Then File.Delete(tmp)
                End Try
            End If
            ' Written in steps so the percent messages follow the real progress.
            Using fs As New FileStream(target, FileMode.Create, FileAccess.Write)
                Dim steps = If(stats > 0, Math.Max(1, 100 \ stats), 1)
                For s = 1 To steps
                    Dim from = CLng(content.Length) * (s - 1) \ steps, upto = CLng(content.Length) * s \ steps
                    fs.Write(content, CInt(from), CInt(upto - from))
                    fs.Flush()
                    If stats > 0 Then
                        Info(sink, 3211, Math.Min(100, s * stats) & " percent processed.")
                        sink?.Flush()
                    End If
                    If sink IsNot Nothing AndAlso sink.Cancelled() Then Throw New CancelledException()
                Next
            End Using
        End SyncLock
        Dim logPages As Long
        SyncLock _lock
            Dim st = _state(canon)
            logPages = Math.Max(1, (st.LogUsed + 8191) \ 8192)
            If isLog Then
                File.WriteAllText(LogPath(canon), "")
                st.LogUsed = 0
                SaveState(canon)
            End If
        End SyncLock
        Dim dataPages = If(isLog, 0, (content.Length + 8191) \ 8192)
        If Not isLog Then Info(sink, 4035, "Processed " & dataPages & " pages for database '" & canon & "', file '" & canon & "' on file 1.")
        Info(sink, 4035, "Processed " & logPages & " pages for database '" & canon & "', file '" & canon & "_log' on file 1.")
        Dim secs = Math.Max(0.001, sw.Elapsed.TotalSeconds)
        Dim pages = dataPages + logPages
        Info(sink, 3014, String.Format(Globalization.CultureInfo.InvariantCulture, "BACKUP {0} successfully processed {1} pages in {2:0.000} seconds ({3:0.000} MB/sec).", kind, pages, secs, pages * 8192 / 1048576.0 / secs))
        RecordBackup(canon, If(isLog, "L", "D"), started, DateTime.Now, content.Length, recovery, setName, desc, disks(0))
        Done(sink, 0, 0, False)
    End Sub

    Private Sub RecordBackup(db As String, type As String, started As DateTime, finished As DateTime, size As Long, recovery As String, setName As String, desc As String, device As String)
        Using c = OpenConn(DbPath("msdb"))
            Using cmd = c.CreateCommand()
                cmd.CommandText = "INSERT INTO backupset (media_set_id, name, description, database_name, type, backup_start_date, backup_finish_date, backup_size, recovery_model, server_name, machine_name, user_name, physical_device_name) " &
                    "VALUES (COALESCE((SELECT MAX(media_set_id) FROM backupset), 0) + 1, @n, @desc, @db, @t, @s, @f, @size, @r, @srv, @m, 'sa', @dev); " &
                    "INSERT INTO backupmediafamily (media_set_id, family_sequence_number, physical_device_name, device_type) SELECT media_set_id, 1, @dev, 2 FROM backupset WHERE backup_set_id = last_insert_rowid()"
                cmd.Parameters.AddWithValue("@n", setName)
                cmd.Parameters.AddWithValue("@desc", desc)
                cmd.Parameters.AddWithValue("@db", db)
                cmd.Parameters.AddWithValue("@t", type)
                cmd.Parameters.AddWithValue("@s", started.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                cmd.Parameters.AddWithValue("@f", finished.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                cmd.Parameters.AddWithValue("@size", size)
                cmd.Parameters.AddWithValue("@r", recovery)
                cmd.Parameters.AddWithValue("@srv", ServerProperty("servername"))
                cmd.Parameters.AddWithValue("@m", Environment.MachineName)
                cmd.Parameters.AddWithValue("@dev", device)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A client path as Mono with MONO_IOMAP=all would open it: "\" becomes "/", a drive
    ''' letter stays a literal folder name ("C:"), relative paths start in the client's
    ''' working folder (found through /proc for a local client, else --root), and each
    ''' existing component is matched without regard to case.
    ''' </summary>
    Public Function MapClientPath(sess As SessionState, p As String) As String
        p = p.Replace("\", "/")
        Dim baseDir As String
        If p.StartsWith("/") Then
            baseDir = "/"
        Else
            ' Relative paths start in the client's working folder or --root. SQL Server resolves a
            ' relative backup path against its own default backup directory.
            baseDir = If(RootDir, PeerCwd(sess.PeerPort))
            If baseDir Is Nothing Then baseDir = Directory.GetCurrentDirectory()
        End If
        Dim cur = baseDir
        For Each seg In p.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim exact = Path.Combine(cur, seg)
            If Not File.Exists(exact) AndAlso Not Directory.Exists(exact) AndAlso Directory.Exists(cur) Then
                Dim match = Directory.GetFileSystemEntries(cur).FirstOrDefault(Function(e) Path.GetFileName(e).Equals(seg, StringComparison.OrdinalIgnoreCase))
                If match IsNot Nothing Then exact = match
            End If
            cur = exact
        Next
        Return cur
    End Function

    ''' <summary>The working folder of the local process whose TCP socket has the given local port (Linux /proc).</summary>
    Private Shared Function PeerCwd(port As Integer) As String
        Try
            Dim inode As String = Nothing
            For Each f In {"/proc/net/tcp", "/proc/net/tcp6"}
                If Not File.Exists(f) Then Continue For
                For Each line In File.ReadAllLines(f).Skip(1)
                    Dim cols = line.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If cols.Length < 10 Then Continue For
                    Dim local = cols(1)
                    Dim lport = Convert.ToInt32(local.Substring(local.IndexOf(":"c) + 1), 16)
                    If lport = port AndAlso cols(9) <> "0" Then inode = cols(9) : Exit For
                Next
                If inode IsNot Nothing Then Exit For
            Next
            If inode Is Nothing Then Return Nothing
            Dim target = "socket:[" & inode & "]"
            For Each pdir In Directory.GetDirectories("/proc")
                Dim pid As Integer
                If Not Integer.TryParse(Path.GetFileName(pdir), pid) OrElse pid = Diagnostics.Process.GetCurrentProcess().Id Then Continue For
                Try
                    For Each fd In Directory.GetFiles(pdir & "/fd")
                        If ReadLink(fd) = target Then Return ReadLink(pdir & "/cwd")
                    Next
                Catch
                End Try
            Next
        Catch
        End Try
        Return Nothing
    End Function

    <Runtime.InteropServices.DllImport("libc", SetLastError:=True)>
    Private Shared Function readlink(path As String, buf As Byte(), size As IntPtr) As IntPtr
    End Function

    Private Shared Function ReadLink(p As String) As String
        Dim buf(4095) As Byte
        Dim n = readlink(p, buf, New IntPtr(buf.Length)).ToInt64()
        Return If(n <= 0, Nothing, Encoding.UTF8.GetString(buf, 0, CInt(n)))
    End Function
#End Region

#Region "DBCC"
    Private Sub ExecDbcc(sess As SessionState, toks As List(Of Tok), sink As TdsSession)
        Dim cmd = Word(toks, 1)
        Dim args As New List(Of String)
        Dim open = toks.FindIndex(Function(x) x.Kind = TK.LParen)
        If open > 0 Then
            For Each a In SplitTop(toks, open + 1, Matching(toks, open))
                args.Add(If(a.Count > 0, a(0).Text, ""))
            Next
        End If
        Select Case cmd
            Case "CHECKDB"
                Dim db = CanonicalDb(If(args.Count > 0 AndAlso args(0) <> "", args(0), sess.Database))
                If db Is Nothing Then Throw New TsqlException(2520, 16, "Could not find database '" & args(0) & "'. The database either does not exist, or was dropped before a statement tried to use it.")
                Dim errors As New List(Of String)
                Using c = OpenConn(DbPath(db))
                    Using q = c.CreateCommand()
                        q.CommandText = "PRAGMA integrity_check"
                        Using r = q.ExecuteReader()
                            While r.Read()
                                If r.GetString(0) <> "ok" Then errors.Add(r.GetString(0))
                            End While
                        End Using
                    End Using
                    Info(sink, 2536, "DBCC results for '" & db & "'.")
                    Using q = c.CreateCommand()
                        q.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' ORDER BY name"
                        Dim names As New List(Of String)
                        Using r = q.ExecuteReader()
                            While r.Read() : names.Add(r.GetString(0)) : End While
                        End Using
                        For Each t In names
                            Using cq = c.CreateCommand()
                                cq.CommandText = "SELECT COUNT(*) FROM " & QuoteId(t)
                                Dim rows = Convert.ToInt64(cq.ExecuteScalar())
                                Info(sink, 2536, "DBCC results for '" & t & "'.")
                                ' Pages are estimated at 100 bytes per row (200 rows give
                                ' (20000+8191)\8192 = 3 pages), and allocation errors are always
                                ' reported as 0. SQL Server's CHECKDB counts real pages and checks
                                ' allocation.
                                Info(sink, 2593, "There are " & rows & " rows in " & Math.Max(1, (rows * 100 + 8191) \ 8192) & " pages for object """ & t & """.")
                            End Using
                        Next
                    End Using
                End Using
                For Each e In errors : Info(sink, 8939, e) : Next
                Info(sink, 8989, "CHECKDB found 0 allocation errors and " & errors.Count & " consistency errors in database '" & db & "'.")
                Info(sink, 2528, "DBCC execution completed. If DBCC printed error messages, contact your system administrator.")
            Case "SHRINKFILE", "SHRINKDATABASE"
                Dim fileArg = If(args.Count > 0, args(0), "")
                Dim target = 0L
                If args.Count > 1 Then Long.TryParse(args(1), target)
                Dim isLog = cmd = "SHRINKFILE" AndAlso (fileArg = "2" OrElse fileArg.EndsWith("_log", StringComparison.OrdinalIgnoreCase))
                Dim db = sess.Database
                Dim fileId = 1
                Dim curPages As Long, usedPages As Long
                If isLog Then
                    fileId = 2
                    SyncLock _lock
                        Dim st = _state(db)
                        Dim minSize = Math.Max(MinLog, ((st.LogUsed + 65535) \ 65536) * 65536)
                        Dim wanted = If(toks.Any(Function(x) x.IsWord("TRUNCATEONLY")), 0L, target * 1048576L)
                        st.LogSize = Math.Max(minSize, Math.Min(st.LogSize, wanted))
                        SaveState(db)
                        curPages = st.LogSize \ 8192 : usedPages = (st.LogUsed + 8191) \ 8192
                    End SyncLock
                Else
                    ' The data file is compacted by VACUUM whatever target size is given, and
                    ' SHRINKDATABASE uses the current database, not the one named, and leaves the
                    ' log alone. In SQL Server the target bounds the shrink, and SHRINKDATABASE
                    ' shrinks log files too.
                    Exec(sess.Conn, "VACUUM")
                    curPages = (DataFileBytes(db) + 8191) \ 8192 : usedPages = curPages
                End If
                Dim rs As New ResultSet()
                For Each n In {"DbId", "FileId", "CurrentSize", "MinimumSize", "UsedPages", "EstimatedPages"}
                    rs.Columns.Add(New ColInfo With {.Name = n, .SqlType = If(n = "DbId" OrElse n = "FileId", "smallint", "int")})
                Next
                rs.Rows.Add(New Object() {DatabaseId(db), fileId, curPages, MinLog \ 8192, usedPages, usedPages})
                sink?.SendResultSet(rs)
                Done(sink, &HC1, 1, True)
                Info(sink, 2528, "DBCC execution completed. If DBCC printed error messages, contact your system administrator.")
                Return
            Case Else
                ' Any other DBCC command does nothing but report completion. SQL Server carries it
                ' out, or rejects an unknown one with error 2526.
                Info(sink, 2528, "DBCC execution completed. If DBCC printed error messages, contact your system administrator.")
        End Select
        Done(sink, 0, 0, False)
    End Sub
#End Region

End Class
