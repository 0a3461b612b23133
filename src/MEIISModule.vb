Imports System
Imports System.Web
Imports System.Text
Imports System.Threading
Imports System.Web.UI
Imports System.IO
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports CylaTia.Administration
Imports CylaTia.Configuration
Imports CylaTia.Protocols

Public Class MEIISModule
	Implements IHttpModule

#Region "HTTPMailLib Context"
	Private ro_Instance As MERegisteredObject = MERegisteredObject.Instance
	Public Declare Function HTTPMailLib_Init Lib "HTTPMailLib.DLL" _
						   (<MarshalAs(UnmanagedType.LPStr)> Optional ByRef InstanceName As String = "") As Integer

	Public Declare Function HTTPMailLib_Uninit Lib "HTTPMailLib.DLL" () As Integer
#End Region

	Private Declare Sub GlobalPingingThreadFunction Lib "HTTPMailLib.DLL" ()
	Private Declare Sub GlobalProcessPingList Lib "HTTPMailLib.DLL" (ByVal FinaliseAll As Boolean)

	Private Shared PingingThread As Thread = Nothing
	Private Shared ShuttingDown As Boolean = False

	' Used to track and report on cold starts
	Private Shared ModuleRefCount As Integer = 0

	' Used to log requests
	' This may be promoted to Property Injection
	Public Shared ActivityWriter As AdapterBase.ActivityWriter = Nothing
	Private Shared LogDirectory As String = Nothing
	Private Shared ActiveLogFileName As String = Nothing

	Public Shared ProviderPlatform As New Providers.Settings.MonitoredRegistryValue("SOFTWARE\CylaTia\CylaTia", "Provider Platform", 1)
	Public Shared ResolveDomainAccount As New Providers.Settings.MonitoredRegistryValue("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "ResolveDomainAccount", 1)
	Public Shared BlockServicesByCountry As New Providers.Settings.MonitoredRegistryValue("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "BlockServicesByCountry", 0)
	Public Enum WebProtocol
		Unspecified = 0
		EAS
		EWS
		WebMail
		WebAdmin = 3
		Remote ' RA: Remote Admin for DSP
		DAV
		AutoDiscover
		SyncML
		WebServices
		MAPI ' Import and Export of PST
	End Enum

	Public ReadOnly Property ModuleName() As String
		Get
			Return "MEIISModule"
		End Get
	End Property

	Private Shared Function IsInstallationPending() As Boolean
		Return RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia", "EAS App Pool State", Nothing, "") = 2
	End Function

	Private Shared Function UseManagedPingThread() As Boolean
		Return RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia", "Managed Ping Thread", 1, "") = 1
	End Function

	''' <summary>
	''' Some supported native platforms cannot call pining API from within the DllMain or on attachment to their processes.
	'''  In those instances a thread is required to be created outside of that entry point to periodially call the pining 
	'''  API in the non-exported native method GlobalProcessPingList.
	'''  The state of various registry keys are exained to decide if the thread should terminate,perhaps temporarily due to a 
	'''  machine restart or upgrade.
	'''  Each native platform that utilises the HTTPMailLib must run the same codeflow at the appropriate entry point. For IIS a 
	'''  managed thread is used to provide similar functionally to the native methods.
	''' </summary>
	''' <remarks></remarks>
	Private Shared Sub ManagedPingingThread()
		Try


			Dim TerminateThread As Boolean = False
			While (Not ShuttingDown And Not TerminateThread)
				GlobalProcessPingList(False)
				TerminateThread = IsInstallationPending()

				If (Not ShuttingDown And Not TerminateThread) Then
					Thread.Sleep(TimeSpan.FromSeconds(5))
				End If

			End While
			' Always perform clean up, shutdown, maintenance checks etc
			GlobalProcessPingList(True)
		Catch ex As Exception
			IISDebugWriter.WriteDebugString("ManagedPingingThread Exception: " & ex.Message, "IHttpModule")
		End Try
	End Sub


	Private Shared Sub StopManagedPingingThread()
		ShuttingDown = True
		PingingThread.Join()

	End Sub

	Private Shared Sub StartManagedPingingThread()
		PingingThread = New Thread(AddressOf ManagedPingingThread)
		PingingThread.Start()
	End Sub


	Public Shared Sub ME_Init()
		If (ModuleRefCount = 0) Then
			Dim args = New ArgumentHelper(Environment.GetCommandLineArgs)
			Dim AppPoolName As String = args.GetArgValue("-ap")

			HTTPMailLib_Init(AppPoolName)
			IISDebugWriter.WriteDebugString("Library Initialised (Initial Instance). ApplicationPool: " & AppPoolName, "IHttpModule")
			If UseManagedPingThread() Then
				StartManagedPingingThread()
			End If
			ConfigureJournalWriter()
			'
			' Instanciate EWSConfig object singleton to load system logging objects for use by other instances

			EWSConfig.Initialize(True, AppPoolName)

		Else
			IISDebugWriter.WriteDebugString("Instance Init", "IHttpModule")
		End If
		'
		' Track module state, firstly for admin purposes, but maybe this will 
		'	be better suited in the HTTPMailLib 
		System.Threading.Interlocked.Increment(ModuleRefCount)
	End Sub

	Public Sub Init(ByVal application As HttpApplication) Implements IHttpModule.Init
		AddHandler application.BeginRequest, AddressOf Me.Application_BeginRequest
		' ASP.NET starts several application instances at once; the first initialises the library.
		SyncLock GetType(MEIISModule)
			ME_Init()
		End SyncLock
	End Sub

	Public Shared Sub ResetUsageCount()
		ModuleRefCount = 0
	End Sub

	Private Function IsWebServicesRequest(ByRef context As HttpContext) As Boolean
		'/CYLATIA.WEBSERVICES/WSGATEWAY/*.DSP
		Dim filePath As String = context.Request.FilePath
		Dim extension As String = System.Web.VirtualPathUtility.GetExtension(filePath)

		If ((filePath.ToUpper.Contains("WEBSERVICES") And (extension.ToUpper.Contains(".ASMX")))) Then
			Return True
		End If

		Return False
	End Function



	Public Shared Function ShutdownAppDomain() As Boolean
		Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "ActiveSync Shutdown App Domain", Nothing, "") = 1
	End Function


	Public Function WebServicesEnabled() As Boolean
		Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Administration", "Web Services", Nothing, "") = 1
	End Function

	Private Shared Function GetLogDirectory() As String
		If String.IsNullOrEmpty(LogDirectory) Then
			LogDirectory = modConfig.GetLoggingDirectory() & "\" & "IIS"
			System.IO.Directory.CreateDirectory(LogDirectory)
		End If
		Return LogDirectory
	End Function

	Public Shared Function GetLogFileName() As String
		Return "HTTP-" & DateTime.UtcNow.ToString("yyyy-MM-dd") & "(" & System.Diagnostics.Process.GetCurrentProcess.Id & ").log"
	End Function

	Public Shared Function TryRollover(ByRef ActivityWriter As AdapterBase.ActivityWriter) As String
		Dim Rollover As String = CStr(False)
		Try
			If ActivityWriter Is Nothing Then
				ActivityWriter = New AdapterBase.ActivityWriter
			End If

			Dim NewLogFileName As String = GetLogFileName()
			If (String.IsNullOrEmpty(ActiveLogFileName) OrElse ActiveLogFileName <> NewLogFileName) Then
				ActivityWriter.CloseWriter()

				ActiveLogFileName = NewLogFileName
				Dim NewWriter As New FileStream(GetLogDirectory() & "\" & ActiveLogFileName, FileMode.OpenOrCreate)
				ActivityWriter.SetWriter(NewWriter)
				Rollover = CStr(True)
			End If
		Catch ex As Exception
			Rollover = CStr(False)
		End Try
		Return Rollover
	End Function

	''' <summary>
	''' Attaches a journal writer to this process only if debugging is enabled.
	'''  The registry monitor classes in ME.Configuration need to be modified to call a 
	'''  public method on the IISModule to both force a rollover and assign a new writer
	'''  This method may be best placed in the ME.Configuration.Providers.Settings as it 
	'''  is a general ASP.NET module requirement, regardless of ME service, SMTP, IMAP, etc
	''' </summary>
	''' <remarks></remarks>
	Private Shared Sub ConfigureJournalWriter()
		If IISDebugWriter.DebugEnabled() Then
			MEIISModule.TryRollover(ActivityWriter)
		End If
	End Sub

	Public Shared Function AuthenticateUser(ByRef UserCredentials As Providers.Login.UserDetails, ByVal sPassword As String, Optional ByVal sAccountTypeFilter As String = "SYSADMIN") As Providers.Login.ValidationResult
		Dim oResult = Providers.Login.ValidationResult.Failure
		If (ProviderPlatform.GetValue = 0) Then
			Using oLogin As New Login
				oLogin.UserName = UserCredentials.UserName
				oLogin.Account = UserCredentials.Account
				oLogin.Password = sPassword
				oLogin.Rights = sAccountTypeFilter
				oLogin.Status = modEnum.LoginStatus.Enabled
				oLogin.Description = ""
				oLogin.LastAttempt = DBAction.Ignore
				oLogin.LastSuccessfulLogin = DBAction.Ignore
				oLogin.LoginAttempts = DBAction.Ignore

				Dim lRet = oLogin.GetLogin()

				If lRet = modEnum.ExecutionStatus.Success Then
					'
					' User record located, now check password
					UserCredentials.UserName = oLogin.UserName
					UserCredentials.Account = oLogin.Account
					UserCredentials.Rights = oLogin.Rights

					If (oLogin.Password = sPassword) Then
						'
						' Password matches, now check filter
						'
						If Not String.IsNullOrEmpty(sAccountTypeFilter) Then
							If UserCredentials.Rights = "SYSADMIN" Then
								oResult = Providers.Login.ValidationResult.Success
							Else
								'
								' Filter does not match this account type
								oResult = Providers.Login.ValidationResult.Failure
							End If
						Else
							'
							' No Filter
							oResult = Providers.Login.ValidationResult.Success
						End If
					Else
						'
						' Incorrect password
						Exit Function
					End If
				Else
					' login not found
					oResult = Providers.Login.ValidationResult.Failure
				End If
			End Using
		Else ' PROVIDER_PLATFORM_SQL
			Using oLogin As New Providers.Login(Nothing, Nothing) With {.UseCache = True}
				ConfigureJournalWriter()
				oLogin.SetActivityWriter(ActivityWriter, IISDebugWriter.GetDebugLogLevel())
				oResult = oLogin.Validate(UserCredentials, sPassword)
				If oResult <> Providers.Login.ValidationResult.Success Then
					'
					' Credentials may be valid but rejected to add in debugging later
					Dim oEx = oLogin.GetLastError
					If Not oEx Is Nothing Then
						IISDebugWriter.WriteDebugString(oEx.ToString, "IHttpModule")
					End If
				End If
			End Using
		End If
		Return oResult
	End Function

	Public Shared Function GetSourceIPAddress(ByRef oRequest As HttpRequest) As String
		Dim strIPAddress As String = ""
		Try
			If Not oRequest Is Nothing Then
				strIPAddress = oRequest.ServerVariables("REMOTE_ADDR")
			End If
		Catch ex As Exception
			strIPAddress = ""
		End Try
		Return strIPAddress
	End Function

	Public Shared Function GetWebProtocol(ByRef oRequest As HttpRequest) As WebProtocol
		Dim oProtocol As WebProtocol
		If Not oRequest Is Nothing Then
			Dim path = oRequest.Path.ToLowerInvariant
			If AsyncHttpRequest.URLStartsWith(path, "/ews") Then
				oProtocol = WebProtocol.EWS
			ElseIf AsyncHttpRequest.URLMatches(path, "/microsoft-server-activesync") Then
				oProtocol = WebProtocol.EAS
			Else
				If AsyncHttpRequest.URLMatches(oRequest.Url.AbsolutePath, "/mapi/") Then
					oProtocol = WebProtocol.MAPI
				Else
					If AsyncHttpRequest.URLMatches(oRequest.Url.AbsolutePath, "/remoteadmin") Then
						oProtocol = WebProtocol.Remote
					Else
						oProtocol = WebProtocol.Unspecified
					End If
				End If
			End If
		End If
		Return oProtocol
	End Function

	' Validates a basic authorisation string 
	'	CylaTia.Web.IIS.MEIISModule.ValidHTTPCredentials("Basic " & Convert_Base64(Username | Domain & ":" & sPassword), Nothing, "")
	Public Shared Function ValidHTTPCredentials(ByVal HTTPCredentials As String, _
	Optional ByRef oRequest As HttpRequest = Nothing, _
	Optional ByVal sAccountRightsFilter As String = "SYSADMIN", _
	Optional ByRef UserCredentials As Providers.Login.UserDetails = Nothing _
	) _
	As Providers.Login.ValidationResult
		Dim aHTTPCredentials() As String
		Dim strIPAddress As String
		strIPAddress = GetSourceIPAddress(oRequest)

		Dim oResult = Providers.Login.ValidationResult.Failure

		' http://en.wikipedia.org/wiki/Basic_Access_Authentication
		aHTTPCredentials = Split(HTTPCredentials, " ")

		Try
			Dim decodedCredentials As String
			Dim decodedComponents() As String
			Dim components As GroupCollection

			Dim password As String
			Dim username As String
			Dim domain As String = ""

			If aHTTPCredentials(0) = "Basic" Then

				decodedCredentials = System.Text.Encoding.UTF8.GetString( _
				 System.Convert.FromBase64String(aHTTPCredentials(1)))

				decodedComponents = decodedCredentials.Split(New Char() {":"c}, 2) 'limit results by 2 for instances of multiple ':' in the credential string. For example password = password:1234.

				username = decodedComponents(0)
				password = decodedComponents(1)

				' check for domain as part of username 

				' Find the domain part of the username by stripping the extension off (Dodgy?!)
				' Optionally there is a revision where the domain is validated against an authorative source.
				Dim dmatch As Match = _
				 Regex.Match(username, "(?<first>.*?)(?<delimiter>[\\@/])(?<last>.*?)$", RegexOptions.Singleline)

				' If success yes....
				components = dmatch.Groups
				If (components.Count >= 3) Then

					' Second condition different format
					' domain is only set when there is wc match and that too when it has "/" and "\" after "(?<delimiter>[\\@/])"
					' CHECK meisiiputil.vb

					' Scan the components starting at end for delimiters
					If (components("delimiter").Value = "/") Or (components("delimiter").Value = "\") Then
						username = components("last").Value
						domain = components("first").Value
					Else
						username = components("first").Value
						domain = components("last").Value
					End If
				Else
					' No domain logic with username only
					' User wants any valid credential to work in anydomain

					If components.Count = 1 Then
						If (Not String.IsNullOrEmpty(username)) Then
							If (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Default Account Enabled", Nothing, "") = 1) Then
								domain = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Default Account", "", "")
							End If
						End If
					End If
				End If

				' Bit of a mess with the domain check component of the credentials
				' At this point we have varying vestiges of the authentication taking place somewhere in the modules, app pools, protocols, SYSAM, webroot etc 

				If ((Not String.IsNullOrEmpty(domain)) _
					And (Not String.IsNullOrEmpty(username)) _
					And (Not String.IsNullOrEmpty(password))) Then

					If (UserCredentials Is Nothing) Then
						UserCredentials = New Providers.Login.UserDetails()
					End If

					If (domain.Contains(".")) Then
						If (ResolveDomainAccount.GetValue <> 0) Then
							Using oDomain As New Providers.Domain(Nothing, Nothing) With {.UseCache = True}

								' WARNING WARNING WARNING 
								' Filtered operations against a DBRow object returns the FIRST matched DBRowObject.
								' Need to be sure that filters for find matched more then 1 row
								' Find the account associated with this domain and adjust accordingly
								Try
									oDomain.AddFilter(Providers.Schemas.SMTPDomainColumns.Domain, domain)
									oDomain.AddFilter(Providers.Schemas.SMTPDomainColumns.DomainEnabled, modEnum.MailDomainStatus.Enabled)
									If (oDomain.FindFirst(Nothing)) Then
										Dim strEntry As String
										strEntry = oDomain.GetProperty(Providers.Schemas.SMTPDomainColumns.AccountName)

										If (Not String.IsNullOrEmpty(strEntry)) Then
											UserCredentials.Account = strEntry

										Else
											UserCredentials.Account = domain
										End If
									Else
										UserCredentials.Account = domain
									End If

								Catch ex As Exception
									UserCredentials.Account = domain
								Finally
									oDomain.Close()
								End Try

							End Using
						Else
							UserCredentials.Account = domain
						End If
					Else
						UserCredentials.Account = domain
					End If

					' Check for postoffice delimiter
					' This was added in context of CylaTia/Remote service where users are rendered with multiple mailboxes
					Dim asUsernamePostOfficeParts As String() = username.Split("|"c)
					Dim usernamePostOffice As String = String.Empty
					If (asUsernamePostOfficeParts.Length() > 1) Then
						UserCredentials.UserName = asUsernamePostOfficeParts(0) & "@" & UserCredentials.Account
						usernamePostOffice = asUsernamePostOfficeParts(0)
					Else
						UserCredentials.UserName = username & "@" & UserCredentials.Account
					End If

					' Set the rights filter (finally)
					UserCredentials.Rights = sAccountRightsFilter

					' Authentication will report the ValidationResult
					' so just pass this back out to the context handler
					oResult = AuthenticateUser(UserCredentials, password, sAccountRightsFilter)
					If oResult = Providers.Login.ValidationResult.Success Then
						If Not oRequest Is Nothing Then
							Dim country As String = String.Empty
							If Not String.IsNullOrEmpty(strIPAddress) Then
								country = SystemOption.GetCountryCodeByIPAddress(strIPAddress)
							End If
							Dim sourceText As String = "WEBMAIL"
							Dim oProtocol = GetWebProtocol(oRequest)

							modAudit.RecordEntry(domain, username, country, strIPAddress, "Login-HTTP")
							If Not String.IsNullOrEmpty(country) Then
								Dim isDenied As Boolean = (Administration.SystemOption.CountryIsPermitted(country, UserCredentials.Account, username, "Login") = Administration.SystemOption.SystemOptionResult.Denied)
								If Not isDenied AndAlso BlockServicesByCountry.GetValue = 1 Then
									Dim strCountries As String = String.Empty
									Select Case oProtocol
										Case WebProtocol.EWS
											strCountries = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\EWS", "CountryBlock", "", "")
										Case WebProtocol.EAS
											strCountries = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\EAS", "CountryBlock", "", "")
										Case WebProtocol.Remote
											strCountries = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\Remote", "CountryBlock", "", "")
									End Select
									If Not String.IsNullOrEmpty(strCountries) Then
										Dim aCountryBlockList As List(Of String) = New List(Of String)(strCountries.ToLowerInvariant.Split(","c))
										If aCountryBlockList.Contains(country.ToLowerInvariant) Then
											isDenied = True
										End If
									End If
								End If
								If isDenied Then
									Dim message As String = sourceText & " LOGIN-Access from this region is denied. ClientIP=" & strIPAddress & ", Country=" & country
									modAudit.AuditEntry(modEnum.AuditCode.AuthenticationFailure, domain, username, message, modEnum.AuditContext.CylaTia, modEnum.AuditImportance.Error)
									oResult = Providers.Login.ValidationResult.Failure
								End If
							End If
						End If
					End If


					' disable hack for postoffice delimiter
					If (Not String.IsNullOrEmpty(usernamePostOffice)) Then
						UserCredentials.UserName = username & "@" & UserCredentials.Account
					End If

				Else
					' No password or nonexistent username
				End If
			Else
				' No basic auth
			End If
		Catch ex As Exception
			oResult = Providers.Login.ValidationResult.Failure
		End Try

		Return oResult
	End Function

	' -----------------------------------------
	' HTTP PROCESSING
	' -----------------------------------------
	Private Sub Application_BeginRequest(ByVal source As Object, ByVal e As EventArgs)
		Dim application As HttpApplication = CType(source, HttpApplication)
		Dim context As HttpContext = application.Context
		Dim response = context.Response

		' HANDLERS:
		' - Registry param set to disable new connections
		'	Short circuit processing with gateway timeout
		If (ShuttingDown) Then
			IISDebugWriter.WriteDebugString("Incomming request rejected because IIS Application is in the process of shutting down", "IHttpModule")
			response.Clear()
			response.Buffer = True
			response.Status = "408 Request Timeout"
			response.End()
			Return
		End If

		' WEBSERVICES HANDLER
		' - Scoped to webservices requests
		' -- Check Enabled status, check creds, send 
		If IsWebServicesRequest(context) Then
			If (WebServicesEnabled()) Then
				Dim HTTPCredentials As String
				Dim oRequest = context.Request
				HTTPCredentials = oRequest.Headers("Authorization")
				If Not String.IsNullOrEmpty(HTTPCredentials) Then
					Dim oResult = ValidHTTPCredentials(HTTPCredentials, oRequest, "SYSADMIN")
					If oResult <> Providers.Login.ValidationResult.Success Then
						response.Clear()
						response.Buffer = True
						response.StatusDescription = "Bad Credentials"
						response.Status = "403 Forbidden"
						response.End()
					End If
				Else
					' No creds, request new auth attempt
					response.Clear()
					response.Buffer = True
					response.Status = "401 Unauthorized"
					response.AddHeader("WWW-Authenticate", "Basic Realm=""CylaTia""")
					response.End()
				End If
			Else
				response.Clear()
				response.Buffer = True
				response.StatusDescription = "Service is disabled"
				response.Status = "403 Forbidden"
				response.End()
			End If
		End If
	End Sub

	Public Shared Sub ME_UnInit()
		System.Threading.Interlocked.Decrement(ModuleRefCount)
		If (ModuleRefCount <= 0) Then
			Try
				If PingingThread IsNot Nothing Then
					StopManagedPingingThread()
				End If
				HTTPMailLib_Uninit()
				IISDebugWriter.WriteDebugString("Library Dispose (Final Instance Disposed)", "IHttpModule")
				'
				' Expicit cleanup of dynamic documentation objects
				EWSConfig.Shutdown()
			Catch ex As Exception
				IISDebugWriter.WriteDebugString("Library Dispose Exception: " & ex.Message, "IHttpModule")
			End Try
			ResetUsageCount()
		Else
			IISDebugWriter.WriteDebugString("Instance Dispose", "IHttpModule")
		End If
	End Sub

	Public Sub Dispose() Implements IHttpModule.Dispose
		SyncLock GetType(MEIISModule)
			ME_UnInit()
		End SyncLock
	End Sub

	Public Class ArgumentHelper

		Public arrArgs() As String
		Public Sub New(ByVal inArgs() As String)
			arrArgs = inArgs
		End Sub

		Public Sub New()

		End Sub

		Public Sub Load()
			arrArgs = System.Environment.GetCommandLineArgs
		End Sub

		Public Function GetArgValue(ByVal sArg As String) As String
			Dim strRet As String = String.Empty
			Try
				Dim i As Integer

				For i = 0 To arrArgs.Length - 1
					If arrArgs(i) = sArg Then
						strRet = arrArgs(i + 1)
						Exit For
					End If
				Next
			Catch ex As Exception
				strRet = String.Empty
			End Try

			Return strRet
		End Function
	End Class

End Class
