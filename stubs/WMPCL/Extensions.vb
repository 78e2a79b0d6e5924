' Stand-in for WMPCL (continued): the helpers that only frmMain.AsyncChecks.vb calls, each with the
' plainest body that does what its name says.
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports Microsoft.Win32

Public Class RegistryExtension
    Public Shared Sub SetRegistry(keyName As String, valueName As String, value As String)
        Registry.SetValue(keyName, valueName, value)
    End Sub

    ''' <summary>
    ''' True when each program-launching extension names a file type.
    ''' </summary>
    Public Shared ReadOnly Property AllFileAssociationOK As Boolean
        Get
            For Each extension In {".exe", ".com", ".bat", ".cmd", ".lnk"}
                If String.IsNullOrEmpty(TryCast(Registry.GetValue("HKEY_CLASSES_ROOT\" & extension, "", Nothing), String)) Then Return False
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True when the user's registry can be opened for writing.
    ''' </summary>
    Public Shared Function CheckRegistry() As Boolean
        Try
            Using key = Registry.CurrentUser.OpenSubKey("Software", True)
                Return key IsNot Nothing
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the "Open with" entry of unknown file types exists.
    ''' </summary>
    Public Shared ReadOnly Property OpenWithIsShow As Boolean
        Get
            Using key = Registry.ClassesRoot.OpenSubKey("Unknown\shell\openas")
                Return key IsNot Nothing
            End Using
        End Get
    End Property
End Class

Public Class WebExtension
    ''' <summary>
    ''' Writes an .asmx file that points the web service at its class.
    ''' </summary>
    Public Shared Function SetAsmx(path As String, className As String, codeBehind As String) As Boolean
        Try
            File.WriteAllText(path, $"<%@ WebService Language=""VB"" CodeBehind=""{codeBehind}"" Class=""{className}"" %>")
            Return True
        Catch
            Return False
        End Try
    End Function
End Class

Public Class ComputerExtension
    Public Shared ReadOnly Property IsJoinedInDomainController As Boolean
        Get
            Return IPGlobalProperties.GetIPGlobalProperties().DomainName <> ""
        End Get
    End Property

    ''' <summary>
    ''' True when the domain's name resolves.
    ''' </summary>
    Public Shared ReadOnly Property IsDomainControllerConnected As Boolean
        Get
            Try
                Return Dns.GetHostAddresses(IPGlobalProperties.GetIPGlobalProperties().DomainName).Length > 0
            Catch
                Return False
            End Try
        End Get
    End Property
End Class

Public Class ShellExecute
    ''' <summary>
    ''' Drops the user's taskbar layout so Explorer rebuilds its default one.
    ''' </summary>
    Public Shared Sub SetTaskBarOrStartMenuAsDefault()
        Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Windows\CurrentVersion\Explorer\Taskband", False)
        RefreshSettings.RestartExplorer()
    End Sub
End Class

Public Class CommonExtension
    Public Shared Function TestFileCreatable(path As String) As Boolean
        Try
            File.WriteAllText(path, "")
            File.Delete(path)
            Return True
        Catch
            Return False
        End Try
    End Function
End Class

Public Module DirectoryChecks
    ''' <summary>
    ''' Throws when a fixed drive is not ready.
    ''' </summary>
    Public Sub CheckEntireHardDiskDrive()
        For Each drive In DriveInfo.GetDrives()
            If drive.DriveType = DriveType.Fixed AndAlso Not drive.IsReady Then Throw New IOException($"Drive {drive.Name} is not ready.")
        Next
    End Sub

    ''' <summary>
    ''' Throws when one of the user's common folders does not resolve to an existing folder.
    ''' </summary>
    Public Sub CheckResolveDirectory()
        For Each folder In {Environment.SpecialFolder.Desktop, Environment.SpecialFolder.MyDocuments, Environment.SpecialFolder.ApplicationData}
            Dim path = Environment.GetFolderPath(folder)
            If Not Directory.Exists(path) Then Throw New DirectoryNotFoundException($"{folder}: {path}")
        Next
    End Sub

    ''' <summary>
    ''' Throws when the temporary folder does not exist.
    ''' </summary>
    Public Sub CheckVirtualDirectory()
        If Not Directory.Exists(Path.GetTempPath()) Then Throw New DirectoryNotFoundException(Path.GetTempPath())
    End Sub
End Module
