' Stand-in for the one WMI call SyneTec makes: GetObject("winmgmts:...") and ExecQuery on
' Win32_LogicalDisk. It lies in the program's namespace, so VB's name lookup finds this GetObject
' before Microsoft.VisualBasic's, and answers from this machine's mounts (/proc/mounts): a drive
' whose mount has a network source gives "\\server\share" as its ProviderName.
Namespace SyneTec
    Public Module WmiStandIn
        Public Function GetObject(path As String) As Object
            If Not path.StartsWith("winmgmts:", StringComparison.OrdinalIgnoreCase) Then Return Microsoft.VisualBasic.Interaction.GetObject(path)
            Return New WmiService()
        End Function
    End Module

    Public Class WmiService
        ''' <summary>Answers "Select * From Win32_LogicalDisk Where DeviceId = 'X:'".</summary>
        Public Function ExecQuery(query As String) As List(Of LogicalDisk)
            Dim m = Text.RegularExpressions.Regex.Match(query, "DeviceId\s*=\s*'([^']*)'", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim disks As New List(Of LogicalDisk)
            If m.Success Then disks.Add(LogicalDisk.FromMounts(m.Groups(1).Value))
            Return disks
        End Function
    End Class

    Public Class LogicalDisk
        Public Property DeviceId As String
        Public Property ProviderName As String = ""

        ''' <summary>The disk of the mount that holds the drive's folder.</summary>
        Friend Shared Function FromMounts(deviceId As String) As LogicalDisk
            Dim sFull = IO.Path.GetFullPath(deviceId.Replace("\", "/"))
            Dim sBest = "", sSource = "", sType = ""
            For Each line In IO.File.ReadAllLines("/proc/mounts")
                Dim f = line.Split(" "c)
                Dim sMount = f(1).Replace("\040", " ")
                If (sFull = sMount OrElse sFull.StartsWith(sMount.TrimEnd("/"c) & "/")) AndAlso sMount.Length >= sBest.Length Then
                    sBest = sMount : sSource = f(0) : sType = f(2)
                End If
            Next
            Dim disk As New LogicalDisk With {.DeviceId = deviceId}
            If sType.StartsWith("nfs") OrElse sType = "cifs" OrElse sType = "smb3" OrElse sType = "fuse.sshfs" Then
                ' "//server/share" (cifs) or "server:/path" (nfs, sshfs)
                Dim s = sSource.TrimStart("/"c).Replace(":/", "/").Replace(":", "/")
                disk.ProviderName = "\\" & s.Replace("/", "\")
            End If
            Return disk
        End Function
    End Class
End Namespace
