' Stand-in for the server's EWS side (CylaTia.Protocols), which this repository does not hold and
' which is not rebuilt here. EWSConfig opens and closes the EWS activity log; HTTPProcessorEWS
' answers an EWS or Autodiscover SOAP request with an envelope that names the request's body
' element and the authenticated user. It reads and changes no mailbox.
Imports System.IO
Imports System.Web
Imports System.Xml
Imports CylaTia.Configuration.Providers.Login

Namespace Global.CylaTia.Protocols

	Public Class EWSConfig
		Friend Shared Log As StreamWriter
		Friend Shared ReadOnly LogLock As New Object

		''' <summary>
		''' Opens the EWS log, EWS\EWS-AppPoolName.log in the logging directory, where OpenLog is set.
		''' </summary>
		Public Shared Sub Initialize(ByVal OpenLog As Boolean, ByVal AppPoolName As String)
			If Not OpenLog Then Return
			Dim sFolder As String = Configuration.modConfig.GetLoggingDirectory() & "\EWS"
			Directory.CreateDirectory(sFolder)
			SyncLock LogLock
				Log = New StreamWriter(sFolder & "\EWS-" & AppPoolName & ".log", True) With {.AutoFlush = True}
			End SyncLock
		End Sub

		Public Shared Sub Shutdown()
			SyncLock LogLock
				If Log IsNot Nothing Then Log.Close()
				Log = Nothing
			End SyncLock
		End Sub
	End Class

	Public Class HTTPProcessorEWS

		Public Shared Sub LogActivity(ByVal Message As String, ByVal DetailLevel As Integer)
			SyncLock EWSConfig.LogLock
				If EWSConfig.Log IsNot Nothing Then EWSConfig.Log.WriteLine(DateTime.UtcNow.ToString("u") & " [" & DetailLevel & "] " & Message)
			End SyncLock
		End Sub

		Public Shared Sub ProcessEWSHTTPRequest(ByRef Context As HttpContext, ByVal State As Object, ByVal User As UserDetails)
			Const SoapURI As String = "http://schemas.xmlsoap.org/soap/envelope/"
			Dim oOperation As XmlNode
			Try
				Dim oRequest As New XmlDocument With {.XmlResolver = Nothing}
				Context.Request.InputStream.Seek(0, SeekOrigin.Begin)
				oRequest.Load(Context.Request.InputStream)
				Dim nm As New XmlNamespaceManager(oRequest.NameTable)
				nm.AddNamespace("soap", SoapURI)
				oOperation = oRequest.SelectSingleNode("/soap:Envelope/soap:Body/*", nm)
				If oOperation Is Nothing Then Throw New XmlException("No SOAP body element")
			Catch ex As XmlException
				LogActivity("Not a SOAP request: " & ex.Message, 1)
				Context.Response.StatusCode = 400
				Context.Response.Write("A SOAP request is expected")
				Return
			End Try

			LogActivity(oOperation.LocalName & " for " & User.UserName, 10)
			Context.Response.ContentType = "text/xml; charset=utf-8"
			Using oXml As XmlWriter = XmlWriter.Create(Context.Response.OutputStream)
				oXml.WriteStartElement("s", "Envelope", SoapURI)
				oXml.WriteStartElement("s", "Body", SoapURI)
				oXml.WriteStartElement(oOperation.LocalName & "Response", oOperation.NamespaceURI)
				oXml.WriteAttributeString("ResponseClass", "Success")
				oXml.WriteElementString("User", oOperation.NamespaceURI, User.UserName)
				oXml.WriteEndDocument()
			End Using
		End Sub

	End Class

End Namespace
