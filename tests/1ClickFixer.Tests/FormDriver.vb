Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports DevComponents.AdvTree

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens the main window and drives it as a user does, pumping its messages while jobs run. Each
''' driver gets its own state folder for the stand-ins of stubs/windows, which come first on PATH.
''' </summary>
Friend NotInheritable Class FormDriver
    Implements IDisposable

    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Public ReadOnly Form As frmMain
    Public ReadOnly State As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "1ClickFixer-test-" & Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>
    ''' Under Mono, Application.StartupPath is the folder of the process's first argument, here the
    ''' test host's. It is pointed at the program beside these tests, as when the program is started.
    ''' </summary>
    <DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(argc As Integer, argv As String()) As Integer
    End Function

    Shared Sub New()
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then Throw New InvalidOperationException("Run the tests with the README's test command, which gives them a registry and a home of their own.")
        mono_runtime_set_main_args(1, {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "1ClickFixer.exe")})
        Dim standIns = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "windows"))
        Environment.SetEnvironmentVariable("PATH", standIns & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Public Sub New()
        Environment.SetEnvironmentVariable("CLICKFIXER_STANDIN_STATE", State)
        Form = New frmMain()
        Form.Show()
        Pump(Function() Form.Visible)
    End Sub

    Public Function Control(Of T)(name As String) As T
        Return CType(GetType(frmMain).GetProperty(name, Members).GetValue(Form), T)
    End Function

    Public Function Tree() As AdvTree
        Return Control(Of AdvTree)("at1ClickFixer")
    End Function

    Public Function Row(tag As String) As Node
        Return Tree().Nodes.First(Function(node) node.Tag.ToString() = tag)
    End Function

    Public Function Result(tag As String) As String
        Return Row(tag).Cells(1).Text
    End Function

    ''' <summary>
    ''' Ticks just these rows and presses Start, then waits until the run is over.
    ''' </summary>
    Public Sub RunOnly(ParamArray tags As String())
        For Each node In Tree().Nodes
            node.Checked = tags.Contains(node.Tag.ToString())
        Next
        Dim start = Control(Of Button)("btnXStart")
        start.PerformClick()
        Pump(Function() start.Enabled, 180)
    End Sub

    Public Sub Answer(program As String, output As String, Optional exitCode As Integer = 0)
        File.WriteAllText(Path.Combine(State, program & ".out"), output)
        File.WriteAllText(Path.Combine(State, program & ".exit"), exitCode.ToString())
    End Sub

    Public Function Calls() As String
        Dim log = Path.Combine(State, "calls.log")
        Return If(File.Exists(log), File.ReadAllText(log), "")
    End Function

    Public Function Logs() As String
        Return Control(Of TextBox)("txbLogs").Text
    End Function

    Public Shared Sub Pump(condition As Func(Of Boolean), Optional seconds As Integer = 20)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > deadline Then Throw New TimeoutException()
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Does what shows a message box, and meanwhile hands the box, once it shows, to the answer.
    ''' </summary>
    Public Shared Sub AnswerMessageBox(answer As Action(Of Form), action As Action)
        Using watcher As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler watcher.Tick, Sub()
                                         Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(form) TypeOf form IsNot frmMain)
                                         If box IsNot Nothing Then answer(box)
                                     End Sub
            watcher.Start()
            action()
        End Using
    End Sub

    ''' <summary>
    ''' Calls one of the form's own methods.
    ''' </summary>
    Public Function Invoke(name As String, ParamArray args As Object()) As Object
        Return GetType(frmMain).GetMethod(name, Members).Invoke(Form, args)
    End Function

    ''' <summary>
    ''' Calls a member of one of the program's modules.
    ''' </summary>
    Public Shared Function CallModule(moduleName As String, name As String, ParamArray args As Object()) As Object
        Return GetType(frmMain).Assembly.GetType("_1_ClickFixer." & moduleName).GetMethod(name, BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(Nothing, args)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
        Directory.Delete(State, True)
    End Sub
End Class
