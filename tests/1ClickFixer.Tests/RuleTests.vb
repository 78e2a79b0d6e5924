Imports System.Net.NetworkInformation

''' <summary>
''' The rules the jobs rest on, fed the real closing text of chkdsk, SFC and DISM.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' A healthy chkdsk run, whose summary line is No further action is required.
    ''' </summary>
    Private Const HealthyChkdsk As String = "Stage 3: Examining security descriptors ...
Security descriptor verification completed.
 Phase duration (Security descriptor verification): 196.72 milliseconds.
  190000 data files processed.
CHKDSK is verifying Usn Journal...
  36798056 USN bytes processed.
Usn Journal verification completed.

Windows has scanned the file system and found no problems.
No further action is required.

 487606271 KB total disk space.
 310211512 KB in 951347 files.
    633152 KB in 190000 indexes.
         0 KB in bad sectors.
 175523224 KB available on disk.

      4096 bytes in each allocation unit.
 121901567 total allocation units on disk.
  43880806 allocation units available on disk.
Total duration: 21.12 seconds (21122 ms)."

    ''' <summary>
    ''' A chkdsk run that ends by asking for an offline fix.
    ''' </summary>
    Private Const OfflineFixChkdsk As String = "Stage 1: Examining basic file system structure ...
  Found corrupt basic file structure for ""\$Extend\$RmMetadata\$TxfLog"".
File verification completed.

Windows has found problems that must be fixed offline.
Please run ""chkdsk /spotfix"" to fix the issues.

 487606271 KB total disk space.
 175523224 KB available on disk."

    <Fact>
    Public Sub ChkdskResultIsItsSummaryAndTellsWhetherErrorsWereFound()
        Using driver As New FormDriver()
            ' The flag is passed by reference, so the args array carries it back. Each case seeds
            ' the opposite of the expected value to prove the method writes it. The healthy text
            ' yields its summary without the full stop, and the flag becomes False.
            Dim args As Object() = {HealthyChkdsk, True}
            Assert.Equal("No further action is required", driver.Invoke("ExtractChkdskResultMessage", args))
            Assert.False(CBool(args(1)))

            args = {OfflineFixChkdsk, False}
            ' The offline case returns the problem line with its full stop and sets the flag True.
            Assert.Equal("Windows has found problems that must be fixed offline.", driver.Invoke("ExtractChkdskResultMessage", args))
            Assert.True(CBool(args(1)))

            ' Empty output falls back to No problems found and resets the flag to False.
            args = {"", True}
            Assert.Equal("No problems found", driver.Invoke("ExtractChkdskResultMessage", args))
            Assert.False(CBool(args(1)))
        End Using
    End Sub

    <Fact>
    Public Sub SfcAndDismResultsAreTheirClosingLines()
        Using driver As New FormDriver()
            Dim sfc As New List(Of String) From {"Beginning system scan.  This process will take some time.", "Beginning verification phase of system scan.", "Verification 100% complete.", "Windows Resource Protection found corrupt files and successfully repaired them.", "For online repairs, details are included in the CBS log file located at", "windir\Logs\CBS\CBS.log. For example C:\Windows\Logs\CBS\CBS.log."}
            ' When the repair line is present, it is chosen over the CBS log lines that follow it.
            Assert.Equal("Windows Resource Protection found corrupt files and successfully repaired them.", driver.Invoke("ExtractSfcResultLine", sfc))
            ' With only the first three lines, the result is the verification-phase line, not the
            ' last line, Verification 100% complete.
            Assert.Equal("Beginning verification phase of system scan.", driver.Invoke("ExtractSfcResultLine", sfc.Take(3).ToList()))

            Dim dism As New List(Of String) From {"Deployment Image Servicing and Management tool", "Version: 10.0.19041.844", "Image Version: 10.0.19045.3570", "[==========================100.0%==========================] The restore operation completed successfully.", "The operation completed successfully."}
            ' The closing line is returned rather than the progress-bar line before it.
            Assert.Equal("The operation completed successfully.", driver.Invoke("ExtractDismResultLine", dism))
            ' Inserting the no-corruption line ahead of the closing line makes the fixed text No
            ' corruption detected win over it.
            dism.Insert(4, "No component store corruption detected.")
            Assert.Equal("No corruption detected", driver.Invoke("ExtractDismResultLine", dism))
        End Using
    End Sub

    <Fact>
    Public Sub ProgressIsReadFromConsoleLinesOnceEscapesAreRemoved()
        Using driver As New FormDriver()
            ' A plain percentage inside a sentence is read as a whole number.
            Assert.Equal(45, driver.Invoke("ParseProgress", "Verification 45% complete."))
            ' 45.5 rounds to 46. A value of 150 is capped at 100, and a line with no percentage
            ' gives -1.
            Assert.Equal(46, driver.Invoke("ParseProgress", "[=====          45.5%           ]"))
            Assert.Equal(100, driver.Invoke("ParseProgress", "150%"))
            Assert.Equal(-1, driver.Invoke("ParseProgress", "Beginning system scan."))

            Dim escape = ChrW(27)
            ' Sequences led by ESC that hide the cursor, move it and clear the line are all
            ' removed, leaving only the text.
            Assert.Equal("Verification 45% complete.", driver.Invoke("RemoveAnsiEscapeSequences", $"{escape}[?25l{escape}[2;1HVerification 45% complete.{escape}[K"))
            ' The reading loop drops control characters before it cleans a line.
            Assert.Equal("Stage 2: Examining file name linkage ...", driver.Invoke("RemoveAnsiEscapeSequences", "[32m[HStage 2: Examining file name linkage ...[0m[K"))
        End Using
    End Sub

    <Fact>
    Public Sub AnAdapterThatIsNotUpGetsTheTextThatFits()
        ' StatusText in Module_FixNetwork is called with the adapter status, a disabled flag and
        ' four candidate texts, in the order unplugged, disabled, disconnected, down.
        Dim statusText = Function(status As OperationalStatus, disabled As Boolean) FormDriver.CallModule("Module_FixNetwork", "StatusText", status, disabled, "unplugged", "disabled", "disconnected", "down")
        ' Down picks disabled when the flag is set and unplugged otherwise. LowerLayerDown and
        ' NotPresent both give down, and Dormant gives disconnected.
        Assert.Equal("disabled", statusText(OperationalStatus.Down, True))
        Assert.Equal("unplugged", statusText(OperationalStatus.Down, False))
        Assert.Equal("down", statusText(OperationalStatus.LowerLayerDown, False))
        Assert.Equal("down", statusText(OperationalStatus.NotPresent, False))
        Assert.Equal("disconnected", statusText(OperationalStatus.Dormant, False))
    End Sub

End Class
