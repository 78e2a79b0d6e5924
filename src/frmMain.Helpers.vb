' Runs the repair tools behind the one-click fixer and turns their console output into progress
' updates and a single result line. CHKDSK, SFC and DISM are run through ConPty: the output is
' read in chunks, split into lines on CR or LF, stripped of control characters and escape
' sequences, then scanned with regular expressions for stage names, percentages and a closing
' summary. The WMI repair stops the service, empties the repository, restarts it and re-registers
' DLLs and MOF files, moving a progress bar hosted in the node's second cell between steps. Log
' entries go to a timestamped file under a shared lock and are also shown in the log text box, and
' checkbox changes in the tree set the matching option flags.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "CHKDSK ConPty"
    ''' <summary>
    ''' Runs chkdsk on C: and reports stage names and percentages through progressCallback as
    ''' (percent, text, stage number). The callback gets (0, name, n) when a stage starts and (max
    ''' percent so far, "name N%", n) for percentage lines in stages 1 and 2. The last call is (0,
    ''' resultMessage, 0). resultMessage and hasErrors come from ExtractChkdskResultMessage, except
    ''' for scheduled runs. The pty is disposed in the Finally block even if Start or parsing
    ''' throws.
    ''' </summary>
    Private Sub RunChkdskWithConPty(args As String, progressCallback As Action(Of Integer, String, Integer), ByRef resultMessage As String, ByRef hasErrors As Boolean)
        Dim pty As ConPty = Nothing

        Try
            pty = New ConPty()
            ' The /r and /f runs only schedule a check, as the system drive is in use: the piped Y
            ' answers chkdsk's question whether to schedule it. Stage parsing is skipped for them and
            ' the result text is replaced after parsing.
            Dim isScheduled = (args = "/r" OrElse args = "/f")
            ' With args "/f" the command becomes chcp 437 | Out-Null; 'Y' | chkdsk C: /f, and with
            ' "/scan" it is the same without the piped 'Y'. chcp 437 fixes the console code page
            ' before chkdsk writes anything.
            pty.Start("powershell.exe", $"-NoProfile -Command ""chcp 437 | Out-Null; {If(isScheduled, "'Y' | ", "")}chkdsk C: {args}""")

            Dim lineBuilder As New StringBuilder()
            Dim allOutput As New StringBuilder()
            Dim currentStage As String = ""
            Dim currentStageNum As Integer = 0
            ' Within a stage this value only rises, so a lower reading after a higher one is
            ' reported as the higher one. It is reset to 0 when a new stage header appears.
            Dim currentStageProgress As Integer = 0 ' Progress of the current stage (0-100)

            ' Chunks are split by hand because they can end in the middle of a line: lineBuilder
            ' carries the unfinished text over to the next chunk.
            Do While Not pty.HasExited
                Dim chunk As String = pty.Read()
                If Not String.IsNullOrEmpty(chunk) Then
                    For Each c As Char In chunk
                        If c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                            ' A CR followed by an LF gives an empty line the second time, and the
                            ' length check skips it. Since CR also ends a line, each in-place
                            ' percentage redraw is parsed as its own line.
                            Dim line As String = lineBuilder.ToString().Trim()
                            If line.Length > 0 Then
                                allOutput.AppendLine(line)

                                ' Remove ANSI escape sequences and clean the line for parsing
                                Dim cleanLine As String = RemoveAnsiEscapeSequences(line).Trim()

                                If Not isScheduled Then
                                    ' A header such as "Stage 1: Examining basic file system
                                    ' structure ..." gives stage number 1 and the name without its
                                    ' trailing dots.
                                    Dim stageNameMatch = Regex.Match(cleanLine, "Stage\s+(\d+)\s*:\s*(.+)")
                                    If stageNameMatch.Success Then
                                        currentStageNum = Integer.Parse(stageNameMatch.Groups(1).Value)
                                        currentStage = stageNameMatch.Groups(2).Value.Trim()
                                        If currentStage.EndsWith("...") Then
                                            currentStage = currentStage.Substring(0, currentStage.Length - 3).TrimEnd()
                                        End If
                                        currentStageProgress = 0
                                        progressCallback?.Invoke(0, currentStage, currentStageNum)
                                    End If

                                    If currentStageNum <= 2 Then
                                        ' Percentages are only tracked for stages up to 2. From
                                        ' stage 3 on only the stage header is reported.
                                        Dim progressMatch = Regex.Match(cleanLine, "Stage\s*:\s*(\d+)\s*%")
                                        If progressMatch.Success Then
                                            Dim stageProgress As Integer
                                            If Integer.TryParse(progressMatch.Groups(1).Value, stageProgress) Then
                                                If stageProgress > currentStageProgress Then
                                                    currentStageProgress = stageProgress
                                                End If
                                                progressCallback?.Invoke(currentStageProgress, $"{currentStage} {currentStageProgress}%", currentStageNum)
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            lineBuilder.Clear()
                        ElseIf Not Char.IsControl(c) Then
                            ' Every control character is dropped here, ESC included. Escape
                            ' sequences therefore reach RemoveAnsiEscapeSequences without their
                            ' leading ESC.
                            lineBuilder.Append(c)
                        End If
                    Next
                Else
                    ' Waits briefly before polling again, so the loop does not spin while chkdsk
                    ' produces no output.
                    Thread.Sleep(10)
                End If
            Loop

            ' Output written between the last poll and the process exit is read once more here and
            ' parsed the same way as in the loop.
            Dim finalOutput As String = pty.Read()
            If Not String.IsNullOrEmpty(finalOutput) Then
                For Each c As Char In finalOutput
                    If c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                        Dim line As String = lineBuilder.ToString().Trim()
                        If line.Length > 0 Then
                            allOutput.AppendLine(line)

                            ' Remove ANSI escape sequences and clean the line for parsing
                            Dim cleanLine As String = RemoveAnsiEscapeSequences(line).Trim()

                            If Not isScheduled Then
                                Dim stageNameMatch = Regex.Match(cleanLine, "Stage\s+(\d+)\s*:\s*(.+)")
                                If stageNameMatch.Success Then
                                    currentStageNum = Integer.Parse(stageNameMatch.Groups(1).Value)
                                    currentStage = stageNameMatch.Groups(2).Value.Trim()
                                    If currentStage.EndsWith("...") Then
                                        currentStage = currentStage.Substring(0, currentStage.Length - 3).TrimEnd()
                                    End If
                                    currentStageProgress = 0
                                    progressCallback?.Invoke(0, currentStage, currentStageNum)
                                End If

                                If currentStageNum <= 2 Then
                                    Dim progressMatch = Regex.Match(cleanLine, "Stage\s*:\s*(\d+)\s*%")
                                    If progressMatch.Success Then
                                        Dim stageProgress As Integer
                                        If Integer.TryParse(progressMatch.Groups(1).Value, stageProgress) Then
                                            If stageProgress > currentStageProgress Then
                                                currentStageProgress = stageProgress
                                            End If
                                            progressCallback?.Invoke(currentStageProgress, $"{currentStage} {currentStageProgress}%", currentStageNum)
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        lineBuilder.Clear()
                    ElseIf Not Char.IsControl(c) Then
                        lineBuilder.Append(c)
                    End If
                Next
            End If

            resultMessage = ExtractChkdskResultMessage(allOutput.ToString(), hasErrors)

            ' For a scheduled run the output holds only the scheduling question and answer, so the
            ' parsed text is replaced with a fixed message and hasErrors is cleared.
            If isScheduled Then
                resultMessage = "Disk check scheduled for next system restart"
                hasErrors = False
            End If

            progressCallback?.Invoke(0, resultMessage, 0)

        Finally
            pty?.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs a console program through ConPty and returns its lines, cleaned the way
    ''' RunChkdskWithConPty cleans them. Each line with a percentage is reported with that
    ''' percentage and the line's own text.
    ''' </summary>
    Private Function RunConPtyLines(program As String, arguments As String, progressCallback As Action(Of Integer, String)) As List(Of String)
        ' The code page is logged with the command so that garbled output lines can be matched to
        ' the encoding the console used.
        AppendLog($"{program} {arguments} (console code page {GetConsoleCodePage()})")
        Dim lines As New List(Of String)
        Dim lineBuilder As New StringBuilder()
        Using pty As New ConPty()
            pty.Start(program, arguments)
            Dim exited As Boolean
            Dim chunk As String
            Do
                ' HasExited is sampled before Read. The loop stops only when a read taken after
                ' the exit came back empty, so output written just before the exit is still
                ' collected.
                exited = pty.HasExited
                chunk = pty.Read()
                ' Once the program has ended and nothing more waits, a line feed closes its last line.
                For Each c As Char In If(exited AndAlso chunk.Length = 0, ControlChars.Lf, chunk)
                    If c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                        Dim line As String = RemoveAnsiEscapeSequences(lineBuilder.ToString().Trim()).Trim()
                        lineBuilder.Clear()
                        If line.Length > 0 Then
                            lines.Add(line)
                            Dim percent = ParseProgress(line)
                            ' Lines without a percentage are still kept in the returned list but
                            ' are not reported to the callback.
                            If percent >= 0 Then progressCallback?.Invoke(percent, line)
                        End If
                    ElseIf Not Char.IsControl(c) Then
                        lineBuilder.Append(c)
                    End If
                Next
                If chunk.Length = 0 AndAlso Not exited Then Thread.Sleep(10)
            Loop Until exited AndAlso chunk.Length = 0
        End Using
        Return lines
    End Function

    ''' <summary>
    ''' Runs sfc /scannow; output is set to SFC's closing result line.
    ''' </summary>
    Private Sub RunSfcWithConPty(progressCallback As Action(Of Integer, String), ByRef output As String)
        output = ExtractSfcResultLine(RunConPtyLines("sfc.exe", "/scannow", progressCallback))
    End Sub

    ''' <summary>
    ''' SFC's result is its last "Windows Resource Protection" line, else its last line without a
    ''' percentage.
    ''' </summary>
    Private Function ExtractSfcResultLine(lines As List(Of String)) As String
        ' If() acts as a null-coalesce here. LastOrDefault gives Nothing when no line starts with
        ' the phrase, and the last non-progress line is used instead.
        Return If(lines.LastOrDefault(Function(line) line.StartsWith("Windows Resource Protection", StringComparison.OrdinalIgnoreCase)), LastResultLine(lines))
    End Function

    ''' <summary>
    ''' strNoCorruptionDetected when DISM reports no component store corruption, else DISM's
    ''' closing line.
    ''' </summary>
    Private Function ExtractDismResultLine(lines As List(Of String)) As String
        ' The phrase is searched anywhere in every line, so its presence decides the result even
        ' when other lines follow it.
        If lines.Any(Function(line) line.IndexOf("No component store corruption detected", StringComparison.OrdinalIgnoreCase) >= 0) Then Return strNoCorruptionDetected
        Return LastResultLine(lines)
    End Function

    Private Function LastResultLine(lines As List(Of String)) As String
        ' Returns an empty string, not Nothing, when the list is empty or every line carries a
        ' percentage.
        Return If(lines.LastOrDefault(Function(line) ParseProgress(line) < 0), "")
    End Function

    ''' <summary>
    ''' Removes ANSI escape sequences from text (cursor movement, colors, etc.)
    ''' </summary>
    Private Function RemoveAnsiEscapeSequences(text As String) As String
        ' Null and empty input are returned as they are, so callers can pass either one.
        If String.IsNullOrEmpty(text) Then Return text

        ' Remove ANSI CSI (Control Sequence Introducer) sequences: ESC[...m, ESC[...H, etc.
        ' Pattern matches ESC[ followed by optional parameters and a final letter
        Dim cleaned As String = Regex.Replace(text, "(\x1B|\x9B)\[[\d;?]*[a-zA-Z]", "")

        ' Also remove partial sequences that might not start with ESC
        cleaned = Regex.Replace(cleaned, "\[[\d;?]+[a-zA-Z]", "")

        ' Remove single-letter commands that follow brackets (like [H, [J, [K, etc.)
        cleaned = Regex.Replace(cleaned, "\[([HJKlmn])", "")

        Return cleaned
    End Function

    ''' <summary>
    ''' Picks the most meaningful line from chkdsk's output and sets hasErrors when that line
    ''' reports errors or repairs. The checks run in a fixed order: an error line among the
    ''' candidates, then an error count in the last 1000 characters of the output, then a summary
    ''' line or the fallback line. Empty output gives strNoProblemsFound with hasErrors False.
    ''' </summary>
    Private Function ExtractChkdskResultMessage(output As String, ByRef hasErrors As Boolean) As String
        hasErrors = False

        ' Splitting on CRLF and LF covers the line endings that AppendLine produced.
        ' RemoveEmptyEntries drops blank lines, so the indexes below count only lines with text.
        Dim lines As String() = output.Split(New String() {vbNewLine, vbLf}, StringSplitOptions.RemoveEmptyEntries)

        If lines.Length = 0 Then
            Return strNoProblemsFound
        End If

        ' Only look at the last 30 lines
        Dim endIdx = lines.Length - 1
        Dim startIdx = Math.Max(0, endIdx - 29)

        Dim candidates As New List(Of String)

        For idx As Integer = startIdx To endIdx
            Dim line As String = lines(idx).Trim()
            If line.Length = 0 Then Continue For

            ' Remove progress bars, stage indicators
            Dim isExcluded As Boolean
            ' Any line shorter than 20 characters is excluded. The "of\s+\d+" and "\d+/\d+"
            ' patterns match anywhere in a line, so sentences that contain such counts are
            ' excluded as well.
            isExcluded = Regex.IsMatch(line, "Progress\s*:\s*\d", RegexOptions.IgnoreCase) OrElse
                         Regex.IsMatch(line, "Stage\s+\d+\s*:", RegexOptions.IgnoreCase) OrElse
                         Regex.IsMatch(line, "Progress.*?completed|of\s+\d+", RegexOptions.IgnoreCase) OrElse
                         Regex.IsMatch(line, "\d+\s*/\s*\d+", RegexOptions.IgnoreCase) OrElse
                         Regex.IsMatch(line, "ETA\s*:", RegexOptions.IgnoreCase) OrElse
                         line.Length < 20  ' Short lines are likely stage indicators

            ' Remove file system statistics (bytes read, file counts, capacity info)
            ' Match patterns like "114,576 KB total disk space", "3,188,080 files on the file system"
            Dim isStatLine As Boolean
            ' AndAlso binds tighter than OrElse, so this reads as A OrElse (B AndAlso C). A line
            ' counts as a statistic if it starts with a number and a size unit, or if it has a
            ' count of files, bytes or records together with a capacity word.
            isStatLine = Regex.IsMatch(line, "^\d+\s+(KB|MB|GB|TB)\s+", RegexOptions.IgnoreCase) OrElse
                         Regex.IsMatch(line, "\d+\s+(files|bytes|records)", RegexOptions.IgnoreCase) AndAlso
                         Regex.IsMatch(line, "disk space|available|bytes in|bytes free|total", RegexOptions.IgnoreCase)

            ' The length test never fails here, because lines under 20 characters are already
            ' excluded. A candidate must be a sentence-like line, one that contains '.', '!' or
            ' '?'.
            If Not isExcluded AndAlso Not isStatLine AndAlso (line.Contains(".") OrElse line.Contains("!") OrElse line.Contains("?")) AndAlso line.Length >= 10 Then
                candidates.Add(line)
            End If

            ' Fallback: accept longer lines that do not start with a number
            If candidates.Count = 0 AndAlso Not isExcluded AndAlso Not isStatLine AndAlso line.Length >= 20 Then
                If Not Regex.IsMatch(line, "^\d") Then
                    candidates.Add(line)
                End If
            End If
        Next

        Dim resultLine As String = Nothing
        Dim hasRepairInfo As String = Nothing

        ' The scan runs backward from the last candidate, so resultLine ends up as the last
        ' candidate line. Summary patterns are tested before error patterns, so a line that
        ' matches both counts as a summary.
        For idx As Integer = candidates.Count - 1 To 0 Step -1
            Dim line As String = candidates(idx)

            If resultLine Is Nothing Then
                resultLine = line
            End If

            ' The "Windows.*?scan" pattern covers lines like "Windows has scanned the file system
            ' and found no problems.", which stops the scan without setting hasErrors.
            If Regex.IsMatch(line, "Windows.*?scanned.*?file system", RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(line, "found no problems", RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(line, "No further action", RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(line, "Windows.*?scan", RegexOptions.IgnoreCase) Then
                hasRepairInfo = line
                Exit For
            End If

            ' For example, "Windows has made corrections to the file system." matches the
            ' has/correct pattern. It is returned at once with hasErrors True, unless a summary
            ' line was found later in the output.
            If Regex.IsMatch(line, "\d+\s+(error|problem|corruption|corrupted)", RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(line, "(need|require).*?(repair|fix|correct)", RegexOptions.IgnoreCase) OrElse
               Regex.IsMatch(line, "(has|have).*?(repair|fix|correct|corrected)", RegexOptions.IgnoreCase) Then
                hasErrors = True
                Return line
            End If
        Next

        ' The tail is only the last 1000 characters. The count itself is not checked, so text such
        ' as "0 errors" also sets hasErrors here.
        If Regex.IsMatch(output.Substring(Math.Max(0, output.Length - 1000)), "\d+\s+(error|problem|corruption)", RegexOptions.IgnoreCase) Then
            hasErrors = True
            Return If(hasRepairInfo, If(resultLine, strRepairingDisk))
        End If

        ' Fallback when no candidates were found
        If candidates.Count = 0 Then
            ' With 50 lines this scans indexes 49 down to 30. Each line that qualifies overwrites
            ' resultLine, so without a summary match the line kept is the earliest qualifying one
            ' in that window.
            For idx As Integer = lines.Length - 1 To Math.Max(0, lines.Length - 20) Step -1
                Dim line As String = lines(idx).Trim()
                If line.Length >= 15 AndAlso
                   Not Regex.IsMatch(line, "Progress.*?:\s*\d", RegexOptions.IgnoreCase) AndAlso
                   Not Regex.IsMatch(line, "Stage\s+\d+\s*:", RegexOptions.IgnoreCase) AndAlso
                   Not Regex.IsMatch(line, "ETA\s*:", RegexOptions.IgnoreCase) AndAlso
                   Not Regex.IsMatch(line, "^\d+\s+(KB|MB|GB|TB)", RegexOptions.IgnoreCase) AndAlso
                   Not Regex.IsMatch(line, "^\d+\s+files") Then
                    resultLine = line
                    If Regex.IsMatch(line, "Windows.*?scanned.*?file system", RegexOptions.IgnoreCase) OrElse
                       Regex.IsMatch(line, "found no problems", RegexOptions.IgnoreCase) OrElse
                       Regex.IsMatch(line, "No further action", RegexOptions.IgnoreCase) Then
                        hasRepairInfo = line
                        Exit For
                    End If
                End If
            Next
        End If

        hasErrors = False

        ' Prioritize scan result info over corruption info
        ' If found no problems, just show that message
        Dim result As String = If(hasRepairInfo, If(resultLine, strNoProblemsFound))

        ' The raw chkdsk sentence is replaced by the strNoFurtherActionRequired string so the UI
        ' shows its own text.
        If result.IndexOf("No further action is required", StringComparison.OrdinalIgnoreCase) >= 0 Then
            result = strNoFurtherActionRequired
        End If

        Return result
    End Function

#End Region

#Region "1-Click-Fixer"

    ''' <summary>
    ''' Probes WMI by running wmic and checking its output.
    ''' </summary>
    Private Function IsWmiHealthy() As Boolean
        Try
            Using p = Process.Start(New ProcessStartInfo With {
                .FileName = "wmic",
                .Arguments = "os get caption",
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .CreateNoWindow = True
            })
                ' The wait is capped at 15 s: a wmic still running then means unhealthy. WMI counts
                ' as healthy only with exit code 0 and a caption containing "Windows"; any
                ' exception, such as wmic not being found, means unhealthy.
                If Not p.WaitForExit(15000) Then Return False
                ' The output is read only after the process exits, and it must contain "Windows"
                ' for WMI to pass.
                Dim processOutput As String = p.StandardOutput.ReadToEnd()
                Return p.ExitCode = 0 AndAlso processOutput.Contains("Windows")
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs winmgmt with the given arguments and reports success as exit code 0.
    ''' </summary>
    Private Function RunWinmgmtCommand(args As String, Optional timeout As Integer = 60000) As Boolean
        Try
            Using p = Process.Start(New ProcessStartInfo With {
                .FileName = "winmgmt",
                .Arguments = args,
                .UseShellExecute = False,
                .CreateNoWindow = True
            })
                ' If the wait times out, reading ExitCode on a process that is still running
                ' throws. The Catch then turns that into False.
                p.WaitForExit(timeout)
                Return p.ExitCode = 0
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds WMI in six steps, each with its own progress value (10, 30, 50, 70, 75, 85). Each
    ''' step's failure is swallowed, so the later steps always run. Progress updates go through
    ''' Me.Invoke so that the method can run on a worker thread while the tree lives on the UI
    ''' thread.
    ''' </summary>
    Private Sub HeavyRepairWmi(node As Node)
        Const serviceTimeout As Integer = 30

        Dim serviceWaitTimeout As TimeSpan = TimeSpan.FromSeconds(serviceTimeout)

        ' 1: Stop the WMI service
        Try
            Me.Invoke(Sub()
                          UpdateProgressBar(node, 10, strStoppingServices)
                      End Sub)

            Dim ctrl As New ServiceController("winmgmt")
            ' The service must be stopped before its repository files can be deleted.
            ' WaitForStatus waits at most 30 seconds and throws on timeout, which the empty Catch
            ' ignores.
            ctrl.Stop()
            ctrl.WaitForStatus(ServiceControllerStatus.Stopped, serviceWaitTimeout)
        Catch ex As Exception

        End Try

        ' 2: Manual reset repository
        Try
            Me.Invoke(Sub()
                          UpdateProgressBar(node, 30, strRemovingRepository)
                      End Sub)

            Dim repository = Environment.SystemDirectory & "\Wbem\Repository"
            If Directory.Exists(repository) Then
                ' Only top-level entries are listed. Each one is deleted in its own Try, so one
                ' locked file does not stop the others from being removed.
                For Each item In Directory.GetFileSystemEntries(repository)
                    Try
                        If File.GetAttributes(item).HasFlag(FileAttributes.Directory) Then
                            Directory.Delete(item, True)
                        Else
                            File.Delete(item)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
        End Try

        ' Pauses between steps so the service has time to settle before the next command.
        Threading.Thread.Sleep(3000)

        ' 3: Start the WMI service
        Try
            Me.Invoke(Sub()
                          UpdateProgressBar(node, 50, strStartingServices)
                      End Sub)
            Dim ctrl As New ServiceController("winmgmt")
            ctrl.Start()
            ctrl.WaitForStatus(ServiceControllerStatus.Running, serviceWaitTimeout)
        Catch ex As Exception

        End Try

        Threading.Thread.Sleep(3000)

        ' 4: Reset the repository
        Me.Invoke(Sub()
                      UpdateProgressBar(node, 70, strResetRepository)
                  End Sub)
        ' Gets a 120-second timeout instead of the 60-second default.
        RunWinmgmtCommand("/resetrepository", 120000)

        Threading.Thread.Sleep(3000)

        ' 5: Re-register the WMI DLLs
        Me.Invoke(Sub()
                      UpdateProgressBar(node, 75, strRegisteringDlls)
                  End Sub)
        ReRegisterWbemDLL(Environment.SystemDirectory & "\Wbem")
        If Environment.Is64BitOperatingSystem Then
            ' On 64-bit Windows the 32-bit wbem folder is processed as well, so both sets of DLLs
            ' are registered.
            ReRegisterWbemDLL(Environment.GetFolderPath(Environment.SpecialFolder.SystemX86) & "\wbem")
        End If

        Threading.Thread.Sleep(2000)

        ' 6: Recompile the MOF files
        Me.Invoke(Sub()
                      UpdateProgressBar(node, 85, strCompilingMofs)
                  End Sub)
        ' MOF files are compiled only from the System32 Wbem folder, not from the 32-bit one.
        RecompileMofFiles(Environment.SystemDirectory & "\Wbem")

        Threading.Thread.Sleep(2000)
    End Sub

    ''' <summary>
    ''' Registers each DLL in the folder's top level with regsvr32. A missing folder or a listing
    ''' error leaves the method without doing anything.
    ''' </summary>
    Private Sub ReRegisterWbemDLL(DLLFolder As String)
        Try
            If Not Directory.Exists(DLLFolder) Then
                Return
            End If
            Dim allDlls = Directory.GetFiles(DLLFolder, "*.dll", SearchOption.TopDirectoryOnly)
            For Each dll In allDlls
                ProcessRegsvrS(dll)
            Next
        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Compiles each top-level .mof file with mofcomp in turn. Each file waits up to 10 seconds,
    ''' and a failed start skips only that file.
    ''' </summary>
    Private Sub RecompileMofFiles(mofFolder As String)
        Try
            If Not Directory.Exists(mofFolder) Then
                Return
            End If

            Dim allMofs = Directory.GetFiles(mofFolder, "*.mof", SearchOption.TopDirectoryOnly)

            For Each mof In allMofs
                Try
                    Using p = Process.Start(New ProcessStartInfo With {
                        .FileName = "mofcomp",
                        .Arguments = $"""{mof}""",
                        .UseShellExecute = False,
                        .CreateNoWindow = True
                    })
                        p.WaitForExit(10000)
                    End Using
                Catch
                End Try
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ProcessRegsvrS(arg As String)
        Try
            ' Shell waits at most 1000 ms. A regsvr32 that runs longer keeps running while the
            ' loop moves on to the next DLL.
            Shell("regsvr32.exe /s """ & arg & """", AppWinStyle.Hide, True, 1000)
        Catch ex As Exception

        End Try
    End Sub
#End Region

    Private Sub InitializeLogPanel()
        epLogs.TitleText = strRepairLogs
        epLogs.Expanded = False
        txbLogs.Clear()
    End Sub

    ''' <summary>
    ''' Opens a new log file for each repair session and resets the panel.
    ''' </summary>
    Private Sub StartNewLogSession()
        Try
            Dim logDirectory = GetLogDirectory()
            Directory.CreateDirectory(logDirectory)
            ' The timestamp in the name, in the form yyyyMMdd_HHmmss, keeps each session in its
            ' own file.
            currentLogFilePath = Path.Combine(logDirectory, $"1ClickFixer_{DateTime.Now:yyyyMMdd_HHmmss}.log")
            File.WriteAllText(currentLogFilePath, "", Encoding.UTF8)
        Catch
            ' An empty path turns off file logging in AppendLog, and entries then go only to the
            ' text box.
            currentLogFilePath = String.Empty
        End Try

        epLogs.Expanded = False
        txbLogs.Clear()
        AppendLog(strLogSessionStarted)
        If Not String.IsNullOrWhiteSpace(currentLogFilePath) Then
            AppendLog(String.Format(strLogFileCreated, currentLogFilePath))
        End If
    End Sub

    ''' <summary>
    ''' Blank messages are ignored. Each entry is prefixed with the time and written to the file and
    ''' then to the text box.
    ''' </summary>
    Private Sub AppendLog(message As String)
        If String.IsNullOrWhiteSpace(message) Then Return

        Dim logEntry As String = $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] {message}"

        ' The lock lets several worker threads log at once without their writes to the file
        ' overlapping. A failed write is dropped silently.
        SyncLock logLock

            If Not String.IsNullOrWhiteSpace(currentLogFilePath) Then
                Try
                    File.AppendAllText(currentLogFilePath, logEntry & Environment.NewLine, Encoding.UTF8)
                Catch
                End Try
            End If
        End SyncLock

        ' Update log textbox on UI thread
        If txbLogs Is Nothing OrElse txbLogs.IsDisposed Then Return

        Dim updateAction As Action = Sub()
                                         Try
                                             txbLogs.AppendText(logEntry & Environment.NewLine)
                                         Catch
                                         End Try
                                     End Sub

        Try
            If txbLogs.InvokeRequired Then
                ' BeginInvoke posts the update without blocking, so a worker thread does not wait
                ' for the UI thread to be free.
                txbLogs.BeginInvoke(updateAction)
            Else
                updateAction()
            End If
        Catch
        End Try
    End Sub

    Private Function GetLogDirectory() As String
        Return Path.Combine(Application.StartupPath, "Logs")
    End Function

    ''' <summary>
    ''' Puts plain text in the status cell and clears its icon.
    ''' </summary>
    Private Sub UpdateNodeStatus(node As Node, text As String)
        node.Cells(1).Text = text
        node.Cells(1).Images.Image = Nothing
    End Sub

    ''' <summary>
    ''' Replaces the node's status cell content with a new progress bar. UpdateProgressBar works
    ''' only after this has been called for the node.
    ''' </summary>
    Private Sub SetProgressBar(node As Node, value As Integer, Optional prefix As String = "")
        Dim progressBar As New WMPCL.AdaptiveProgressBar() With {
            .Font = Me.Font,
            .ProgressBorderStyle = WMPCL.AdaptiveProgressBarBorderStyle.Sunken
        }
        progressBar.Height = 22
        progressBar.Maximum = 100
        progressBar.Value = value
        progressBar.Text = If(Not String.IsNullOrEmpty(prefix), $"{prefix} {value}%", $"{value}%")
        progressBar.Name = "pbxProgress"

        node.Cells(1).HostedControl = progressBar
        ' The hosted control's height is multiplied by the form's scaling factor. For example, a
        ' factor of 1.5 gives 33 pixels for the bar's 22.
        node.Cells(1).HostedControl.Height = CInt(progressBar.Height * WMPCL.FormSetting.GetScalingFactor())
        node.Cells(1).Text = ""
        node.Cells(1).Images.Image = Nothing
    End Sub

    Private Sub UpdateProgressBar(node As Node, value As Integer, Optional displayText As String = Nothing)
        ' Does nothing unless the cell hosts an AdaptiveProgressBar, so calls made before
        ' SetProgressBar or after RemoveProgressBar are ignored.
        If node.Cells(1).HostedControl Is Nothing OrElse TypeOf node.Cells(1).HostedControl IsNot WMPCL.AdaptiveProgressBar Then Exit Sub

        Dim progressBar = CType(node.Cells(1).HostedControl, WMPCL.AdaptiveProgressBar)
        ' Only the upper bound is clamped. For example, 120 shows as 100%.
        Dim displayValue = Math.Min(value, 100)
        progressBar.Value = displayValue
        If Not String.IsNullOrEmpty(displayText) Then
            progressBar.Text = displayText
        Else
            progressBar.Text = $"{displayValue}%"
        End If
    End Sub

    Private Sub RemoveProgressBar(node As Node)
        If node.Cells(1).HostedControl IsNot Nothing Then
            ' The control is disposed before the reference is cleared, so the bar is released
            ' rather than just detached.
            node.Cells(1).HostedControl.Dispose()
            node.Cells(1).HostedControl = Nothing
        End If
    End Sub


#Region "CHKDSK"
    Private Function GetConsoleCodePage() As Integer
        Try
            ' Reading Console.OutputEncoding can fail when the process has no console. The fixed
            ' fallback value keeps the log line from throwing.
            Return Console.OutputEncoding.CodePage
        Catch
            Return 936
        End Try
    End Function

    ''' <summary>
    ''' Returns the first percentage in the line, capped at 100, or -1 when the line has none. For
    ''' example, "Verification 12.5% complete" gives 12, because CInt rounds half to even, and
    ''' "150%" gives 100.
    ''' </summary>
    Private Function ParseProgress(line As String) As Integer
        Dim percentMatch = Regex.Match(line, "(\d+\.?\d*)%")
        If percentMatch.Success Then
            Dim percent As Double
            If Double.TryParse(percentMatch.Groups(1).Value, percent) Then
                Return CInt(Math.Min(percent, 100))
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Check if column needs auto-sizing and resize if necessary
    ''' </summary>
    Private Sub CheckAndAutoSizeColumn(cell As Cell, columnIndex As Integer)
        Try
            ' Verify cell and column are valid
            If cell Is Nothing OrElse String.IsNullOrEmpty(cell.Text) Then Exit Sub

            ' Check if columnIndex is within valid range
            If columnIndex < 0 OrElse columnIndex >= at1ClickFixer.Columns.Count Then Exit Sub

            ' Get the column
            Dim column = at1ClickFixer.Columns(columnIndex)
            If column Is Nothing Then Exit Sub

            ' Calculate text width using graphics
            Using g = at1ClickFixer.CreateGraphics()
                Dim treeFont = at1ClickFixer.Font
                Dim imgWidth As Integer = 0

                ' Estimate image width if cell has image
                If cell.Images.Image IsNot Nothing Then
                    imgWidth = cell.Images.Image.Width + 4
                End If

                ' The width is the measured text, plus the image width and 4 when the cell shows
                ' an image, plus a 10-pixel margin.
                Dim textWidth = CInt(g.MeasureString(cell.Text, treeFont).Width) + imgWidth + 10

                Dim currentColumnWidth = column.Width.Absolute
                ' If text width exceeds current column width, trigger auto-size
                If textWidth > currentColumnWidth Then
                    ' Auto-sizing is triggered only when the content is wider than the column.
                    column.AutoSize()
                End If
            End Using

        Catch ex As Exception
            ' Ignore errors from graphics operations during shutdown
        End Try
    End Sub
#End Region

    Private Sub at1ClickingCleaner_AfterCheck(sender As Object, e As AdvTreeCellEventArgs) Handles at1ClickFixer.AfterCheck
        ' Check events raised while the tree is being filled are ignored until initialisation
        ' ends.
        If isInitialized = False Then Exit Sub

        Dim node = e.Cell.Parent
        ' Each node's tag selects the option flag that follows its check state. Nodes with other
        ' tags change no flag.
        Select Case node.Tag
            Case EnumTags.scanrestorehealth
                ScanRestoreHealth = node.Checked
            Case EnumTags.scanrepairsystemfiles
                FindFixCorruptFiles = node.Checked
            Case EnumTags.rebuildwmi
                RebuildWmiRepository = node.Checked
            Case EnumTags.checkdisk
                CheckDiskForErrors = node.Checked
            Case EnumTags.checkallvolumeshealth
                CheckAllVolumesHealth = node.Checked
            Case EnumTags.checknetwork
                CheckNetwork = node.Checked
            Case EnumTags.checkfileassociations
                CheckFileAssociations = node.Checked
            Case EnumTags.checkfolderpermissions
                CheckFolderPermissions = node.Checked
            Case EnumTags.checkregistrypermissions
                CheckRegistryPermissions = node.Checked
            Case EnumTags.checkexplorershell
                CheckExplorerShell = node.Checked
        End Select

        ' During a check-all pass SetControlStatus is skipped here and left to the code running
        ' that pass.
        If checkingAll = False Then SetControlStatus()
    End Sub

End Class
