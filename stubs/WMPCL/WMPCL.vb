' Stand-in for WMPCL, the maker's library, which cannot be had here: a small working replacement
' with only the members 1ClickFixer calls.
Imports System.Drawing.Drawing2D
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text
Imports DevComponents.AdvTree
Imports Microsoft.Win32

''' <summary>
''' Gives a Windows Forms program its startup, display-scaling, registry, process, drawing and
''' connectivity helpers. The registry readers return the given default, and the writers do nothing,
''' when an error occurs, unless throwOnError is set. GetScalingFactor feeds ResizeImageByDPI, so a
''' 16 by 16 image at 144 DPI becomes 24 by 24. SystemCommandRunner.Run starts reading output and
''' error before it waits, so a child that fills either pipe cannot stall it. It reports success
''' only for exit code 0. A process that outlives the timeout is killed and gives empty text. The
''' progress bar clamps Value to 0 through Maximum, and Maximum to at least 1, so its fill width
''' never divides by zero.
''' </summary>
Public Class FormSetting
    Public Shared Sub StartMainForm(Of T As {Form, New})(enableVisualStyles As Boolean)
        If enableVisualStyles Then Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New T())
    End Sub

    ''' <summary>
    ''' The screen's DPI against 96; 1 where it cannot be read.
    ''' </summary>
    Public Shared Function GetScalingFactor() As Double
        Try
            Using g = Graphics.FromHwnd(IntPtr.Zero)
                Return g.DpiX / 96.0
            End Using
        Catch
            Return 1.0
        End Try
    End Function
End Class

Public Class SoftwareInfo
    Public Shared ReadOnly Property SubProgramRegistryConfigKey As String = "Software\WMPCL\" & Application.ProductName
    ''' <summary>
    ''' The online help address, on the host that InternetConnectionCheck.LocalHost names.
    ''' </summary>
    Public Shared ReadOnly Property OnlineHelpURL As String = "http://" & InternetConnectionCheck.LocalHost & "/help/"
End Class

Public Class OperateRegistry
    Public Shared Function REG_DWORD_Boolean_GetValue(root As RegistryKey, keyPath As String, name As String, defaultValue As Boolean, Optional throwOnError As Boolean = False) As Boolean
        Try
            Using key = root.OpenSubKey(keyPath)
                Dim value = key?.GetValue(name)
                Return If(value Is Nothing, defaultValue, Convert.ToInt32(value) <> 0)
            End Using
        Catch ex As Exception When Not throwOnError
            Return defaultValue
        End Try
    End Function

    Public Shared Sub REG_DWORD_Boolean_SetValue(root As RegistryKey, keyPath As String, name As String, value As Boolean, Optional throwOnError As Boolean = False, Optional flush As Boolean = False)
        Try
            Using key = root.CreateSubKey(keyPath)
                key.SetValue(name, If(value, 1, 0), RegistryValueKind.DWord)
                If flush Then key.Flush()
            End Using
        Catch ex As Exception When Not throwOnError
        End Try
    End Sub

    Public Shared Function REG_SZ_GetValue(root As RegistryKey, keyPath As String, name As String, defaultValue As String, Optional throwOnError As Boolean = False) As String
        Try
            Using key = root.OpenSubKey(keyPath)
                Return If(key?.GetValue(name)?.ToString(), defaultValue)
            End Using
        Catch ex As Exception When Not throwOnError
            Return defaultValue
        End Try
    End Function

    Public Shared Sub REG_SZ_SetValue(root As RegistryKey, keyPath As String, name As String, value As String, Optional throwOnError As Boolean = False)
        Try
            Using key = root.CreateSubKey(keyPath)
                key.SetValue(name, value, RegistryValueKind.String)
            End Using
        Catch ex As Exception When Not throwOnError
        End Try
    End Sub
End Class

Public Class RefreshSettings
    ''' <summary>
    ''' Ends every explorer process and starts explorer.exe again.
    ''' </summary>
    Public Shared Sub RestartExplorer()
        For Each p In Process.GetProcessesByName("explorer")
            Try
                p.Kill()
                p.WaitForExit(5000)
            Catch
            End Try
        Next
        Try
            Process.Start(New ProcessStartInfo("explorer.exe") With {.UseShellExecute = False})?.Dispose()
        Catch
        End Try
    End Sub
End Class

Public Enum AdaptiveProgressBarBorderStyle
    None
    FixedSingle
    Sunken
End Enum

''' <summary>
''' A progress bar that draws its Text over the bar.
''' </summary>
Public Class AdaptiveProgressBar
    Inherits Control

    Private barValue As Integer
    Private barMaximum As Integer = 100

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

    Public Property ProgressBorderStyle As AdaptiveProgressBarBorderStyle

    Public Property Maximum As Integer
        Get
            Return barMaximum
        End Get
        Set(value As Integer)
            barMaximum = Math.Max(1, value)
            Invalidate()
        End Set
    End Property

    Public Property Value As Integer
        Get
            Return barValue
        End Get
        Set(value As Integer)
            barValue = Math.Max(0, Math.Min(value, barMaximum))
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim bounds = ClientRectangle
        e.Graphics.FillRectangle(SystemBrushes.Window, bounds)
        e.Graphics.FillRectangle(SystemBrushes.Highlight, 0, 0, CInt(bounds.Width * CLng(barValue) \ barMaximum), bounds.Height)
        Select Case ProgressBorderStyle
            Case AdaptiveProgressBarBorderStyle.Sunken
                ControlPaint.DrawBorder3D(e.Graphics, bounds, Border3DStyle.Sunken)
            Case AdaptiveProgressBarBorderStyle.FixedSingle
                ControlPaint.DrawBorder(e.Graphics, bounds, SystemColors.ControlDark, ButtonBorderStyle.Solid)
        End Select
        TextRenderer.DrawText(e.Graphics, Text, Font, bounds, ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
    End Sub
End Class

Public Class MyClsIcon
    ''' <summary>
    ''' A copy of the image at width by height, scaled by the screen's DPI.
    ''' </summary>
    Public Shared Function ResizeImageByDPI(image As Image, width As Integer, height As Integer) As Image
        Dim factor = FormSetting.GetScalingFactor()
        Dim result As New Bitmap(Math.Max(1, CInt(width * factor)), Math.Max(1, CInt(height * factor)))
        Using g = Graphics.FromImage(result)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.DrawImage(image, 0, 0, result.Width, result.Height)
        End Using
        Return result
    End Function
End Class

Public Class SystemCommandRunner
    ''' <summary>
    ''' Runs powershell.exe -NoProfile -Command with the command; success is set when it exits with
    ''' code 0. A timeout of 0 waits without limit.
    ''' </summary>
    Public Shared Function RunPowerShell(command As String, ByRef success As Boolean, Optional utf8Output As Boolean = False, Optional hidden As Boolean = True, Optional readOutput As Boolean = True, Optional readError As Boolean = True, Optional waitForExit As Boolean = True, Optional timeoutMs As Integer = 0) As String
        Return Run("powershell.exe", $"-NoProfile -Command ""{command}""", success, utf8Output, hidden, readOutput, readError, waitForExit, timeoutMs, Nothing)
    End Function

    ''' <summary>
    ''' Runs cmd.exe /c with the command; success is set when it exits with code 0.
    ''' </summary>
    Public Shared Function RunCmd(command As String, ByRef success As Boolean, Optional hidden As Boolean = True, Optional readOutput As Boolean = True, Optional readError As Boolean = True, Optional utf8Output As Boolean = False, Optional workingDirectory As String = Nothing) As String
        Return Run("cmd.exe", "/c " & command, success, utf8Output, hidden, readOutput, readError, True, 0, workingDirectory)
    End Function

    Private Shared Function Run(fileName As String, arguments As String, ByRef success As Boolean, utf8Output As Boolean, hidden As Boolean, readOutput As Boolean, readError As Boolean, waitForExit As Boolean, timeoutMs As Integer, workingDirectory As String) As String
        success = False
        Dim psi As New ProcessStartInfo(fileName, arguments) With {
            .UseShellExecute = False,
            .CreateNoWindow = hidden,
            .WindowStyle = If(hidden, ProcessWindowStyle.Hidden, ProcessWindowStyle.Normal),
            .RedirectStandardOutput = readOutput,
            .RedirectStandardError = readError
        }
        If utf8Output AndAlso readOutput Then psi.StandardOutputEncoding = Encoding.UTF8
        If workingDirectory IsNot Nothing Then psi.WorkingDirectory = workingDirectory
        Try
            Using p = Process.Start(psi)
                Dim output = If(readOutput, p.StandardOutput.ReadToEndAsync(), Nothing)
                Dim errors = If(readError, p.StandardError.ReadToEndAsync(), Nothing)
                If Not waitForExit Then
                    success = True
                    Return ""
                End If
                If Not p.WaitForExit(If(timeoutMs > 0, timeoutMs, -1)) Then
                    p.Kill()
                    Return ""
                End If
                success = p.ExitCode = 0
                Return If(output?.Result, "") & If(errors?.Result, "")
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

''' <summary>
''' So that no packet leaves this machine, every ping and web request goes to the host of this
''' machine that the variable CLICKFIXER_NET_HOST names (host or host:port), 127.0.0.1 when unset,
''' instead of the host it is given.
''' </summary>
Public Class InternetConnectionCheck
    Friend Shared ReadOnly Property LocalHost As String
        Get
            Dim value = Environment.GetEnvironmentVariable("CLICKFIXER_NET_HOST")
            Return If(String.IsNullOrWhiteSpace(value), "127.0.0.1", value.Trim())
        End Get
    End Property

    ''' <summary>
    ''' The reply's text, or "" with no reply.
    ''' </summary>
    Public Shared Function PingHostOrIP(host As String, timeoutMs As Integer) As String
        Try
            Using ping As New Ping()
                Dim reply = ping.Send(LocalHost.Split(":"c)(0), timeoutMs)
                If reply.Status = IPStatus.Success Then Return $"Reply from {reply.Address}: time={reply.RoundtripTime}ms"
            End Using
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' "OK" when the address answers with a success status, else the reason.
    ''' </summary>
    Public Shared Function IsURLAccessible(url As String, timeoutSeconds As Integer) As String
        Dim parts = LocalHost.Split(":"c)
        Dim target As New UriBuilder(url) With {.Scheme = "http", .Host = parts(0), .Port = If(parts.Length > 1, CInt(parts(1)), 80)}
        Try
            Dim request = CType(WebRequest.Create(target.Uri), HttpWebRequest)
            request.Timeout = timeoutSeconds * 1000
            request.Proxy = Nothing
            Using response = CType(request.GetResponse(), HttpWebResponse)
                Return If(CInt(response.StatusCode) < 300, "OK", response.StatusDescription)
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
End Class

Public Class SetAdvTree
    ''' <summary>
    ''' Widens the cell's column when its text and image no longer fit.
    ''' </summary>
    Public Shared Sub CheckCellAndAutoSizeColumn(tree As AdvTree, cell As Cell)
        If cell?.Parent Is Nothing Then Return
        Dim index = cell.Parent.Cells.IndexOf(cell)
        If index < 0 OrElse index >= tree.Columns.Count Then Return
        Dim needed = TextRenderer.MeasureText(cell.Text, tree.Font).Width + If(cell.Images.Image Is Nothing, 0, cell.Images.Image.Width + 4) + 10
        If needed > tree.Columns(index).Width.Absolute Then tree.Columns(index).AutoSize()
    End Sub
End Class
