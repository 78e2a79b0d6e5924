Imports System.ServiceProcess

Namespace ServiceControllerExtended
    ''' <summary>
    ''' A ServiceController for the service it is given.
    ''' </summary>
    Public Class ServiceControllerEx
        Inherits ServiceController

        Public Sub New(serviceName As String)
            MyBase.New(serviceName)
        End Sub
    End Class
End Namespace
