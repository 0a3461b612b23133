Imports System.Web

''' <summary>
''' Requests that RenraLin hands to HTTPMailLib (its stand-in answers from the request's bytes).
''' </summary>
Public Class NativeTests

	''' <summary>
	''' The site handles the request itself and hands it to HTTPMailLib. The body is five ASCII
	''' bytes, so the answer's last line should read "body: 5 bytes".
	''' </summary>
	<Fact>
	Public Sub NativeAnswerComesBackWithoutTheLibrarysContentLengthAndServer()
		Dim oResponse = Send("POST", "/Microsoft-Server-ActiveSync?Cmd=Sync", Body:=Encoding.ASCII.GetBytes("hello"), ContentType:="text/plain")
		Dim sBody = Text(oResponse)

		Assert.Equal(200, CInt(oResponse.StatusCode))
		Assert.Equal("POST /Microsoft-Server-ActiveSync?Cmd=Sync HTTP/1.1", oResponse.Headers.GetValues("X-HTTPMailLib-Request").Single)
		Assert.EndsWith("body: 5 bytes" & vbLf, sBody)
		' Content-Length must equal the UTF-8 byte count of the text actually received. If a
		' length from the library's own answer got through instead, the two would differ.
		Assert.Equal(Encoding.UTF8.GetByteCount(sBody), oResponse.Content.Headers.GetValues("Content-Length").Single)
		' The Server header that comes back must not mention HTTPMailLib, so the library's own
		' Server value has to be dropped.
		Assert.DoesNotContain("HTTPMailLib", oResponse.Headers.Server.ToString)
	End Sub

	<Fact>
	Public Sub WbxmlRequestGetsItsBinaryBody()
		Dim oResponse = Send("POST", "/Microsoft-Server-ActiveSync?Cmd=Sync", Body:={1, 0, 2}, ContentType:="application/vnd.ms-sync.wbxml")

		Assert.Equal("application/vnd.ms-sync.wbxml", oResponse.Content.Headers.ContentType.MediaType)
		' The request's three bytes 1, 0, 2 must come back unchanged at the end of the answer,
		' after the four bytes shown before them.
		Assert.Equal(New Byte() {3, 1, &H6A, 0, 1, 0, 2}, oResponse.Content.ReadAsByteArrayAsync.Result)
	End Sub

	<Fact>
	Public Sub PingIsHeldUntilItsEventResponse()
		Dim oResponse = Send("POST", "/Microsoft-Server-ActiveSync?Cmd=Ping", Body:=Encoding.ASCII.GetBytes("p"), ContentType:="text/plain")

		Assert.Equal(200, CInt(oResponse.StatusCode))
		' The answer must end with "event: PING-", one or more digits and a newline, so the Ping
		' is not answered until that event line is written.
		Assert.Matches("event: PING-\d+\n$", Text(oResponse))
	End Sub

	''' <summary>
	''' The site's constructor sets the protocol switches to EWS=1, SyncML=0, CalDAV=1, CardDAV=0
	''' and MyFiles=1. A Nothing status marks a path whose switch is off, so the request is not
	''' handed to the library.
	''' </summary>
	<Theory>
	<InlineData("POST", "/SyncML/sync", Nothing)>
	<InlineData("PROPFIND", "/calendar/bob/", 207)>
	<InlineData("PROPFIND", "/contacts/bob/", Nothing)>
	<InlineData("GET", "/MyFiles/a.txt", 200)>
	<InlineData("GET", "/Autodiscover/Autodiscover.xml", 200)>
	Public Sub ProtocolSwitchesRouteTheirPaths(ByVal Method As String, ByVal Path As String, ByVal NativeStatus As Integer?)
		Dim oResponse = Send(Method, Path)

		' The X-HTTPMailLib-Request header shows whether the library answered, so it must be
		' present exactly when a native status is expected.
		Assert.Equal(NativeStatus.HasValue, oResponse.Headers.Contains("X-HTTPMailLib-Request"))
		' Paths that are not handed on are expected to answer 200. Routed ones answer the
		' library's status, for example 207 for PROPFIND /calendar/bob/.
		Assert.Equal(If(NativeStatus, 200), CInt(oResponse.StatusCode))
	End Sub

	<Fact>
	Public Sub SyncFormGivesTheAsyncFormsAnswer()
		' The loop runs the same three-byte request first through ProcessRequest and then through
		' BeginProcessRequest. It records the status, headers and body that each one sends.
		Dim oAnswers As New List(Of String)
		For Each bAsync In {False, True}
			Dim oRequest As New TestRequest("Microsoft-Server-ActiveSync", "Cmd=Sync", Body:=Encoding.ASCII.GetBytes("abc"))
			Dim oContext As New HttpContext(oRequest)
			If bAsync Then
				Dim oDone As New Threading.ManualResetEvent(False)
				Call New RenraLin().BeginProcessRequest(oContext, Sub(r) oDone.Set(), Nothing)
				' The callback signals the event. The test waits at most ten seconds for it before
				' reading the captured answer.
				Assert.True(oDone.WaitOne(10000))
			Else
				Call New RenraLin().ProcessRequest(oContext)
			End If
			' Flush pushes the buffered response through TestRequest, which fills its Status,
			' Headers and Output.
			oContext.Response.Flush()
			oAnswers.Add(oRequest.Status & vbLf & String.Join(vbLf, oRequest.Headers) & vbLf & Encoding.ASCII.GetString(oRequest.Output.ToArray))
		Next

		Assert.Contains("body: 3 bytes", oAnswers(0))
		' Both ways of calling must give an identical answer, down to every header and byte.
		Assert.Equal(oAnswers(0), oAnswers(1))
	End Sub

End Class
