Imports System.Reflection
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web
Imports CylaTia.Protocols

''' <summary>
''' The library's start and stop, in-process as ASP.NET runs them: Mono's fastcgi host disposes no
''' initialised module and keeps no registered object. ShuttingDown and TimeToStop stay set for the
''' rest of the run; the other in-process tests read neither.
''' </summary>
Public Class StopTests

	<Fact>
	Public Sub DisposeStopsTheLibraryAndLaterRequestsTimeOut()
		Dim sEWSLog = Root & "/logs/EWS/EWS-.log"
		Dim oApplication As New HttpApplication
		Dim oModule As New MEIISModule
		oModule.Init(oApplication)
		Dim sBefore = "before stop " & Guid.NewGuid.ToString
		HTTPProcessorEWS.LogActivity(sBefore, 1)

		Assert.True(File.Exists(Root & "/logs/IIS/" & MEIISModule.GetLogFileName))
		Assert.Contains(sBefore, File.ReadAllText(sEWSLog))

		Assert.True(Task.Run(Sub() oModule.Dispose()).Wait(20000), "Dispose did not end within 20 s")
		Dim sAfter = "after stop " & Guid.NewGuid.ToString
		HTTPProcessorEWS.LogActivity(sAfter, 1)
		Assert.DoesNotContain(sAfter, File.ReadAllText(sEWSLog))

		' The host gives the application its context and raises BeginRequest; Response.End aborts the thread.
		Dim oRequest As New TestRequest("Microsoft-Server-ActiveSync", "Cmd=Sync")
		Dim oContext As New HttpContext(oRequest)
		GetType(HttpApplication).GetMethod("SetContext", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(oApplication, {oContext})
		Dim oKey = GetType(HttpApplication).GetField("BeginRequestEvent", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
		Dim oEvents = CType(GetType(HttpApplication).GetProperty("Events", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oApplication), ComponentModel.EventHandlerList)
		Dim oThread As New Thread(Sub()
									  Try
										  CType(oEvents(oKey), EventHandler).Invoke(oApplication, EventArgs.Empty)
									  Catch ex As ThreadAbortException
										  Thread.ResetAbort()
									  End Try
								  End Sub)
		oThread.Start()
		Assert.True(oThread.Join(20000))
		oContext.Response.Flush()
		Assert.Equal(408, oRequest.Status)

		' ASP.NET disposes a pooled instance while the application runs on: the stop flag stays clear.
		For Each oPooled As IHttpModule In {New SyncModule, New MEIISAsyncModule}
			oPooled.Init(New HttpApplication)
			oPooled.Dispose()
		Next
		Assert.False(Util.TimeToStop)
		MERegisteredObject.Instance.Stop(False)
		Assert.True(Util.TimeToStop)
	End Sub

End Class
