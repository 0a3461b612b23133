Imports System.Net.Sockets
Imports System.Web
Imports System.Web.Hosting
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The settings, the tables and the client for the tests. The registry is set before the site
''' (started by tests/run.sh) gets its first request, since it reads some settings once.
''' </summary>
Public Module Site
	''' <summary>
	''' Everything under this folder is deleted and rebuilt each time the module starts. Tests may
	''' therefore write to its files freely.
	''' </summary>
	Public Const Root As String = "/tmp/cylatia-tests"
	Public Const SoapURI As String = "http://schemas.xmlsoap.org/soap/envelope/"
	Public Const MessagesURI As String = "http://schemas.cylatia.com/cylatia/services/2020/messages"
	''' <summary>
	''' One client is shared by every request. Paths given to Send are relative to this address.
	''' </summary>
	Private ReadOnly Client As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080")}

	''' <summary>
	''' This module constructor runs once, before any member of Site is first used. It resets the
	''' registry and files, then waits for the site to listen.
	''' </summary>
	Sub New()
		' Passing False lets the delete pass quietly when the key does not exist yet.
		Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\CylaTia", False)
		If Directory.Exists(Root) Then Directory.Delete(Root, True)
		Directory.CreateDirectory(Root & "/config")
		SetReg("", "Config Root", Root & "/config")
		SetReg("", "Logging Directory", Root & "/logs")
		SetReg("", "Debug IIS", 1)
		SetReg("\Administration", "Web Services", 1)
		' Each entry is split at "=" into a value name under Services\Protocol and its integer
		' setting.
		For Each oSwitch In {"EWS=1", "SyncML=0", "CalDAV=1", "CardDAV=0", "MyFiles=1"}
			SetReg("\Services\Protocol", oSwitch.Split("="c)(0), CInt(oSwitch.Split("="c)(1)))
		Next
		' Only the first five of the nine columns are filled. Carol is a SYSADMIN with Status 0.
		File.WriteAllText(Root & "/config/Login.tsv", "UserName	Account	Password	Rights	Status	Description	LastAttempt	LastSuccessfulLogin	LoginAttempts" & vbLf &
			"admin@acme	acme	secret	SYSADMIN	1" & vbLf & "bob@acme	acme	pw	USER	1" & vbLf & "carol@acme	acme	pw	SYSADMIN	0" & vbLf)
		File.WriteAllText(Root & "/config/SMTPDomain.tsv", "Domain	DomainEnabled	AccountName" & vbLf & "acme.com	1	acme" & vbLf & "acme.org	0	acme" & vbLf)

		' Port 9000 is polled first, then 8080. Each gets up to 240 tries 500 ms apart, about two
		' minutes. Exit For leaves only the retry loop on the first connection, and if no try
		' connects, the loop just ends without an error.
		For Each nPort In {9000, 8080}
			For i = 1 To 240
				Try
					Using oSocket As New TcpClient("127.0.0.1", nPort)
					End Using
					Exit For
				Catch ex As SocketException
					Threading.Thread.Sleep(500)
				End Try
			Next
		Next
	End Sub

	''' <summary>Sets a value under SOFTWARE\CylaTia\CylaTia.</summary>
	Public Sub SetReg(ByVal SubKey As String, ByVal Name As String, ByVal Value As Object)
		' CreateSubKey opens the key or creates it. An empty SubKey writes to
		' SOFTWARE\CylaTia\CylaTia itself.
		Using oKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\CylaTia\CylaTia" & SubKey)
			oKey.SetValue(Name, Value)
		End Using
	End Sub

	''' <summary>
	''' For example, "bob@acme:pw" is encoded as UTF-8 and then Base64, after "Basic ".
	''' </summary>
	Public Function Basic(ByVal Login As String) As String
		Return "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(Login))
	End Function

	Public Function Send(ByVal Method As String, ByVal Path As String, Optional ByVal Login As String = Nothing, Optional ByVal Body As Byte() = Nothing, Optional ByVal ContentType As String = "text/xml") As HttpResponseMessage
		Dim oRequest As New HttpRequestMessage(New HttpMethod(Method), Path)
		' TryAddWithoutValidation sends the header as given. A Nothing login sends no
		' Authorization at all.
		If Login IsNot Nothing Then oRequest.Headers.TryAddWithoutValidation("Authorization", Basic(Login))
		If Body IsNot Nothing Then
			oRequest.Content = New ByteArrayContent(Body)
			' Content-Type is only set when there is a body, so bodiless requests carry none.
			oRequest.Content.Headers.TryAddWithoutValidation("Content-Type", ContentType)
		End If
		' Blocking on Result keeps the tests synchronous. Each call returns only once the whole
		' response has arrived.
		Return Client.SendAsync(oRequest).Result
	End Function

	Public Function Text(ByVal Response As HttpResponseMessage) As String
		Return Response.Content.ReadAsStringAsync.Result
	End Function

	''' <summary>A RemoteAdmin params element: &lt;m:Element&gt; with an m:param for each id=value pair.</summary>
	Public Function Params(ByVal Element As String, ByVal ParamArray Pairs() As String) As String
		' Each pair is split at "=", using only the first two parts, and the value is not
		' XML-escaped. For example, Params("Values", "Rights=USER") gives <m:Values><m:param
		' id="Rights">USER</m:param></m:Values>. A pair without "=" throws.
		Return "<m:" & Element & ">" & String.Concat(Pairs.Select(Function(p) "<m:param id=""" & p.Split("="c)(0) & """>" & p.Split("="c)(1) & "</m:param>")) & "</m:" & Element & ">"
	End Function

	Public Function RemoteAdmin(ByVal Method As String, ByVal Table As String, Optional ByVal Inner As String = "", Optional ByVal Login As String = "admin@acme:secret") As HttpResponseMessage
		' The method element carries the TableName attribute and wraps Inner. Calls that pass no
		' Login are sent as the admin account.
		Dim sBody = "<soap:Envelope xmlns:soap=""" & SoapURI & """ xmlns:m=""" & MessagesURI & """><soap:Body><m:" & Method & " TableName=""" & Table & """>" & Inner & "</m:" & Method & "></soap:Body></soap:Envelope>"
		Return Send("POST", "/RemoteAdmin/", Login, Encoding.UTF8.GetBytes(sBody))
	End Function

	''' <summary>
	''' An in-process request, as ASP.NET hands it to the program, that keeps what is sent back.
	''' </summary>
	Public Class TestRequest
		Inherits SimpleWorkerRequest

		Private ReadOnly Address As String
		Private ReadOnly Verb As String
		Private ReadOnly Body() As Byte
		Public ReadOnly Output As New MemoryStream
		Public ReadOnly Headers As New List(Of String)
		Public Status As Integer

		''' <summary>
		''' Root is used as the physical path for the virtual root "/". A missing body becomes an
		''' empty array, so Content-Length reads "0" and the verb is GET. Any body makes the verb
		''' POST.
		''' </summary>
		Public Sub New(ByVal Page As String, ByVal Query As String, Optional ByVal Address As String = "127.0.0.1", Optional ByVal Body() As Byte = Nothing)
			MyBase.New("/", Root, Page, Query, New StringWriter)
			Me.Address = Address
			Me.Body = If(Body, New Byte() {})
			Verb = If(Body Is Nothing, "GET", "POST")
		End Sub

		Public Overrides Function GetRemoteAddress() As String
			Return Address
		End Function
		Public Overrides Function GetHttpVerbName() As String
			Return Verb
		End Function
		Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
			' Content-Length is the only request header this class reports. Every other known
			' header reads as Nothing.
			Return If(index = HeaderContentLength, Body.Length.ToString, Nothing)
		End Function
		Public Overrides Function GetPreloadedEntityBody() As Byte()
			Return Body
		End Function
		''' <summary>
		''' The whole body is claimed as preloaded, so ASP.NET takes it from GetPreloadedEntityBody
		''' and reads nothing more.
		''' </summary>
		Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
			Return True
		End Function
		Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
			Status = statusCode
		End Sub
		Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
			' Known headers arrive as an index, so the index is turned back into its name. This
			' keeps all headers in the same "Name: value" form.
			Headers.Add(GetKnownResponseHeaderName(index) & ": " & value)
		End Sub
		Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
			Headers.Add(name & ": " & value)
		End Sub
		Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
			' Chunks are appended in the order they are sent, so Output holds the whole body once
			' the response is flushed.
			Output.Write(data, 0, length)
		End Sub
	End Class
End Module
