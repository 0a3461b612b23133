Namespace Global.CylaTia.Configuration

	Public Class Common

		''' <summary>
		''' The folder that holds the configuration tables: "Config Root" of SOFTWARE\CylaTia\CylaTia.
		''' </summary>
		Public Shared Function GetConfigRoot(ByVal Server As String) As String
			Return Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Config Root", "/var/lib/cylatia", Server)
		End Function

	End Class

	Public Module modConfig

		''' <summary>
		''' The folder for logs: "Logging Directory" of SOFTWARE\CylaTia\CylaTia.
		''' </summary>
		Public Function GetLoggingDirectory() As String
			Return Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Logging Directory", "/var/log/cylatia", "")
		End Function

	End Module

	Public Enum EventSeverity
		Warning
	End Enum

End Namespace

Namespace Global.CylaTia.Configuration.Schemas

	''' <summary>
	''' The configuration tables, each kept in Name.tsv under the config root.
	''' </summary>
	Public Enum Tables
		Login
		SMTPDomain
	End Enum

End Namespace

Namespace Global.CylaTia.Configuration.Providers.Schemas

	Public Enum SMTPDomainColumns
		Domain
		DomainEnabled
		AccountName
	End Enum

End Namespace

Namespace Global.CylaTia.Configuration.Providers.Settings

	''' <summary>
	''' A registry setting that is read again at each GetValue, so that a change is seen without
	''' a restart.
	''' </summary>
	Public Class MonitoredRegistryValue
		Private ReadOnly Key As String
		Private ReadOnly ValueName As String
		Private ReadOnly DefaultValue As Long

		Public Sub New(ByVal Key As String, ByVal ValueName As String, ByVal DefaultValue As Long)
			Me.Key = Key
			Me.ValueName = ValueName
			Me.DefaultValue = DefaultValue
		End Sub

		Public Function GetValue() As Long
			Return Administration.RegistryAccess.GetRegistryLong(Key, ValueName, DefaultValue, "")
		End Function
	End Class

End Namespace
