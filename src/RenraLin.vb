Imports System.Web
Public Class RenraLin
	Implements IHttpAsyncHandler

#Region "Sync Sample"
	''' <summary>
	''' Returning False tells ASP.NET not to reuse this handler instance for another request.
	''' </summary>
	Public ReadOnly Property IsReusable() As Boolean Implements _
	 System.Web.IHttpHandler.IsReusable
		Get
			Return False
		End Get
	End Property

	Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements _
	 System.Web.IHttpHandler.ProcessRequest

		' The synchronous path hands the whole request to a shared method of AsyncHttpRequest.
		AsyncHttpRequest.ProcessSyncHttpRequest(context)

	End Sub
#End Region

	Public Function BeginProcessRequest(ByVal context As System.Web.HttpContext, _
	 ByVal cb As System.AsyncCallback, ByVal extraData As Object) As System.IAsyncResult _
	 Implements System.Web.IHttpAsyncHandler.BeginProcessRequest

		Dim MeAsync As New AsyncHttpRequest(cb, context, extraData)

		' The object started here is the one returned to ASP.NET as the IAsyncResult for this
		' request.
		MeAsync.StartAsyncWork()

		Return MeAsync

	End Function

	Public Sub EndProcessRequest(ByVal result As System.IAsyncResult) _
	 Implements System.Web.IHttpAsyncHandler.EndProcessRequest

	End Sub

End Class
