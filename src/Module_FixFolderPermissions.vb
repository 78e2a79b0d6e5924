Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal

''' <summary>
''' Finds the current user's common folders that refuse the user access, and repairs each by taking
''' ownership and granting the user full control.
''' </summary>
Module Module_FixFolderPermissions

    ''' <summary>
    ''' The user's common folders that exist, each once.
    ''' </summary>
    Private Function CommonFolders() As List(Of String)
        Dim profile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        Dim folders = {"Desktop", "Documents", "Downloads", "Pictures", "Videos", "Music"}.Select(Function(name) Path.Combine(profile, name)).ToList()
        For Each folder In {Environment.SpecialFolder.Desktop, Environment.SpecialFolder.MyDocuments, Environment.SpecialFolder.MyPictures, Environment.SpecialFolder.MyVideos, Environment.SpecialFolder.MyMusic, Environment.SpecialFolder.ApplicationData, Environment.SpecialFolder.LocalApplicationData}
            folders.Add(Environment.GetFolderPath(folder))
        Next
        Return folders.Where(Function(folder) folder <> "" AndAlso Directory.Exists(folder)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' False when listing the folder, or creating and deleting a file in it, is refused.
    ''' </summary>
    Private Function IsAccessible(folder As String) As Boolean
        Try
            Directory.GetFileSystemEntries(folder)
            Dim probe = Path.Combine(folder, $"~1ClickFixer_{Guid.NewGuid():N}.tmp")
            File.WriteAllText(probe, "")
            File.Delete(probe)
            Return True
        Catch ex As UnauthorizedAccessException
            Return False
        End Try
    End Function

    Private Function TakeOwnershipAndGrantFullControl(folder As String) As Boolean
        Try
            Dim user = WindowsIdentity.GetCurrent().User
            Dim owner As New DirectorySecurity()
            owner.SetOwner(user)
            Directory.SetAccessControl(folder, owner)
            Dim security = Directory.GetAccessControl(folder)
            security.AddAccessRule(New FileSystemAccessRule(user, FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow))
            Directory.SetAccessControl(folder, security)
            Return IsAccessible(folder)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Item1 is the number of folders found refusing access, Item2 the number repaired. repairing
    ''' is called once, before the first repair, when anything was found.
    ''' </summary>
    Public Function DetectAndRepairFolderPermissions(log As Action(Of String), repairing As Action) As (Integer, Integer)
        Return DetectAndRepair(CommonFolders(), "Folder", AddressOf IsAccessible, AddressOf TakeOwnershipAndGrantFullControl, log, repairing)
    End Function

End Module
