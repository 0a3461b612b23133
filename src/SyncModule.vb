Option Strict On
Option Explicit On
Imports CylaTia.Protocols.HTTPMail.Response
''' <summary>
''' Hooks PreRequestHandlerExecute synchronously, unlike MEIISAsyncModule, which holds requests
''' open on the async form of the same event.
''' </summary>
Public Class SyncModule
    Implements System.Web.IHttpModule

    ' When our application disposes, signal the background thread
    ' to stop.
    Private Sub Dispose() Implements System.Web.IHttpModule.Dispose

        ' This is the same shared flag DoAsyncWork polls, so it is set only when the application
        ' shuts down, not when ASP.NET disposes one pooled instance while the others run on.
        If System.Web.Hosting.HostingEnvironment.ShutdownReason <> System.Web.ApplicationShutdownReason.None Then Util.TimeToStop = True

    End Sub

    ' Initialize the module by hooking events.
    Private Sub Init(ByVal app As System.Web.HttpApplication) Implements System.Web.IHttpModule.Init

        ' Hook PreRequestHandlerExecute notification.
        AddHandler app.PreRequestHandlerExecute, _
            AddressOf OnPreRequestHandlerExecute

    End Sub

    ' Handle PreRequestHandlerExecute at the beginning of a request.
    Private Sub OnPreRequestHandlerExecute(ByVal sender As Object, ByVal e As EventArgs)

        ' TryCast gives Nothing rather than throwing when sender is not an HttpApplication.
        Dim app As System.Web.HttpApplication = TryCast(sender, System.Web.HttpApplication)
        Throw New NotImplementedException("REMOVE THIS AND ADD YOUR CODE HERE")
    End Sub

End Class
