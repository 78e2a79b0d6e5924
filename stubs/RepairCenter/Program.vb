' Stand-in for the sibling program RepairCenter.exe: a plain window titled "Repair Center". When the
' variable CLICKFIXER_STANDIN_STATE names a folder, its showing is added to calls.log there, with
' this process's id.
Imports System.IO

Module Program
    Sub Main()
        Dim window As New Form With {.Text = "Repair Center"}
        AddHandler window.Shown, Sub()
                                     Dim state = Environment.GetEnvironmentVariable("CLICKFIXER_STANDIN_STATE")
                                     If Not String.IsNullOrEmpty(state) Then File.AppendAllText(Path.Combine(state, "calls.log"), $"RepairCenter.exe shown {Process.GetCurrentProcess().Id}{Environment.NewLine}")
                                 End Sub
        Application.Run(window)
    End Sub
End Module
