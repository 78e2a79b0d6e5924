Imports DevComponents
Imports DevComponents.AdvTree
Imports System.Security.AccessControl
Imports DevComponents.DotNetBar
Imports Microsoft.Win32
Imports WMPCL
Imports System.Security.Principal
Imports System.ServiceProcess

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' The row whose job is running; the jobs of frmMain.ShellAndPermissionJobs.vb read it.
    ''' </summary>
    Private currentNode As Node

    ''' <summary>
    ''' Rows are added before isInitialized is set, so the AfterCheck handler ignores them and their
    ''' Checked values, read from the stored options, are not written back; each later tick updates
    ''' its option.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Text = appTitle
        AddItem(EnumTags.scanrestorehealth, strScanRestoreHealth, imgFixStore, strTipScanRestoreHealth, ScanRestoreHealth)
        AddItem(EnumTags.scanrepairsystemfiles, strScanRepairSystemFiles, imgFixSysFile, strTipScanRepairSystemFiles, FindFixCorruptFiles)
        AddItem(EnumTags.rebuildwmi, strRebuildWmiRepository, imgRebuildWMI, strTipRebuildWmiRepository, RebuildWmiRepository)
        AddItem(EnumTags.checkdisk, strCheckSysPartition, imgSystemPartition, strTipCheckSysPartition, CheckDiskForErrors)
        AddItem(EnumTags.checkallvolumeshealth, strCheckAllVolumesHealth, imgAllVolmes, strTipCheckAllVolumesHealth, CheckAllVolumesHealth)
        AddItem(EnumTags.checknetwork, strCheckNetwork, imgInternet, strTipCheckNetwork, CheckNetwork)
        AddItem(EnumTags.checkfileassociations, strCheckFileAssociations, imgFileAssociation, strTipCheckFileAssociations, CheckFileAssociations)
        AddItem(EnumTags.checkfolderpermissions, strCheckFolderPermissions, imgFolderPermissions, strTipCheckFolderPermissions, CheckFolderPermissions)
        AddItem(EnumTags.checkregistrypermissions, strCheckRegistryPermissions, imgRegistryPermissions, strTipCheckRegistryPermissions, CheckRegistryPermissions)
        AddItem(EnumTags.checkexplorershell, strCheckExplorerShell, imgFileExplorer, strTipCheckExplorerShell, CheckExplorerShell)
        chSelectItems.AutoSize()
        InitializeLogPanel()
        isInitialized = True
        ' This runs once every row exists, so Select All starts ticked only when every stored
        ' option is on.
        SetControlStatus()
    End Sub

    ''' <summary>
    ''' The Tag holds the EnumTags value that RunItem and the AfterCheck handler switch on. The
    ''' extra empty cell is column 1, where a run writes the row's status text, image or hosted
    ''' progress bar.
    ''' </summary>
    Private Sub AddItem(tag As EnumTags, text As String, image As Image, tooltip As String, checked As Boolean)
        Dim node As New Node(text) With {.Tag = tag, .Image = image, .Tooltip = tooltip, .CheckBoxVisible = True, .Checked = checked}
        node.Cells.Add(New Cell())
        at1ClickFixer.Nodes.Add(node)
    End Sub

    ''' <summary>
    ''' Select All shows whether every row is ticked. Start, Select All and the rows are enabled
    ''' only while no run is going.
    ''' </summary>
    Private Sub SetControlStatus(Optional running As Boolean = False)
        ' Checked is set in code, which raises no Click, so the handler below is not re-entered.
        cbSelectAll.Checked = at1ClickFixer.Nodes.All(Function(node) node.Checked)
        btnXStart.Enabled = Not running
        cbSelectAll.Enabled = Not running
        at1ClickFixer.Enabled = Not running
    End Sub

    Private Sub cbSelectAll_Click(sender As Object, e As EventArgs) Handles cbSelectAll.Click
        ' checkingAll stays True while the rows change, so AfterCheck still stores each option but
        ' leaves the refresh to the single SetControlStatus call below.
        checkingAll = True
        For Each node In at1ClickFixer.Nodes
            node.Checked = cbSelectAll.Checked
        Next
        checkingAll = False
        SetControlStatus()
    End Sub

    Private Async Sub btnXStart_Click(sender As Object, e As EventArgs) Handles btnXStart.Click
        ' Only ticked rows run, in tree order.
        Dim selected = at1ClickFixer.Nodes.Where(Function(node) node.Checked).ToList()
        If selected.Count = 0 Then
            MessageBox.Show(strSelectAtLeastOneItem, appTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Start, Select All and the tree stay disabled until the loop ends, so the ticked set
        ' cannot change mid-run and no second run can begin.
        SetControlStatus(True)
        StartNewLogSession()
        AppendLog(String.Format(strLogItemsSelected, selected.Count))
        ' Each Await completes before the next row starts, so jobs never overlap and currentNode
        ' names the single running row.
        For Each node In selected
            currentNode = node
            AppendLog($"{strLogStarting}: {node.Text}")
            ' The job runs on a worker thread while this thread keeps the window answering its
            ' Invoke calls.
            Dim result As (Boolean, String) = Await Task.Run(Function() RunItem(node))
            ' Item2 becomes the row's status text; Item1 chooses the completed image, and False
            ' leaves the cell with no image.
            node.Cells(1).Text = result.Item2
            node.Cells(1).Images.Image = If(result.Item1, imgCompleted, Nothing)
            ' The status column only grows when the new text and image are wider than it.
            CheckAndAutoSizeColumn(node.Cells(1), 1)
            AppendLog($"{strLogCompleted}: {node.Text}")
        Next
        AppendLog(strLogSessionFinished)
        SetControlStatus()
    End Sub

    ''' <summary>
    ''' The first six jobs receive the node so they can drive its progress bar; the other four take
    ''' no arguments. checkexplorershell has no case of its own and reaches
    ''' ScanRepairExplorerShellAndUI through Case Else, as would any tag not listed.
    ''' </summary>
    Private Function RunItem(node As Node) As (Boolean, String)
        Select Case node.Tag
            Case EnumTags.scanrestorehealth
                Return RunDismRestoreHealth(node)
            Case EnumTags.scanrepairsystemfiles
                Return RunSfcScan(node)
            Case EnumTags.rebuildwmi
                Return CheckWmiHealth(node)
            Case EnumTags.checkdisk
                Return RunChkdskScan(node)
            Case EnumTags.checkallvolumeshealth
                Return CheckFileSystemVolumeHealth(node)
            Case EnumTags.checknetwork
                Return CheckInternetConnection(node)
            Case EnumTags.checkfileassociations
                Return DetectRepairFileAssociations()
            Case EnumTags.checkfolderpermissions
                Return DetectRepairFolderPermissions()
            Case EnumTags.checkregistrypermissions
                Return DetectRepairRegistryPermissions()
            Case Else
                Return ScanRepairExplorerShellAndUI()
        End Select
    End Function

    Private Sub btnXClearLogs_Click(sender As Object, e As EventArgs) Handles btnXClearLogs.Click
        ' Only the text box is emptied; the current log file keeps its entries.
        txbLogs.Clear()
    End Sub

    Private Sub btnXOpenLogFolder_Click(sender As Object, e As EventArgs) Handles btnXOpenLogFolder.Click
        ' The log path is quoted so explorer receives it as one argument even when it contains
        ' spaces.
        Process.Start(New ProcessStartInfo("explorer.exe", $"""{GetLogDirectory()}""") With {.UseShellExecute = False})
    End Sub

    Private Sub sbHelp_Click(sender As Object, e As EventArgs) Handles sbHelp.Click
        ' Only a Yes answer opens the online article; No just closes the box.
        If MessageBox.Show($"{strHelpText}{vbCrLf}{vbCrLf}{strOnlineHelp}?", appTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
            ' The article address is the base help URL followed by the article file name, handed
            ' to explorer to open.
            Process.Start(New ProcessStartInfo("explorer.exe", SoftwareInfo.OnlineHelpURL & OnlineHelpArticleFileName) With {.UseShellExecute = False})
        End If
    End Sub

    Private Sub btnxRepairCenter_Click(sender As Object, e As EventArgs) Handles btnxRepairCenter.Click
        ' RepairCenter.exe is started from the application's own folder as a separate process, and
        ' this form stays open.
        Process.Start(IO.Path.Combine(Application.StartupPath, "RepairCenter.exe"))
    End Sub

    Private Sub btnXExit_Click(sender As Object, e As EventArgs) Handles btnXExit.Click
        ' Close ends this form; unlike the Start button, this button is never disabled during a
        ' run.
        Close()
    End Sub

End Class
