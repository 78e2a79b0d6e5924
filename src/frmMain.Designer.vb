Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TimerRemainSecond = New System.Windows.Forms.Timer(Me.components)
        Me.btnXStart = New DevComponents.DotNetBar.ButtonX()
        Me.btnXExit = New DevComponents.DotNetBar.ButtonX()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.btnxRepairCenter = New DevComponents.DotNetBar.ButtonX()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.sbHelp = New DevComponents.DotNetBar.Controls.SymbolBox()
        Me.cbSelectAll = New System.Windows.Forms.CheckBox()
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx()
        Me.epLogs = New DevComponents.DotNetBar.ExpandablePanel()
        Me.panLogs = New System.Windows.Forms.Panel()
        Me.txbLogs = New System.Windows.Forms.TextBox()
        Me.btnXClearLogs = New DevComponents.DotNetBar.ButtonX()
        Me.btnXOpenLogFolder = New DevComponents.DotNetBar.ButtonX()
        Me.ExpandableSplitter1 = New DevComponents.DotNetBar.ExpandableSplitter()
        Me.at1ClickFixer = New DevComponents.AdvTree.AdvTree()
        Me.chSelectItems = New DevComponents.AdvTree.ColumnHeader()
        Me.chResult = New DevComponents.AdvTree.ColumnHeader()
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.PanelEx1.SuspendLayout()
        Me.epLogs.SuspendLayout()
        Me.panLogs.SuspendLayout()
        Me.SuspendLayout()
        '
        'TimerRemainSecond
        '
        Me.TimerRemainSecond.Interval = 1000
        '
        'btnXStart
        '
        Me.btnXStart.Location = New System.Drawing.Point(8, 10)
        Me.btnXStart.Name = "btnXStart"
        Me.btnXStart.Size = New System.Drawing.Size(100, 30)
        Me.btnXStart.TabIndex = 0
        Me.btnXStart.Text = "Start"
        '
        'btnXExit
        '
        Me.btnXExit.Location = New System.Drawing.Point(116, 10)
        Me.btnXExit.Name = "btnXExit"
        Me.btnXExit.Size = New System.Drawing.Size(100, 30)
        Me.btnXExit.TabIndex = 1
        Me.btnXExit.Text = "Exit"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.btnXStart)
        Me.Panel2.Controls.Add(Me.btnXExit)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel2.Location = New System.Drawing.Point(420, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(224, 50)
        Me.Panel2.TabIndex = 1
        '
        'btnxRepairCenter
        '
        Me.btnxRepairCenter.Location = New System.Drawing.Point(160, 10)
        Me.btnxRepairCenter.Name = "btnxRepairCenter"
        Me.btnxRepairCenter.Size = New System.Drawing.Size(120, 30)
        Me.btnxRepairCenter.TabIndex = 2
        Me.btnxRepairCenter.Text = "Repair Center"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.cbSelectAll)
        Me.Panel1.Controls.Add(Me.sbHelp)
        Me.Panel1.Controls.Add(Me.btnxRepairCenter)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(420, 50)
        Me.Panel1.TabIndex = 0
        '
        'sbHelp
        '
        Me.sbHelp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.sbHelp.Location = New System.Drawing.Point(120, 13)
        Me.sbHelp.Name = "sbHelp"
        Me.sbHelp.Size = New System.Drawing.Size(24, 24)
        Me.sbHelp.Symbol = "?"
        Me.sbHelp.TabIndex = 1
        '
        'cbSelectAll
        '
        Me.cbSelectAll.AutoSize = True
        Me.cbSelectAll.Location = New System.Drawing.Point(12, 16)
        Me.cbSelectAll.Name = "cbSelectAll"
        Me.cbSelectAll.TabIndex = 0
        Me.cbSelectAll.Text = "Select All"
        '
        'PanelEx1
        '
        Me.PanelEx1.Controls.Add(Me.Panel1)
        Me.PanelEx1.Controls.Add(Me.Panel2)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelEx1.Location = New System.Drawing.Point(0, 470)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(644, 50)
        Me.PanelEx1.TabIndex = 3
        '
        'txbLogs
        '
        Me.txbLogs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txbLogs.Multiline = True
        Me.txbLogs.Name = "txbLogs"
        Me.txbLogs.ReadOnly = True
        Me.txbLogs.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txbLogs.TabIndex = 0
        '
        'btnXClearLogs
        '
        Me.btnXClearLogs.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnXClearLogs.Name = "btnXClearLogs"
        Me.btnXClearLogs.Size = New System.Drawing.Size(110, 30)
        Me.btnXClearLogs.TabIndex = 1
        Me.btnXClearLogs.Text = "Clear logs"
        '
        'btnXOpenLogFolder
        '
        Me.btnXOpenLogFolder.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnXOpenLogFolder.Name = "btnXOpenLogFolder"
        Me.btnXOpenLogFolder.Size = New System.Drawing.Size(110, 30)
        Me.btnXOpenLogFolder.TabIndex = 2
        Me.btnXOpenLogFolder.Text = "Open log folder"
        '
        'panLogs
        '
        Me.panLogs.Controls.Add(Me.txbLogs)
        Me.panLogs.Controls.Add(Me.btnXClearLogs)
        Me.panLogs.Controls.Add(Me.btnXOpenLogFolder)
        Me.panLogs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panLogs.Name = "panLogs"
        Me.panLogs.TabIndex = 0
        '
        'epLogs
        '
        Me.epLogs.Controls.Add(Me.panLogs)
        Me.epLogs.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.epLogs.Location = New System.Drawing.Point(0, 290)
        Me.epLogs.Name = "epLogs"
        Me.epLogs.Size = New System.Drawing.Size(644, 180)
        Me.epLogs.TabIndex = 2
        Me.epLogs.TitleText = "Logs"
        '
        'ExpandableSplitter1
        '
        Me.ExpandableSplitter1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ExpandableSplitter1.Name = "ExpandableSplitter1"
        Me.ExpandableSplitter1.Size = New System.Drawing.Size(644, 4)
        Me.ExpandableSplitter1.TabIndex = 1
        Me.ExpandableSplitter1.TabStop = False
        '
        'chSelectItems
        '
        Me.chSelectItems.Name = "chSelectItems"
        Me.chSelectItems.Text = "Select Items"
        Me.chSelectItems.Width.Absolute = 380
        '
        'chResult
        '
        Me.chResult.Name = "chResult"
        Me.chResult.Text = "Result"
        Me.chResult.Width.Absolute = 240
        '
        'ElementStyle1
        '
        Me.ElementStyle1.Name = "ElementStyle1"
        Me.ElementStyle1.TextColor = System.Drawing.SystemColors.ControlText
        '
        'at1ClickFixer
        '
        Me.at1ClickFixer.Columns.Add(Me.chSelectItems)
        Me.at1ClickFixer.Columns.Add(Me.chResult)
        Me.at1ClickFixer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.at1ClickFixer.Location = New System.Drawing.Point(0, 0)
        Me.at1ClickFixer.Name = "at1ClickFixer"
        Me.at1ClickFixer.NodesConnector = Me.NodeConnector1
        Me.at1ClickFixer.NodeStyle = Me.ElementStyle1
        Me.at1ClickFixer.Size = New System.Drawing.Size(644, 286)
        Me.at1ClickFixer.TabIndex = 0
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(644, 520)
        Me.Controls.Add(Me.at1ClickFixer)
        Me.Controls.Add(Me.ExpandableSplitter1)
        Me.Controls.Add(Me.epLogs)
        Me.Controls.Add(Me.PanelEx1)
        Me.MinimumSize = New System.Drawing.Size(560, 400)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Panel2.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.PanelEx1.ResumeLayout(False)
        Me.epLogs.ResumeLayout(False)
        Me.panLogs.ResumeLayout(False)
        Me.panLogs.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
