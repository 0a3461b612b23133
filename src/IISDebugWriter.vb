' Writes debug messages to the event log only when a registry flag enables IIS debugging. Both
' settings use -1 as "not yet read", so each is read once per process and later registry changes
' are ignored until restart.
Option Strict On
Option Explicit On

Imports CylaTia.Administration

Public Class IISDebugWriter
	Private Shared DebugEvents As Integer = -1
	Private Shared DebugLogLevel As Integer = -1

	Public Shared Function DebugEnabled() As Boolean
		If DebugEvents = -1 Then
			DebugEvents = CInt(RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "Debug IIS", 0, ""))
		End If

		Return DebugEvents = 1
	End Function

	Public Shared Function GetDebugLogLevel() As Integer
		If DebugLogLevel = -1 Then
			DebugLogLevel = CInt(RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "Debug IIS Level", 0, ""))
		End If

		Return DebugLogLevel
	End Function


	Public Shared Sub WriteDebugString(ByVal Description As String, Optional ByVal Origin As String = "EventResponseHandler")
		If DebugEnabled() Then
			Try
				' Logging failures are swallowed so a debug write never breaks its caller.
				EventLog.WriteEntry("CylaTia", Origin & ":: " & Description)
			Catch ex As Exception

			End Try

		End If

	End Sub

End Class
