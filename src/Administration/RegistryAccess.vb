Imports Microsoft.Win32

Namespace Global.CylaTia.Administration

	''' <summary>
	''' Reads settings from HKEY_LOCAL_MACHINE\Key. Each read opens the key afresh, so a change
	''' is seen at once. Server "" is this machine. Reads are made one at a time: Mono's registry
	''' store sometimes misses a value that two threads read at once.
	''' </summary>
	Public Class RegistryAccess

		Private Shared ReadOnly RegistryLock As New Object

		Private Shared Function GetRegistryValue(ByVal Key As String, ByVal ValueName As String, ByVal Server As String) As Object
			Dim oHive As RegistryKey = Registry.LocalMachine
			If Not String.IsNullOrEmpty(Server) Then oHive = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, Server)

			SyncLock RegistryLock
				Using oKey As RegistryKey = oHive.OpenSubKey(Key)
					If oKey Is Nothing Then Return Nothing
					Return oKey.GetValue(ValueName)
				End Using
			End SyncLock
		End Function

		Public Shared Function GetRegistryLong(ByVal Key As String, ByVal ValueName As String, ByVal DefaultValue As Long, ByVal Server As String) As Long
			Dim oValue As Object = GetRegistryValue(Key, ValueName, Server)
			If oValue Is Nothing Then Return DefaultValue
			Return CLng(oValue)
		End Function

		Public Shared Function GetRegistryString(ByVal Key As String, ByVal ValueName As String, ByVal DefaultValue As String, ByVal Server As String) As String
			Dim oValue As Object = GetRegistryValue(Key, ValueName, Server)
			If oValue Is Nothing Then Return DefaultValue
			Return CStr(oValue)
		End Function

	End Class

End Namespace
