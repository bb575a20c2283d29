' Stand-in for the maker's network helper VALRETIANetwork: tells whether a path lies on the network
' and gives its UNC form. Network paths are UNC paths (\\server\share or //server/share) and paths
' below a mounted network share (CIFS/SMB or NFS, as listed in /proc/mounts).

''' <summary>
''' Network path helpers.
''' </summary>
Public Class VALRETIANetwork

    Private Shared ReadOnly NetworkFileSystems As String() = {"cifs", "smb3", "smbfs", "nfs", "nfs4"}

    Public Shared Function IsNetworkPath(ByVal Path As String) As Boolean
        Dim UNCPath As String = GetUNCPath(Path)
        Return UNCPath IsNot Nothing AndAlso (UNCPath.StartsWith("\\") OrElse UNCPath.StartsWith("//"))
    End Function

    ''' <summary>
    ''' A path below a network mount becomes "\\server\share\rest"; any other path comes back as given.
    ''' </summary>
    Public Shared Function GetUNCPath(ByVal Path As String) As String
        If String.IsNullOrEmpty(Path) OrElse Path.StartsWith("\\") OrElse Path.StartsWith("//") Then Return Path
        If Not IO.File.Exists("/proc/mounts") Then Return Path
        Dim FullPath As String = IO.Path.GetFullPath(Path).TrimEnd("/"c)
        Dim Source As String = Nothing
        Dim MountPoint As String = ""
        ' A mount line is "source mountpoint type options ..."; the deepest matching mount wins.
        For Each Line As String In IO.File.ReadAllLines("/proc/mounts")
            Dim Fields As String() = Line.Split(" "c)
            If Fields.Length < 3 OrElse Array.IndexOf(NetworkFileSystems, Fields(2)) < 0 Then Continue For
            Dim Mount As String = Fields(1).TrimEnd("/"c)
            If (FullPath = Mount OrElse FullPath.StartsWith(Mount & "/")) AndAlso Mount.Length >= MountPoint.Length Then
                Source = Fields(0)
                MountPoint = Mount
            End If
        Next
        If Source Is Nothing Then Return Path
        ' "//server/share" (CIFS) and "server:/export" (NFS) both give \\server\share.
        Return ("\\" & Source.Replace(":/", "/").TrimStart("/"c) & FullPath.Substring(MountPoint.Length)).Replace("/"c, "\"c)
    End Function

End Class
