''' <summary>
''' The RemoteAdmin SOAP service through the site, on the configuration tables' files.
''' </summary>
Public Class RemoteAdminTests

	Private Shared Function LoginTable() As String
		' The raw tab-separated file is read so the tests can check what RemoteAdmin actually
		' wrote to disk, not just what it reports.
		Return File.ReadAllText(Root & "/config/Login.tsv")
	End Function

	''' <summary>
	''' With no Expected text given, the empty string is searched for and always found. In that case
	''' only the status and the Success element are checked.
	''' </summary>
	Private Shared Sub AssertSuccess(ByVal Response As HttpResponseMessage, Optional ByVal Expected As String = "")
		Dim sBody = Text(Response)
		Assert.Equal(200, CInt(Response.StatusCode))
		Assert.Contains("<Response Status=""Success"" xmlns=""" & MessagesURI & """", sBody)
		Assert.Contains(Expected, sBody)
	End Sub

	<Fact>
	Public Sub EachMethodOnTheLoginTable()
		' This match rule picks out dave's row for the later FetchTable, EditItem,
		' GetNamedProperty and DeleteItem calls.
		Dim sDave = Params("ColumnMatchingRules", "UserName=dave@acme")
		AssertSuccess(RemoteAdmin("Connect", "Login"))

		AssertSuccess(RemoteAdmin("AddItem", "Login", Params("Values", "UserName=dave@acme", "Account=acme", "Password=x", "Rights=USER", "Status=1")))
		' AddItem fills the first five columns in the file's column order, and a tab follows the
		' Status value.
		Assert.Contains("dave@acme	acme	x	USER	1	", LoginTable())

		Dim oFetch = RemoteAdmin("FetchTable", "Login", sDave)
		AssertSuccess(oFetch, "<Login><Row><UserName>dave@acme</UserName><Account>acme</Account><Password>x</Password><Rights>USER</Rights>")
		' The match rule must limit the fetch to dave's row. Bob's row, which is in the file, must
		' not appear.
		Assert.DoesNotContain("bob@acme", Text(oFetch))

		AssertSuccess(RemoteAdmin("EditItem", "Login", sDave & Params("Values", "Rights=SYSADMIN")))
		Assert.Contains("dave@acme	acme	x	SYSADMIN	1	", LoginTable())
		' The edit must change only the matched row. Bob's row stays exactly as the site's
		' constructor wrote it.
		Assert.Contains("bob@acme	acme	pw	USER	1", LoginTable())

		AssertSuccess(RemoteAdmin("GetNamedProperty", "Login", sDave & Params("params", "PropertyName=Rights")), "<value>SYSADMIN</value>")

		AssertSuccess(RemoteAdmin("DeleteItem", "Login", sDave))
		Assert.DoesNotContain("dave@acme", LoginTable())
		' The delete removes only the matched row, and the other rows remain.
		Assert.Contains("admin@acme", LoginTable())
	End Sub

	<Fact>
	Public Sub RefusalsAndErrors()
		' With no Authorization header, the service challenges with 401 and the RemoteAdmin realm.
		Dim oResponse = Send("POST", "/RemoteAdmin/", Body:=Encoding.UTF8.GetBytes("<x/>"))
		Assert.Equal(401, CInt(oResponse.StatusCode))
		Assert.Equal("Basic Realm=""RemoteAdmin""", oResponse.Headers.WwwAuthenticate.Single.ToString)

		' Bob has USER rights, so valid credentials alone are refused with 403.
		oResponse = RemoteAdmin("Connect", "Login", Login:="bob@acme:pw")
		Assert.Equal(403, CInt(oResponse.StatusCode))
		Assert.Equal("Only System Administrators can access this service", Text(oResponse))

		SetReg("\Administration", "Granted Addresses", "10.1.2.3")
		Assert.Equal(403, CInt(RemoteAdmin("Connect", "Login").StatusCode))
		SetReg("\Administration", "Granted Addresses", "127.0.0.1")

		oResponse = Send("POST", "/RemoteAdmin/", "admin@acme:secret", Encoding.UTF8.GetBytes("not SOAP"))
		Assert.Equal(400, CInt(oResponse.StatusCode))
		Assert.Equal("SOAP/XML Parse Error", Text(oResponse))

		' Nickname is not a column of Login.tsv, so AddItem is refused and the column is named in
		' the error.
		oResponse = RemoteAdmin("AddItem", "Login", Params("Values", "Nickname=x"))
		Assert.Equal(403, CInt(oResponse.StatusCode))
		Assert.Equal("Unknown column Nickname", Text(oResponse))

		Dim sTable = LoginTable()
		' A DeleteItem with no ColumnMatchingRules is refused, and the file must stay
		' byte-for-byte the same.
		Assert.Equal(403, CInt(RemoteAdmin("DeleteItem", "Login").StatusCode))
		Assert.Equal(sTable, LoginTable())

		' A table file that can't be read: the request fails, not "Success" with nothing done.
		Dim sDomains = File.ReadAllText(Root & "/config/SMTPDomain.tsv")
		' The table file is emptied, and the saved text is written back before the assertion. That
		' way, later tests find the original domains even if the check fails.
		File.WriteAllText(Root & "/config/SMTPDomain.tsv", "")
		oResponse = RemoteAdmin("AddItem", "SMTPDomain", Params("Values", "Domain=x.com"))
		File.WriteAllText(Root & "/config/SMTPDomain.tsv", sDomains)
		Assert.Equal(403, CInt(oResponse.StatusCode))

		' An unknown table name gives 400 with "System Error", not the 403 used for refusals.
		oResponse = RemoteAdmin("FetchTable", "NoSuchTable")
		Assert.Equal(400, CInt(oResponse.StatusCode))
		Assert.Equal("System Error", Text(oResponse))
	End Sub

	<Fact>
	Public Sub ConcurrentRequestsEachGetTheirAnswer()
		' Sixty-four requests, at most eight at a time, all come from bob. Each must get its own
		' 403, showing that concurrent answers are not mixed up.
		Dim aStatus = Enumerable.Range(0, 64).AsParallel.WithDegreeOfParallelism(8).Select(Function(i) CInt(RemoteAdmin("Connect", "Login", Login:="bob@acme:pw").StatusCode)).ToList

		Assert.All(aStatus, Sub(s) Assert.Equal(403, s))
	End Sub

End Class
