''' <summary>
''' EWS and Autodiscover, the status page, the web services gate and the debug log, through the site.
''' </summary>
Public Class ServiceTests

	''' <summary>
	''' The smallest SOAP envelope that asks EWS for GetFolder. The same body is posted to EWS and
	''' to Autodiscover.
	''' </summary>
	Private Const GetFolder As String = "<soap:Envelope xmlns:soap=""" & SoapURI & """><soap:Body><GetFolder xmlns=""urn:ews""/></soap:Body></soap:Envelope>"

	<Theory>
	<InlineData("/EWS/Exchange.asmx", Nothing, 401)>
	<InlineData("/EWS/Exchange.asmx", "bob@acme:wrong", 401)>
	<InlineData("/EWS/Exchange.asmx", "bob@acme:pw", 200)>
	<InlineData("/Autodiscover/Autodiscover.svc", "bob@acme:pw", 200)>
	Public Sub EWSChallengesOrAnswers(ByVal Path As String, ByVal Login As String, ByVal Status As Integer)
		' A missing login and a wrong password both get a 401 challenge. A right one gets 200,
		' with the user named in the GetFolderResponse.
		Dim oResponse = Send("POST", Path, Login, Encoding.UTF8.GetBytes(GetFolder))

		Assert.Equal(Status, CInt(oResponse.StatusCode))
		If Status = 401 Then
			Assert.Equal("Basic Realm=""ExchangeWebServices""", oResponse.Headers.WwwAuthenticate.Single.ToString)
		Else
			Assert.Contains("<GetFolderResponse ResponseClass=""Success"" xmlns=""urn:ews""><User>bob@acme</User>", Text(oResponse))
		End If
	End Sub

	<Fact>
	Public Sub StatusPageShowsRefusedLicencesAndRemoteAccess()
		' The status page is fetched as the SYSADMIN account.
		Dim sPage = Text(Send("GET", "/EWS/status", "admin@acme:secret"))

		Assert.Contains("<H2>CylaTia EWS</H2>", sPage)
		Assert.Contains("<H2>CylaTia ActiveSync</H2>", sPage)
		' Splitting on the phrase gives one more piece than it has matches. So this checks that
		' exactly two "License Valid: False" lines appear, one for each service shown.
		Assert.Equal(2, sPage.Split({"License Valid: False"}, StringSplitOptions.None).Length - 1)
		Assert.Contains("Remote Access is granted for SYSADMINS from: 127.0.0.1", sPage)
	End Sub

	''' <summary>
	''' With the gate off, even the admin is refused with 403. With it on, no login is challenged
	''' with 401, while a wrong password or USER rights get 403, not 401.
	''' </summary>
	<Theory>
	<InlineData(0, "admin@acme:secret", 403)>
	<InlineData(1, Nothing, 401)>
	<InlineData(1, "admin@acme:wrong", 403)>
	<InlineData(1, "bob@acme:pw", 403)>
	<InlineData(1, "admin@acme:secret", 200)>
	Public Sub WebServicesGate(ByVal Enabled As Integer, ByVal Login As String, ByVal Status As Integer)
		SetReg("\Administration", "Web Services", Enabled)
		Dim oResponse = Send("GET", "/CylaTia.WebServices/WSGateway/Service.asmx", Login)
		' Web Services is set back to 1 before the assertions, so a failing case does not leave
		' the gate closed for other tests.
		SetReg("\Administration", "Web Services", 1)

		Assert.Equal(Status, CInt(oResponse.StatusCode))
		If Status = 401 Then Assert.Equal("Basic Realm=""CylaTia""", oResponse.Headers.WwwAuthenticate.Single.ToString)
	End Sub

	<Fact>
	Public Sub DebugLogHoldsTheRemoteAdminJournal()
		' One journaled FetchTable and one parse error are produced. Debug IIS, set in the site's
		' constructor, makes them land in logs/IIS.
		RemoteAdmin("FetchTable", "SMTPDomain")
		Send("POST", "/RemoteAdmin/", "admin@acme:secret", Encoding.UTF8.GetBytes("not SOAP"))

		' Every HTTP-*.log file is read and joined, so the check holds whichever log file each
		' line was written to.
		Dim sLog = String.Concat(Directory.GetFiles(Root & "/logs/IIS", "HTTP-*.log").Select(Function(f) File.ReadAllText(f)))
		Assert.Contains("SMTPDomain Warning: Soap Request:FetchTable SMTPDomain", sLog)
		Assert.Contains("[127.0.0.1] SOAP/XML Parse Error", sLog)
	End Sub

End Class
