' Stand-in for the Xceed Zip for .NET components (Xceed.Zip, Xceed.FileSystem, Xceed.Compression):
' only the members SyneTec calls. The zip work is handed on to DotNetZip.
Namespace Xceed.Compression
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
                Return CInt(Processed * 100 \ Total)
            End Get
        End Property
    End Class

    Public Class ByteProgressionEventArgs
        Inherits EventArgs
        Public Property CurrentItem As FileSystemItem
        Public Property AllFilesBytes As New ByteProgressionInfo
    End Class

    Public MustInherit Class Filter
    End Class

    Public Class NameFilter
        Inherits Filter
        Public Sub New(mask As String)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class DateTimeFilter
        Inherits Filter
        Public Sub New(minDate As Date, maxDate As Date)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class NotFilter
        Inherits Filter
        Public Sub New(filter As Filter)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public MustInherit Class FileSystemItem
        Public Overridable ReadOnly Property Name As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Overridable ReadOnly Property FullName As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Overridable ReadOnly Property Exists As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Overridable Sub Create()
            Throw New NotImplementedException()
        End Sub
        Public Overridable Sub Delete()
            Throw New NotImplementedException()
        End Sub
        Public Overridable Function CopyTo(destination As AbstractFolder, replaceExistingFiles As Boolean) As FileSystemItem
            Throw New NotImplementedException()
        End Function
        Public Overridable Function MoveTo(destination As AbstractFolder, replaceExistingFiles As Boolean) As FileSystemItem
            Throw New NotImplementedException()
        End Function
    End Class

    Public MustInherit Class AbstractFile
        Inherits FileSystemItem
    End Class

    Public MustInherit Class AbstractFolder
        Inherits FileSystemItem
        Public Overridable Function CreateFolder(name As String) As AbstractFolder
            Throw New NotImplementedException()
        End Function
        Public Overridable Function GetFiles(recursive As Boolean, ParamArray filters As Object()) As AbstractFile()
            Throw New NotImplementedException()
        End Function
        Public Overridable Sub CopyFilesTo(events As Object, userData As Object, destination As AbstractFolder, recursive As Boolean, replaceExistingFiles As Boolean, ParamArray filters As Object())
            Throw New NotImplementedException()
        End Sub
        Public Overridable Sub CopyItemsTo(events As Object, userData As Object, destination As AbstractFolder, recursive As Boolean, replaceExistingFiles As Boolean, ParamArray filters As Object())
            Throw New NotImplementedException()
        End Sub
        Public Overridable Sub CopyItemsTo(destination As AbstractFolder, recursive As Boolean, replaceExistingFiles As Boolean)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class DiskFile
        Inherits AbstractFile
        Public Sub New(fullName As String)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class DiskFolder
        Inherits AbstractFolder
        Public Sub New(fullName As String)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class FileSystemEvents
        Public Event ByteProgression As EventHandler(Of ByteProgressionEventArgs)
    End Class
End Namespace

Namespace Xceed.Zip
    Public Class Licenser
        Public Shared Property LicenseKey As String
    End Class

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

    Public Class ZipEvents
        Inherits Xceed.FileSystem.FileSystemEvents
    End Class

    Public Class ZippedFolder
        Inherits Xceed.FileSystem.AbstractFolder
    End Class

    Public Class ZipArchive
        Inherits Xceed.FileSystem.AbstractFolder
        Public Property DefaultCompressionMethod As Xceed.Compression.CompressionMethod
        Public Property DefaultCompressionLevel As Xceed.Compression.CompressionLevel
        Public Property DefaultEncryptionMethod As EncryptionMethod
        Public Property DefaultEncryptionPassword As String
        Public Property DefaultDecryptionPassword As String
        Public Property DefaultFolderPersistence As FolderPersistence
        Public Property SplitSize As Long
        Public Property SplitNameFormat As SplitNameFormat

        Public Sub New(zipFile As Xceed.FileSystem.AbstractFile)
            Throw New NotImplementedException()
        End Sub
        Public Sub BeginUpdate()
            Throw New NotImplementedException()
        End Sub
        Public Sub EndUpdate()
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
