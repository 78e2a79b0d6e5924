''' <summary>
''' Entry point that starts the application by calling WMPCL.FormSetting.StartMainForm with frmMain
''' and True.
''' </summary>
Module Module_Main

    Sub Main(comArg() As String)
        Call WMPCL.FormSetting.StartMainForm(Of frmMain)(True)
    End Sub

End Module
