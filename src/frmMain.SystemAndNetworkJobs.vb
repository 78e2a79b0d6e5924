' Runs Windows repair jobs for a tree node in the form: SFC, DISM RestoreHealth, WMI repository
' repair, a chkdsk scan with follow-up repair, repair of unhealthy volumes, and a staged network
' check. Each job returns a (Success, Message) tuple, where Message becomes the node's result
' text. False comes from a caught exception or, for the volume check, a failed PowerShell query. A
' problem that remains after repair still returns True, with a status string as the message. Node
' updates are mostly marshalled through Invoke, and the jobs block with Thread.Sleep, so they are
' shaped to run off the UI thread.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports WMPCL

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Run SFC /scannow and report its progress on the node
    ''' </summary>
    Private Function RunSfcScan(Node As DevComponents.AdvTree.Node) As (Success As Boolean, Message As String)
        Try
            AppendLog("SFC scan started.")
            ' The bar starts at 0 before the runner reports anything, so the node shows activity
            ' at once.
            Invoke(Sub() SetProgressBar(Node, 0, strScanning))

            Dim strOutput As String = ""
            ' The runner gets a progress callback and strOutput; whatever strOutput holds after
            ' the call returns becomes the log text and the result message.
            RunSfcWithConPty(Sub(progress As Integer, text As String)
                                 ' The callback can fire from the runner's thread, so each update
                                 ' is marshalled to the form through Invoke.
                                 Invoke(Sub() UpdateProgressBar(Node, progress, text))
                             End Sub, strOutput)

            ' The bar is removed on both the success and the catch paths, so the node never keeps
            ' a stale progress bar.
            Invoke(Sub() RemoveProgressBar(Node))
            AppendLog(String.Format("SFC scan completed: {0}", strOutput))
            Return (True, strOutput)

        Catch ex As Exception
            AppendLog(String.Format("SFC failed: {0}", ex.Message))
            Invoke(Sub() RemoveProgressBar(Node))
            Return (False, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Run DISM /RestoreHealth on the component store and report its progress on the node
    ''' </summary>
    Private Function RunDismRestoreHealth(Node As DevComponents.AdvTree.Node) As (Success As Boolean, Message As String)
        Try
            AppendLog("DISM RestoreHealth started.")
            Invoke(Sub() SetProgressBar(Node, 0, strScanning))

            ' RunConPtyLines feeds its output to ExtractDismResultLine, and only that extracted
            ' line becomes the message.
            Dim strOutput As String = ExtractDismResultLine(RunConPtyLines("DISM.exe", "/Online /Cleanup-Image /RestoreHealth",
                                                                           Sub(progress As Integer, text As String)
                                                                               ' Only the percentage is used here; the text
                                                                               ' argument is ignored, unlike the SFC callback,
                                                                               ' which passes it on.
                                                                               Invoke(Sub() UpdateProgressBar(Node, progress))
                                                                           End Sub))

            Invoke(Sub() RemoveProgressBar(Node))
            AppendLog(String.Format("DISM RestoreHealth completed: {0}", strOutput))
            Return (True, strOutput)

        Catch ex As Exception
            AppendLog(String.Format("DISM failed: {0}", ex.Message))
            Invoke(Sub() RemoveProgressBar(Node))
            Return (False, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Check the WMI repository and repair it, first lightly, then heavily
    ''' </summary>
    Private Function CheckWmiHealth(Node As DevComponents.AdvTree.Node) As (Success As Boolean, Message As String)
        Try
            AppendLog("WMI health check started.")
            Invoke(Sub() UpdateNodeStatus(Node, strCheckingWmi))

            ' Fast path: a repository that already checks as healthy returns without running any
            ' winmgmt command.
            If IsWmiHealthy() Then
                AppendLog("WMI is healthy.")
                Return (True, strWmiHealthy)
            End If

            AppendLog("WMI repository issue detected. Starting light repair.")
            Invoke(Sub() UpdateNodeStatus(Node, strLightRepair))

            ' Repair escalates from verifyrepository (limit 60000) to salvagerepository (limit
            ' 120000) to HeavyRepairWmi. A command that succeeds is followed by a pause and a
            ' fresh health check before the next step.
            If RunWinmgmtCommand("/verifyrepository", 60000) Then
                Thread.Sleep(2000)
                If IsWmiHealthy() Then
                    AppendLog("WMI light repair completed successfully after verifyrepository.")
                    Return (True, strFixCompleted)
                End If
            End If

            ' Reached when verifyrepository failed, or when it succeeded but WMI still checks as
            ' unhealthy.
            If RunWinmgmtCommand("/salvagerepository", 120000) Then
                Thread.Sleep(3000)
                If IsWmiHealthy() Then
                    AppendLog("WMI light repair completed successfully after salvagerepository.")
                    Return (True, strFixCompleted)
                End If
            End If

            AppendLog("WMI light repair was not enough. Starting heavy repair.")
            Invoke(Sub() UpdateNodeStatus(Node, strHeavyRepair))
            ' The heavy repair's outcome is never read directly; only the IsWmiHealthy check after
            ' the 3000 ms pause decides the result.
            HeavyRepairWmi(Node)
            Thread.Sleep(3000)

            If IsWmiHealthy() Then
                AppendLog("WMI heavy repair completed successfully.")
                Return (True, strFixCompleted)
            End If

            AppendLog("WMI repair finished, but a restart is still required.")
            ' An unresolved repository still yields Success True with strNeedRestart, so False
            ' comes only from an exception.
            Return (True, strNeedRestart)

        Catch ex As Exception
            AppendLog(String.Format("WMI repair failed: {0}", ex.Message))
            Return (False, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Scan the system partition with chkdsk and repair it when issues are found
    ''' </summary>
    Private Function RunChkdskScan(Node As DevComponents.AdvTree.Node) As (Success As Boolean, Message As String)
        Try
            AppendLog("CHKDSK scan started for the system partition.")
            Invoke(Sub() SetProgressBar(Node, 0, strScanning))

            Dim strOutput As String = ""
            Dim blHasErrors As Boolean = False
            ' Stage 3, or stage 0 with progress 0, swaps the bar for plain status text; any other
            ' report moves the bar. For example, (0, text, 0) shows text only, while (45, text, 1)
            ' sets the bar to 45.
            RunChkdskWithConPty("/scan", Sub(progress As Integer, displayText As String, stageNum As Integer)
                                             Invoke(Sub()
                                                        If stageNum = 3 OrElse (stageNum = 0 AndAlso progress = 0) Then
                                                            RemoveProgressBar(Node)
                                                            UpdateNodeStatus(Node, displayText)
                                                            Return
                                                        End If
                                                        UpdateProgressBar(Node, progress, displayText)
                                                    End Sub)
                                         End Sub, strOutput, blHasErrors)

            ' Removed again in case the last callback left a bar showing.
            Invoke(Sub() RemoveProgressBar(Node))

            ' When RunChkdskWithConPty sets blHasErrors during the scan, a /f run follows.
            ' Its output, not the scan output, becomes the result message.
            If blHasErrors Then
                AppendLog("CHKDSK found file system issues. Starting repair.")
                Invoke(Sub() UpdateNodeStatus(Node, strRepairingDisk))

                Dim strRepairOutput As String = ""
                ' This callback ignores progress and stage and only shows text. blHasErrors is
                ' reused, but its value after the /f run is not read, so the result is True
                ' whatever the repair reports.
                RunChkdskWithConPty("/f", Sub(progress As Integer, displayText As String, stageNum As Integer)
                                              Invoke(Sub() UpdateNodeStatus(Node, displayText))
                                          End Sub, strRepairOutput, blHasErrors)

                AppendLog(String.Format("CHKDSK repair result: {0}", strRepairOutput))
                Return (True, strRepairOutput)
            End If

            AppendLog(String.Format("CHKDSK scan completed: {0}", strOutput))
            Return (True, strOutput)

        Catch ex As Exception
            AppendLog(String.Format("CHKDSK failed: {0}", ex.Message))
            Invoke(Sub() RemoveProgressBar(Node))
            Return (False, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Check and repair file system volume health status using chkdsk
    ''' </summary>
    Private Function CheckFileSystemVolumeHealth(Node As DevComponents.AdvTree.Node) As (Success As Boolean, Message As String)
        Try
            AppendLog("Volume health scan started.")
            Invoke(Sub() UpdateNodeStatus(Node, strScanning))

            ' Asks PowerShell for each volume's drive letter and health status as compact JSON.
            Dim strContent As String = "Get-Volume | Select DriveLetter, HealthStatus | ConvertTo-Json -Compress"
            Dim Ok As Boolean = False
            ' Ok is read afterwards as the success flag of the PowerShell run.
            Dim strOutput As String = SystemCommandRunner.RunPowerShell(strContent, Ok, False, True, True, True, True, 0)

            If Ok = False Then
                Return (False, If(String.IsNullOrEmpty(strOutput), "Unknown error", strOutput))
            End If

            Dim lstUnhealthyVolumes As New List(Of String)()
            Try
                ' Group 1 captures a quoted drive letter, or stays empty when it is null. [^}]*
                ' keeps the HealthStatus match (group 2) inside the same JSON object. For example,
                ' {"DriveLetter":"D","HealthStatus":"Warning"} adds D, while a null letter gives
                ' an empty group 1 and is skipped. DriveLetter must come before HealthStatus, as
                ' the Select order produces.
                Dim strPattern As String = """DriveLetter""\s*:\s*(?:""([^""]*)""|null)[^}]*""HealthStatus""\s*:\s*""([^""]*)"""
                Dim matchs As MatchCollection = Regex.Matches(strOutput, strPattern)
                For Each Match As Match In matchs
                    Dim DriveLetter As String = Match.Groups(1).Value.Trim()
                    Dim HealthStatus As String = Match.Groups(2).Value.Trim()
                    ' The comparison with "Healthy" is case-sensitive, and volumes with no letter
                    ' are never queued, however unhealthy they are.
                    If Not String.IsNullOrEmpty(DriveLetter) AndAlso HealthStatus <> "Healthy" Then
                        lstUnhealthyVolumes.Add(DriveLetter)
                    End If
                Next
            Catch ex As Exception
                Return (False, ex.Message)
            End Try

            ' With nothing to repair, the node's cell is set to the completed image and text
            ' directly.
            If lstUnhealthyVolumes.Count = 0 Then
                AppendLog("All volumes are healthy.")
                Invoke(Sub()
                           Node.Cells(1).Images.Image = imgCompleted
                           Node.Cells(1).Text = strAllVolumesHealthy
                           SetAdvTree.CheckCellAndAutoSizeColumn(at1ClickFixer, Node.Cells(1))
                       End Sub)
                Return (True, strAllVolumesHealthy)
            End If

            AppendLog(String.Format("{0} unhealthy volume(s) detected.", lstUnhealthyVolumes.Count))

            Dim iFixedVolume As Integer = 0
            Dim iProcessedVolume As Integer = 0

            For Each DriveLetter As String In lstUnhealthyVolumes
                AppendLog(String.Format("Repairing volume: {0}:", DriveLetter))
                Invoke(Sub() UpdateNodeStatus(Node, String.Format("{0} {1}:", strRepairingVolume, DriveLetter)))

                ' Drive C is repaired through the ConPty chkdsk runner with /f; other letters run
                ' chkdsk X: /f /x through the command runner.
                If DriveLetter.ToUpper() = "C" Then
                    Dim strOutput2 As String = ""
                    Dim bHasErrors As Boolean = False

                    RunChkdskWithConPty("/f", Sub(iprogress As Integer, strProgressText As String, iStage As Integer)
                                                  Invoke(Sub() UpdateNodeStatus(Node, strProgressText))
                                              End Sub, strOutput2, bHasErrors)
                    ' C counts as fixed when no errors were flagged, or when the output mentions
                    ' SCHEDULE or RESTART in any case, so a repair deferred to the next boot
                    ' counts as success.
                    If Not bHasErrors OrElse
                        strOutput2.ToUpper().Contains("SCHEDULE") OrElse
                        strOutput2.ToUpper().Contains("RESTART") Then

                        iFixedVolume += 1
                        AppendLog(String.Format("Volume repair completed: {0}: {1}", DriveLetter, strOutput2))
                    Else
                        AppendLog(String.Format("Volume repair failed: {0}: {1}", DriveLetter, strOutput2))
                    End If

                Else
                    ' Ok is reset so the PowerShell result or an earlier volume's result cannot
                    ' carry over. A letter that fails the single-letter check never runs chkdsk,
                    ' leaves Ok False and is logged as failed.
                    Ok = False
                    Dim strOutput2 As String = ""
                    If Regex.IsMatch(DriveLetter, "^[A-Za-z]$") Then
                        Dim strCmd As String = String.Format("chkdsk {0}: /f /x", DriveLetter)
                        strOutput2 = SystemCommandRunner.RunCmd(strCmd, Ok, True, True, True, False, Nothing)
                    End If

                    If Ok = True Then
                        iFixedVolume += 1
                        AppendLog(String.Format("Volume repair completed: {0}:", DriveLetter))
                    Else
                        AppendLog(String.Format("Volume repair failed: {0}:", DriveLetter))
                    End If
                End If

                iProcessedVolume += 1
                ' The 2000 ms pause comes only between volumes, so 3 unhealthy volumes give 2
                ' pauses.
                If iProcessedVolume < lstUnhealthyVolumes.Count Then
                    Thread.Sleep(2000)
                End If

            Next

            ' The same template takes either a plain count or a ratio: with 2 of 2 fixed it gets
            ' "2", with 1 of 3 it gets "1/3". Both cases return Success True.
            If iFixedVolume = lstUnhealthyVolumes.Count Then
                AppendLog(String.Format("Volume health repair completed: {0} volume(s) repaired.", iFixedVolume))
                Return (True, String.Format(strVolumeCountRepaired, iFixedVolume))
            Else
                AppendLog(String.Format("Volume health repair completed: {0}/{1} volume(s) repaired.", iFixedVolume, lstUnhealthyVolumes.Count))
                Return (True, String.Format(strVolumeCountRepaired, String.Format("{0}/{1}", iFixedVolume, lstUnhealthyVolumes.Count)))
            End If

        Catch ex As Exception
            AppendLog(String.Format("Volume health check failed: {0}", ex.Message))
            Return (False, ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Check the network adapters, internet connectivity and web access, repairing each when needed
    ''' </summary>
    Private Function CheckInternetConnection(Node As DevComponents.AdvTree.Node) As (Success As Boolean, Message As String)
        Try
            Invoke(Sub() UpdateNodeStatus(Node, strScanning))

            ' Item1 is True when the adapter check found a problem, and Item2 holds the status
            ' text for it.
            Dim status As (Boolean, String) = Module_FixNetwork.CheckCableAndDisabledStatus(strNetworkStatusCableUnplugged, strNetworkStatusDisabled, strNetworkStatusDisconnected, strNetworkStatusDown)
            If status.Item1 Then
                ' A disabled adapter is recognised by an exact match with
                ' strNetworkStatusDisabled, or by the text containing "disabled" (ignoring case)
                ' or "禁用". Only this case is repaired here.
                If status.Item2 = strNetworkStatusDisabled OrElse
                    (status.Item2.IndexOf("disabled", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                     status.Item2.IndexOf("禁用", StringComparison.OrdinalIgnoreCase) >= 0) Then

                    Invoke(Sub() UpdateNodeStatus(Node, strEnablingNetworkAdapter))
                    Thread.Sleep(500)
                    AppendLog("Attempting to enable disabled network adapter(s).")

                    If Module_FixNetwork.EnableDisabledNetworkAdapters() Then
                        AppendLog("Disabled network adapter(s) enabled successfully.")
                        ' After enabling, the code waits 5000 ms and checks again. A remaining
                        ' issue is returned, and a cleared one falls through to the connectivity
                        ' checks.
                        Thread.Sleep(5000)
                        status = Module_FixNetwork.CheckCableAndDisabledStatus(strNetworkStatusCableUnplugged, strNetworkStatusDisabled, strNetworkStatusDisconnected, strNetworkStatusDown)
                        If status.Item1 Then
                            AppendLog(String.Format("Network adapter still reports issue: {0}", status.Item2))
                            Invoke(Sub() RemoveProgressBar(Node))
                            Return (True, status.Item2)
                        End If
                    Else
                        AppendLog("Failed to enable disabled network adapter(s).")
                        Invoke(Sub() RemoveProgressBar(Node))
                        Return (True, status.Item2)
                    End If
                Else
                    AppendLog(String.Format("Physical network issue detected: {0}", status.Item2))
                    Invoke(Sub() RemoveProgressBar(Node))
                    ' Other physical problems, such as an unplugged cable, are reported as the
                    ' message with Success True and are not repaired.
                    Return (True, status.Item2)
                End If
            End If

            UpdateNodeStatus(Node, strCheckingNetworkConnectivity)

            ' A host counts as reachable when PingHostOrIP returns a non-empty string. The first
            ' reply ends the loop, and a host whose ping throws is skipped.
            Dim arrHosts As String() = New String() {"8.8.8.8", "8.8.4.4", "1.1.1.1", "1.0.0.1", "208.67.222.222", "208.67.220.220"}
            Dim blConnected As Boolean = False
            For Each strHost As String In arrHosts
                Try
                    If Not String.IsNullOrEmpty(InternetConnectionCheck.PingHostOrIP(strHost, 3000)) Then
                        blConnected = True
                        Exit For
                    End If
                Catch exPing As Exception
                End Try
            Next

            If Not blConnected Then
                AppendLog("No internet connectivity detected. Running network repair actions.")
                Invoke(Sub() UpdateNodeStatus(Node, strRepairingNetwork))

                ' Both repair routines run unconditionally, then after 5000 ms the same host list
                ' is pinged once more.
                Dim blFixed As Boolean = Module_FixNetwork.FixNetworkConnection()
                Module_FixNetwork.ResetNetworkServices()
                Thread.Sleep(5000)

                blConnected = False
                For Each strHost As String In arrHosts
                    Try
                        If Not String.IsNullOrEmpty(InternetConnectionCheck.PingHostOrIP(strHost, 3000)) Then
                            blConnected = True
                            Exit For
                        End If
                    Catch exPing As Exception
                    End Try
                Next

                If Not blConnected Then
                    AppendLog("Network repair actions completed, but connectivity is still unavailable.")
                    ' Connectivity that is still missing returns Success True with strNoNetwork
                    ' rather than a failure.
                    Return (True, strNoNetwork)
                End If
            End If

            UpdateNodeStatus(Node, strCheckingWebAccess)

            Dim strWebResult As String = ""
            Try
                ' Only the exact string "OK" counts as web access; any other result, or an
                ' exception mapped to "", triggers the proxy and HOSTS repair.
                strWebResult = InternetConnectionCheck.IsURLAccessible("https://microsoft.com", 10)
            Catch exWeb As Exception
                strWebResult = ""
            End Try

            If strWebResult <> "OK" Then
                AppendLog("Web access failed. Repairing proxy and HOSTS settings.")
                Invoke(Sub() UpdateNodeStatus(Node, strRepairingNetwork))

                Module_FixNetwork.FixProxySettings()
                Module_FixNetwork.FixHostsFile()
                ' After the proxy and HOSTS repairs, the code waits 3000 ms and then retries the
                ' same URL once.
                Thread.Sleep(3000)

                Try
                    strWebResult = InternetConnectionCheck.IsURLAccessible("https://microsoft.com", 10)
                Catch exWeb As Exception
                    strWebResult = ""
                End Try

                If strWebResult <> "OK" Then
                    AppendLog("Web access is still unavailable after proxy and HOSTS repair.")
                    Return (True, strNoNetwork)
                End If
            End If

            AppendLog("Internet connection check completed successfully.")
            Invoke(Sub() RemoveProgressBar(Node))
            Return (True, strNetworkHealthy)

        Catch ex As Exception
            ' This outer catch returns the exception message without logging it or touching the
            ' node.
            Return (False, ex.Message)
        End Try
    End Function

End Class
