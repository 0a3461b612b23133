Imports System.IO
Imports System.Xml

Namespace Global.CylaTia.Configuration

	''' <summary>
	''' The table store. Each configuration table is one tab-separated file, Name.tsv, in the
	''' config root: its first line names the columns, each further line is a row. A table with no
	''' file yet starts as the empty table shipped in this assembly (Configuration\Tables).
	''' </summary>
	Public Class AdapterBase

		Public Enum AdapterAccess
			[ReadOnly]
			ReadWrite
		End Enum

		Public Enum SerialisationFormat
			Xml
		End Enum

		''' <summary>
		''' The rows of a table, each a column to value dictionary.
		''' </summary>
		Public Class ValueTable
			Public Name As String
			Public Columns() As String
			Public Rows As New List(Of Dictionary(Of String, String))

			''' <summary>
			''' The rows as &lt;Name&gt;&lt;Row&gt;&lt;Column&gt;value&lt;/Column&gt;...&lt;/Row&gt;&lt;/Name&gt;,
			''' the root named RootElementName where that is not "".
			''' </summary>
			Public Function Serialise(ByVal Format As SerialisationFormat, ByVal RootElementName As String) As String
				Dim oText As New StringWriter
				Using oXml As XmlWriter = XmlWriter.Create(oText, New XmlWriterSettings With {.OmitXmlDeclaration = True})
					oXml.WriteStartElement(If(String.IsNullOrEmpty(RootElementName), Name, RootElementName))
					For Each oRow In Rows
						oXml.WriteStartElement("Row")
						For Each sColumn In Columns
							oXml.WriteElementString(sColumn, oRow(sColumn))
						Next
						oXml.WriteEndElement()
					Next
					oXml.WriteEndElement()
				End Using
				Return oText.ToString
			End Function
		End Class

		''' <summary>
		''' Writes timestamped lines to a stream, at its end.
		''' </summary>
		Public Class ActivityWriter
			Private Writer As StreamWriter
			Private ReadOnly WriterLock As New Object

			Public Sub SetWriter(ByVal Stream As Stream)
				SyncLock WriterLock
					CloseWriter()
					Stream.Seek(0, SeekOrigin.End)
					Writer = New StreamWriter(Stream)
				End SyncLock
			End Sub

			Public Sub CloseWriter()
				SyncLock WriterLock
					If Writer IsNot Nothing Then Writer.Close()
					Writer = Nothing
				End SyncLock
			End Sub

			Public Sub Write(ByVal Message As String, ByVal Flush As Boolean)
				SyncLock WriterLock
					If Writer Is Nothing Then Return
					Writer.WriteLine(DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & Message)
					If Flush Then Writer.Flush()
				End SyncLock
			End Sub
		End Class

		' Tables read by read-only adapters with UseCache, kept while their file is unchanged.
		Private Shared ReadOnly TableCache As New Dictionary(Of String, Tuple(Of DateTime, ValueTable))

		Public EventLogDetail As Integer
		Public LastError As Exception

		Private Table As Schemas.Tables
		Private Scope As ColumnMatchingRules
		Private Access As AdapterAccess
		Private ConfigRoot As String
		Private Writer As ActivityWriter
		Private Data As ValueTable

		Private ReadOnly Property TablePath As String
			Get
				Return ConfigRoot & "\" & Table.ToString & ".tsv"
			End Get
		End Property

		''' <summary>
		''' An adapter on Table; Scope is the rows that GetNamedPropertyAsString reads.
		''' </summary>
		Public Shared Function GetAdapter(ByVal Table As Schemas.Tables, ByVal Scope As ColumnMatchingRules, ByVal Access As AdapterAccess, ByVal Server As String, ByVal Writer As ActivityWriter) As AdapterBase
			Return New AdapterBase With {.Table = Table, .Scope = Scope, .Access = Access, .Writer = Writer, .ConfigRoot = Common.GetConfigRoot(Server)}
		End Function

		''' <summary>
		''' Reads the table, from the cache where UseCache is set on a read-only adapter.
		''' </summary>
		Public Function Open(ByVal UseCache As Boolean) As Boolean
			Return Attempt(Sub()
							   If Not File.Exists(TablePath) Then
								   Directory.CreateDirectory(ConfigRoot)
								   Using oSchema As Stream = GetType(AdapterBase).Assembly.GetManifestResourceStream(Table.ToString & ".tsv"), oFile As Stream = File.Create(TablePath)
									   oSchema.CopyTo(oFile)
								   End Using
							   End If

							   If Not (UseCache AndAlso Access = AdapterAccess.ReadOnly) Then
								   Data = ReadTable()
								   Return
							   End If

							   Dim dtWritten As DateTime = File.GetLastWriteTimeUtc(TablePath)
							   SyncLock TableCache
								   Dim oCached As Tuple(Of DateTime, ValueTable) = Nothing
								   If Not TableCache.TryGetValue(TablePath, oCached) OrElse oCached.Item1 <> dtWritten Then
									   oCached = Tuple.Create(dtWritten, ReadTable())
									   TableCache(TablePath) = oCached
								   End If
								   Data = oCached.Item2
							   End SyncLock
						   End Sub)
		End Function

		Private Function ReadTable() As ValueTable
			Dim asLines() As String = File.ReadAllLines(TablePath)
			Dim oTable As New ValueTable With {.Name = Table.ToString, .Columns = asLines(0).Split(ControlChars.Tab)}

			For Each sLine In asLines.Skip(1).Where(Function(s) s <> "")
				Dim asValues() As String = sLine.Split(ControlChars.Tab)
				Dim oRow As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
				For i = 0 To oTable.Columns.Length - 1
					oRow(oTable.Columns(i)) = If(i < asValues.Length, asValues(i), "")
				Next
				oTable.Rows.Add(oRow)
			Next
			Return oTable
		End Function

		Private Sub SaveTable()
			Dim oLines As New List(Of String) From {String.Join(ControlChars.Tab, Data.Columns)}
			For Each oRow In Data.Rows
				oLines.Add(String.Join(ControlChars.Tab, Data.Columns.Select(Function(c) oRow(c))))
			Next
			File.WriteAllLines(TablePath, oLines)
		End Sub

		Public Sub Close()
			Data = Nothing
		End Sub

		Private Shared Function Matches(ByVal Row As Dictionary(Of String, String), ByVal Rules As ColumnMatchingRules) As Boolean
			Return Rules Is Nothing OrElse Rules.All(Function(r) Row.ContainsKey(r.Key) AndAlso String.Equals(Row(r.Key), r.Value, StringComparison.OrdinalIgnoreCase))
		End Function

		Public Function GetTableView(ByVal Rules As ColumnMatchingRules) As ValueTable
			Return New ValueTable With {.Name = Data.Name, .Columns = Data.Columns, .Rows = Data.Rows.Where(Function(r) Matches(r, Rules)).ToList}
		End Function

		''' <summary>
		''' The named column of the first row in the adapter's scope, else DefaultValue.
		''' </summary>
		Public Function GetNamedPropertyAsString(ByVal Name As String, ByVal DefaultValue As String, ByVal Params As Dictionary(Of String, String)) As String
			If Data Is Nothing AndAlso Not Open(False) Then Return DefaultValue

			Dim oRow As Dictionary(Of String, String) = Data.Rows.FirstOrDefault(Function(r) Matches(r, Scope))
			If oRow Is Nothing OrElse Not oRow.ContainsKey(Name) Then Return DefaultValue
			Return oRow(Name)
		End Function

		Private Shared Sub SetValues(ByVal Row As Dictionary(Of String, String), ByVal Values As ColumnValues)
			For Each oValue In Values
				If Not Row.ContainsKey(oValue.Key) Then Throw New ArgumentException("Unknown column " & oValue.Key)
				If oValue.Value.IndexOfAny({ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
					Throw New ArgumentException("A value may not hold a tab or a line break: " & oValue.Key)
				End If
				Row(oValue.Key) = oValue.Value
			Next
		End Sub

		''' <summary>
		''' Runs Action; LastError holds what made it fail.
		''' </summary>
		Private Function Attempt(ByVal Action As Action) As Boolean
			Try
				LastError = Nothing
				Action()
				Return True
			Catch ex As Exception
				LastError = ex
				Return False
			End Try
		End Function

		''' <summary>
		''' Runs a change on the open table, saving the file where Save is set.
		''' </summary>
		Private Function Change(ByVal Action As Action, ByVal Save As Boolean) As Boolean
			Return Attempt(Sub()
							   If Access <> AdapterAccess.ReadWrite Then Throw New InvalidOperationException(Table.ToString & " is open read-only")
							   Action()
							   If Save Then SaveTable()
						   End Sub)
		End Function

		Public Function Add(ByVal Values As ColumnValues, ByVal Save As Boolean) As Boolean
			Return Change(Sub()
							  Dim oRow As Dictionary(Of String, String) = Data.Columns.ToDictionary(Function(c) c, Function(c) "", StringComparer.OrdinalIgnoreCase)
							  SetValues(oRow, Values)
							  Data.Rows.Add(oRow)
						  End Sub, Save)
		End Function

		Public Function Edit(ByVal Rules As ColumnMatchingRules, ByVal Values As ColumnValues, ByVal Save As Boolean) As Boolean
			Return Change(Sub()
							  For Each oRow In Data.Rows.Where(Function(r) Matches(r, Rules))
								  SetValues(oRow, Values)
							  Next
						  End Sub, Save)
		End Function

		''' <summary>
		''' Deletes the rows that Rules match; with no rules, every row only where AllRows is set.
		''' </summary>
		Public Function Delete(ByVal Rules As ColumnMatchingRules, ByVal AllRows As Boolean, ByVal Save As Boolean) As Boolean
			Return Change(Sub()
							  If (Rules Is Nothing OrElse Rules.Count = 0) AndAlso Not AllRows Then
								  Throw New ArgumentException("No ColumnMatchingRules: nothing is deleted")
							  End If
							  Data.Rows.RemoveAll(Function(r) Matches(r, Rules))
						  End Sub, Save)
		End Function

		Public Sub SetActivityWriter(ByVal Writer As ActivityWriter)
			Me.Writer = Writer
		End Sub

		Public Sub AddJournalEntry(ByVal Message As String, ByVal Severity As EventSeverity)
			If Writer IsNot Nothing Then Writer.Write(Table.ToString & " " & Severity.ToString & ": " & Message, True)
		End Sub

	End Class

End Namespace
