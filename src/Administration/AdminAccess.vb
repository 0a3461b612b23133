Namespace Global.CylaTia.Administration

	Public Class AdminAccess

		''' <summary>
		''' Whether RemoteAdmin may be used from IPAddress: the comma-separated "Granted Addresses"
		''' of SOFTWARE\CylaTia\CylaTia\Administration, loopback alone where it is unset.
		''' </summary>
		Public Function IPAddressIsGranted(ByVal IPAddress As String) As Boolean
			Dim sGranted As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Administration", "Granted Addresses", "127.0.0.1,::1", "")
			Return Array.IndexOf(sGranted.Split(","c), IPAddress) >= 0
		End Function

	End Class

End Namespace
