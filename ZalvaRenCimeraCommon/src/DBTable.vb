Imports ZalvaRen.Utilities
Imports System.Xml

''' <summary>
''' Stores all table-level info. Should only be referenced by DBSchema
''' </summary>
Public Class DBTable

#Region "Constructor"

	''' <summary>
	''' The name is trimmed, and a Nothing name throws.
	''' </summary>
	Public Sub New(ByVal rstrName As String)
		Name = rstrName.Trim
	End Sub

#End Region

#Region "Constructor Params"

	Public Name As String
	Public Columns As New DBColumnList
	Public Indexes As New DBIndexList

	' This does not have to be set. It is used to give tables a special identity
	' The client program may use this to categorize or subgroup tables without having to create
	' new special base classes for them.
	Public Key As String

#End Region

#Region "Imports"

	''' <summary>
	''' The node needs a Name attribute and both Columns and Indexes child elements. If either
	''' element is absent, SelectSingleNode returns Nothing and the loop throws.
	''' </summary>
	Public Sub New(ByVal rzTableNode As XmlNode)
		Me.New(rzTableNode.Attributes("Name").Value)

		For Each zColumnNode As XmlNode In rzTableNode.SelectSingleNode("Columns").ChildNodes
			Columns.Add(New DBColumn(zColumnNode))
		Next

		For Each zIndexNode As XmlNode In rzTableNode.SelectSingleNode("Indexes").ChildNodes
			Indexes.Add(New DBIndex(zIndexNode))
		Next

	End Sub

#End Region

#Region "Indexes"

	''' <summary>
	''' Returns the first primary index found, or Nothing when there is none.
	''' </summary>
	Public Function GetPrimaryIndex() As DBIndex
		For Each zIndex As DBindex In Indexes
			If (zIndex.IsPrimary) Then
				Return zIndex
			End If
		Next zIndex
		Return Nothing
	End Function

	Public Function GetUniqueIndexList(ByVal rblnIncludePrimary As Boolean) As DBIndexList
		Dim zUniqueIndexes As New DBIndexList
		For Each zIndex As DBindex In Indexes
			If (zIndex.IsUnique) Then
				If (rblnIncludePrimary OrElse Not zIndex.IsPrimary) Then
					zUniqueIndexes.Add(zIndex)
				End If
			End If
		Next zIndex
		Return zUniqueIndexes
	End Function

	''' <summary>
	''' The index name comes from the column's stored Name, not the key. With the prefix, table "T"
	''' and column "C" give "T_C". When the column is absent, Nothing is returned and no index is
	''' added.
	''' </summary>
	Public Function AddIndexForColumn(ByVal rstrColumnKey As String, ByVal rblnPrefixWithTableName As Boolean, ByVal rblnIsPrimary As Boolean, ByVal rblnIsUnique As Boolean, ByVal rblnIsClustered As Boolean) As DBIndex

		' Returns NULL if the column does not exist

		If (Not Columns.Exists(rstrColumnKey)) Then
			Return Nothing
		End If

		Dim zColumn As DBColumn = Columns(rstrColumnKey)
		Dim strIndexName As String = zColumn.Name
		If (rblnPrefixWithTableName) Then
			strIndexName = Name & "_" & strIndexName
		End If

		Dim zIndex As New DBIndex(strIndexName, rblnIsPrimary, rblnIsUnique, rblnIsClustered)
		zIndex.Columns.Add(New DBIndexColumn(zColumn.Name, True))
		Indexes.Add(zIndex)

		Return zIndex

	End Function

	Public Function AddIndexForColumn(ByVal rstrColumnKey As String, ByVal rblnIsPrimary As Boolean, ByVal rblnIsUnique As Boolean, ByVal rblnIsClustered As Boolean) As DBIndex
		Return AddIndexForColumn(rstrColumnKey, False, rblnIsPrimary, rblnIsUnique, rblnIsClustered)
	End Function

	''' <summary>
	''' Keys that are not found are skipped. The index is still added even if none of the keys
	''' matched.
	''' </summary>
	Public Function AddIndexForColumns(ByVal rstrIndexName As String, ByVal rzColumnKeys As Strings, ByVal rblnIsPrimary As Boolean, ByVal rblnIsUnique As Boolean, ByVal rblnIsClustered As Boolean) As DBIndex
		Dim zIndex As New DBIndex(rstrIndexName, rblnIsPrimary, rblnIsUnique, rblnIsClustered)
		For Each strColumnKey As String In rzColumnKeys
			If (Columns.Exists(strColumnKey)) Then
				Dim zColumn As DBColumn = Columns(strColumnKey)
				zIndex.Columns.Add(New DBIndexColumn(zColumn.Name, True))
			End If
		Next
		Indexes.Add(zIndex)
		Return zIndex
	End Function

#End Region

#Region "Export"

	Public Overrides Function ToString() As String
		Return ToXML.OuterXml
	End Function

	''' <summary>
	''' The table is wrapped in a temporary schema, so the SchemaLevel attribute is always "0.0.0".
	''' </summary>
	Public Function ToXML() As XmlDocument
		Dim zSchema As New DBSchema(New SchemaLevel("0.0.0"))
		zSchema.Tables.Add(Me)
		Return zSchema.ToXML
	End Function

	''' <summary>
	''' Writes the object's properties as XML to the specified writer
	''' </summary>
	''' <param name="rzXmlTw">An initiated text writer that is either in or ready for the start element</param>
	Public Sub ToXML(ByVal rzXmlTw As XmlTextWriter)

		rzXmlTw.WriteStartElement("Table")

		rzXmlTw.WriteAttributeString("Name", Name)

		Columns.ToXML(rzXmlTw)

		Indexes.ToXML(rzXmlTw)

		rzXmlTw.WriteEndElement()

	End Sub

#End Region

End Class
