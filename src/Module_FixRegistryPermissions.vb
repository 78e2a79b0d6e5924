Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Microsoft.Win32

''' <summary>
''' Finds the current user's common registry keys that refuse to open for writing, and repairs each
''' by taking ownership and granting the user full control.
''' </summary>
Module Module_FixRegistryPermissions

    Private ReadOnly CommonKeys As String() = {
        "Software",
        "Environment",
        "Control Panel",
        "Software\Classes",
        "Software\Microsoft\Windows\CurrentVersion\Run",
        "Software\Microsoft\Windows\CurrentVersion\Explorer"
    }

    ''' <summary>
    ''' False when the existing key refuses to open for writing.
    ''' </summary>
    Private Function IsWritable(keyName As String) As Boolean
        Try
            Using key = Registry.CurrentUser.OpenSubKey(keyName, True)
            End Using
            Return True
        Catch ex As Exception When TypeOf ex Is SecurityException OrElse TypeOf ex Is UnauthorizedAccessException
            Return False
        End Try
    End Function

    Private Function TakeOwnershipAndGrantFullControl(keyName As String) As Boolean
        Try
            Dim user = WindowsIdentity.GetCurrent().User
            Using key = Registry.CurrentUser.OpenSubKey(keyName, RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.TakeOwnership)
                Dim owner As New RegistrySecurity()
                owner.SetOwner(user)
                key.SetAccessControl(owner)
            End Using
            Using key = Registry.CurrentUser.OpenSubKey(keyName, RegistryKeyPermissionCheck.ReadWriteSubTree, RegistryRights.ReadPermissions Or RegistryRights.ChangePermissions)
                Dim security = key.GetAccessControl()
                security.AddAccessRule(New RegistryAccessRule(user, RegistryRights.FullControl, InheritanceFlags.ContainerInherit, PropagationFlags.None, AccessControlType.Allow))
                key.SetAccessControl(security)
            End Using
            Return IsWritable(keyName)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Item1 is the number of keys found refusing write access, Item2 the number repaired.
    ''' repairing is called once, before the first repair, when anything was found.
    ''' </summary>
    Public Function DetectAndRepairRegistryPermissions(repairing As Action, log As Action(Of String)) As (Integer, Integer)
        Return DetectAndRepair(CommonKeys, "HKCU registry", AddressOf IsWritable, AddressOf TakeOwnershipAndGrantFullControl, log, repairing)
    End Function

End Module
