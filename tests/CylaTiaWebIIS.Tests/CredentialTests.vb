Imports System.Web
Imports CylaTia.Configuration.Providers.Login

''' <summary>
''' MEIISModule.ValidHTTPCredentials as the module calls it: an Authorization header in, a
''' ValidationResult out, through the Login and SMTPDomain tables and the registry settings.
''' </summary>
Public Class CredentialTests

	''' <summary>
	''' Request defaults to Nothing, so only the tests about countries pass a request.
	''' </summary>
	Private Shared Function Check(ByVal Login As String, ByVal Filter As String, Optional ByVal Request As HttpRequest = Nothing) As ValidationResult
		Return MEIISModule.ValidHTTPCredentials(Basic(Login), Request, Filter)
	End Function

	<Theory>
	<InlineData("admin@acme:secret", "SYSADMIN", 0, ValidationResult.Success)>
	<InlineData("acme\admin:secret", "SYSADMIN", 0, ValidationResult.Success)>
	<InlineData("acme/admin:secret", "SYSADMIN", 0, ValidationResult.Success)>
	<InlineData("admin:secret", "SYSADMIN", 1, ValidationResult.Success)>
	<InlineData("admin:secret", "SYSADMIN", 0, ValidationResult.Failure)>
	<InlineData("admin|po@acme:secret", "SYSADMIN", 0, ValidationResult.Success)>
	<InlineData("admin@acme:wrong", "SYSADMIN", 0, ValidationResult.Failure)>
	<InlineData("carol@acme:pw", "", 0, ValidationResult.Failure)>
	<InlineData("bob@acme:pw", "", 0, ValidationResult.Success)>
	<InlineData("bob@acme:pw", "SYSADMIN", 0, ValidationResult.Failure)>
	Public Sub FormsPasswordsStatusAndRightsOnBothProviderPlatforms(ByVal Login As String, ByVal Filter As String, ByVal DefaultAccount As Integer, ByVal Expected As ValidationResult)
		SetReg("\Providers\Authentication", "Default Account Enabled", DefaultAccount)
		SetReg("\Providers\Authentication", "Default Account", "acme")
		' Each case must give the same result under Provider Platform 0 and 1.
		For Each nPlatform In {0, 1}
			SetReg("", "Provider Platform", nPlatform)
			Assert.Equal(Expected, Check(Login, Filter))
		Next
		' Puts back the platform value that later tests rely on. A failed assertion skips this
		' reset.
		SetReg("", "Provider Platform", 1)
	End Sub

	<Theory>
	<InlineData("admin@acme.com:secret", 1, ValidationResult.Success)>
	<InlineData("admin@acme.com:secret", 0, ValidationResult.Failure)>
	<InlineData("admin@acme.org:secret", 1, ValidationResult.Failure)>
	Public Sub DomainResolvesToItsAccountWhenEnabled(ByVal Login As String, ByVal Resolve As Integer, ByVal Expected As ValidationResult)
		SetReg("\Providers\Authentication", "ResolveDomainAccount", Resolve)
		Dim oUser As UserDetails = Nothing
		Assert.Equal(Expected, MEIISModule.ValidHTTPCredentials(Basic(Login), Nothing, "SYSADMIN", oUser))
		Assert.Equal(If(Resolve = 1 AndAlso Login.Contains(".com"), "acme", Login.Split("@:".ToCharArray)(1)), oUser.Account)
		SetReg("\Providers\Authentication", "ResolveDomainAccount", 1)
	End Sub

	<Theory>
	<InlineData("EWS/Exchange.asmx", "us", "", 0, ValidationResult.Failure)>
	<InlineData("EWS/Exchange.asmx", "", "fr,us", 1, ValidationResult.Failure)>
	<InlineData("EWS/Exchange.asmx", "", "fr,us", 0, ValidationResult.Success)>
	<InlineData("Microsoft-Server-ActiveSync", "", "fr,us", 1, ValidationResult.Failure)>
	Public Sub CountriesDeniedForLoginOrForTheService(ByVal Page As String, ByVal LoginBlock As String, ByVal ServiceBlock As String, ByVal BlockServices As Integer, ByVal Expected As ValidationResult)
		SetReg("\Services\Login", "CountryBlock", LoginBlock)
		' A page starting with "EWS" uses the EWS context; any other page uses EAS.
		SetReg("\Services\" & If(Page.StartsWith("EWS"), "EWS", "EAS"), "CountryBlock", ServiceBlock)
		SetReg("\Providers\Authentication", "BlockServicesByCountry", BlockServices)
		Dim oContext As New HttpContext(New TestRequest(Page, "", "8.8.8.8"))

		' A login block of "us" refuses the login on its own. A service block of "fr,us" refuses
		' only when BlockServicesByCountry is 1, and the comparison ignores case, so "us" matches
		' US.
		Assert.Equal(Expected, Check("admin@acme:secret", "SYSADMIN", oContext.Request))
		Dim sAudit = File.ReadAllLines(Root & "/logs/Audit.log").Last
		' The newest audit line must record the failure, with the client address and country,
		' exactly when the result is Failure.
		Assert.Equal(Expected = ValidationResult.Failure, sAudit.Contains("AuthenticationFailure") AndAlso sAudit.Contains("ClientIP=8.8.8.8, Country=US"))
		' Resets the setting so later tests are not blocked by country.
		SetReg("\Providers\Authentication", "BlockServicesByCountry", 0)
	End Sub

End Class
