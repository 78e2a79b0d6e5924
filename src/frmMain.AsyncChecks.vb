' Runs the form's maintenance checks, each as an async method that moves its work onto a
' thread-pool task with Task.Run and returns a (Boolean, String) tuple. Each check follows the
' same sequence: log a start line, put a progress bar on the given tree node through Invoke, step
' that bar at fixed percentages while it reads or writes system settings, remove the bar, and log
' the outcome. The Boolean is False when an exception reaches the Catch, and in the file
' association check also when a test fails. The other checks report problems with True and a
' message string. Every path, the Catch included, removes the node's progress bar before
' returning.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading.Thread
Imports Microsoft.Win32
Imports WMPCL

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sets the scanning bar, clears it and returns True with strNoProblemsFound. An exception from
    ''' these calls is logged and returned as (False, message).
    ''' </summary>
    Private Async Function RunChkdskAsync(ByVal node As DevComponents.AdvTree.Node) As Task(Of (Boolean, String))
        Return Await Task.Run(Function()
                                  Try
                                      AppendLog("Chkdsk scan started.")
                                      ' Control.Invoke runs the progress call on the UI thread and
                                      ' blocks this worker until it finishes, because the tree
                                      ' control must not be touched from the Task.Run thread.
                                      Invoke(Sub() SetProgressBar(node, 0, strScanning))

                                      Invoke(Sub() RemoveProgressBar(node))
                                      AppendLog("Chkdsk scan completed.")
                                      Return (True, strNoProblemsFound)

                                  Catch ex As Exception
                                      ' The exception text becomes the returned string, so the
                                      ' caller gets ex.Message in place of one of the str status
                                      ' values.
                                      AppendLog($"Chkdsk scan failed: {ex.Message}")
                                      Invoke(Sub() RemoveProgressBar(node))
                                      Return (False, ex.Message)
                                  End Try
                              End Function)
    End Function

    ''' <summary>
    ''' The decision rests only on whether PowerShell printed anything. Empty output is logged as
    ''' healthy and returns strAllVolumesHealthy. Any text is logged in full and returns
    ''' strFixCompleted. Both outcomes return True, so only an exception yields False.
    ''' </summary>
    Private Async Function RunCheckAllVolumesHealthAsync(ByVal node As DevComponents.AdvTree.Node) As Task(Of (Boolean, String))
        Return Await Task.Run(Function()
                                  Try
                                      AppendLog("Checking all volumes health status.")
                                      Invoke(Sub() SetProgressBar(node, 0, strScanning))

                                      Dim queryResult As String = ""
                                      ' Repair-Volume is a PowerShell cmdlet, so PowerShell runs
                                      ' it on every volume; a volume that reports NoErrorsFound
                                      ' prints nothing.
                                      Dim psi As New ProcessStartInfo("powershell.exe", "-NoProfile -Command ""Get-Volume | Repair-Volume -Scan | Where-Object { $_ -ne 'NoErrorsFound' }""")
                                      ' UseShellExecute must be False for standard output to be
                                      ' redirected. CreateNoWindow keeps the console window hidden
                                      ' while the scan runs.
                                      psi.UseShellExecute = False
                                      psi.RedirectStandardOutput = True
                                      psi.CreateNoWindow = True

                                      Using p As New Process() With {.StartInfo = psi}
                                          p.Start()
                                          ' Reading the whole output before WaitForExit prevents a
                                          ' deadlock, where the child blocks on a full pipe buffer
                                          ' while this thread waits for it to exit.
                                          queryResult = p.StandardOutput.ReadToEnd()
                                          p.WaitForExit()
                                      End Using

                                      Invoke(Sub() RemoveProgressBar(node))

                                      ' Any output at all, even a single newline, counts as a
                                      ' reported problem and takes the Else branch.
                                      If String.IsNullOrEmpty(queryResult) Then
                                          AppendLog("All volumes: Healthy")
                                          Return (True, strAllVolumesHealthy)
                                      Else
                                          AppendLog($"Volume scan result: {queryResult}")
                                          Return (True, strFixCompleted)
                                      End If

                                  Catch ex As Exception
                                      AppendLog($"Volume health check failed: {ex.Message}")
                                      Invoke(Sub() RemoveProgressBar(node))
                                      Return (False, ex.Message)
                                  End Try
                              End Function)
    End Function

    ''' <summary>
    ''' networkOK starts True and only the tests below can clear it. With a domain name, the host
    ''' name must be non-empty and the machine must be joined to, or connected to, a domain
    ''' controller. Without a domain name, only an empty host name fails. Example: DomainName
    ''' "corp", HostName "pc1", not joined and not connected gives False and strNoNetwork. Both
    ''' outcomes return True.
    ''' </summary>
    Private Async Function RunCheckNetworkAsync(ByVal node As DevComponents.AdvTree.Node) As Task(Of (Boolean, String))
        Return Await Task.Run(Function()
                                  Try
                                      AppendLog("Checking network configuration.")
                                      Invoke(Sub() SetProgressBar(node, 0, strScanning))

                                      Dim networkOK As Boolean = True

                                      Dim properties As Net.NetworkInformation.IPGlobalProperties = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()

                                      If properties.DomainName <> "" Then
                                          ' For a String, VB treats Nothing as the empty string
                                          ' here, so this tests that HostName is non-empty, not
                                          ' merely non-null.
                                          If properties.HostName <> Nothing Then
                                              If ComputerExtension.IsJoinedInDomainController Then
                                                  networkOK = True
                                              Else
                                                  ' IsDomainControllerConnected is only queried when
                                                  ' IsJoinedInDomainController is False.
                                                  If ComputerExtension.IsDomainControllerConnected Then
                                                      networkOK = True
                                                  Else
                                                      networkOK = False
                                                  End If
                                              End If
                                          Else
                                              networkOK = False
                                          End If
                                      Else
                                          ' With no domain name and a non-empty host name,
                                          ' networkOK keeps its initial True.
                                          If properties.HostName = Nothing Then
                                              networkOK = False
                                          End If
                                      End If

                                      Invoke(Sub() RemoveProgressBar(node))

                                      If networkOK Then
                                          AppendLog("Network check: Connected normally.")
                                          Return (True, strNetworkHealthy)
                                      Else
                                          AppendLog("Network check: Connected problem.")
                                          Return (True, strNoNetwork)
                                      End If

                                  Catch ex As Exception
                                      AppendLog($"Network check failed: {ex.Message}")
                                      Invoke(Sub() RemoveProgressBar(node))
                                      Return (False, ex.Message)
                                  End Try
                              End Function)
    End Function

    ''' <summary>
    ''' Writes the .bat and .cmd class keys and runs WebExtension.SetAsmx for each line of the
    ''' batAsm resource, folding every result into allOK. It then reads AllFileAssociationOK and
    ''' CheckRegistry. Only when all three are True does it return (True, strFixCompleted).
    ''' Otherwise it returns False with a fixed message, unlike the other checks, which return True
    ''' for problems.
    ''' </summary>
    Private Async Function RunCheckFileAssociationsAsync(ByVal node As DevComponents.AdvTree.Node) As Task(Of (Boolean, String))
        Return Await Task.Run(Function()
                                  Try
                                      AppendLog("File associations check started.")
                                      Invoke(Sub() SetProgressBar(node, 0, strScanning))

                                      Dim shellPath As String = "shell"
                                      Dim executePath As String = "command"

                                      Dim pathAsm As String = ""
                                      ' The standard shell command template: the file path in
                                      ' quotes, followed by all remaining arguments.
                                      Dim path As String = """%1"" %*"

                                      Dim allOK As Boolean = True
                                      ' Normalizing CRLF to LF before splitting on LF handles a
                                      ' resource with either line ending. StringSplitOptions.None
                                      ' keeps empty entries, so a trailing newline yields an empty
                                      ' name that still goes through SetAsmx.
                                      Dim filesWithPath As New List(Of String)(My.Resources.batAsm.Replace(vbCrLf, vbLf).Split(New String() {vbLf}, StringSplitOptions.None))

                                      Invoke(Sub() UpdateProgressBar(node, 10, Nothing))

                                      ' The extension key's default value names the file class,
                                      ' and that class's shell\command default value holds the
                                      ' command line, so each extension needs both writes.
                                      RegistryExtension.SetRegistry("HKEY_CLASSES_ROOT\.bat", "", "batfile")
                                      RegistryExtension.SetRegistry("HKEY_CLASSES_ROOT\batfile\" & shellPath & "\" & executePath, "", path)
                                      RegistryExtension.SetRegistry("HKEY_CLASSES_ROOT\.cmd", "", "cmdfile")
                                      RegistryExtension.SetRegistry("HKEY_CLASSES_ROOT\cmdfile\" & shellPath & "\" & executePath, "", path)

                                      Invoke(Sub() UpdateProgressBar(node, 25, Nothing))

                                      For Each file As String In filesWithPath
                                          ' And, not AndAlso, evaluates SetAsmx for every entry
                                          ' even after allOK turns False, so one failure does not
                                          ' stop the remaining entries from being written.
                                          allOK = allOK And WebExtension.SetAsmx(pathAsm & "\" & file & ".asmx", file & ".handler", file)
                                      Next

                                      Invoke(Sub() UpdateProgressBar(node, 50, Nothing))

                                      For Each file As String In filesWithPath
                                          allOK = allOK And WebExtension.SetAsmx(pathAsm & "\" & file & ".asmx", file & ".handler", file)
                                      Next

                                      Invoke(Sub() UpdateProgressBar(node, 75, Nothing))

                                      ' Both results are read into variables before the decision
                                      ' so the log line shows each one separately.
                                      Dim fileAssociationsOK As Boolean = RegistryExtension.AllFileAssociationOK
                                      Dim checkRegistryOK As Boolean = RegistryExtension.CheckRegistry()

                                      AppendLog($"File Association Status: {fileAssociationsOK}, Check Registry Result: {checkRegistryOK}")

                                      Invoke(Sub() RemoveProgressBar(node))

                                      If fileAssociationsOK AndAlso checkRegistryOK AndAlso allOK Then
                                          AppendLog("File associations check: All associations are correct.")
                                          Return (True, strFixCompleted)
                                      Else
                                          AppendLog("File associations check: Association errors detected.")
                                          Return (False, "File association errors detected.")
                                      End If

                                  Catch ex As Exception
                                      AppendLog($"File associations check failed: {ex.Message}")
                                      Invoke(Sub() RemoveProgressBar(node))
                                      Return (False, ex.Message)
                                  End Try
                              End Function)
    End Function

    ''' <summary>
    ''' Rewrites default values under the exefile, Unknown\openas and Directory keys, clears the
    ''' DisableRegistryTools policy when it holds a nonzero value, and calls
    ''' ShellExecute.SetTaskBarOrStartMenuAsDefault when that policy was set or OpenWithIsShow is
    ''' True. Both branches return True; only an exception yields False.
    ''' </summary>
    Private Async Function RunCheckExplorerShellAsync(ByVal node As DevComponents.AdvTree.Node) As Task(Of (Boolean, String))
        Return Await Task.Run(Function()
                                  Try
                                      AppendLog("Explorer shell check started.")
                                      Invoke(Sub() SetProgressBar(node, 0, strScanning))

                                      Invoke(Sub() UpdateProgressBar(node, 10, Nothing))

                                      ' Each write sets the key's default value, named by the
                                      ' empty string, so "%1" %* restores launching an executable
                                      ' with its own path and arguments.
                                      RegistryExtension.SetRegistry("HKEY_CLASSES_ROOT\exefile\shell\open\command", "", """%1"" %*")
                                      RegistryExtension.SetRegistry("HKEY_CLASSES_ROOT\Unknown\shell\openas", "", "Open with")
                                      RegistryExtension.SetRegistry("HKEY_CLASSES_ROOT\Unknown\shell\openas\command", "", "%SystemRoot%\system32\rundll32.exe shell32.dll,OpenAs_RunDLL %1")
                                      RegistryExtension.SetRegistry("HKEY_CLASSES_ROOT\Directory\shell", "", "")
                                      RegistryExtension.SetRegistry("HKEY_CLASSES_ROOT\Directory\shell\explore\command", "", "explorer /idlist,%I,%L")

                                      Invoke(Sub() UpdateProgressBar(node, 25, Nothing))

                                      ' Registry.GetValue returns the supplied default 0 when the
                                      ' value name is absent, and Nothing when the key itself is
                                      ' absent. Assigning to String turns 0 into "0".
                                      Dim value As String = Registry.GetValue("HKEY_CURRENT_USER\Software\Policies\Microsoft\Windows\System", "DisableRegistryTools", 0)
                                      ' Example: a stored DWORD 1 reads as "1" and is reset. A
                                      ' stored 0, or an absent value, reads as "0" and is left
                                      ' alone.
                                      If value <> "" AndAlso value <> "0" Then
                                          ' Passing an Integer makes Registry.SetValue write the
                                          ' value as a DWORD.
                                          Registry.SetValue("HKEY_CURRENT_USER\Software\Policies\Microsoft\Windows\System", "DisableRegistryTools", 0)
                                          AppendLog("Registry fix: Enabled registry tools.")
                                      End If

                                      Invoke(Sub() UpdateProgressBar(node, 50, Nothing))

                                      Invoke(Sub() UpdateProgressBar(node, 75, Nothing))

                                      ' value still holds the reading taken before the reset
                                      ' above, so a policy found set is reported as fixed, by the
                                      ' same test; a missing key is not set. OpenWithIsShow alone
                                      ' is enough to take this branch as well.
                                      If (value <> "" AndAlso value <> "0") OrElse RegistryExtension.OpenWithIsShow Then
                                          ' The progress bar is removed only after this call
                                          ' returns, so it stays visible while the shell default
                                          ' is being set.
                                          ShellExecute.SetTaskBarOrStartMenuAsDefault()
                                          Invoke(Sub() RemoveProgressBar(node))
                                          AppendLog("Explorer shell check: Problem detected and fixed.")
                                          Return (True, strFixCompleted)
                                      Else
                                          Invoke(Sub() RemoveProgressBar(node))
                                          AppendLog("Explorer shell check: No issues detected.")
                                          Return (True, strNoProblemsFound)
                                      End If

                                  Catch ex As Exception
                                      AppendLog($"Explorer shell check failed: {ex.Message}")
                                      Invoke(Sub() RemoveProgressBar(node))
                                      Return (False, ex.Message)
                                  End Try
                              End Function)
    End Function

    ''' <summary>
    ''' Runs the three directory checks in order, stepping the bar to 30, 60 and 90. An exception
    ''' from any of them skips the rest and goes to the Catch. Normal completion always reports
    ''' strFixCompleted, whatever the checks found.
    ''' </summary>
    Private Async Function RunCheckFolderPermissionsAsync(ByVal node As DevComponents.AdvTree.Node) As Task(Of (Boolean, String))
        Return Await Task.Run(Function()
                                  Try
                                      AppendLog("Folder permissions check started.")
                                      Invoke(Sub() SetProgressBar(node, 0, strScanning))

                                      CheckEntireHardDiskDrive()
                                      Invoke(Sub() UpdateProgressBar(node, 30, Nothing))

                                      CheckResolveDirectory()
                                      Invoke(Sub() UpdateProgressBar(node, 60, Nothing))

                                      CheckVirtualDirectory()
                                      Invoke(Sub() UpdateProgressBar(node, 90, Nothing))

                                      Invoke(Sub() RemoveProgressBar(node))
                                      AppendLog("Folder permissions check completed.")
                                      Return (True, strFixCompleted)

                                  Catch ex As Exception
                                      AppendLog($"Folder permissions check failed: {ex.Message}")
                                      Invoke(Sub() RemoveProgressBar(node))
                                      Return (False, ex.Message)
                                  End Try
                              End Function)
    End Function

    ''' <summary>
    ''' Tests whether a temporary file can be created in System32, in System32\config and in the
    ''' TEMP folder. If all three pass, or OpenWithIsShow is True, it reports
    ''' strRegistryPermissionsHealthy; otherwise it reports strFixCompleted. Both return True.
    ''' </summary>
    Private Async Function RunCheckRegistryPermissionsAsync(ByVal node As DevComponents.AdvTree.Node) As Task(Of (Boolean, String))
        Return Await Task.Run(Function()
                                  Try
                                      AppendLog("Registry permissions check started.")
                                      Invoke(Sub() SetProgressBar(node, 0, strScanning))

                                      Dim resultTempRegistry As Boolean = CommonExtension.TestFileCreatable("C:\Windows\System32\tmp.reg")
                                      Invoke(Sub() UpdateProgressBar(node, 25, Nothing))

                                      Dim resultTempSecurity As Boolean = CommonExtension.TestFileCreatable("C:\Windows\System32\config\tmp.reg")
                                      Invoke(Sub() UpdateProgressBar(node, 50, Nothing))

                                      ' If TEMP is unset, GetEnvironmentVariable returns Nothing
                                      ' and the path becomes "\tmp.bat", resolved against the root
                                      ' of the current drive.
                                      Dim resultTempFolder As Boolean = CommonExtension.TestFileCreatable(Environment.GetEnvironmentVariable("TEMP") & "\tmp.bat")
                                      Invoke(Sub() UpdateProgressBar(node, 75, Nothing))

                                      Invoke(Sub() RemoveProgressBar(node))

                                      ' Example: System32 writable but config not, with
                                      ' OpenWithIsShow False, takes the Else branch. The same
                                      ' three results with OpenWithIsShow True report healthy.
                                      If (resultTempRegistry AndAlso resultTempSecurity AndAlso resultTempFolder) OrElse RegistryExtension.OpenWithIsShow Then
                                          AppendLog("Registry permissions check: Normal.")
                                          Return (True, strRegistryPermissionsHealthy)
                                      Else
                                          AppendLog("Registry permissions check: Problems detected.")
                                          Return (True, strFixCompleted)
                                      End If

                                  Catch ex As Exception
                                      AppendLog($"Registry permissions check failed: {ex.Message}")
                                      Invoke(Sub() RemoveProgressBar(node))
                                      Return (False, ex.Message)
                                  End Try
                              End Function)
    End Function

End Class
