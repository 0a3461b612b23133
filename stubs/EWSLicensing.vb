' Stand-in for the licence manager of the server's EWS and ActiveSync services, which asks a
' licence server. It stands for that server and always refuses: no licence is ever active or
' valid, whatever files, settings, date or keys there are.
Imports System.IO

Namespace Global.CylaTia.Protocols.EWSLicensing

	Public Class ProductLicense
		Public LicenseId As String
		Public ProductName As String
		Public IsEvaluation As Boolean
		Public Expiry As DateTime
		Public NextValidationTime As DateTime
		Public LastValidationRequestMessage As String
	End Class

	Public Class LicenseStatus
		Public IsValid As Boolean
		Public Expiry As DateTime
		Public ProductName As String
	End Class

	Public Class ProductLicenseManager
		Public ConfigurationRoot As String
		Public ReadOnly Licenses As New List(Of ProductLicense)

		' The service's name: the last folder of ConfigurationRoot.
		Private ReadOnly Property ProductName As String
			Get
				Return Path.GetFileName(ConfigurationRoot.Replace("\", "/"))
			End Get
		End Property

		''' <summary>
		''' The pool: a licence for each file in ConfigurationRoot.
		''' </summary>
		Public Sub Load()
			Licenses.Clear()
			If Not Directory.Exists(ConfigurationRoot) Then Return
			For Each sFile In Directory.GetFiles(ConfigurationRoot)
				Licenses.Add(New ProductLicense With {.LicenseId = Path.GetFileName(sFile), .ProductName = ProductName})
			Next
		End Sub

		''' <summary>
		''' Never a licence: the licence server refuses each one.
		''' </summary>
		Public Function GetActiveLicense(ByVal Validate As Boolean) As ProductLicense
			If Validate Then Licenses.ForEach(AddressOf ValidateLicenseState)
			Return Nothing
		End Function

		Public Sub ValidateLicenseState(ByVal License As ProductLicense)
			If License IsNot Nothing Then License.LastValidationRequestMessage = "Refused by the licence server"
		End Sub

		Public Function GetLicenseState(ByVal License As ProductLicense) As LicenseStatus
			Return New LicenseStatus With {.IsValid = False, .Expiry = DateTime.MinValue, .ProductName = ProductName}
		End Function
	End Class

End Namespace
