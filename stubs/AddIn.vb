' Stand-in for the host: the Office add-in runtime's base class of an add-in.
Namespace Microsoft.Office.Tools

    Public Class AddIn

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        ''' <summary>
        ''' The constructor ignores all its arguments, whereas the runtime's AddIn keeps them to
        ''' reach its host.
        ''' </summary>
        Public Sub New(ByVal hostItemProvider As Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IHostItemProvider, ByVal runtimeCallback As Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IRuntimeServiceProvider, ByVal primaryCookie As String, ByVal container As Object, ByVal identifier As String)
        End Sub

        Protected Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Public Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

    End Class

End Namespace
