Imports CylaTia.Configuration

Namespace Global.CylaTia.Administration

	''' <summary>
	''' A row of the Login table. GetLogin keeps the table open until Dispose.
	''' </summary>
	Public Class Login
		Implements IDisposable

		Public UserName As String
		Public Account As String
		Public Password As String
		Public Rights As String
		Public Status As LoginStatus
		Public Description As String
		Public LastAttempt As Object
		Public LastSuccessfulLogin As Object
		Public LoginAttempts As Object

		Private Adapter As AdapterBase

		''' <summary>
		''' Finds the login by UserName and Account among those with Status, and fills Password,
		''' Rights and each of LastAttempt, LastSuccessfulLogin and LoginAttempts that is not
		''' DBAction.Ignore from it.
		''' </summary>
		Public Function GetLogin() As ExecutionStatus
			Dim oRules As New ColumnMatchingRules From {{"UserName", UserName}, {"Account", Account}, {"Status", CInt(Status).ToString}}

			Adapter = AdapterBase.GetAdapter(Schemas.Tables.Login, oRules, AdapterBase.AdapterAccess.ReadOnly, "", Nothing)
			If Not Adapter.Open(True) Then Throw Adapter.LastError

			Dim oRow As Dictionary(Of String, String) = Adapter.GetTableView(oRules).Rows.FirstOrDefault
			If oRow Is Nothing Then Return ExecutionStatus.NotFound

			Password = oRow("Password")
			Rights = oRow("Rights")
			If Not TypeOf LastAttempt Is DBAction Then LastAttempt = oRow("LastAttempt")
			If Not TypeOf LastSuccessfulLogin Is DBAction Then LastSuccessfulLogin = oRow("LastSuccessfulLogin")
			If Not TypeOf LoginAttempts Is DBAction Then LoginAttempts = oRow("LoginAttempts")
			Return ExecutionStatus.Success
		End Function

		Public Sub Dispose() Implements IDisposable.Dispose
			If Adapter IsNot Nothing Then Adapter.Close()
		End Sub

	End Class

End Namespace
