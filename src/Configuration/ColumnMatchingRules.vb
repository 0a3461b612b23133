Imports System.Xml

Namespace Global.CylaTia.Configuration

	''' <summary>
	''' Column names and values, read from a RemoteAdmin request's
	''' &lt;m:param id="Column"&gt;value&lt;/m:param&gt; elements. Column names ignore case.
	''' </summary>
	Public Class ColumnDictionary
		Inherits Dictionary(Of String, String)

		Public Sub New()
			MyBase.New(StringComparer.OrdinalIgnoreCase)
		End Sub

		Public Sub DeSerialize(ByVal Node As XmlNode, ByVal NamespaceManager As XmlNamespaceManager)
			If Not Web.IIS.AsyncHttpRequest.DeSerializeParams(Node, NamespaceManager, Me) Then
				Throw New FormatException("Unreadable " & Node.LocalName)
			End If
		End Sub
	End Class

	''' <summary>
	''' Selects the rows whose columns equal these values, ignoring case.
	''' </summary>
	Public Class ColumnMatchingRules
		Inherits ColumnDictionary
	End Class

	''' <summary>
	''' The values that Add and Edit write.
	''' </summary>
	Public Class ColumnValues
		Inherits ColumnDictionary
	End Class

End Namespace
