Imports System.Runtime.InteropServices
Imports CylaTia.Administration
Imports CylaTia.Settings
Imports System.Web
Imports System.IO
Imports CylaTia.Protocols
Imports CylaTia.Protocols.Imap4
Imports System.Threading
Imports System.Collections.Generic
Imports CylaTia.Configuration.AdapterBase
Imports CylaTia.Configuration
Imports CylaTia.Configuration.Providers
Imports CylaTia.Configuration.Providers.Login
Imports System.Xml

''' <summary>
''' Manages a potential asynchronous HTTP request
''' </summary>
Public Class AsyncHttpRequest
    Implements IAsyncResult

    ''' <summary>
    ''' Returned through the IAsyncResult AsyncState property; StartAsyncWork passes it to the
    ''' thread pool, but the worker ignores its argument.
    ''' </summary>
    Private _AsyncState As Object
    ''' <summary>
    ''' Set only in CompleteAsyncResponse, just before the callback runs; the worker's Catch reads
    ''' it so a request is not completed twice.
    ''' </summary>
    Private _IsCompleted As Boolean
    ''' <summary>
    ''' Invoked once with this instance from CompleteAsyncResponse, after the response has been
    ''' written into Context.
    ''' </summary>
    Private Callback As AsyncCallback
    Private Context As HttpContext
    ''' <summary>
    ''' Assigned on the worker thread in ProcessAsyncHttpRequest. CompleteEventDrivenResponse and
    ''' CompleteAsyncResponse both read and write it, so they only work after that assignment.
    ''' </summary>
    Private RequestState As AsyncHttpRequestState

    ''' <summary>
    ''' Outcome of GetRequestProcessor. Unhandled leaves the request untouched. Native sends the
    ''' assembled request bytes through the native library. Managed is handled in .NET code in this
    ''' class.
    ''' </summary>
    Public Enum RequestProcessor
        Unhandled
        Native
        Managed
    End Enum

    ''' <summary>
    ''' -1 means the registry has not been read yet. Each flag holds the value read on first use,
    ''' where 1 enables the service, and is never refreshed for the life of the process.
    ''' </summary>
    Private Shared ServiceCardDAV As Integer = -1
    Private Shared ServiceCalDAV As Integer = -1
    Private Shared ServiceMyFiles As Integer = -1
    Private Shared ServiceSyncML As Integer = -1
    Private Shared ServiceEWS As Integer = -1
    ''' <summary>
    ''' The shared field keeps the delegate reachable for the life of the type. The function pointer
    ''' the native library receives from ProcessHTTPMessage is therefore not collected while the
    ''' library may still call it.
    ''' </summary>
    Private Shared EventResponseHandlerInstance As EventResponseHandlerDelegate = New EventResponseHandlerDelegate(AddressOf EventResponseHandler)

    Private Shared Function CardDAVEnabled() As Boolean

        ' Read once. With no registry value, the default of 1 leaves CardDAV enabled. Only the
        ' exact value 1 counts as enabled; 0 or any other number disables it.
        If (ServiceCardDAV = -1) Then
            ServiceCardDAV = RegistryAccess.GetRegistryLong( _
                        "SOFTWARE\CylaTia\CylaTia\Services\Protocol", _
                        "CardDAV", 1, "")
        End If

        Return (ServiceCardDAV = 1)
    End Function

    ''' <summary>
    ''' Not cached: the registry is read on every call, so remote administration follows the current
    ''' setting. It defaults to 0, which means off.
    ''' </summary>
    Private Shared Function RemoteAdminEnabled() As Boolean
        Return RegistryAccess.GetRegistryLong( _
                "SOFTWARE\CylaTia\CylaTia\Administration", _
                "Web Services", 0, "") = 1
    End Function

    Private Shared Function CalDAVEnabled() As Boolean

        ' Same lazy, read-once pattern as CardDAVEnabled, also defaulting to enabled.
        If (ServiceCalDAV = -1) Then
            ServiceCalDAV = RegistryAccess.GetRegistryLong( _
                            "SOFTWARE\CylaTia\CylaTia\Services\Protocol", _
                            "CalDAV", 1, "")
        End If

        Return (ServiceCalDAV = 1)
    End Function

    Private Shared Function MyFilesEnabled() As Boolean

        ' Same lazy pattern; a missing value defaults to enabled.
        If (ServiceMyFiles = -1) Then
            ServiceMyFiles = RegistryAccess.GetRegistryLong( _
                            "SOFTWARE\CylaTia\CylaTia\Services\Protocol", _
                            "MyFiles", 1, "")
        End If

        Return (ServiceMyFiles = 1)
    End Function

    Private Shared Function SyncMLEnabled() As Boolean

        ' Same lazy pattern; a missing value defaults to enabled.
        If (ServiceSyncML = -1) Then
            ServiceSyncML = RegistryAccess.GetRegistryLong( _
                            "SOFTWARE\CylaTia\CylaTia\Services\Protocol", _
                            "SyncML", 1, "")
        End If

        Return (ServiceSyncML = 1)
    End Function

    Private Shared Function EWSEnabled() As Boolean

        ' Unlike the DAV-style services, a missing value defaults to 0, so this path stays off
        ' unless the registry sets it to 1.
        If (ServiceEWS = -1) Then
            ServiceEWS = RegistryAccess.GetRegistryLong( _
                            "SOFTWARE\CylaTia\CylaTia\Services\Protocol", _
                            "EWS", 0, "")
        End If

        Return (ServiceEWS = 1)
    End Function

    ''' <summary>
    ''' Only stores its arguments; no work starts until StartAsyncWork is called.
    ''' </summary>
    Public Sub New(ByVal Callback As AsyncCallback, ByVal Context As HttpContext, ByVal AsyncState As Object)
        Me.Callback = Callback
        Me.Context = Context
        Me._AsyncState = AsyncState
        _IsCompleted = False
    End Sub

    Public Sub StartAsyncWork()
        ' Queues the work and returns at once, which is why CompletedSynchronously is always
        ' False.
        ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf ProcessAsyncHttpRequest), AsyncState)
    End Sub


    Private Sub ProcessAsyncHttpRequest(ByVal _State_NotUsed As Object)
        Try

            ' The request is flattened to bytes (request line, headers, body) before dispatch.
            ' This reads the request body stream to its end.
            RequestState = New AsyncHttpRequestState(AssembleRequestString(Context), 0)

            ' Routes through GetRequestProcessor. Native handling fills RequestState.Result and
            ' Response; managed handling writes to Context.Response directly.
            ProcessRequest(Context, RequestState)

            ' An event response means the native library has not finished yet. Its response bytes
            ' carry an identifier instead of HTTP output.
            If (RequestState.Result = AsyncHttpRequestState.ProcessHttpMessageResponseCode.EventResponse) Then
                If RequestState.Response IsNot Nothing Then
                    ' The identifier is the whole response decoded as ASCII. After registering
                    ' this instance under it, the method returns without invoking the callback, so
                    ' completion waits for CompleteEventDrivenResponse to be called on this
                    ' instance.
                    Dim Id As String = System.Text.Encoding.ASCII.GetString(RequestState.Response)
                    AsyncRequestManager.getInstance.RegisterPendingRequest(Id, Me)
                Else
                    EventLog.WriteEntry("CylaTia", "ProcessAsyncHttpRequest:: RequestState.Response Is Nothing")
                End If
                Return
            End If

            'In this case, the request has been processed 
            CompleteAsyncResponse()

        Catch ex As Exception
            ' Response.End() aborts this thread where ASP.NET can still time the request out;
            ' the request is completed all the same, or it would never end.
            If TypeOf ex Is ThreadAbortException Then Thread.ResetAbort()
            ' Prevents ProcessResponse and the callback from running a second time when the
            ' exception came from inside CompleteAsyncResponse after the flag was set.
            If Not _IsCompleted Then CompleteAsyncResponse()
            If Not TypeOf ex Is ThreadAbortException Then EventLog.WriteEntry("CylaTia", "ProcessAsyncHttpRequest:: Error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Completes a call in an event driven manner
    ''' </summary>
    Public Function CompleteEventDrivenResponse(ByVal Result As Integer, ByVal Response As Byte()) As Integer
        ' Replaces the state from the native call with the deferred result, so ProcessResponse
        ' handles it exactly like an immediate native answer.
        RequestState.Response = Response
        RequestState.Result = Result
        Return CompleteAsyncResponse()
    End Function

    ''' <summary>
    ''' Writes the stored response into Context.Response, marks completion, then invokes the
    ''' callback. Returns ProcessResponse's value: 1 normally, 0 when binary output went to a client
    ''' that had disconnected.
    ''' </summary>
    Public Function CompleteAsyncResponse() As Integer
        Dim Result As Integer = ProcessResponse(Context, RequestState)
        _IsCompleted = True

        ' The callback runs on whichever thread called this method: the pool worker, or the thread
        ' completing an event response.
        Callback(Me)
        Return Result
    End Function


    ''' <summary>
    ''' Target of EventResponseHandlerInstance, so this is the entry point the native library calls
    ''' with an identifier. The identifier is forwarded to the manager, and the manager's return
    ''' value goes back to native code.
    ''' </summary>
    Private Shared Function EventResponseHandler(ByVal Id As String) As Integer
        Return AsyncRequestManager.getInstance.EventResponseHandler(Id)
    End Function

    ''' <summary>
    ''' Blocking counterpart of the asynchronous path, for callers that cannot wait for a deferred
    ''' event.
    ''' </summary>
    Public Shared Sub ProcessSyncHttpRequest(ByVal Context As HttpContext)
        Try

            Dim State As New AsyncHttpRequestState(AssembleRequestString(Context), 0)

            ProcessRequest(Context, State)

            If (State.Result = AsyncHttpRequestState.ProcessHttpMessageResponseCode.EventResponse) Then
                ' A deferred event response cannot be finished on this path. It is turned into an
                ' exception that the Catch below logs, and nothing from State is written to the
                ' response.
                Throw New InvalidOperationException
            End If

            'In this case, the request has been processed 
            ProcessResponse(Context, State)

        Catch ex As Exception When Not TypeOf ex Is ThreadAbortException
            ' ThreadAbortException, raised when the helper methods end the response, is excluded
            ' by the filter and propagates.
            EventLog.WriteEntry("CylaTia", "ProcessSyncHttpRequest:: Error:" & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Processes a request 
    ''' </summary>
    Public Shared Sub ProcessRequest(ByVal Context As HttpContext, _
                                     ByVal State As AsyncHttpRequestState)
        Dim Request As HttpRequest = Context.Request


        ' Unhandled returns without touching Context or State. The callers still pass State, as
        ' constructed, to ProcessResponse.
        Select Case GetRequestProcessor(Request)
            Case RequestProcessor.Native
                ProcessHTTPRequest(Context, State)

            Case RequestProcessor.Managed
                ProcessManagedHTTPRequest(Context, State)


            Case RequestProcessor.Unhandled
                Return
        End Select

    End Sub

    ''' <summary>
    ''' Discards buffered output, sets the status, writes the text and ends the response. In
    ''' ASP.NET, End raises ThreadAbortException, so code after a call never runs and callers' Catch
    ''' blocks must let it through. The defaults give a 403 with the text License Expired.
    ''' </summary>
    Public Shared Sub SendHTTPStatus(ByRef Context As HttpContext,
                                     Optional sStatus As String = "403 Forbidden",
                                     Optional sResponse As String = "License Expired")
        With Context.Response
            .Clear()
            .Buffer = True
            .Status = sStatus
            .Write(sResponse)
            .End()
        End With
    End Sub

    ''' <summary>
    ''' Used for non-administrators and for adapter errors in the remote admin path, with the reason
    ''' as body text.
    ''' </summary>
    Public Shared Sub SendForbidden(ByRef Context As HttpContext, Optional sResponse As String = "License Expired")
        SendHTTPStatus(Context, "403 Forbidden", sResponse)
    End Sub

    ''' <summary>
    ''' Prefers the X-Forwarded-For server variable, returned verbatim, and falls back to
    ''' REMOTE_ADDR when it is empty. Any failure yields an empty string.
    ''' </summary>
    Public Shared Function GetIPFromContext(Context As HttpContext) As String
        Try

            Dim sSourceIp As String = ""

            'Can also check for: HTTP(S)?_FORWARDED_FOR
            sSourceIp = Context.Request.ServerVariables("HTTP_X_FORWARDED_FOR")

            If (String.IsNullOrEmpty(sSourceIp)) Then sSourceIp = Context.Request.ServerVariables("REMOTE_ADDR")
            Return sSourceIp
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes only when the module's activity writer exists, and returns whether the write
    ''' happened. With a context, the message is prefixed with the client address in brackets, e.g.
    ''' "[address] SOAP/XML Parse Error".
    ''' </summary>
    Public Shared Function LogAdminHTTPRequest(sMessage As String, Optional ByRef Context As HttpContext = Nothing) As Boolean
        Dim bLogged As Boolean = False

        Try
            If (MEIISModule.ActivityWriter IsNot Nothing) Then

                Dim MessageToLog As String = String.Empty

                If (Context IsNot Nothing) Then
                    MessageToLog = "[" & GetIPFromContext(Context) & "] " & sMessage
                Else
                    MessageToLog = sMessage
                End If

                MEIISModule.ActivityWriter.Write(MessageToLog, True)
                bLogged = True
            End If
        Catch ex As Exception
            bLogged = False
        End Try

        Return bLogged
    End Function

    ''' <summary>
    ''' Parsed form of a remote administration SOAP request, plus shared helpers that write the SOAP
    ''' reply. TryParse fills the public fields, and the module-level GetScope and GetParams read
    ''' them.
    ''' </summary>
    Public Class RemoteAdminSOAPRequest
        ''' <summary>
        ''' These prefixes are registered in TryParse's namespace manager. Every XPath query on the
        ''' message uses "m" for the messages namespace.
        ''' </summary>
        Public Const nsMessages As String = "m"
        Public Const nsSoap As String = "soap"
        Public Const nsInstance As String = "i"

        Public Const nsMessagesURI As String = "http://schemas.cylatia.com/cylatia/services/2020/messages"
        Public Const nsSoapURI As String = "http://schemas.xmlsoap.org/soap/envelope/"
        Public Const nsInstanceURI As String = "http://www.w3.org/2001/XMLSchema-instance"

        ''' <summary>
        ''' Filled by TryParse: the local name of the first Body child, its TableName attribute and
        ''' its optional ClientMethod attribute. Each stays empty when absent.
        ''' </summary>
        Public sMethod As String = String.Empty
        Public sClientMethod As String = String.Empty
        Public sTableName As String = String.Empty

        Public xDoc As XmlDocument = Nothing
        Public nm As XmlNamespaceManager = Nothing

        Public xEnvelope As XmlElement = Nothing
        Public xHeader As XmlElement = Nothing
        Public xBody As XmlElement = Nothing
        Public xMethodNode As XmlElement = Nothing

        ''' <summary>
        ''' Opens a Response element in the messages namespace with a Status attribute. For an
        ''' exception it also adds the exception's full text and type name.
        ''' WriteResponseMessageFooter closes the element, so the two calls must pair.
        ''' </summary>
        Public Shared Sub WriteResponseMessageHeader(xmlWriter As XmlWriter, sStatus As String, Optional ex As Exception = Nothing)

            xmlWriter.WriteStartElement("Response", nsMessagesURI)
            xmlWriter.WriteAttributeString("Status", sStatus)

            If (ex IsNot Nothing) Then
                xmlWriter.WriteElementString("Description", ex.ToString)
                xmlWriter.WriteElementString("Type", ex.GetType.ToString)
            End If

        End Sub

        Public Shared Sub WriteResponseMessageFooter(xmlWriter As XmlWriter)
            xmlWriter.WriteEndElement()
        End Sub


        ''' <summary>
        ''' Opens Envelope and then Body. The xmlns attributes are written after Body starts, so the
        ''' xsi and xsd declarations sit on Body. WriteResponseFooter closes both elements.
        ''' </summary>
        Public Shared Sub WriteResponseHeader(xmlWriter As XmlWriter)
            xmlWriter.WriteStartElement(nsSoap, "Envelope", nsSoapURI)
            xmlWriter.WriteStartElement(nsSoap, "Body", Nothing)

            xmlWriter.WriteAttributeString("xmlns", "xsi", Nothing, nsInstanceURI)
            xmlWriter.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")
        End Sub

        ''' <summary>
        ''' Closes Body and then Envelope, which assumes the message footer has already closed
        ''' Response; then flushes.
        ''' </summary>
        Public Shared Sub WriteResponseFooter(xmlWriter As XmlWriter)
            xmlWriter.WriteEndElement()
            xmlWriter.WriteEndElement()

            xmlWriter.Flush()
        End Sub


        ''' <summary>
        ''' Returns True as soon as a soap:Envelope root is found, even when Body or the method
        ''' element is missing, in which case sMethod stays empty. Any XML error makes it return
        ''' False, and so does a method element without TableName, because its Value is read from
        ''' Nothing.
        ''' </summary>
        Public Function TryParse(ByRef sXML As String) As Boolean

            Try

                xDoc = New XmlDocument
                ' With no resolver, external DTDs and entities referenced in the posted XML are
                ' not fetched.
                xDoc.XmlResolver = Nothing
                xDoc.LoadXml(sXML)

                nm = New XmlNamespaceManager(xDoc.NameTable)
                nm.AddNamespace(nsSoap, nsSoapURI)
                nm.AddNamespace(nsMessages, nsMessagesURI)

                xEnvelope = xDoc.SelectSingleNode("soap:Envelope", nm)

                If (xEnvelope IsNot Nothing) Then
                    xHeader = xEnvelope.SelectSingleNode("soap:Header", nm)
                    xBody = xEnvelope.SelectSingleNode("soap:Body", nm)

                    If (xBody IsNot Nothing) Then
                        ' The first child of Body is taken as the method element, so the method is
                        ' chosen by position, not by name.
                        xMethodNode = xBody.FirstChild

                        If (xMethodNode IsNot Nothing) Then
                            sMethod = xBody.FirstChild.LocalName
                            sTableName = xMethodNode.Attributes.GetNamedItem("TableName").Value

                            Dim ClientMethodNode As XmlNode = xMethodNode.Attributes.GetNamedItem("ClientMethod")

                            If (ClientMethodNode IsNot Nothing) Then
                                sClientMethod = ClientMethodNode.Value
                            End If

                        End If

                    End If

                    Return True
                End If

            Catch ex As Exception
            End Try

            Return False

        End Function

    End Class

    ''' <summary>
    ''' Returns the scope of items referneced by the request
    ''' </summary>
    Public Shared Function GetScope(ByRef SoapRequest As RemoteAdminSOAPRequest) As ColumnMatchingRules
        Dim oScope As ColumnMatchingRules = Nothing
        ' The leading // searches the whole document, not only under the method element, so the
        ' first ColumnMatchingRules element anywhere in the message is used. Returns Nothing when
        ' the element is absent or deserialising it throws.
        Dim ScopeNode As XmlNode = SoapRequest.xMethodNode.SelectSingleNode("//m:ColumnMatchingRules", SoapRequest.nm)

        If (ScopeNode IsNot Nothing) Then
            Try

                oScope = New ColumnMatchingRules
                oScope.DeSerialize(ScopeNode, SoapRequest.nm)

            Catch ex As Exception
                oScope = Nothing
            End Try
        End If

        Return oScope
    End Function

    ''' <summary>
    ''' Replaces the dictionary's contents with one entry per m:param child, keyed by its id
    ''' attribute and valued by its text; e.g. a param with id PropertyName and text X gives
    ''' PropertyName to X. A missing or repeated id throws, which returns False and leaves the
    ''' entries added so far in Params.
    ''' </summary>
    Public Shared Function DeSerializeParams(xParamsNode As XmlNode, nm As XmlNamespaceManager, ByRef Params As Dictionary(Of String, String)) As Boolean
        Try
            Params.Clear()

            Dim xParamNode As XmlNode

            For Each xParamNode In xParamsNode.SelectNodes("m:param", nm)
                Params.Add(xParamNode.Attributes.GetNamedItem("id").Value, xParamNode.InnerText)
            Next

            Return True

        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns the parameters passed with the request
    ''' </summary>
    Public Shared Function GetParams(ByRef SoapRequest As RemoteAdminSOAPRequest) As Dictionary(Of String, String)
        Dim oParams As Dictionary(Of String, String) = Nothing
        ' Also searches the whole document. Nothing means either no params element or a failed
        ' deserialisation, and callers cannot tell which.
        Dim ParamsNode As XmlNode = SoapRequest.xMethodNode.SelectSingleNode("//m:params", SoapRequest.nm)

        If (ParamsNode IsNot Nothing) Then
            Try

                oParams = New Dictionary(Of String, String)
                If Not DeSerializeParams(ParamsNode, SoapRequest.nm, oParams) Then oParams = Nothing

            Catch ex As Exception
                oParams = Nothing
            End Try
        End If

        Return oParams
    End Function


    ''' <summary>
    ''' Answers one remote administration SOAP call for an authenticated login. Only SYSADMIN rights
    ''' pass. The body is parsed, the named method is run against a configuration adapter for the
    ''' requested table, and the result is written as a SOAP envelope or as an error status.
    ''' </summary>
    Public Shared Sub ProcessAdminHTTPRequest(ByRef Context As HttpContext, _
                                   ByVal State As Object, ByVal oLogin As UserDetails)

        Dim Request As HttpRequest = Context.Request
        Dim Response As HttpResponse = Context.Response

        ' Exact, case-sensitive comparison of the rights string.
        If (oLogin.Rights <> "SYSADMIN") Then

            LogAdminHTTPRequest("Only System Administrators can access this service", Context)

            SendForbidden(Context, "Only System Administrators can access this service")

        Else

            Try

                ' The buffer is sized to the whole body. AssembleRequestString has already read
                ' the stream to its end, hence the seek back to 0 before reading.
                Dim Buff(Request.InputStream.Length - 1) As Byte
                Dim sSoapMessage As String

                Request.InputStream.Seek(0, SeekOrigin.Begin)
                Request.InputStream.Read(Buff, 0, Request.InputStream.Length)

                ' The body is decoded as UTF-8 before parsing.
                sSoapMessage = System.Text.Encoding.UTF8.GetString(Buff)

                Dim SoapRequest As New RemoteAdminSOAPRequest
                Dim sValue As String = String.Empty
                Dim bResult As Boolean = True
                Dim requestError As Exception = Nothing

                If (SoapRequest.TryParse(sSoapMessage)) Then

                    ' Connect does nothing beyond the authentication already done, and replies
                    ' with an empty Success envelope.
                    If (SoapRequest.sMethod = "Connect") Then
                        bResult = True

                    ElseIf (SoapRequest.sMethod = "GetNamedProperty") Then
                        ' Case-insensitive parse of TableName into the table enum. An unknown name
                        ' throws and ends in the outer Catch, which sends 400 System Error.
                        Dim enumTable As Configuration.Schemas.Tables = System.[Enum].Parse(GetType(Configuration.Schemas.Tables), SoapRequest.sTableName, True)
                        Dim ColumnMatchingRules As ColumnMatchingRules = GetScope(SoapRequest)
                        Dim ColumnValues As Dictionary(Of String, String) = GetParams(SoapRequest)
                        ' In this branch the adapter is used without Open or Close.
                        Dim oAdapter As AdapterBase = AdapterBase.GetAdapter(enumTable, ColumnMatchingRules, AdapterBase.AdapterAccess.ReadWrite, Nothing, MEIISModule.ActivityWriter)
                        Dim xValuesNode As XmlNode = SoapRequest.xBody.SelectSingleNode("//m:params", SoapRequest.nm)

                        ' Without a params element the reply is Success with no value. With params
                        ' but no PropertyName entry, it is Failure.
                        If (xValuesNode IsNot Nothing) Then

                            Dim sPropertyName As String = String.Empty

                            If (ColumnValues.TryGetValue("PropertyName", sPropertyName)) Then
                                ' The property text is wrapped in value tags and later written raw
                                ' inside the Response element.
                                Dim sPropertyValue As String = oAdapter.GetNamedPropertyAsString(sPropertyName, "", ColumnValues)
                                sValue = "<value>" + sPropertyValue + "</value>"
                            Else
                                bResult = False
                            End If
                        End If

                    Else

                        ' Every other method name takes this branch: the same table parse, plus an
                        ' optional Values element for AddItem and EditItem.
                        Dim enumTable As Configuration.Schemas.Tables = System.[Enum].Parse(GetType(Configuration.Schemas.Tables), SoapRequest.sTableName, True)
                        Dim ColumnMatchingRules As ColumnMatchingRules = GetScope(SoapRequest)

                        Dim xValuesNode As XmlNode = SoapRequest.xBody.SelectSingleNode("//m:Values", SoapRequest.nm)
                        Dim ColumnValues As ColumnValues = Nothing

                        ' A missing or malformed Values element leaves ColumnValues as Nothing,
                        ' and it is passed to the adapter that way.
                        If (xValuesNode IsNot Nothing) Then
                            Try
                                ColumnValues = New ColumnValues
                                ColumnValues.DeSerialize(xValuesNode, SoapRequest.nm)
                            Catch ex As Exception
                                ColumnValues = Nothing
                            End Try
                        End If
                        Dim oAdapter As AdapterBase = AdapterBase.GetAdapter(enumTable, ColumnMatchingRules, AdapterBase.AdapterAccess.ReadWrite, Nothing, MEIISModule.ActivityWriter)

                        'Set the activity level to the main activity level
                        If (MEIISModule.ActivityWriter IsNot Nothing) Then
                            ' The adapter's logging detail follows the module's debug log level,
                            ' but only when an activity writer exists.
                            oAdapter.EventLogDetail = IISDebugWriter.GetDebugLogLevel()
                        End If

                        ' When Open fails, no operation runs and the adapter's LastError decides
                        ' the reply: a 403 when it is set.
                        If (oAdapter.Open(False)) Then

                            Try

                                oAdapter.SetActivityWriter(MEIISModule.ActivityWriter)
                                oAdapter.AddJournalEntry("Soap Request:" & SoapRequest.sMethod & " " & SoapRequest.sTableName, EventSeverity.Warning)

                                ' A method name matching none of these cases runs nothing. bResult
                                ' stays True and the reply is Success unless the adapter reports
                                ' an error.
                                Select Case SoapRequest.sMethod
                                    Case "FetchTable"
                                        Dim oTable As Configuration.AdapterBase.ValueTable = oAdapter.GetTableView(ColumnMatchingRules)

                                        If (oTable IsNot Nothing) Then
                                            sValue = oTable.Serialise(Configuration.AdapterBase.SerialisationFormat.Xml, "")
                                        End If

                                        ' FetchTable success is judged by LastError alone; a
                                        ' Nothing table only leaves the value empty.
                                        bResult = oAdapter.LastError Is Nothing

                                    Case "AddItem"
                                        bResult = oAdapter.Add(ColumnValues, True)

                                    Case "DeleteItem"
                                        bResult = oAdapter.Delete(ColumnMatchingRules, False, True)

                                    Case "EditItem"
                                        bResult = oAdapter.Edit(ColumnMatchingRules, ColumnValues, True)

                                End Select

                                ' If the adapter reports any error after the operation, the reply
                                ' becomes a 403 with that message, even when the operation
                                ' returned True.
                                requestError = oAdapter.LastError
                            Catch Er As Exception
                                oAdapter.AddJournalEntry("Request Failed:" & Er.ToString, EventSeverity.Warning)
                                requestError = Er
                            Finally
                                ' Close runs whether the operation succeeded or threw.
                                oAdapter.Close()
                            End Try
                        Else
                            bResult = False
                            requestError = oAdapter.LastError
                        End If

                    End If


                    ' A SOAP body is written only when no error was recorded. bResult then chooses
                    ' Success or Failure for the Status attribute.
                    If (requestError Is Nothing) Then
                        Response.ContentType = "text/xml"

                        Dim xmlSettings As XmlWriterSettings = New XmlWriterSettings()

                        xmlSettings.NewLineChars = "&#xD;" & vbLf
                        xmlSettings.OmitXmlDeclaration = True
                        xmlSettings.Encoding = System.Text.Encoding.UTF8
                        ' With CheckCharacters off, the writer emits characters that are not valid
                        ' in XML instead of throwing.
                        xmlSettings.CheckCharacters = False

                        Using xmlWriter As XmlWriter = XmlWriter.Create(Response.OutputStream, xmlSettings)

                            ' The order matters: envelope, Response element, raw value, then the
                            ' closing of Response, Body and Envelope. The footer helpers close
                            ' elements by nesting, not by name.
                            RemoteAdminSOAPRequest.WriteResponseHeader(xmlWriter)
                            RemoteAdminSOAPRequest.WriteResponseMessageHeader(xmlWriter, IIf(bResult, "Success", "Failure"), requestError)
                            xmlWriter.WriteRaw(sValue)
                            RemoteAdminSOAPRequest.WriteResponseMessageFooter(xmlWriter)
                            RemoteAdminSOAPRequest.WriteResponseFooter(xmlWriter)

                            xmlWriter.Flush()
                        End Using

                    Else
                        ' Errors recorded by the adapter or the operation are reported as 403,
                        ' with the error message as body text.
                        SendForbidden(Context, requestError.Message)
                    End If

                Else
                    LogAdminHTTPRequest("SOAP/XML Parse Error", Context)
                    ' Parse failures end the response with 400 through Response.End, which the
                    ' Catch filter below lets pass.
                    SendHTTPStatus(Context, "400 Bad Request", "SOAP/XML Parse Error")
                End If

            Catch ex As Exception When Not TypeOf ex Is ThreadAbortException
                ' Response.End() inside the Try (SendForbidden, SendHTTPStatus) may abort the
                ' thread; that is the answer already sent, not an error.
                LogAdminHTTPRequest("Unspecified Error:" & ex.ToString, Context)
                SendHTTPStatus(Context, "400 Bad Request", "System Error")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Sends an authentication challenge in response to the request
    ''' </summary>
    ''' <param name="Realm">The authentication realm</param>
    Public Shared Sub IssueChallenge(ByRef Context As HttpContext,
                                     Optional Realm As String = "ExchangeMAPI",
                                     Optional bTerminateResponse As Boolean = True)
        ' Clears output and sends 401 with a Basic challenge for the realm; e.g. realm RemoteAdmin
        ' gives WWW-Authenticate: Basic Realm="RemoteAdmin". With bTerminateResponse False, the
        ' response is left open for the caller to add to.
        Dim Response As HttpResponse = Context.Response

        With Response
            .Clear()
            .Buffer = True

            .Status = "401 Unauthorized"

            .AddHeader("WWW-Authenticate", "Basic Realm=""" & Realm & """")

            If (bTerminateResponse) Then .End()
        End With
    End Sub


    Public Shared Sub HTTPResponse(ByRef Context As HttpContext,
                                   Optional Status As String = "401 Unauthorized",
                                   Optional bTerminateResponse As Boolean = True)
        ' Same as IssueChallenge without the challenge header: only the given status, ending the
        ' response unless told not to.
        Dim Response As HttpResponse = Context.Response

        With Response
            .Clear()
            .Buffer = True
            .Status = Status

            If (bTerminateResponse) Then .End()
        End With
    End Sub

    ''' <summary>
    ''' Write a line of text
    ''' </summary>
    Public Shared Sub WriteLine(oResponse As HttpResponse, sText As String)
        ' CRLF line endings keep the status lines apart inside the textarea that ShowServiceStatus
        ' opens.
        oResponse.Write(sText + vbCrLf)
    End Sub

    ''' <summary>
    ''' Render the service status as HTML
    ''' </summary>
    Public Shared Sub ShowServiceStatus(Response As HttpResponse, sServiceName As String)
        ' Prints a heading and the license details for one service inside a textarea. The license
        ' configuration is read from a Licensing subfolder, named after the service, under the
        ' configuration root.
        Response.Write("<H2>" & sServiceName & "</H2>")

        Dim MEConfigRoot As String = Common.GetConfigRoot("")
        Dim oManager As New Protocols.EWSLicensing.ProductLicenseManager With {
            .ConfigurationRoot = MEConfigRoot & "\Licensing\" & sServiceName
        }

        ' Load must come before GetActiveLicense, and the license is validated before its state is
        ' read back for display.
        oManager.Load()

        Dim License As Protocols.EWSLicensing.ProductLicense = oManager.GetActiveLicense(True)

        oManager.ValidateLicenseState(License)

        Dim LicenseState As Protocols.EWSLicensing.LicenseStatus = oManager.GetLicenseState(License)

        Response.Write("<textarea rows=""8"" cols=""50"" style=""width:100%"">")
        WriteLine(Response, "License Valid: " & LicenseState.IsValid.ToString)
        WriteLine(Response, "License Status Expiry: " & LicenseState.Expiry.ToString)
        WriteLine(Response, "License Status ProductName: " & LicenseState.ProductName.ToString)

        If (oManager IsNot Nothing) Then WriteLine(Response, "License Pool Count: " & oManager.Licenses.Count.ToString)


        ' With no active license, only a placeholder line is written.
        If (License IsNot Nothing) Then

            If Not String.IsNullOrEmpty(License.LastValidationRequestMessage) Then WriteLine(Response, "License Validation Message: " & License.LastValidationRequestMessage)

            WriteLine(Response, "Active License: " & License.LicenseId)
            WriteLine(Response, "IsEvaluation: " & License.IsEvaluation.ToString)
            WriteLine(Response, "ProductName: " & License.ProductName.ToString)
            WriteLine(Response, "Expiry: " & License.Expiry.ToString)
            WriteLine(Response, "NextValidationTime: " & License.NextValidationTime.ToString)

        Else
            WriteLine(Response, "Active License: None (License not found)")

        End If

        Response.Write("</textarea>")

    End Sub

    ''' <summary>
    ''' Process a managed HTTP Request
    ''' </summary>
    Public Shared Sub ProcessManagedHTTPRequest(ByRef Context As HttpContext, _
                                                ByVal State As Object)
        Dim Request As HttpRequest = Context.Request
        Dim Response As HttpResponse = Context.Response

        ' The raw Authorization header. When it is empty there are no credentials, and both
        ' authenticated branches answer with a challenge.
        Dim Authorisation As String = Request.Headers.Item("Authorization")
        Dim ParsedLogin As UserDetails = Nothing

        ' Paths containing /mapi/ anywhere (case-insensitive) are accepted as Managed by
        ' GetRequestProcessor, but no handling happens here.
        If (URLMatches(Context.Request.Url.AbsolutePath, "/mapi/")) Then

        ElseIf (URLMatches(Context.Request.Url.AbsolutePath, "/remoteadmin")) Then

            Dim oAdminAccess As New AdminAccess
            ' The client address is checked against the admin access list before any credentials
            ' are examined.
            Dim sSourceIp As String = MEIISModule.GetSourceIPAddress(Request)

            If (oAdminAccess.IPAddressIsGranted(sSourceIp)) Then
                If Not String.IsNullOrEmpty(Authorisation) Then
                    ' -1 is handled ahead of the ValidationResult values and answered with status
                    ' 429. Success passes the parsed login to the admin handler. Any other result
                    ' repeats the challenge.
                    Select Case MEIISModule.ValidHTTPCredentials(Authorisation, Request, "", ParsedLogin)
                        Case -1
                            HTTPResponse(Context, "429 System Error")
                        Case ValidationResult.Success
                            ProcessAdminHTTPRequest(Context, State, ParsedLogin)
                        Case Else
                            IssueChallenge(Context, "RemoteAdmin")
                    End Select
                Else
                    IssueChallenge(Context, "RemoteAdmin")
                End If

                ' Returns after every outcome; the helpers may already have ended the response.
                Return

            Else
                With Response
                    .Clear()
                    .Buffer = True
                    ' Refused addresses get 403, with a status description that names the address.
                    .StatusDescription = "Access from " & sSourceIp & " is forbidden"
                    .Status = "403 Forbidden"

                    .End()
                End With
                Return
            End If


        Else

            If Not String.IsNullOrEmpty(Authorisation) Then
                Select Case MEIISModule.ValidHTTPCredentials(Authorisation, Request, "", ParsedLogin)
                    Case -1
                        LogActivity("429 System Error")
                        HTTPResponse(Context, "429 System Error")
                    Case ValidationResult.Success
                        'For debug, any system admin is directed to the status page
                        Dim bShowStatus As Boolean = False

                        Try
                            ' The status page is shown only for a GET by a SYSADMIN to a path
                            ' containing /status. Any exception while testing, such as a missing
                            ' login, leaves it hidden. E.g. GET /EWS/status by an administrator
                            ' shows the page, while a POST to the same path goes to the EWS
                            ' handler.
                            bShowStatus = (Context.Request.HttpMethod.ToLowerInvariant = "get") AndAlso _
                                (ParsedLogin.Rights = "SYSADMIN") AndAlso _
                                (URLMatches(Context.Request.Url.AbsolutePath, "/status"))

                        Catch ex As Exception

                        End Try

                        ' The page lists both services' license states and whether this client's
                        ' address would be allowed on the remote admin path. It then returns
                        ' without calling the EWS handler.
                        If (bShowStatus) Then
                            Context.Response.Write("<H1>Service Status</H1>")
                            ShowServiceStatus(Context.Response, "CylaTia EWS")
                            ShowServiceStatus(Context.Response, "CylaTia ActiveSync")

                            Context.Response.Write("<H2>Remote Access</H2>")
                            Context.Response.Write("<textarea rows=""8"" cols=""50"" style=""width:100%"">")

                            Dim oAdminAccess As New AdminAccess
                            Dim sSourceIp As String = MEIISModule.GetSourceIPAddress(Request)
                            If (oAdminAccess.IPAddressIsGranted(sSourceIp)) Then
                                Context.Response.Write("Remote Access is granted for SYSADMINS from: " & sSourceIp)
                            Else
                                Context.Response.Write("Remote Access is denied for SYSADMINS from: " & sSourceIp)
                            End If

                            Context.Response.Write("</textarea>")
                            Return
                        End If

                        LogActivity("Credential Valiation Success:Calling ProcessEWSHTTPRequest")
                        ' Every other authenticated request is handed over together with the
                        ' parsed login.
                        HTTPProcessorEWS.ProcessEWSHTTPRequest(Context, State, ParsedLogin)
                        Return
                    Case Else
                        LogActivity("Credential Valiation Failed: IssuingChallenge for ExchangeWebServices")
                        IssueChallenge(Context, "ExchangeWebServices")
                        Return
                End Select
            Else
                LogActivity("No Credentials Supplied: Issuing Challenge")
                IssueChallenge(Context, "ExchangeWebServices")
                Return
            End If

        End If
    End Sub

    ''' <summary>
    ''' Forwards to the EWS processor's logger, passing the default detail level of 10 unchanged.
    ''' </summary>
    Public Shared Sub LogActivity(sMessage As String, Optional DetailLevel As Integer = 10)
        HTTPProcessorEWS.LogActivity(sMessage, DetailLevel)
    End Sub

    ''' <summary>
    ''' Processes a native ME HTTP request
    ''' </summary>
    Public Shared Sub ProcessHTTPRequest(ByVal Context As HttpContext, _
                                         ByVal State As Object)

        ' The state arrives as Object and is used as AsyncHttpRequestState. Its Request bytes go
        ' in, and Response and Result come back through it.
        Dim MyState As AsyncHttpRequestState = State


        Dim _hResponse As IntPtr
        ' Starts as zero, so FreeHTTPResponse in Finally receives a zero pointer if
        ' ProcessHTTPMessage throws before setting it.
        _hResponse = Nothing

        Dim result As Integer


        Dim cbReq As Int64

        Dim cbResp As Int32

        Try
            cbReq = MyState.Request.Length
            ' The library returns nonzero on success, sets a pointer to its response buffer and
            ' that buffer's length, and receives the shared handler for deferred event responses.
            result = ProcessHTTPMessage( _
                    MyState.Request, cbReq, _
                    _hResponse, cbResp, _
                    EventResponseHandlerInstance, MyState.MessageCommandPtr)

            ' Bytes are copied only for a nonzero result with a positive length; otherwise
            ' Response keeps its previous value.
            If (result AndAlso cbResp > 0) Then

                ' ReDim takes an upper bound, so cbResp - 1 gives exactly cbResp bytes; e.g. a
                ' cbResp of 120 gives indexes 0 to 119.
                ReDim MyState.Response(cbResp - 1)

                Marshal.Copy( _
                        _hResponse, _
                        MyState.Response, 0, cbResp)

            End If

        Finally
            ' The native buffer is released in Finally, after its contents have been copied into
            ' managed memory, so nothing may keep _hResponse afterwards.
            FreeHTTPResponse(_hResponse)
        End Try

        ' Stored even when zero. ProcessAsyncHttpRequest compares it with EventResponse, and
        ' ProcessResponse compares it with the two Complete codes.
        MyState.Result = result

    End Sub

    ''' <summary>
    ''' Deligate used to coordinate the response
    ''' </summary>
    Public Delegate Function EventResponseHandlerDelegate(ByVal Id As String) As Integer

    ''' <summary>
    ''' ANSI declaration. It takes the request bytes and their length and returns the response
    ''' buffer through a ByRef pointer and length. The optional last argument carries the state's
    ''' MessageCommandPtr.
    ''' </summary>
    Public Declare Ansi Function ProcessHTTPMessage Lib "HTTPMailLib.DLL" Alias "ProcessHTTPMessage" ( _
        ByVal Request() As Byte, _
        ByVal RequestLength As Integer, _
        ByRef Response As IntPtr, _
        ByRef ResponseLength As IntPtr, _
        ByVal Handler As EventResponseHandlerDelegate, _
        Optional ByVal MsgCmdPackPtr As Long = 0) _
    As Integer

    ''' <summary>
    ''' Takes the mailbox and post office names as ANSI strings, plus request bytes and the event
    ''' handler.
    ''' </summary>
    Public Declare Ansi Function RegisterSubscriber Lib "HTTPMailLib.DLL" Alias "RegisterSubscriber" ( _
        ByRef sMailbox As String, _
        ByRef sPostoffice As String, _
        ByVal Request() As Byte, _
        ByVal RequestLength As Integer, _
        ByVal Handler As EventResponseHandlerDelegate) _
    As Integer

    ''' <summary>
    ''' Same mailbox, post office and request arguments as RegisterSubscriber, without a handler.
    ''' </summary>
    Public Declare Ansi Function DeregisterSubscriber Lib "HTTPMailLib.DLL" Alias "DeregisterSubscriber" ( _
        ByRef sMailbox As String, _
        ByRef sPostoffice As String, _
        ByVal Request() As Byte, _
        ByVal RequestLength As Integer) _
    As Integer

    ''' <summary>
    ''' Releases a buffer returned by ProcessHTTPMessage; ProcessHTTPRequest calls it from its
    ''' Finally block.
    ''' </summary>
    Public Declare Ansi Function FreeHTTPResponse Lib "HTTPMailLib.DLL" Alias "FreeHTTPResponse" ( _
        ByVal Request As IntPtr) _
    As Integer

    ''' <summary>
    ''' Process the response
    ''' </summary>
    Private Shared Function ProcessResponse(ByVal Context As HttpContext, _
                                            ByVal State As AsyncHttpRequestState) As Int32
        Dim Response As HttpResponse = Context.Response

        Dim sResponse As String = ""
        ' Turns the native HTTP-style response bytes into the ASP.NET response: the status line
        ' becomes StatusCode and StatusDescription, header lines become headers, and bytes after
        ' the blank line become the body. Returns 1 by default, including when State.Response is
        ' Nothing (nothing is written) and when an exception is logged.
        ProcessResponse = 1

        Try

            'HTTP/1.1 200 OK
            'DAV: 1
            'Content-Length: 338
            'Date: Mon, 02 Nov 2009 12:20:48 GMT
            'Content-Type: text/html; charset="utf-8"

            If (State.Response Is Nothing) Then
                Return 1
            End If

            Dim nEndOfHeaderContent As Int32


            ' CR LF CR LF, the blank line that ends the header block.
            Dim DoubleCrLfBytes As Byte() = {13, 10, 13, 10}

            'Locate the end of the header
            Dim nEndIndex As Int32 = FindSequenceInArray(State.Response, DoubleCrLfBytes)

            Dim AdditionalContentBytes As Byte() = Nothing

            ' When no separator is found, or it sits at index 0, the whole buffer is treated as
            ' header text and no body is written.
            If (nEndIndex <= 0) Then
                sResponse = System.Text.Encoding.ASCII.GetString(State.Response)
            Else
                sResponse = System.Text.Encoding.ASCII.GetString(State.Response, 0, nEndIndex)

                ' The body starts four bytes after the separator index; e.g. a separator at 40 in
                ' a 100-byte buffer gives header text from bytes 0 to 39 and a 56-byte body from
                ' byte 44.
                nEndOfHeaderContent = nEndIndex + DoubleCrLfBytes.Length

                'Check if we have other content, in binary, in this response
                Dim nRemainingContent As Int32 = State.Response.Length - nEndOfHeaderContent

                If (nRemainingContent > 0) Then
                    ReDim AdditionalContentBytes(nRemainingContent - 1)

                    System.Array.Copy(State.Response, nEndOfHeaderContent, AdditionalContentBytes, 0, nRemainingContent)
                End If

            End If

            ' now split it up by lines
            Dim asLines() As String = sResponse.Split(New String() {vbCr, vbLf, vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

            ' the result is stored in the first line
            Dim result As String = asLines(0)

            ' parse the response code
            Dim idx0 As Integer = result.IndexOf(" ") + 1
            ' For "HTTP/1.1 200 OK", idx0 is 9, idx1 is 12, sCode is "200" and sDescription is
            ' "OK". A status line with no second space makes Substring throw, which the Catch logs
            ' before any header is copied.
            Dim idx1 As Integer = result.IndexOf(" ", idx0)
            Dim nLen As Integer = idx1 - idx0
            Dim sCode As String = result.Substring(idx0, nLen)
            Dim nResult As Integer = Integer.Parse(sCode)

            ' the rest of it is the description
            Dim idx3 As Integer = idx1 + 1
            Dim sDescription As String = result.Substring(idx3)

            Response.StatusCode = nResult
            Response.StatusDescription = sDescription

            ' parse out the protocol specific headers
            For Each sLine As String In asLines

                ' now convert the result line to the HTTP Header and value coordinate
                Dim idxSep As Long = sLine.IndexOf(HeaderNameValueDelimiter)

                ' The status line is visited too, but has no ": " and is skipped. An index of 0
                ' would mean an empty header name, which is also skipped.
                If (idxSep > 0) Then

                    ' the header and the value are seperated by a ": " as per RFC 822's
                    ' actually the seperator it CRLF LWSP-char 
                    ' but we'll stick with ": " for this basic response processor and assume
                    ' that the servers are stupid enough to ignore the RFC1945 standard
                    ' so we'll simply deliver another header we strip off the Content-Length header and
                    ' the Server header
                    Dim idxValue As Long = idxSep + HeaderNameValueDelimiter.Length
                    Dim sHeader As String = sLine.Substring(0, idxSep)
                    Dim sValue As String = sLine.Substring(idxValue)

                    ' Content-Length and Server from the native response are dropped; every other
                    ' header is copied as is.
                    Select Case LCase(sHeader)

                        Case "content-length", _
                            "server"

                        Case Else
                            Response.AddHeader(sHeader, sValue)

                    End Select

                    'Special case
                    If (LCase(sHeader) = "content-type") Then
                        ' For WBXML or sync multipart content types, the charset is cleared so no
                        ' charset parameter is attached to the binary content type.
                        If sValue.ToLower.Contains(".wbxml") Or sValue.ToLower.Contains("ms-sync.multipart") Then
                            Response.Charset = Nothing
                        End If

                    End If

                End If
            Next

            ' Body bytes are written only for the two Complete results; any other result code
            ' drops them.
            If (AdditionalContentBytes IsNot Nothing) Then

                If (State.Result = AsyncHttpRequestState.ProcessHttpMessageResponseCode.Complete) Then
                    Response.BinaryWrite(AdditionalContentBytes)

                End If

                ' The binary case is flushed at once. If the client has gone, the function returns
                ' 0, which CompleteAsyncResponse passes on.
                If (State.Result = AsyncHttpRequestState.ProcessHttpMessageResponseCode.CompleteWithBinaryResponse) Then
                    Response.BinaryWrite(AdditionalContentBytes)
                    Response.Flush()

                    If Not (Response.IsClientConnected) Then
                        IISDebugWriter.WriteDebugString("A response was prepared but the client was disconnected before it could be sent", "EventResponseHandler")

                        ProcessResponse = 0
                    End If
                End If

            End If


        Catch ex As Exception
            ' Errors are only logged; the HTTP response keeps whatever was set before the failure.
            EventLog.WriteEntry("CylaTia", "ProcessResponse:: Error:" & ex.Message)

        End Try
    End Function

    ''' <summary>
    ''' Determines if a request should be processed by ME
    ''' </summary>
    Private Shared Function ServiceableURL(ByRef oRequest As System.Web.HttpRequest) As Boolean
        Return GetRequestProcessor(oRequest) <> RequestProcessor.Unhandled
    End Function

    ''' <summary>
    ''' Chooses the handler from Request.Path, which excludes the query string, comparing
    ''' case-insensitively. The first matching rule wins, so the order of the checks matters.
    ''' </summary>
    Private Shared Function GetRequestProcessor(oRequest As System.Web.HttpRequest) As RequestProcessor
        Dim RequiredProc As RequestProcessor = RequestProcessor.Unhandled
        Dim sUrl As String = oRequest.Path

        ' for safety, we won't allow paths to contain an up-directory
        ' while other detection functions will check against that, other parts
        ' of this module take the path verbatim
        ' just safer to disallow them here
        ' prevents navigation to the containing directory which may contain 
        ' non-publishable information

        If (sUrl.Contains("..")) Then
            Return RequestProcessor.Unhandled
        End If

        ' Uses Contains, not a prefix test, so the segment may appear anywhere in the path.
        If (URLMatches(sUrl, "/Microsoft-Server-ActiveSync")) Then
            RequiredProc = RequestProcessor.Native

        ElseIf (URLMatches(sUrl, "/mapi/")) Then
            RequiredProc = RequestProcessor.Managed

        ElseIf (URLMatches(sUrl, "/Autodiscover")) Then

            ' E.g. /Autodiscover/Autodiscover.svc goes to Managed, while
            ' /Autodiscover/Autodiscover.xml goes to Native.
            If (sUrl.ToLowerInvariant.EndsWith(".svc")) Then
                RequiredProc = RequestProcessor.Managed
            Else
                RequiredProc = RequestProcessor.Native
            End If

        ElseIf (URLStartsWith(sUrl, "/EWS") AndAlso EWSEnabled()) Then
            ' Prefix match through URLStartsWith, taken only while the EWS registry flag is 1.
            RequiredProc = RequestProcessor.Managed

        ElseIf (URLStartsWith(sUrl, "/SyncML") AndAlso SyncMLEnabled()) Then
            RequiredProc = RequestProcessor.Native

        Else
            ' check if the URI contains a magic identifier
            ' can't hard code this, as it's setable at runtime from a base URI
            ' so we allow the admin to setup the URL for our DAV and CalDAV
            ' store in ME.  We use registry settings to store the "private"
            ' part of this URL and the store knows where it's root is, so we
            ' can get it directly from the backend.
            Dim bMatched As Boolean = False

            ' DAV-style paths are considered only when at least one of the three services is
            ' enabled. Or evaluates all three, so each flag is cached on the first such request.
            If (CalDAVEnabled() Or CardDAVEnabled() Or MyFilesEnabled()) Then

                ' The root "/" is matched exactly.
                If (bMatched = False) Then bMatched = (sUrl = "/")

                If (bMatched = False) Then bMatched = URLStartsWith(sUrl, "/.well-known")


                If (bMatched = False) Then bMatched = URLStartsWith(sUrl, "/cylatia/principals")

                If (bMatched = False) Then bMatched = URLStartsWith(sUrl, "/principals")


                ' "/dav" accepts /dav and everything below it, so any one of the three enabled
                ' services is enough for every /dav path.
                If (bMatched = False) Then bMatched = URLStartsWith(sUrl, "/dav")

                If (bMatched = False AndAlso CalDAVEnabled()) Then bMatched = URLStartsWith(sUrl, "/calendar")

                If (bMatched = False AndAlso CalDAVEnabled()) Then bMatched = URLStartsWith(sUrl, "/tasks")

                If (bMatched = False AndAlso CardDAVEnabled()) Then bMatched = URLStartsWith(sUrl, "/dav/addressbooks")

                If (bMatched = False AndAlso CalDAVEnabled()) Then bMatched = URLStartsWith(sUrl, "/dav/calendars")

                If (bMatched = False AndAlso CardDAVEnabled()) Then bMatched = URLStartsWith(sUrl, "/$VCFROOT")

                If (bMatched = False AndAlso CardDAVEnabled()) Then bMatched = URLStartsWith(sUrl, "/contacts")

                If (bMatched = False AndAlso MyFilesEnabled()) Then bMatched = URLStartsWith(sUrl, "/MyFiles")

                If (bMatched = True) Then
                    RequiredProc = RequestProcessor.Native
                End If
            End If
            ' Remote admin is tried last, only when nothing above matched, and only while its
            ' registry flag is 1.
            If (bMatched = False AndAlso RemoteAdminEnabled()) Then
                bMatched = URLStartsWith(sUrl, "/RemoteAdmin")
                If (bMatched = True) Then RequiredProc = RequestProcessor.Managed
            End If

        End If

        Return RequiredProc
    End Function

    ' note that we want to run on partial matching here
    ' http(s)://boxname.ixhttpd.... etc
    Public Shared Function URLStartsWith(ByRef sURL As String, sURLCondition As String) As Boolean
        ' Case-insensitive. True on an exact match, or when the URL begins with the condition
        ' followed by "/" or "?". E.g. with "/EWS", both "/ews" and "/EWS/Exchange.asmx" match,
        ' but "/EWSX" does not.
        Dim FinalUrl As String = UCase(sURL)
        Dim StartsWith As String = UCase(sURLCondition)

        'Always start with the full path, containing a forward slash
        URLStartsWith = FinalUrl.Equals(StartsWith)

        If (URLStartsWith = False) Then

            Dim TestURL As String = StartsWith

            'Check if we've already specified as least one folder deep
            If (Right(TestURL, 1) <> "/") Then TestURL = TestURL & "/"

            URLStartsWith = FinalUrl.StartsWith(TestURL)

            If (URLStartsWith = False) Then

                TestURL = StartsWith

                If (Right(TestURL, 1) <> "?") Then TestURL = TestURL & "?"

                URLStartsWith = FinalUrl.StartsWith(TestURL)

            End If
        End If
    End Function

    ''' <summary>
    ''' Plain case-insensitive substring test, so "/mapi/" also matches "/x/MAPI/y".
    ''' </summary>
    Public Shared Function URLMatches(ByRef sURL As String, sURLCondition As String) As Boolean
        Dim FinalUrl As String = UCase(sURL)

        Return FinalUrl.Contains(UCase(sURLCondition))
    End Function

    ''' <summary>
    ''' Assembles the request into a byte array for processing by ME
    ''' </summary>
    Private Shared Function AssembleRequestString(Context As System.Web.HttpContext) As Byte()
        ' Rebuilds the request as HTTP/1.1 text (request line, headers joined by CRLF, blank line)
        ' followed by the raw body bytes.
        Dim MEHTTPRequest As Byte()
        Dim Request As System.Web.HttpRequest = Context.Request

        ' first reconstruct the request
        Dim sStrippedUrl As String = Request.RawUrl
        ' Removes every occurrence, case-sensitively, so "/dav/x/default.aspx?a=1" is passed on as
        ' "/dav/x?a=1".
        sStrippedUrl = sStrippedUrl.Replace("/default.aspx", "")

        ' GET http://server:80/*** HTTP/1.1
        Dim sActionLine As String = Request.HttpMethod & " " & sStrippedUrl & " " & "HTTP/1.1"

        ' add each header as "NAME: Value"
        Dim sHeaders As String = ""
        ' Each header becomes "Name: Value" in collection order, separated by CRLF with none
        ' before the first. ProcessResponse expects the same ": " separator in the reply.
        For Each sKey As String In Request.Headers.Keys
            Dim sValue As String = Request.Headers(sKey)
            If (Not String.IsNullOrEmpty(sHeaders)) Then
                sHeaders &= vbCrLf
            End If
            sHeaders &= sKey & HeaderNameValueDelimiter & sValue
        Next

        Dim sFinalHeader As String = sActionLine & vbCrLf & sHeaders & HeadersContentDelimiter


        ' Sized from the body length plus the header's character count. ASCII encoding writes one
        ' byte per character, replacing non-ASCII characters with '?', so the two counts agree.
        ReDim MEHTTPRequest(Request.InputStream.Length + sFinalHeader.Length)

        ' copy the header into the byte array
        System.Text.Encoding.ASCII.GetBytes(sFinalHeader, 0, _
                sFinalHeader.Length, MEHTTPRequest, 0)

        ' Reads the body from the stream's current position, straight after the header bytes. The
        ' stream is left at its end, which is why ProcessAdminHTTPRequest seeks back first.
        Request.InputStream.Read(MEHTTPRequest, _
                sFinalHeader.Length, _
                Request.InputStream.Length)

        Return MEHTTPRequest
    End Function


    ''' <summary>
    ''' Used both to build request header lines and to split response header lines. Shared fields
    ''' are initialised before any shared method runs, so declaring them here is enough.
    ''' </summary>
    Private Shared HeaderNameValueDelimiter As String = ": "
    Private Shared HeadersContentDelimiter As String = vbCrLf & vbCrLf

    ''' <summary>
    ''' Finds a sequence in an aray returning the start position
    ''' </summary>
    Private Shared Function FindSequenceInArray(ByVal list() As Byte, ByVal value() As Byte) As Integer
        Dim idx As Integer

        ' Returns the index of the first full occurrence of value in list, or -1 for a null list
        ' or no match. E.g. for list {65,13,10,66,13,10,13,10} and CRLF CRLF: the 13 at index 1
        ' matches two bytes, the search resumes at 3, finds 13 at 4, all four bytes match, and it
        ' returns 4.
        If (Not list Is Nothing) Then
            idx = Array.IndexOf(list, value(0))

            Do While (idx <> -1)
                ' Stops once fewer bytes remain than the length of the pattern.
                If ((list.Length - idx) < value.Length) Then
                    ' make sure that there is enough data left in the array to test for the value
                    Return -1
                End If


                Dim patchlen As Integer
                Dim i As Integer

                ' see how much of the array matches the value
                patchlen = 0
                For i = 0 To value.Length - 1
                    If value(i) = list(idx + i) Then
                        patchlen = patchlen + 1
                    Else
                        Exit For
                    End If
                Next i

                If patchlen = value.Length Then
                    ' got a match
                    Return idx
                End If

                ' Each candidate matches at least its first byte, so patchlen is at least 1 and
                ' the search always moves forward.
                idx = Array.IndexOf(list, value(0), idx + patchlen)
            Loop
        End If

        Return -1
    End Function

    ''' <summary>
    ''' BinaryWriter.Write(String) stores a length prefix before the UTF-8 text, so the file is not
    ''' plain text. Errors print the stack trace to the console, and the stream is closed either
    ''' way.
    ''' </summary>
    Private Shared Sub DebugResponseToFile(ByVal sFileName As String, sData As String)

        Dim oStream As FileStream = Nothing

        Try
            oStream = New FileStream(sFileName, FileMode.OpenOrCreate, FileAccess.Write)
            Dim w As New BinaryWriter(oStream)

            w.Write(sData)

        Catch ex As Exception
            Console.WriteLine(ex.StackTrace)
        Finally


            If (oStream IsNot Nothing) Then oStream.Close()

        End Try
    End Sub

    Public ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
        Get
            ' The state object given to the constructor, unchanged.
            Return _AsyncState
        End Get
    End Property

    Public ReadOnly Property AsyncWaitHandle As Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
        Get
            ' No wait handle is provided, so completion can only be observed through the callback
            ' or IsCompleted.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
        Get
            ' Always False, since StartAsyncWork always hands the work to the thread pool.
            Return False
        End Get
    End Property

    Public ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
        Get
            ' True once ProcessResponse has run for this instance; it is set just before the
            ' callback.
            Return _IsCompleted
        End Get
    End Property
End Class
