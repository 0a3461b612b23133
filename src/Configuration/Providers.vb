Namespace Global.CylaTia.Configuration.Providers

	''' <summary>
	''' Checks credentials against the Login table, which stays open until Dispose.
	''' </summary>
	Public Class Login
		Implements IDisposable

		Public Enum ValidationResult
			Failure = 0
			Success = 1
		End Enum

		Public Class UserDetails
			Public UserName As String
			Public Account As String
			Public Rights As String
		End Class

		''' <summary>
		''' Read only when the adapter is first created. The adapter is read-only, so with UseCache
		''' set it shares the cached table for as long as the file stays unchanged.
		''' </summary>
		Public UseCache As Boolean

		Private ReadOnly Server As String
		Private Writer As AdapterBase.ActivityWriter
		Private LogLevel As Integer
		Private Adapter As AdapterBase
		''' <summary>
		''' Cleared at the start of each Validate and set to the exception behind a Failure.
		''' </summary>
		Private LastError As Exception

		Public Sub New(ByVal Server As String, ByVal Writer As AdapterBase.ActivityWriter)
			Me.Server = Server
			Me.Writer = Writer
		End Sub

		''' <summary>
		''' Level and Writer reach the adapter only when Validate first creates it, so call this
		''' before the first Validate.
		''' </summary>
		Public Sub SetActivityWriter(ByVal Writer As AdapterBase.ActivityWriter, ByVal Level As Integer)
			Me.Writer = Writer
			LogLevel = Level
		End Sub

		Public Function GetLastError() As Exception
			Return LastError
		End Function

		''' <summary>
		''' Success where the login of User's UserName and Account has Password, is enabled and
		''' has the rights that User.Rights names ("" is any); User.Rights then holds its rights.
		''' GetLastError tells why a login failed.
		''' </summary>
		Public Function Validate(ByRef User As UserDetails, ByVal Password As String) As ValidationResult
			Try
				LastError = Nothing
				' The table is opened once and then kept. Later changes to Login.tsv are not seen
				' until Dispose drops the adapter.
				If Adapter Is Nothing Then
					Adapter = AdapterBase.GetAdapter(Configuration.Schemas.Tables.Login, Nothing, AdapterBase.AdapterAccess.ReadOnly, Server, Writer)
					Adapter.EventLogDetail = LogLevel
					If Not Adapter.Open(UseCache) Then Throw Adapter.LastError
				End If

				' User name and account match ignoring case, and the first matching row wins. A
				' Nothing name or account matches no row, because every stored value is at least
				' "".
				Dim oRow As Dictionary(Of String, String) = Adapter.GetTableView(New ColumnMatchingRules From {{"UserName", User.UserName}, {"Account", User.Account}}).Rows.FirstOrDefault
				If oRow Is Nothing Then Throw New UnauthorizedAccessException("No login " & User.UserName & " in " & User.Account)
				' The checks run in the order existence, password, status, rights. Each throws its
				' own message, which ends up in LastError and in the journal.
				If oRow("Password") <> Password Then Throw New UnauthorizedAccessException("Wrong password for " & User.UserName)
				' Status is stored as text, so only the exact string "1" counts as enabled.
				If oRow("Status") <> CInt(Administration.LoginStatus.Enabled).ToString Then Throw New UnauthorizedAccessException(User.UserName & " is not enabled")
				' Rights are compared as one whole string, not as a list. For example, "SYSADMIN"
				' required against a row holding "USER" fails.
				If Not String.IsNullOrEmpty(User.Rights) AndAlso oRow("Rights") <> User.Rights Then
					Throw New UnauthorizedAccessException(User.UserName & " does not have " & User.Rights & " rights")
				End If

				' User is ByRef. On success its Rights becomes the row's value, for example "" in
				' and "SYSADMIN" out. On failure User is left unchanged.
				User.Rights = oRow("Rights")
				Return ValidationResult.Success
			Catch ex As Exception
				LastError = ex
				If Adapter IsNot Nothing Then Adapter.AddJournalEntry("Login refused: " & ex.Message, EventSeverity.Warning)
				Return ValidationResult.Failure
			End Try
		End Function

		''' <summary>
		''' Clearing the reference makes the next Validate reopen and reread the table.
		''' </summary>
		Public Sub Dispose() Implements IDisposable.Dispose
			If Adapter IsNot Nothing Then Adapter.Close()
			Adapter = Nothing
		End Sub

	End Class

	''' <summary>
	''' Finds a row of the SMTPDomain table by filters.
	''' </summary>
	Public Class Domain
		Implements IDisposable

		Public UseCache As Boolean

		Private ReadOnly Server As String
		Private ReadOnly Writer As AdapterBase.ActivityWriter
		''' <summary>
		''' Keys ignore case, so a second AddFilter on the same column replaces the first value.
		''' </summary>
		Private ReadOnly Filters As New ColumnMatchingRules
		Private Adapter As AdapterBase
		Private Row As Dictionary(Of String, String)

		Public Sub New(ByVal Server As String, ByVal Writer As AdapterBase.ActivityWriter)
			Me.Server = Server
			Me.Writer = Writer
		End Sub

		Public Sub AddFilter(ByVal Column As Schemas.SMTPDomainColumns, ByVal Value As String)
			Filters(Column.ToString) = Value
		End Sub

		''' <summary>
		''' Finds the first row that matches every filter, or Rules in their place where given.
		''' </summary>
		Public Function FindFirst(ByVal Rules As ColumnMatchingRules) As Boolean
			If Adapter Is Nothing Then
				Adapter = AdapterBase.GetAdapter(Configuration.Schemas.Tables.SMTPDomain, Nothing, AdapterBase.AdapterAccess.ReadOnly, Server, Writer)
				If Not Adapter.Open(UseCache) Then Throw Adapter.LastError
			End If

			' Rules replace Filters entirely rather than adding to them. With no filters at all,
			' every row matches and the first row of the table is returned.
			Row = Adapter.GetTableView(If(Rules, Filters)).Rows.FirstOrDefault
			Return Row IsNot Nothing
		End Function

		''' <summary>
		''' Reads the row found by the last successful FindFirst.
		''' </summary>
		Public Function GetProperty(ByVal Column As Schemas.SMTPDomainColumns) As String
			Return Row(Column.ToString)
		End Function

		''' <summary>
		''' Resetting both fields makes the next FindFirst reopen the table.
		''' </summary>
		Public Sub Close()
			If Adapter IsNot Nothing Then Adapter.Close()
			Adapter = Nothing
			Row = Nothing
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			Close()
		End Sub

	End Class

End Namespace
