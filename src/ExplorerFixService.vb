Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Detects and repairs the File Explorer and Shell faults that strTipCheckExplorerShell lists:
''' an invalid LaunchTo, missing Home and Quick Access namespace entries, changed folder open
''' associations, IFEO hijacks on explorer, cmd and regedit, and broken taskbar pinned shortcuts.
''' </summary>
Public Class ExplorerFixService

    ''' <summary>
    ''' A full path with the hive name, as Registry.GetValue and SetValue need. IfeoKey is relative
    ''' to LocalMachine, and a program name is appended to it.
    ''' </summary>
    Private Const AdvancedKey As String = "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\Advanced"
    Private Const IfeoKey As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Image File Execution Options\"

    ''' <summary>
    ''' The Home and Quick Access entries, restored with this default value where missing.
    ''' </summary>
    Private Shared ReadOnly NamespaceEntries As (Root As RegistryKey, Key As String, Value As String)() = {
        (Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Desktop\NameSpace_36354489\{f874310e-b6b7-47dc-bc84-b9e6b38f5903}", "CLSID_MSGraphHomeFolder"),
        (Registry.ClassesRoot, "CLSID\{679f85cb-0220-4080-b29b-5540cc05aab6}", "Quick access")
    }

    ''' <summary>
    ''' Windows' defaults of the folder open associations, put back where missing or changed.
    ''' </summary>
    Private Shared ReadOnly FolderAssociations As (Key As String, Name As String, Value As String)() = {
        ("Folder\shell\open\command", "", "%SystemRoot%\Explorer.exe"),
        ("Folder\shell\open\command", "DelegateExecute", "{11dbb47c-a525-400b-9e80-a54615a090c0}"),
        ("Directory\shell", "", "none")
    }

    ''' <summary>
    ''' Each check records its faults and fixes through Repair. Taskbar shortcuts only add
    ''' advisories. Explorer is restarted once, at the end, and only if some repair applied.
    ''' </summary>
    Public Shared Function DetectAndFix() As ExplorerFixResult
        Dim result As New ExplorerFixResult()

        ' GetValue gives Nothing when the key or the value is missing, and an absent LaunchTo is
        ' left alone. A present value must parse to 1, 2 or 3; for example "0", "7" or text is
        ' replaced with DWord 1.
        Dim launchTo = Registry.GetValue(AdvancedKey, "LaunchTo", Nothing)
        Dim launchToNumber As Integer
        If launchTo IsNot Nothing AndAlso Not (Integer.TryParse(launchTo.ToString(), launchToNumber) AndAlso launchToNumber >= 1 AndAlso launchToNumber <= 3) Then
            Repair(result, $"Invalid LaunchTo: {launchTo}", "LaunchTo set to 1", Sub() Registry.SetValue(AdvancedKey, "LaunchTo", 1, RegistryValueKind.DWord))
        End If

        For Each entry In NamespaceEntries
            ' Only the key's existence is checked, not its value. The read-only key is closed
            ' before any repair reopens it.
            Using key = entry.Root.OpenSubKey(entry.Key)
                If key IsNot Nothing Then Continue For
            End Using
            Repair(result, $"Missing shell namespace entry: {entry.Root.Name}\{entry.Key}", $"Restored {entry.Root.Name}\{entry.Key}",
                   Sub()
                       ' CreateSubKey also creates missing parent keys, then the empty name sets
                       ' the key's default value.
                       Using key = entry.Root.CreateSubKey(entry.Key)
                           key.SetValue("", entry.Value)
                       End Using
                   End Sub)
        Next

        For Each association In FolderAssociations
            Dim current As String
            Using key = Registry.ClassesRoot.OpenSubKey(association.Key)
                ' DoNotExpandEnvironmentNames keeps the stored text raw, so the issue message
                ' shows exactly what is in the registry.
                current = key?.GetValue(association.Name, Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames)?.ToString()
            End Using
            ' Both sides are expanded before a case-insensitive compare, so
            ' "C:\Windows\explorer.exe" matches "%SystemRoot%\Explorer.exe" when SystemRoot is
            ' C:\Windows.
            If current IsNot Nothing AndAlso String.Equals(Environment.ExpandEnvironmentVariables(current), Environment.ExpandEnvironmentVariables(association.Value), StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim valueName = $"HKEY_CLASSES_ROOT\{association.Key} {If(association.Name = "", "(Default)", association.Name)}"
            Repair(result, $"{valueName} is {If(current Is Nothing, "missing", $"""{current}""")}", $"{valueName} set to ""{association.Value}""",
                   Sub()
                       Using key = Registry.ClassesRoot.CreateSubKey(association.Key)
                           ' A value containing "%" is written as ExpandString so the variable
                           ' still resolves, as for the Explorer.exe command. The others are plain
                           ' strings.
                           key.SetValue(association.Name, association.Value, If(association.Value.Contains("%"), RegistryValueKind.ExpandString, RegistryValueKind.String))
                       End Using
                   End Sub)
        Next

        For Each program In {"explorer.exe", "cmd.exe", "regedit.exe"}
            Dim debugger As Object
            Using key = Registry.LocalMachine.OpenSubKey(IfeoKey & program)
                debugger = key?.GetValue("Debugger")
            End Using
            ' Any Debugger value, whatever it holds, counts as a hijack.
            If debugger Is Nothing Then Continue For
            Repair(result, $"IFEO hijack on {program}: Debugger = {debugger}", $"Removed the Debugger of {program}",
                   Sub()
                       ' The key is opened writable only here, inside the repair, so a refused
                       ' open or delete is recorded by Repair as a failed fix.
                       Using key = Registry.LocalMachine.OpenSubKey(IfeoKey & program, True)
                           key.DeleteValue("Debugger")
                       End Using
                   End Sub)
        Next

        Dim pinned = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Internet Explorer", "Quick Launch", "User Pinned", "TaskBar")
        ' Pinned shortcuts are only inspected: an empty or unreadable .lnk adds an advisory and is
        ' neither changed nor a reason to restart Explorer.
        If Directory.Exists(pinned) Then
            For Each shortcut In Directory.GetFiles(pinned, "*.lnk")
                Try
                    Using stream = File.OpenRead(shortcut)
                        If stream.Length = 0 Then result.Advisories.Add($"Empty taskbar pinned shortcut: {shortcut}")
                    End Using
                Catch ex As Exception
                    result.Advisories.Add($"Unreadable taskbar pinned shortcut: {shortcut} ({ex.Message})")
                End Try
            Next
        End If

        If result.NeedsExplorerRestart Then WMPCL.RefreshSettings.RestartExplorer()
        Return result
    End Function

    ''' <summary>
    ''' Records the issue and applies its repair; a repair that fails leaves the issue unfixed.
    ''' </summary>
    Private Shared Sub Repair(result As ExplorerFixResult, issue As String, fix As String, apply As Action)
        ' The issue is recorded before the attempt, so a failed repair leaves two DetectedIssues
        ' entries for one fault. AppliedFixes and the restart flag are set only after apply
        ' returns normally.
        result.DetectedIssues.Add(issue)
        Try
            apply()
            result.AppliedFixes.Add(fix)
            result.NeedsExplorerRestart = True
        Catch ex As Exception
            result.DetectedIssues.Add($"{fix} failed: {ex.Message}")
        End Try
    End Sub

End Class
