Namespace Global.CylaTia.Administration

	Public Module modEnum

		Public Enum LoginStatus
			Disabled = 0
			Enabled = 1
		End Enum

		Public Enum ExecutionStatus
			Success
			NotFound
		End Enum

		Public Enum MailDomainStatus
			Disabled = 0
			Enabled = 1
		End Enum

		Public Enum AuditCode
			AuthenticationFailure
		End Enum

		Public Enum AuditContext
			CylaTia
		End Enum

		Public Enum AuditImportance
			[Error]
		End Enum

	End Module

	''' <summary>
	''' Set on a field of a record object to leave it out of matching and filling.
	''' </summary>
	Public Enum DBAction
		Ignore
	End Enum

End Namespace
