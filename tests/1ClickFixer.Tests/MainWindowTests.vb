
''' <summary>
''' Drives the main window through FormDriver, which opens the form inside a Using block, finds
''' controls by name, invokes private handlers by name, and reads back the log text and a record of
''' launched commands. Each test opens its own driver, so the tick test spans three drivers to show
''' that row ticks outlive a window. A message box is answered by passing a handler for the box
''' together with the action that raises it. After a click that starts an outside process, Pump is
''' given a condition on Calls to wait for before the command is checked.
''' </summary>
Public Class MainWindowTests

    <Fact>
    Public Sub OpensWithTenRowsEachWithIconNameAndTick()
        Using driver As New FormDriver()
            Dim nodes = driver.Tree().Nodes
            ' The first and last row texts fix the order of the ten repair jobs, and every row
            ' must carry an icon, a visible checkbox and a non-empty tooltip.
            Assert.Equal(10, nodes.Count)
            Assert.Equal("Scan and restore component store health", nodes(0).Text)
            Assert.Equal("Detect and repair File Explorer / Shell issues", nodes(9).Text)
            Assert.All(nodes, Sub(node)
                                  Assert.NotNull(node.Image)
                                  Assert.True(node.CheckBoxVisible)
                                  Assert.False(String.IsNullOrEmpty(node.Tooltip))
                              End Sub)
            ' The log panel starts collapsed.
            Assert.False(driver.Control(Of DevComponents.DotNetBar.ExpandablePanel)("epLogs").Expanded)
        End Using
    End Sub

    <Fact>
    Public Sub TicksAreKeptAndSelectAllTicksEveryRow()
        Using driver As New FormDriver()
            Dim selectAll = driver.Control(Of CheckBox)("cbSelectAll")
            ' Checked is set before the click handler is invoked by name, so the handler sees the
            ' new state as a real click would; clearing it unticks every row.
            selectAll.Checked = False
            driver.Invoke("cbSelectAll_Click", selectAll, EventArgs.Empty)
            driver.Row("checknetwork").Checked = True
            ' Ticking one row by hand leaves Select all unticked, because not every row is ticked.
            Assert.False(selectAll.Checked)
        End Using
        Using driver As New FormDriver()
            ' A fresh window must show the tick left by the previous one, and only the
            ' checknetwork row.
            Assert.Equal({"checknetwork"}, driver.Tree().Nodes.Where(Function(node) node.Checked).Select(Function(node) node.Tag.ToString()))
            Dim selectAll = driver.Control(Of CheckBox)("cbSelectAll")
            selectAll.Checked = True
            driver.Invoke("cbSelectAll_Click", selectAll, EventArgs.Empty)
            Assert.All(driver.Tree().Nodes, Sub(node) Assert.True(node.Checked))
        End Using
        Using driver As New FormDriver()
            ' After Select all was ticked, a third window opens with every row ticked and the
            ' Select all box ticked to match.
            Assert.All(driver.Tree().Nodes, Sub(node) Assert.True(node.Checked))
            Assert.True(driver.Control(Of CheckBox)("cbSelectAll").Checked)
        End Using
    End Sub

    <Fact>
    Public Sub StartWithNothingTickedShowsTheMessageOnly()
        Using driver As New FormDriver()
            Dim shown As String = Nothing
            FormDriver.AnswerMessageBox(Sub(box)
                                            ' The box's message has no public property, so its
                                            ' non-public string fields are scanned for the one
                                            ' that starts with Please. Closing the box lets
                                            ' RunOnly return.
                                            shown = box.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Select(Function(field) TryCast(field.GetValue(box), String)).FirstOrDefault(Function(text) text IsNot Nothing AndAlso text.StartsWith("Please"))
                                            box.Close()
                                        End Sub, Sub() driver.RunOnly())
            Assert.Equal("Please select at least one item.", shown)
            ' With nothing ticked, the run stops at the message and writes nothing to the log.
            Assert.Equal("", driver.Logs())
        End Using
    End Sub

    <Fact>
    Public Sub LogsClearAndOpenTheirFolderAndRepairCenterOpens()
        Using driver As New FormDriver()
            ' One job must write its start, count, completion and finish lines both to the window
            ' and to the newest log file in the Logs folder beside the executable, picked by last
            ' write time.
            driver.RunOnly("checkregistrypermissions")
            Dim logs = driver.Logs()
            Assert.Contains("Repair session started.", logs)
            Assert.Contains("1 item(s) selected.", logs)
            Assert.Contains("Completed: Detect and repair registry key permissions", logs)
            Assert.Contains("Repair session finished.", logs)
            Dim logFile = Directory.GetFiles(Path.Combine(Application.StartupPath, "Logs"), "1ClickFixer_*.log").OrderBy(Function(name) File.GetLastWriteTime(name)).Last()
            Assert.Contains("Repair session finished.", File.ReadAllText(logFile))

            ' The panel is expanded before the buttons inside it are clicked.
            driver.Control(Of DevComponents.DotNetBar.ExpandablePanel)("epLogs").Expanded = True
            driver.Control(Of Button)("btnXClearLogs").PerformClick()
            Assert.Equal("", driver.Logs())

            driver.Control(Of Button)("btnXOpenLogFolder").PerformClick()
            ' Opening the folder is expected to go through explorer.exe with the Logs path as its
            ' argument.
            FormDriver.Pump(Function() driver.Calls().Contains("explorer.exe"))
            Assert.Contains($"explorer.exe {Path.Combine(Application.StartupPath, "Logs")}", driver.Calls())

            driver.Control(Of Button)("btnxRepairCenter").PerformClick()
            FormDriver.Pump(Function() driver.Calls().Contains("RepairCenter.exe shown"), 60)
            ' The text after the shown marker is the process id of the started Repair Center,
            ' which is killed so it does not outlive the test.
            Dim id = Integer.Parse(driver.Calls().Split({"RepairCenter.exe shown "}, StringSplitOptions.None)(1).Trim())
            Diagnostics.Process.GetProcessById(id).Kill()
        End Using
    End Sub

    <Fact>
    Public Sub OnlineHelpOpensTheHelpAddressThroughExplorer()
        Using driver As New FormDriver()
            ' The confirmation box is answered Yes, with the ampersand stripped because button
            ' text may carry a mnemonic marker. OnClick is protected, so reflection is used to
            ' click the help button.
            FormDriver.AnswerMessageBox(Sub(box) box.Controls.OfType(Of Button)().First(Function(button) button.Text.Replace("&", "") = "Yes").PerformClick(),
                                        Sub() GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(driver.Control(Of Control)("sbHelp"), {EventArgs.Empty}))
            FormDriver.Pump(Function() driver.Calls().Contains("explorer.exe"))
            ' Help must open through explorer.exe on a local address with an optional port, and
            ' the main window must stay visible afterwards.
            Assert.Matches("^explorer\.exe http://127\.0\.0\.1(:\d+)?/help/1-click-fixer-guide-in-windows-manager\.php$", driver.Calls().Trim())
            Assert.True(driver.Form.Visible)
        End Using
    End Sub

End Class
