Imports System.IO

Namespace Global.CylaTia.Administration

	''' <summary>
	''' Appends tab-separated lines to Audit.log in the logging directory.
	''' </summary>
	Public Module modAudit

		''' <summary>
		''' Every append in this module takes this lock, so lines written from several threads at
		''' once cannot interleave within Audit.log.
		''' </summary>
		Private ReadOnly AuditLock As New Object

		''' <summary>
		''' Each line is the UTC time in the sortable "u" pattern, a tab, then Fields joined by
		''' tabs, ending in a bare LF. The folder is created on each call, so the log still works
		''' after its directory has been removed.
		''' </summary>
		Private Sub AppendLine(ByVal ParamArray Fields() As String)
			Dim sFolder As String = Configuration.modConfig.GetLoggingDirectory()

			SyncLock AuditLock
				Directory.CreateDirectory(sFolder)
				File.AppendAllText(sFolder & "\Audit.log", DateTime.UtcNow.ToString("u") & vbTab & String.Join(vbTab, Fields) & vbLf)
			End SyncLock
		End Sub

		Public Sub RecordEntry(ByVal Domain As String, ByVal UserName As String, ByVal Country As String, ByVal IPAddress As String, ByVal Action As String)
			AppendLine(Action, Domain, UserName, Country, IPAddress)
		End Sub

		''' <summary>
		''' The fields are written in the order code, context, importance, domain, user, message.
		''' </summary>
		Public Sub AuditEntry(ByVal Code As AuditCode, ByVal Domain As String, ByVal UserName As String, ByVal Message As String, ByVal Context As AuditContext, ByVal Importance As AuditImportance)
			AppendLine(Code.ToString, Context.ToString, Importance.ToString, Domain, UserName, Message)
		End Sub

	End Module

End Namespace
