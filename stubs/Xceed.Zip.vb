' Stand-in for the Xceed Zip for .NET components (Xceed.Zip, Xceed.FileSystem, Xceed.Compression):
' only the members SyneTec calls. The zip work is handed on to DotNetZip (Ionic.Zip).
' Disk items (DiskFile, DiskFolder) and zipped items (ZipArchive, ZippedFolder, ZippedFile) copy
' into each other: disk to zip adds entries, zip to disk extracts them. A ZipArchive is written
' at EndUpdate, or at once for a change made outside BeginUpdate/EndUpdate. A split archive
' (SplitSize > 0) in the XceedZipActiveX format has its first part under the archive's own name
' and the others as .z02, .z03 ... beside it (so that renaming the first part to .z01 gives a
' numbered set); the PkZip format is DotNetZip's own (.z01, .z02 ..., the last part .zip).
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Ionic.Zip

Namespace Xceed.Compression
    ''' <summary>
    ''' Only Stored and Deflated exist here, whereas Xceed's enum offers more methods, such as
    ''' Deflated64 and BZip2.
    ''' </summary>
    Public Enum CompressionMethod
        Stored = 0
        Deflated = 8
    End Enum
    Public Enum CompressionLevel
        None = 0
        Lowest = 1
        Normal = 6
        Highest = 9
    End Enum
End Namespace

Namespace Xceed.FileSystem
    Public Class FileSystemInternalException
        Inherits Exception
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class ByteProgressionInfo
        Public Property Processed As Long
        Public Property Total As Long
        Public ReadOnly Property Percent As Integer
            Get
                If Total <= 0 Then Return 100
                Return CInt(Math.Min(Processed, Total) * 100 \ Total)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Only CurrentItem and the all-files totals are filled here, whereas Xceed's arguments also
    ''' carry the current file's bytes and the caller's user data.
    ''' </summary>
    Public Class ByteProgressionEventArgs
        Inherits EventArgs
        Public Property CurrentItem As FileSystemItem
        Public Property AllFilesBytes As New ByteProgressionInfo
    End Class

    ' The bytes of one copy operation, reported to its events object as ByteProgression.
    Friend Class Progression
        Private ReadOnly m_events As FileSystemEvents, m_total As Long
        Private m_last As Integer = -1
        Friend Done As Long
        Friend Sub New(events As Object, total As Long)
            m_events = TryCast(events, FileSystemEvents) : m_total = total
        End Sub
        Friend Sub Report(item As FileSystemItem, current As Long)
            If m_events Is Nothing Then Return
            Dim e As New ByteProgressionEventArgs With {.CurrentItem = item}
            e.AllFilesBytes.Total = m_total : e.AllFilesBytes.Processed = Done + current
            If e.AllFilesBytes.Percent <= m_last AndAlso current <> 0 Then Return
            m_last = e.AllFilesBytes.Percent
            m_events.OnByteProgression(e)
        End Sub
    End Class

    Public MustInherit Class Filter
        Friend MustOverride Function Matches(item As FileSystemItem) As Boolean

        ' Every filter must match; a string is a NameFilter, Nothing is no filter. Folders pass.
        Friend Shared Function AllMatch(filters As Object(), item As FileSystemItem) As Boolean
            If filters Is Nothing OrElse TypeOf item Is AbstractFolder Then Return True
            For Each f In filters
                Dim flt = If(TypeOf f Is String, New NameFilter(CStr(f)), TryCast(f, Filter))
                If flt IsNot Nothing AndAlso Not flt.Matches(item) Then Return False
            Next
            Return True
        End Function
    End Class

    ' Masks with * and ?, several separated by "|", matched against the item name, case ignored.
    Public Class NameFilter
        Inherits Filter
        Private ReadOnly m_regex As Regex
        Public Sub New(mask As String)
            m_regex = New Regex("^(" & String.Join("|", mask.Split("|"c).Select(Function(m) Regex.Escape(m.Trim()).Replace("\*", ".*").Replace("\?", "."))) & ")$", RegexOptions.IgnoreCase)
        End Sub
        Friend Overrides Function Matches(item As FileSystemItem) As Boolean
            Return m_regex.IsMatch(item.Name)
        End Function
    End Class

    ' Last write time from minDate to maxDate.
    Public Class DateTimeFilter
        Inherits Filter
        Private ReadOnly m_min, m_max As Date
        Public Sub New(minDate As Date, maxDate As Date)
            m_min = minDate : m_max = maxDate
        End Sub
        Friend Overrides Function Matches(item As FileSystemItem) As Boolean
            Return item.LastWriteTime >= m_min AndAlso item.LastWriteTime <= m_max
        End Function
    End Class

    Public Class NotFilter
        Inherits Filter
        Private ReadOnly m_filter As Filter
        Public Sub New(filter As Filter)
            m_filter = filter
        End Sub
        Friend Overrides Function Matches(item As FileSystemItem) As Boolean
            Return Not m_filter.Matches(item)
        End Function
    End Class

    Public MustInherit Class FileSystemItem
        Public MustOverride ReadOnly Property Name As String
        Public MustOverride ReadOnly Property FullName As String
        Public MustOverride ReadOnly Property Exists As Boolean
        Friend Overridable ReadOnly Property LastWriteTime As Date
            Get
                Return Date.MinValue
            End Get
        End Property
        Friend Overridable ReadOnly Property Length As Long
            Get
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' A zipped file's Create, and a zipped folder's Create or Delete, reach these and throw,
        ''' whereas Xceed creates and deletes zipped items as well.
        ''' </summary>
        Public Overridable Sub Create()
            Throw New NotSupportedException()
        End Sub
        Public Overridable Sub Delete()
            Throw New NotSupportedException()
        End Sub
        ' A file copied into a folder keeps its name.
        Public Overridable Function CopyTo(destination As AbstractFolder, replaceExistingFiles As Boolean) As FileSystemItem
            Return destination.ReceiveFile(Me, Name, replaceExistingFiles, New Progression(Nothing, Length))
        End Function
        ' Into an archive being updated, the source goes once the archive is written.
        Public Overridable Function MoveTo(destination As AbstractFolder, replaceExistingFiles As Boolean) As FileSystemItem
            Dim copy = CopyTo(destination, replaceExistingFiles)
            destination.AfterWrite(AddressOf Delete)
            Return copy
        End Function
        ' The full path, as a FileStream takes it (under Mono, MONO_IOMAP then maps its "\").
        Friend Shared Function DiskPath(p As String) As String
            Return Path.GetFullPath(p)
        End Function
    End Class

    Public MustInherit Class AbstractFile
        Inherits FileSystemItem
    End Class

    Public MustInherit Class AbstractFolder
        Inherits FileSystemItem
        ' The items below this folder, by path relative to it with "/" between the parts.
        Friend MustOverride Function Items(recursive As Boolean) As List(Of (Rel As String, Item As FileSystemItem))
        Friend MustOverride Sub ReceiveFolder(rel As String)
        Friend MustOverride Function ReceiveFile(source As FileSystemItem, rel As String, replace As Boolean, prog As Progression) As FileSystemItem
        Friend Overridable Sub AfterWrite(action As Action)
            action()
        End Sub
        ' An archive is opened once for a whole copy, and written at its end.
        Friend Overridable Sub Batch(action As Action)
            action()
        End Sub

        Public MustOverride Function CreateFolder(name As String) As AbstractFolder
        Public Overridable Function GetFiles(recursive As Boolean, ParamArray filters As Object()) As AbstractFile()
            Return Items(recursive).Select(Function(i) i.Item).OfType(Of AbstractFile)().Where(Function(f) Filter.AllMatch(filters, f)).ToArray()
        End Function
        ' Files only; with recursive, the files of the subfolders land in the destination itself.
        Public Overridable Sub CopyFilesTo(events As Object, userData As Object, destination As AbstractFolder, recursive As Boolean, replaceExistingFiles As Boolean, ParamArray filters As Object())
            ' userData is dropped here, in this overload and in CopyItemsTo, whereas Xceed hands
            ' it back in the arguments of each event.
            Copy(events, destination, recursive, replaceExistingFiles, False, filters)
        End Sub
        ' Files and folders, keeping the folder tree.
        Public Overridable Sub CopyItemsTo(events As Object, userData As Object, destination As AbstractFolder, recursive As Boolean, replaceExistingFiles As Boolean, ParamArray filters As Object())
            Copy(events, destination, recursive, replaceExistingFiles, True, filters)
        End Sub
        Public Overridable Sub CopyItemsTo(destination As AbstractFolder, recursive As Boolean, replaceExistingFiles As Boolean)
            Copy(Nothing, destination, recursive, replaceExistingFiles, True, Nothing)
        End Sub

        Private Sub Copy(events As Object, destination As AbstractFolder, recursive As Boolean, replace As Boolean, keepFolders As Boolean, filters As Object())
            Batch(Sub() destination.Batch(
                Sub()
                    Dim all = Items(recursive)
                    Dim files = all.Where(Function(i) TypeOf i.Item Is AbstractFile AndAlso Filter.AllMatch(filters, i.Item)).ToList()
                    Dim prog As New Progression(events, files.Sum(Function(i) i.Item.Length))
                    If keepFolders Then
                        For Each i In all.Where(Function(x) TypeOf x.Item Is AbstractFolder)
                            destination.ReceiveFolder(i.Rel)
                        Next
                    End If
                    For Each i In files
                        destination.ReceiveFile(i.Item, If(keepFolders, i.Rel, i.Item.Name), replace, prog)
                    Next
                End Sub))
        End Sub
    End Class

    Public Class DiskFile
        Inherits AbstractFile
        Private ReadOnly m_path As String
        Public Sub New(fullName As String)
            m_path = DiskPath(fullName)
        End Sub
        Public Overrides ReadOnly Property Name As String
            Get
                Return Path.GetFileName(m_path)
            End Get
        End Property
        Public Overrides ReadOnly Property FullName As String
            Get
                Return m_path
            End Get
        End Property
        Public Overrides ReadOnly Property Exists As Boolean
            Get
                Return File.Exists(m_path)
            End Get
        End Property
        Friend Overrides ReadOnly Property LastWriteTime As Date
            Get
                Return File.GetLastWriteTime(m_path)
            End Get
        End Property
        Friend Overrides ReadOnly Property Length As Long
            Get
                Return New FileInfo(m_path).Length
            End Get
        End Property
        Public Overrides Sub Create()
            If Not Exists Then File.Create(m_path).Dispose()
        End Sub
        Public Overrides Sub Delete()
            File.Delete(m_path)
        End Sub
    End Class

    Public Class DiskFolder
        Inherits AbstractFolder
        Private ReadOnly m_path As String
        Public Sub New(fullName As String)
            m_path = DiskPath(fullName).TrimEnd("/"c, "\"c)
        End Sub
        Public Overrides ReadOnly Property Name As String
            Get
                Return Path.GetFileName(m_path)
            End Get
        End Property
        Public Overrides ReadOnly Property FullName As String
            Get
                Return m_path
            End Get
        End Property
        Public Overrides ReadOnly Property Exists As Boolean
            Get
                Return Directory.Exists(m_path)
            End Get
        End Property
        Friend Overrides ReadOnly Property LastWriteTime As Date
            Get
                Return Directory.GetLastWriteTime(m_path)
            End Get
        End Property
        Public Overrides Sub Create()
            Directory.CreateDirectory(m_path)
        End Sub
        Public Overrides Sub Delete()
            Directory.Delete(m_path, True)
        End Sub
        Public Overrides Function CreateFolder(name As String) As AbstractFolder
            ReceiveFolder(name)
            Return New DiskFolder(Path.Combine(m_path, name))
        End Function

        Friend Overrides Function Items(recursive As Boolean) As List(Of (Rel As String, Item As FileSystemItem))
            Return Directory.EnumerateFileSystemEntries(m_path, "*", If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)).Select(
                Function(p) (p.Substring(m_path.Length + 1).Replace(Path.DirectorySeparatorChar, "/"c),
                             If(Directory.Exists(p), DirectCast(New DiskFolder(p), FileSystemItem), New DiskFile(p)))).ToList()
        End Function
        Friend Overrides Sub ReceiveFolder(rel As String)
            Directory.CreateDirectory(Path.Combine(m_path, rel.Replace("\"c, "/"c).Replace("/"c, Path.DirectorySeparatorChar)))
        End Sub
        ' From a zip, the entry is extracted; from the disk, the file is copied.
        Friend Overrides Function ReceiveFile(source As FileSystemItem, rel As String, replace As Boolean, prog As Progression) As FileSystemItem
            Dim target = Path.Combine(m_path, rel.Replace("/"c, Path.DirectorySeparatorChar))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            Dim zipped = TryCast(source, Xceed.Zip.ZippedFile)
            If zipped IsNot Nothing Then
                zipped.Archive.Extract(zipped, target, replace, prog)
            ElseIf replace OrElse Not File.Exists(target) Then
                File.Copy(source.FullName, target, replace)
                prog.Done += source.Length : prog.Report(source, 0)
            End If
            Return New DiskFile(target)
        End Function
    End Class

    ''' <summary>
    ''' ByteProgression is the only event raised here, whereas Xceed's FileSystemEvents raises
    ''' others too, such as ItemProgression.
    ''' </summary>
    Public Class FileSystemEvents
        Public Event ByteProgression As EventHandler(Of ByteProgressionEventArgs)
        Friend Sub OnByteProgression(e As ByteProgressionEventArgs)
            RaiseEvent ByteProgression(Me, e)
        End Sub
    End Class
End Namespace

Namespace Xceed.Zip
    ''' <summary>
    ''' Any key, or none, is accepted here without a check, whereas the Xceed component will not
    ''' work until a valid key is set.
    ''' </summary>
    Public Class Licenser
        Public Shared Property LicenseKey As String
    End Class

    ''' <summary>
    ''' Compatible is the only method here, whereas Xceed's enum also has WinZipAes.
    ''' </summary>
    Public Enum EncryptionMethod
        Compatible = 0
    End Enum

    Public Enum FolderPersistence
        NotPersisted = 0
        Persisted = 1
    End Enum

    Public Enum SplitNameFormat
        PkZip = 0
        XceedZipActiveX = 1
    End Enum

    ''' <summary>
    ''' Nothing is added to the base events here, so only DefaultDecryptionPassword is ever tried,
    ''' whereas Xceed's ZipEvents can ask the program for a password through
    ''' QueryDecryptionPassword.
    ''' </summary>
    Public Class ZipEvents
        Inherits Xceed.FileSystem.FileSystemEvents
    End Class

    ' A file in an archive; its entry name has "/" between the folders.
    Public Class ZippedFile
        Inherits Xceed.FileSystem.AbstractFile
        Friend ReadOnly Archive As ZipArchive, EntryName As String
        Private ReadOnly m_time As Date, m_length As Long
        Friend Sub New(archive As ZipArchive, entryName As String, time As Date, length As Long)
            Me.Archive = archive : Me.EntryName = entryName : m_time = time : m_length = length
        End Sub
        Public Overrides ReadOnly Property Name As String
            Get
                Return EntryName.Substring(EntryName.LastIndexOf("/"c) + 1)
            End Get
        End Property
        Public Overrides ReadOnly Property FullName As String
            Get
                Return Path.DirectorySeparatorChar & EntryName.Replace("/"c, Path.DirectorySeparatorChar)
            End Get
        End Property
        Public Overrides ReadOnly Property Exists As Boolean
            Get
                Return Archive.Use(Function(z) z.ContainsEntry(EntryName))
            End Get
        End Property
        Friend Overrides ReadOnly Property LastWriteTime As Date
            Get
                Return m_time
            End Get
        End Property
        Friend Overrides ReadOnly Property Length As Long
            Get
                Return m_length
            End Get
        End Property
        Public Overrides Sub Delete()
            Archive.Modify(Sub(z) z.RemoveEntry(EntryName))
        End Sub
    End Class

    ' A folder in an archive: the entries whose names start with its prefix ("" at the root).
    Public Class ZippedFolder
        Inherits Xceed.FileSystem.AbstractFolder
        Friend ReadOnly Archive As ZipArchive, Prefix As String
        Friend Sub New(archive As ZipArchive, prefix As String)
            Me.Archive = If(archive, DirectCast(Me, ZipArchive)) : Me.Prefix = prefix
        End Sub
        Public Overrides ReadOnly Property Name As String
            Get
                Return Path.GetFileName(Prefix.TrimEnd("/"c))
            End Get
        End Property
        Public Overrides ReadOnly Property FullName As String
            Get
                Return Path.DirectorySeparatorChar & Prefix.Replace("/"c, Path.DirectorySeparatorChar)
            End Get
        End Property
        Public Overrides ReadOnly Property Exists As Boolean
            Get
                Return Archive.Use(Function(z) z.EntryFileNames.Any(Function(n) n.StartsWith(Prefix)))
            End Get
        End Property

        Friend Overrides Function Items(recursive As Boolean) As List(Of (Rel As String, Item As Xceed.FileSystem.FileSystemItem))
            Return Archive.Use(Function(z) z.Entries.Where(Function(e) e.FileName.StartsWith(Prefix) AndAlso e.FileName.Length > Prefix.Length).Select(
                Function(e) (e.FileName.Substring(Prefix.Length).TrimEnd("/"c),
                             If(e.IsDirectory, DirectCast(New ZippedFolder(Archive, e.FileName), Xceed.FileSystem.FileSystemItem), New ZippedFile(Archive, e.FileName, e.LastModified, e.UncompressedSize)))).Where(
                Function(i) recursive OrElse Not i.Item1.Contains("/"c)).ToList())
        End Function
        Friend Overrides Sub ReceiveFolder(rel As String)
            Dim name = Prefix & rel.Replace("\"c, "/"c).Trim("/"c) & "/"
            Archive.Modify(Sub(z) If Not z.ContainsEntry(name) Then z.AddDirectoryByName(name))
        End Sub
        Public Overrides Function CreateFolder(name As String) As Xceed.FileSystem.AbstractFolder
            If Archive.DefaultFolderPersistence = FolderPersistence.Persisted Then ReceiveFolder(name)
            Return New ZippedFolder(Archive, Prefix & name.Replace("\"c, "/"c).Trim("/"c) & "/")
        End Function
        Friend Overrides Function ReceiveFile(source As Xceed.FileSystem.FileSystemItem, rel As String, replace As Boolean, prog As Xceed.FileSystem.Progression) As Xceed.FileSystem.FileSystemItem
            Return Archive.Add(source, Prefix & rel, replace, prog)
        End Function
        Friend Overrides Sub AfterWrite(action As Action)
            Archive.AfterWrite(action)
        End Sub
        Friend Overrides Sub Batch(action As Action)
            Archive.BeginUpdate()
            Try
                action()
            Finally
                Archive.EndUpdate()
            End Try
        End Sub
    End Class

    Public Class ZipArchive
        Inherits ZippedFolder
        Public Property DefaultCompressionMethod As Xceed.Compression.CompressionMethod = Xceed.Compression.CompressionMethod.Deflated
        Public Property DefaultCompressionLevel As Xceed.Compression.CompressionLevel = Xceed.Compression.CompressionLevel.Normal
        Public Property DefaultEncryptionMethod As EncryptionMethod
        Public Property DefaultEncryptionPassword As String
        Public Property DefaultDecryptionPassword As String
        Public Property DefaultFolderPersistence As FolderPersistence = FolderPersistence.Persisted
        Public Property SplitSize As Long
        Public Property SplitNameFormat As SplitNameFormat

        Friend Const InvalidPassword As String = "Invalid decryption Password"
        Private ReadOnly m_path As String
        Private m_zip As ZipFile, m_work As String, m_updates As Integer, m_dirty As Boolean
        Private ReadOnly m_later As New List(Of Action)
        ' What a pending entry is written from and whose progression it reports to.
        Private ReadOnly m_sources As New Dictionary(Of ZipEntry, (Prog As Xceed.FileSystem.Progression, Item As Xceed.FileSystem.FileSystemItem))
        Private m_extracting As (Prog As Xceed.FileSystem.Progression, Item As Xceed.FileSystem.FileSystemItem)

        Public Sub New(zipFile As Xceed.FileSystem.AbstractFile)
            MyBase.New(Nothing, "")
            m_path = zipFile.FullName
        End Sub
        Public Overrides ReadOnly Property Name As String
            Get
                Return Path.GetFileName(m_path)
            End Get
        End Property
        Public Overrides ReadOnly Property FullName As String
            Get
                Return m_path
            End Get
        End Property
        Public Overrides ReadOnly Property Exists As Boolean
            Get
                Return File.Exists(m_path)
            End Get
        End Property

        Public Sub BeginUpdate()
            If m_updates = 0 Then Open()
            m_updates += 1
        End Sub
        Public Sub EndUpdate()
            m_updates -= 1
            If m_updates = 0 Then Close(True)
        End Sub

        ' Reads with the archive open during an update, or opens it for the call.
        Friend Function Use(Of T)(f As Func(Of ZipFile, T)) As T
            If m_zip IsNot Nothing Then Return f(m_zip)
            Open()
            Try
                Return f(m_zip)
            Finally
                Close(False)
            End Try
        End Function
        ' Changes the archive; outside an update it is written at once.
        Friend Sub Modify(change As Action(Of ZipFile))
            Dim own = m_zip Is Nothing, ok = False
            If own Then Open()
            Try
                change(m_zip) : m_dirty = True : ok = True
            Finally
                If own Then Close(ok)
            End Try
        End Sub
        Friend Overrides Sub AfterWrite(action As Action)
            If m_zip Is Nothing Then action() Else m_later.Add(action)
        End Sub

        Friend Function Add(source As Xceed.FileSystem.FileSystemItem, name As String, replace As Boolean, prog As Xceed.FileSystem.Progression) As Xceed.FileSystem.FileSystemItem
            Modify(Sub(z)
                       If z.ContainsEntry(name) Then
                           If Not replace Then Return
                           z.RemoveEntry(name)
                       End If
                       Dim e = z.AddFile(source.FullName, "")
                       e.FileName = name
                       e.CompressionMethod = If(DefaultCompressionMethod = Xceed.Compression.CompressionMethod.Stored, CompressionMethod.None, CompressionMethod.Deflate)
                       e.CompressionLevel = CType(CInt(DefaultCompressionLevel), Ionic.Zlib.CompressionLevel)
                       If DefaultEncryptionMethod = EncryptionMethod.Compatible AndAlso Not String.IsNullOrEmpty(DefaultEncryptionPassword) Then
                           e.Password = DefaultEncryptionPassword : e.Encryption = EncryptionAlgorithm.PkzipWeak
                       End If
                       m_sources(e) = (prog, source)
                   End Sub)
            Return New ZippedFile(Me, name, File.GetLastWriteTime(source.FullName), source.Length)
        End Function

        ' A wrong password comes out as FileSystemInternalException around "Invalid decryption Password".
        Friend Sub Extract(item As ZippedFile, target As String, replace As Boolean, prog As Xceed.FileSystem.Progression)
            If File.Exists(target) AndAlso Not replace Then Return
            Use(Function(z)
                    Dim e = z(item.EntryName)
                    m_extracting = (prog, item)
                    Try
                        Using fs = File.Create(target & "~")
                            If e.UsesEncryption Then e.ExtractWithPassword(fs, DefaultDecryptionPassword) Else e.Extract(fs)
                        End Using
                    Catch ex As Exception
                        File.Delete(target & "~")
                        If e.UsesEncryption AndAlso (TypeOf ex Is BadPasswordException OrElse TypeOf ex Is BadCrcException OrElse TypeOf ex Is Ionic.Zlib.ZlibException) Then
                            Throw New Xceed.FileSystem.FileSystemInternalException("Could not extract " & item.EntryName & ".", New Exception(InvalidPassword, ex))
                        End If
                        Throw
                    End Try
                    File.Delete(target)
                    File.Move(target & "~", target)
                    File.SetLastWriteTime(target, e.LastModified)
                    prog.Done += e.UncompressedSize : prog.Report(item, 0)
                    Return True
                End Function)
        End Sub

        Private Sub Open()
            m_work = Path.Combine(Path.GetDirectoryName(m_path), "~zip" & Path.GetRandomFileName())
            Dim parts = SplitParts()
            If Not File.Exists(m_path) OrElse New FileInfo(m_path).Length = 0 Then
                m_zip = New ZipFile()
            ElseIf parts.Count = 1 Then
                m_zip = ZipFile.Read(m_path)
            Else
                ' DotNetZip reads a split archive from name.z01, .z02 ... and name.zip, the last part.
                Directory.CreateDirectory(m_work)
                For i = 1 To parts.Count
                    File.Copy(parts(i - 1), Path.Combine(m_work, "in" & If(i = parts.Count, ".zip", ".z" & i.ToString("00"))))
                Next
                m_zip = ZipFile.Read(Path.Combine(m_work, "in.zip"))
            End If
            m_zip.ParallelDeflateThreshold = -1
            AddHandler m_zip.SaveProgress, AddressOf OnSave
            AddHandler m_zip.ExtractProgress, AddressOf OnExtract
        End Sub

        Private Sub Close(save As Boolean)
            Try
                If save AndAlso m_dirty Then
                    Directory.CreateDirectory(m_work)
                    If SplitSize > 0 Then m_zip.MaxOutputSegmentSize64 = Math.Max(65536, SplitSize)
                    m_zip.Save(Path.Combine(m_work, "out.zip"))
                    Dim n = If(SplitSize > 0, m_zip.NumberOfSegmentsForMostRecentSave, 1)
                    m_zip.Dispose() : m_zip = Nothing
                    For Each p In SplitParts()
                        File.Delete(p)
                    Next
                    Dim stem = PartStem()
                    For i = 1 To n
                        Dim dest = If(If(SplitNameFormat = SplitNameFormat.XceedZipActiveX, i = 1, i = n), m_path, stem & i.ToString("00"))
                        File.Move(Path.Combine(m_work, "out" & If(i = n, ".zip", ".z" & i.ToString("00"))), dest)
                    Next
                    For Each a In m_later
                        a()
                    Next
                End If
            Finally
                If m_zip IsNot Nothing Then m_zip.Dispose()
                m_zip = Nothing : m_dirty = False : m_later.Clear() : m_sources.Clear()
                If Directory.Exists(m_work) Then Directory.Delete(m_work, True)
            End Try
        End Sub

        ' The files of the archive on disk, first part first: one, unless it was written split.
        Private Function SplitParts() As List(Of String)
            Dim parts As New List(Of String) From {m_path}
            Dim stem = PartStem()
            Dim pkZip = Not m_path.EndsWith(".z01", StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(stem & "01")
            Dim i = If(pkZip, 1, 2)
            While File.Exists(stem & i.ToString("00"))
                parts.Insert(i - 1, stem & i.ToString("00"))
                i += 1
            End While
            Return parts
        End Function

        ' The archive's name without its extension, then ".z" (for ".z02" and so on).
        Private Function PartStem() As String
            Return m_path.Substring(0, m_path.Length - Path.GetExtension(m_path).Length) & ".z"
        End Function

        Private Sub OnSave(sender As Object, e As SaveProgressEventArgs)
            Dim src As (Prog As Xceed.FileSystem.Progression, Item As Xceed.FileSystem.FileSystemItem) = Nothing
            If e.CurrentEntry Is Nothing OrElse Not m_sources.TryGetValue(e.CurrentEntry, src) Then Return
            If e.EventType = ZipProgressEventType.Saving_EntryBytesRead Then
                src.Prog.Report(src.Item, e.BytesTransferred)
            ElseIf e.EventType = ZipProgressEventType.Saving_AfterWriteEntry Then
                src.Prog.Done += src.Item.Length : src.Prog.Report(src.Item, 0)
            End If
        End Sub

        Private Sub OnExtract(sender As Object, e As ExtractProgressEventArgs)
            If e.EventType = ZipProgressEventType.Extracting_EntryBytesWritten AndAlso m_extracting.Prog IsNot Nothing Then
                m_extracting.Prog.Report(m_extracting.Item, e.BytesTransferred)
            End If
        End Sub
    End Class
End Namespace
