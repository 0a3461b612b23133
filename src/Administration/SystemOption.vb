Imports System.Runtime.InteropServices

Namespace Global.CylaTia.Administration

	Public Class SystemOption

		Public Enum SystemOptionResult
			Permitted
			Denied
		End Enum

		Private Declare Ansi Function GeoIP_open Lib "libGeoIP.so.1" (ByVal FileName As String, ByVal Flags As Integer) As IntPtr
		Private Declare Ansi Function GeoIP_country_code_by_addr Lib "libGeoIP.so.1" (ByVal GeoIP As IntPtr, ByVal IPAddress As String) As IntPtr

		Private Const CountryDatabase As String = "/usr/share/GeoIP/GeoIP.dat"
		Private Shared GeoIP As IntPtr = IntPtr.Zero
		Private Shared ReadOnly GeoIPLock As New Object

		''' <summary>
		''' The two-letter country code of an address from the GeoIP country database; "" where it
		''' has none (loopback, private, unknown).
		''' </summary>
		Public Shared Function GetCountryCodeByIPAddress(ByVal IPAddress As String) As String
			SyncLock GeoIPLock
				If GeoIP = IntPtr.Zero Then GeoIP = GeoIP_open(CountryDatabase, 0)
				If GeoIP = IntPtr.Zero Then Return ""

				Dim pCode As IntPtr = GeoIP_country_code_by_addr(GeoIP, IPAddress)
				If pCode = IntPtr.Zero Then Return ""
				Return Marshal.PtrToStringAnsi(pCode)
			End SyncLock
		End Function

		''' <summary>
		''' Denied where Country stands in the comma-separated "CountryBlock" list of
		''' SOFTWARE\CylaTia\CylaTia\Services\Context (for example Services\Login).
		''' </summary>
		Public Shared Function CountryIsPermitted(ByVal Country As String, ByVal Account As String, ByVal UserName As String, ByVal Context As String) As SystemOptionResult
			Dim sDenied As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\" & Context, "CountryBlock", "", "")

			If Array.IndexOf(sDenied.ToLowerInvariant.Split(","c), Country.ToLowerInvariant) >= 0 Then
				Return SystemOptionResult.Denied
			End If
			Return SystemOptionResult.Permitted
		End Function

	End Class

End Namespace
