Imports System.Threading
Imports System.Web
Imports CylaTia.Protocols.HTTPMail.Response

''' <summary>
''' Event driven HTTP calls to IIS
''' </summary>
Public Class MEIISAsyncModule
    Implements System.Web.IHttpModule
    Private ro_Instance As MERegisteredObject = MERegisteredObject.Instance

    ' When our application disposes, signal the background thread
    ' to stop.
    Private Sub Dispose() Implements System.Web.IHttpModule.Dispose
        ' The flag is shared, so every wait loop in DoAsyncWork exits within about a second of
        ' this: it is set only when the application shuts down, not when one pooled instance goes.
        If Hosting.HostingEnvironment.ShutdownReason <> ApplicationShutdownReason.None Then Util.TimeToStop = True
    End Sub


    ' Initialize the module by hooking events.
    Private Sub Init(ByVal app As System.Web.HttpApplication) Implements System.Web.IHttpModule.Init

        ' Hook asynchronous PreRequestHandlerExecute notifications.
        app.AddOnPreRequestHandlerExecuteAsync( _
            New System.Web.BeginEventHandler(AddressOf OnBegin), _
            New System.Web.EndEventHandler(AddressOf OnEnd))

    End Sub


    ' Custom implementation of IAsyncResult used to
    ' hold our async operation state - namely the
    ' HttpContext for the current request and the
    ' AsyncCallback that will complete the pipeline
    ' segement when we are done.
    Public Class MyAsyncResult
        Implements IAsyncResult

        Private _callback As AsyncCallback
        Private _context As HttpContext
        Private _completed, _completedSynchronously As Boolean

        Private ReadOnly Property IsCompleted() As Boolean Implements System.IAsyncResult.IsCompleted
            Get
                Return _completed
            End Get
        End Property

        Private ReadOnly Property CompletedSynchronously() As Boolean Implements System.IAsyncResult.CompletedSynchronously
            Get
                Return _completedSynchronously
            End Get
        End Property

        ''' <summary>
        ''' Callers cannot wait on a handle or read state here; completion is signalled only
        ''' through the callback.
        ''' </summary>
        Private ReadOnly Property AsyncState() As Object Implements System.IAsyncResult.AsyncState
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AsyncWaitHandle() As System.Threading.WaitHandle Implements System.IAsyncResult.AsyncWaitHandle
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The context is only available until Complete runs; after that this throws
        ''' InvalidOperationException.
        ''' </summary>
        Public ReadOnly Property Context() As HttpContext
            Get
                If _completed OrElse _context Is Nothing Then
                    Throw New InvalidOperationException()
                Else
                    Return _context
                End If
            End Get
        End Property

        Public Sub New(ByVal cb As AsyncCallback, ByVal context As HttpContext)
            _callback = cb
            _context = context
        End Sub

        ''' <summary>
        ''' Marks the result completed and drops the context before invoking the callback, so
        ''' the resumed pipeline already sees IsCompleted as True. Each call invokes the
        ''' callback again.
        ''' </summary>
        Public Sub Complete(ByVal synchronous As Boolean)
            _completed = True
            _completedSynchronously = synchronous
            _context = Nothing
            If _callback IsNot Nothing Then
                _callback(Me)
            End If
        End Sub
    End Class


    ' Implementation of the Begin event handler
    ' Kick off a work item and return an IAsyncResult
    ' implementation that will be invoked when the request
    ' is finished.
    Private Function OnBegin( _
    ByVal [sender] As Object, _
    ByVal e As EventArgs, _
    ByVal cb As AsyncCallback, _
    ByVal state As Object) As IAsyncResult

        ' CType throws unless sender is an HttpApplication. The state argument is not stored.
        Dim ar As IAsyncResult = _
            New MyAsyncResult(cb, CType([sender], HttpApplication).Context)
        ' OnBegin returns at once; the request stays open until DoAsyncWork calls Complete on
        ' a thread-pool thread.
        ThreadPool.QueueUserWorkItem(AddressOf DoAsyncWork, ar)
        Return ar

    End Function

    ' Implementation of the End event handler.
    ' Signal the background work to stop.
    Private Sub OnEnd(ByVal asyncResult As IAsyncResult)
        ' The flag is shared, so ending one request also ends the wait loops of every other
        ' request still held open.
        Util.TimeToStop = True

    End Sub

    ' Implementation of DoAsyncWork.
    Private Sub DoAsyncWork(ByVal state As Object)

        Dim ar As MyAsyncResult = TryCast(state, MyAsyncResult)
        Try
            ' Polls once per second, so a stop takes up to a second to be seen. Each held
            ' request occupies a pool thread meanwhile.
            While Util.TimeToStop = False
                Thread.Sleep(1000)
            End While

        Catch ex As Exception
            ' Errors are recorded before Complete runs, because Context throws once the result
            ' is completed.
            ar.Context.AddError(ex)
        Finally
            ' Finally ensures the pipeline always resumes, reporting asynchronous completion
            ' even after an error.
            ar.Complete(False)
        End Try

    End Sub
End Class
