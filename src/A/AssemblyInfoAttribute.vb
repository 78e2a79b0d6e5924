Imports _1_ClickFixer
Namespace Global.A
''' <summary>
''' Applied attributes keep their string argument only in assembly metadata.
''' </summary>
Friend Class AssemblyInfoAttribute
    Inherits System.Attribute
    Public Sub New(ByVal str As String)

    End Sub
End Class
End Namespace
