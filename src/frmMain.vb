' Declares the designer-side half of the main repair window: its buttons, log panel, splitter and
' tree-list controls, plus per-instance state, DPI-scaled icons and the English text shown for
' each repair task. Field initializers run in declaration order during construction, so the icons
' are built from imageSize before the constructor calls InitializeComponent. Each repair task
' follows one text pattern: a title, a longer tip, and status or result strings, some carrying {0}
' composite-format placeholders for counts. The log lock and log-path fields are shared state for
' session-log writing. Dispose releases the designer component container and then always hands off
' to the base form.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports Microsoft.Win32
Imports WMPCL.MyClsIcon

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Controls are declared WithEvents so event handlers elsewhere in the partial class can attach
    ''' through Handles clauses; they are Friend so other code in the same assembly can reach them.
    ''' </summary>
    Friend WithEvents TimerRemainSecond As System.Windows.Forms.Timer
    Friend WithEvents btnXStart As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnXExit As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents btnxRepairCenter As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents cbSelectAll As System.Windows.Forms.CheckBox
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
    Friend WithEvents epLogs As DevComponents.DotNetBar.ExpandablePanel
    Friend WithEvents txbLogs As System.Windows.Forms.TextBox
    Friend WithEvents panLogs As System.Windows.Forms.Panel
    Friend WithEvents btnXClearLogs As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnXOpenLogFolder As DevComponents.DotNetBar.ButtonX
    ''' <summary>
    ''' The tree list that shows the repair items; its two column headers below split each row into
    ''' the item to select and its result text.
    ''' </summary>
    Friend WithEvents at1ClickFixer As DevComponents.AdvTree.AdvTree
    Friend WithEvents chSelectItems As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents chResult As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents ExpandableSplitter1 As DevComponents.DotNetBar.ExpandableSplitter
    Friend WithEvents sbHelp As DevComponents.DotNetBar.Controls.SymbolBox

    ''' <summary>
    ''' Both flags start False, because that is the default for a Boolean field with no initializer.
    ''' </summary>
    Private isInitialized As Boolean
    Private checkingAll As Boolean

    ' Lock object for thread-safe log file writes (needed for Parallel Check All Items)
    Private ReadOnly logLock As New Object

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so string operations on it before a session
    ''' sets a path do not fail on a null reference.
    ''' </summary>
    Private currentLogFilePath As String = ""

    ''' <summary>
    ''' Passed as both width and height, so every task icon is square. It must stay declared above
    ''' the image fields: initializers run in textual order, and if it came after them it would
    ''' still be 0 when they ran, giving 0 by 0 icons.
    ''' </summary>
    Private imageSize As Int16 = 18

    ''' <summary>
    ''' Each icon is scaled once per form instance from an embedded resource through the imported
    ''' ResizeImageByDPI helper, so row drawing does not resize it again.
    ''' </summary>
    Private imgFixStore As Image = ResizeImageByDPI(My.Resources.fixstore, imageSize, imageSize)
    Private imgFixSysFile As Image = ResizeImageByDPI(My.Resources.fixsystemfile, imageSize, imageSize)
    Private imgRebuildWMI As Image = ResizeImageByDPI(My.Resources.rebuildWMI, imageSize, imageSize)
    Private imgSystemPartition As Image = ResizeImageByDPI(My.Resources.syspartition, imageSize, imageSize)
    Private imgAllVolmes As Image = ResizeImageByDPI(My.Resources.allvolumes, imageSize, imageSize)
    Private imgInternet As Image = ResizeImageByDPI(My.Resources.internet, imageSize, imageSize)
    Private imgFileAssociation As Image = ResizeImageByDPI(My.Resources.fileassoc, imageSize, imageSize)
    Private imgFolderPermissions As Image = ResizeImageByDPI(My.Resources.folderPremission, imageSize, imageSize)
    Private imgRegistryPermissions As Image = ResizeImageByDPI(My.Resources.registrypermission, imageSize, imageSize)
    Private imgFileExplorer As Image = ResizeImageByDPI(My.Resources.fileexplorer, imageSize, imageSize)
    ''' <summary>
    ''' Unlike the other icons, this one comes from the system Information icon, converted to a
    ''' bitmap before it is scaled to the same size.
    ''' </summary>
    Private imgCompleted As Image = ResizeImageByDPI(SystemIcons.Information.ToBitmap(), imageSize, imageSize)

    'Languague
    Dim strFixCompleted As String = "Fix completed."
    ''' <summary>
    ''' Class-level Dim fields are private instance fields and not constants, so each form instance
    ''' can replace these English defaults at run time.
    ''' </summary>
    Dim strFixing As String = "Fixing"
    Dim strScanning As String = "Scanning"
    Dim strSelectAtLeastOneItem As String = "Please select at least one item."
    Dim strRepairLogs As String = "Repair Logs"
    Dim strLogSessionStarted As String = "Repair session started."
    Dim strLogSessionFinished As String = "Repair session finished."
    ''' <summary>
    ''' Holds a {0} placeholder that receives the log file path when the text is formatted.
    ''' </summary>
    Dim strLogFileCreated As String = "Session log file: {0}"
    ''' <summary>
    ''' Holds a {0} placeholder that receives the number of selected items.
    ''' </summary>
    Dim strLogItemsSelected As String = "{0} item(s) selected."
    Dim strLogStarting As String = "Starting"
    Dim strLogCompleted As String = "Completed"

    Dim strScanRestoreHealth As String = "Scan and restore component store health"
    ''' <summary>
    ''' Long explanatory text for this task's row. It names the CBS log location as plain text only;
    ''' nothing here reads that file.
    ''' </summary>
    Dim strTipScanRestoreHealth As String = "The Windows component store (the source repository for system files) may become corrupted due to software conflicts, failed updates, or system errors. When this happens, System File Checker cannot properly repair files because it relies on the component store to replace damaged files. This command scans the component store for corruption and automatically downloads and replaces any damaged files from Windows Update. The process typically takes 5 to 20 minutes, depending on your system configuration and the extent of corruption. After running this command, you should run System File Checker to repair any remaining system file issues. The operation details are recorded in C:\Windows\Logs\CBS\CBS.log."
    Dim strNoCorruptionDetected As String = "No corruption detected"
    ' Languague
    ' System file check error
    Dim strScanRepairSystemFiles As String = "Scan and repair system files"
    ''' <summary>
    ''' Tip text for the system file task, shown in the same way as the other tasks' tip strings.
    ''' </summary>
    Dim strTipScanRepairSystemFiles As String = "Over time, Windows system files may become corrupted due to software conflicts, unexpected shutdowns, malware, or failed updates, which can cause slow performance, application crashes, blue screen errors, or system instability. If system files are lost or replaced, Windows can verify that all protected system files are intact and in their original versions, and automatically repair any corrupted files it finds. The scan typically takes a few minutes to complete, depending on your system's configuration and the number of files being checked."
    ' System file check error
    ' WMI repository rebuild
    Dim strRebuildWmiRepository As String = "Rebuild WMI Repository"
    Dim strTipRebuildWmiRepository As String = "Run this repair if you experience issues such as Task Manager not displaying CPU or memory information, System Properties showing blank hardware details, Device Manager failing to load, Group Policy Editor reporting namespace errors, Windows Update failing with error codes like 0x80041003, or applications that rely on system information crashing unexpectedly. These symptoms typically indicate WMI (Windows Management Instrumentation) corruption, which this tool can detect and repair automatically."
    Dim strWmiHealthy As String = "WMI is healthy"
    Dim strCheckingWmi As String = "Checking WMI"
    ''' <summary>
    ''' The light and heavy repair labels name two separate levels of WMI repair; the strings that
    ''' follow name the individual steps they report.
    ''' </summary>
    Dim strLightRepair As String = "Light repair"
    Dim strHeavyRepair As String = "Heavy repair"
    Dim strStoppingServices As String = "Stopping services"
    Dim strStartingServices As String = "Starting services"
    Dim strRemovingRepository As String = "Removing repository"
    Dim strResetRepository As String = "Resetting repository"
    Dim strRegisteringDlls As String = "Registering DLLs"
    Dim strCompilingMofs As String = "Compiling MOF files"
    ''' <summary>
    ''' Final WMI status, telling the user a restart is still needed after the repair.
    ''' </summary>
    Dim strNeedRestart As String = "Repair completed. Please restart."
    ' WMI repository rebuild
    ' System partition check
    Dim strCheckSysPartition As String = "Scan and repair system partition errors"
    Dim strTipCheckSysPartition As String = "Scans your system drive for file system errors and bad sectors. If issues are found, a repair scan will be performed. This may take several minutes."
    ''' <summary>
    ''' Holds only the word itself; the phase number is supplied separately wherever the label is
    ''' built.
    ''' </summary>
    Dim strPhase As String = "Phase"
    Dim strNoProblemsFound As String = "No problems found"
    Dim strRepairingDisk As String = "Repairing disk"
    Dim strNoFurtherActionRequired As String = "No further action is required"
    ' System partition check
    ' All volumes health check
    Dim strCheckAllVolumesHealth As String = "Scan and repair all volumes health"
    Dim strTipCheckAllVolumesHealth As String = "Scans the health status of all disk volumes. If any volume has issues, it will be automatically repaired."
    Dim strAllVolumesHealthy As String = "All volumes are healthy"
    Dim strRepairingVolume As String = "Repairing volume"
    ''' <summary>
    ''' Holds a {0} placeholder for the count of repaired volumes.
    ''' </summary>
    Dim strVolumeCountRepaired As String = "{0} volume(s) Repaired"
    ' All volumes health check
    ' Internet connectivity repair
    Dim strCheckNetwork As String = "Detect and repair internet connection"
    Dim strTipCheckNetwork As String = "Automatically detects internet connectivity issues. If problems are found, network settings will be automatically repaired."
    Dim strNetworkHealthy As String = "Internet connection is healthy"
    Dim strRepairingNetwork As String = "Repairing network"
    ''' <summary>
    ''' These four labels describe different adapter states, so each state can be reported with its
    ''' own wording.
    ''' </summary>
    Dim strNetworkStatusCableUnplugged As String = "Cable Unplugged"
    Dim strNetworkStatusDisabled As String = "Network adapter is disabled"
    Dim strNetworkStatusDisconnected As String = "Disconnected"
    Dim strNetworkStatusDown As String = "Down"
    Dim strCheckingNetworkConnectivity As String = "Checking internet connectivity"
    Dim strCheckingWebAccess As String = "Checking web access"
    Dim strNoNetwork As String = "No internet connection"
    Dim strEnablingNetworkAdapter As String = "Enabling network adapter"
    ' Internet connectivity repair
    ' File association errors
    Dim strCheckFileAssociations As String = "Detect and repair file association errors"
    Dim strTipCheckFileAssociations As String = "File associations are what the OS uses to open a file with the correct program. If file associations are damaged, files may not open when double-clicked. This tool detects and automatically repairs core system file association errors, including EXE, COM, BAT, CMD, SCR, REG, PIF, MSC, MSI, and LNK."
    Dim strFileAssociationsHealthy As String = "File associations are healthy"
    Dim strRepairingFileAssociations As String = "Repairing file associations"
    Dim strCheckingFileAssociations As String = "Checking file associations"
    ''' <summary>
    ''' Success and failure messages each take the error count in {0}, one for errors fixed and one
    ''' for errors detected but not repaired.
    ''' </summary>
    Dim strFixedFileAssociationErrors As String = "Fixed {0} file association error(s)"
    Dim strDetectedFileAssociationErrors As String = "Detected {0} error(s), but repair failed"
    ' File association errors
    ' Folder permissions issues
    Dim strCheckFolderPermissions As String = "Detect and repair system folder permissions"
    Dim strTipCheckFolderPermissions As String = "Common user folders (Desktop, Documents, Downloads, Pictures, Videos, AppData, etc.) may have permission or ownership issues due to system migration, malware, or incorrect operations. This can cause 'Access Denied', unable to save files, or unable to open folders. This tool detects inaccessible folders and automatically repairs them by taking ownership and granting full control to the current user."
    Dim strFolderPermissionsHealthy As String = "System folder permissions are healthy"
    Dim strCheckingFolderPermissions As String = "Checking folder permissions"
    Dim strRepairingFolderPermissions As String = "Repairing folder permissions"
    ''' <summary>
    ''' As with file associations, these two strings give the fixed count and the
    ''' detected-but-unrepaired count through {0}.
    ''' </summary>
    Dim strFixedFolderPermissions As String = "Fixed {0} folder permission(s)"
    Dim strDetectedFolderPermissionsErrors As String = "Detected {0} permission error(s), but repair failed"
    ' Folder permissions issues
    ' Registry key permissions issues
    Dim strCheckRegistryPermissions As String = "Detect and repair registry key permissions"
    Dim strTipCheckRegistryPermissions As String = "Common HKCU registry keys (Software, Environment, Run, Explorer, etc.) may have permission or ownership issues due to system migration, malware, or incorrect operations. This can cause 'Access Denied' when editing settings, startup items not working, or environment variables failing. This tool detects inaccessible registry keys and automatically repairs them by taking ownership and granting full control to the current user."
    Dim strRegistryPermissionsHealthy As String = "Registry key permissions are healthy"
    Dim strCheckingRegistryPermissions As String = "Checking registry permissions"
    Dim strRepairingRegistryPermissions As String = "Repairing registry permissions"
    ''' <summary>
    ''' Same fixed-or-failed pair as the folder task, here for registry keys, each formatted with a
    ''' count in {0}.
    ''' </summary>
    Dim strFixedRegistryPermissions As String = "Fixed {0} registry permission(s)"
    Dim strDetectedRegistryPermissionsErrors As String = "Detected {0} permission error(s), but repair failed"
    ' Registry key permissions issues

    ' File Explorer / Shell restore check
    Dim strCheckExplorerShell As String = "Detect and repair File Explorer / Shell issues"
    Dim strTipCheckExplorerShell As String = "Detects and repairs common File Explorer problems: invalid LaunchTo, broken Home/Quick Access shell namespace, folder open associations, IFEO hijacks on explorer/cmd/regedit, and corrupted taskbar pinned shortcuts."
    Dim strExplorerShellHealthy As String = "File Explorer and Shell settings are healthy"
    Dim strCheckingExplorerShell As String = "Checking File Explorer / Shell"
    Dim strRepairingExplorerShell As String = "Repairing File Explorer / Shell"
    ''' <summary>
    ''' Unlike the other tasks' success strings, this one has no count placeholder; only the no-fix
    ''' message below takes a number.
    ''' </summary>
    Dim strFixedExplorerShellIssues As String = "Repaired"
    Dim strDetectedExplorerShellNoFix As String = "Detected {0} issue(s); manual action may be required (see log)"
    ' File Explorer / Shell restore check
    Dim strHelpText As String = "Select one or more repair items, then click Start. Each selected task is checked in order; repair runs only when a problem is found. Hover a row for more about that task. If you use Select All, consider leaving Detect and repair internet connection unchecked when this PC does not need Internet access. On LAN or intranet-only systems, leave it unchecked to avoid unnecessary network changes."
    Dim strOnlineHelp As String = "Online Help"

    ''' <summary>
    ''' A true compile-time constant, unlike the reassignable text fields, and it holds only a page
    ''' file name, not a full address.
    ''' </summary>
    Private Const OnlineHelpArticleFileName As String = "1-click-fixer-guide-in-windows-manager.php"

    ''' <summary>
    ''' By the time InitializeComponent runs, the implicit base constructor and every field
    ''' initializer above have already run, so the scaled icons and default strings exist before the
    ''' controls are created.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is disposed even if releasing the component
        ' container throws.
        Try
            ' The container is released only on an explicit dispose and only if the designer
            ' created one.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
