Imports System.Xml

Public Class DBTableList
	Inherits KeyedCollection

	''' <summary>
	''' A Nothing table is ignored and Nothing is returned. The key is the table name exactly as
	''' stored.
	''' </summary>
	Public Shadows Function Add(ByVal rzTable As DBTable) As DBTable

		If (rzTable Is Nothing) Then Return Nothing

		Return Add(rzTable, rzTable.Name)

	End Function

	Public Shadows Function Add(ByVal rzTable As DBTable, ByVal rstrKey As String) As DBTable
		If (rzTable Is Nothing) Then Return Nothing

		MyBase.Add(rzTable, rstrKey)

		Return rzTable
	End Function

	Default Public Shadows ReadOnly Property Item(ByVal rintIndex As Integer) As DBTable
		Get
			Return CType(MyBase.Item(rintIndex), DBTable)
		End Get
	End Property

	Default Public Shadows ReadOnly Property Item(ByVal rstrKey As String) As DBTable
		Get
			Return CType(MyBase.Item(rstrKey), DBTable)
		End Get
	End Property

	''' <summary>
	''' Names that are not found come back as Nothing, which Add ignores, so they are dropped from
	''' the result.
	''' </summary>
	Public ReadOnly Property GetTablesWithTableNames(ByVal rzTableNames As Strings) As DBTableList
		Get
			Dim zDbtl As New DBTableList
			For Each strTableName As String In rzTableNames
				zDbtl.Add(GetTableWithTableName(strTableName))
			Next

			Return zDbtl
		End Get
	End Property

	''' <summary>
	'''	Get table by its Table name.
	''' </summary>
	''' <param name="rstrTableName">e.g. CM_LANGUAGE</param>
	''' <returns>Returns Nothing (Null) if not found</returns>
	Public ReadOnly Property GetTableWithTableName(ByVal rstrTableName As String) As DBTable
		Get
			For Each zTable As DBTable In Me
				If (zTable.Name.ToUpper() = rstrTableName.ToUpper) Then
					Return zTable
				End If
			Next
			Return Nothing
		End Get
	End Property

#Region "Sort"

	Public ReadOnly Property TableNamesToStrings() As Strings
		Get
			Dim zReturn As New Strings

			' Write table names to string
			For Each zTable As DBTable In Me
				zReturn.Add(zTable.Name)
			Next

			' SORT string list
			zReturn.Sort()

			Return zReturn
		End Get
	End Property

	''' <summary>
	''' Builds a new list in the order of the sorted names. The tables themselves are shared with
	''' this list.
	''' </summary>
	Public ReadOnly Property SortedByTableName() As DBTableList
		Get
			Dim zUsedTablesSortedByTableName As New DBTableList

			'	Get sorted table names
			Dim arrstrTableNames As Strings = TableNamesToStrings()

			'	Use sorted table names to sort tables
			For Each strTableName As String In arrstrTableNames
				Dim zDbt As DBTable = GetTableWithTableName(strTableName)
				zUsedTablesSortedByTableName.Add(zDbt)
			Next

			Return zUsedTablesSortedByTableName
		End Get

	End Property

#End Region

#Region "Export"

	Public Overrides Function ToString() As String
		Return ToXML().OuterXml
	End Function

	''' <summary>
	''' Returns a complete schema XML document
	''' with the tables in this list populating the TABLES section
	''' </summary>
	Public Function ToXML() As XmlDocument

		' Create a dummy schema object filled with this list of tables
		Dim zSchema As New DBSchema(New SchemaLevel("0.0.0"))
		For Each zTable As Dbtable In Me
			zSchema.Tables.Add(zTable)
		Next

		Return zSchema.ToXML()
	End Function

	''' <summary>
	''' Writes the object's properties as XML to the specified writer
	''' </summary>
	''' <param name="rzXmltw">An initiated text writer that is either already in or ready for the root element</param>
	Public Sub ToXML(ByVal rzXmltw As XmlTextWriter)

		For Each zDBTable As DBTable In SortedByTableName
			zDBTable.ToXML(rzXmltw)
		Next

	End Sub

#End Region

End Class
