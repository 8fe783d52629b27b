' Stand-in for the host: the Office add-in runtime's loader interfaces, and the service provider
' that hands the PowerPoint Application to the add-in.
Namespace Microsoft.VisualStudio.Tools.Applications.Runtime

    Public Interface IRuntimeServiceProvider
        Function GetService(ByVal serviceType As Type) As Object
    End Interface

    Public Interface IHostItemProvider
        Sub GetHostObject(ByVal primaryType As String, ByVal primaryCookie As String, ByRef hostObject As Object)
    End Interface

    Public Interface ICachedDataProvider
        ReadOnly Property IsCacheInitialized() As Boolean
        Sub FillCachedData(ByVal host As Object)
        Sub StartCaching(ByVal host As Object, ByVal memberName As String)
        Sub StopCaching(ByVal host As Object, ByVal memberName As String)
        Function IsCached(ByVal host As Object, ByVal memberName As String) As Boolean
        Function NeedsFill(ByVal host As Object, ByVal memberName As String) As Boolean
    End Interface

    Public Interface IStartup
        Sub Initialize()
        Sub FinishInitialization()
        Sub InitializeDataBindings()
    End Interface

    <AttributeUsage(AttributeTargets.Class)> _
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(ByVal index As Integer)
        End Sub
    End Class

    ''' <summary>
    ''' Hands out itself as the IHostItemProvider, whose host object is the PowerPoint Application,
    ''' and no ICachedDataProvider.
    ''' </summary>
    Public Class RuntimeServiceProvider
        Implements IRuntimeServiceProvider, IHostItemProvider

        Private ReadOnly hostApplication As Microsoft.Office.Interop.PowerPoint.Application

        Public Sub New(ByVal application As Microsoft.Office.Interop.PowerPoint.Application)
            hostApplication = application
        End Sub

        Public Function GetService(ByVal serviceType As Type) As Object Implements IRuntimeServiceProvider.GetService
            If serviceType Is GetType(IHostItemProvider) Then
                Return Me
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Both string arguments are ignored here: any type or cookie yields the one Application
        ''' given to the constructor, whereas the runtime looks the host item up by them.
        ''' </summary>
        Public Sub GetHostObject(ByVal primaryType As String, ByVal primaryCookie As String, ByRef hostObject As Object) Implements IHostItemProvider.GetHostObject
            hostObject = hostApplication
        End Sub
    End Class

End Namespace
