Imports System.IO
Imports System.Xml
Imports ZalvaRen.Utilities

Public Class DBSchemaException
	Inherits Exception

	Sub New(rstrMsg As String)
		MyBase.New(rstrMsg)
	End Sub
End Class

Public Class DBSchema

	Public SchemaLevel As SchemaLevel
	Public Tables As New DBTableList
	Public Views As New DBViewList

#Region "Constructors"

	Public Sub New(ByVal rzSchemaLevel As SchemaLevel)
		SchemaLevel = rzSchemaLevel
	End Sub


	Public Sub New(ByVal rzSchemaXMLDoc As XmlDocument)
		NewSchemaFromXMLDoc(rzSchemaXMLDoc)
	End Sub

	Public Sub New(ByVal rzSchemaXMLString As String)

		Dim zSchemaXmlDoc As New XmlDocument
		zSchemaXmlDoc.LoadXml(rzSchemaXMLString)

		NewSchemaFromXMLDoc(zSchemaXmlDoc)

	End Sub

	''' <summary>
	''' The root must be a Schema element with a SchemaLevel attribute. Every child must be an
	''' element, because a comment node makes the DirectCast throw. Elements other than Table and
	''' View are ignored.
	''' </summary>
	Private Sub NewSchemaFromXMLDoc(ByVal rzSchemaDoc As XmlDocument)

		Dim zSchemaNode As XmlNode = rzSchemaDoc.SelectSingleNode("Schema")

		SchemaLevel = New SchemaLevel(zSchemaNode.Attributes("SchemaLevel").Value)

		'	Each node represents one Table or View
		For Each zChildNode As XmlNode In zSchemaNode.ChildNodes
			Select Case (DirectCast(zChildNode, XmlElement)).Name
				Case "Table"
					Tables.Add(New DBTable(zChildNode))
				Case "View"
					Views.Add(New DBView(zChildNode))
			End Select
		Next

	End Sub

#End Region

#Region "Schema Import"

	''' <summary>
	''' Reads schema file for a given schema and returns schema, error message
	''' </summary>
	''' <param name="rstrSchemaPath">Folder path where schema file is located</param>
	''' <param name="rzSchemaLevel">Schema level</param>
	''' <param name="rzSchema">ref param to receive new DBSchema object</param>
	''' <param name="rzErr">error object to receive error</param>
	''' <returns>0=success, else fail code</returns>
	Public Shared Function LoadSchema(ByVal rstrSchemaPath As String, ByVal rzSchemaLevel As SchemaLevel, ByRef rzSchema As DBSchema, ByVal rzErr As ErrorInfo) As Integer

		Dim strSchemaPath As String = GetSchemaFilePath(rstrSchemaPath, rzSchemaLevel)

		' Fail if the schema file is not there
		If Not File.Exists(strSchemaPath) Then
			Return rzErr.AddError(CimeraError.CIM278(rzSchemaLevel.ToString, strSchemaPath))
		End If

		' Begin with an XML document loaded with the straight schema
		Dim zSchemaDoc As New XmlDocument
		Try
			zSchemaDoc.Load(strSchemaPath)
		Catch _ex As XmlException
			Return rzErr.AddError(CimeraError.CIM277(rzSchemaLevel.ToString, strSchemaPath, _ex))
		End Try

		rzSchema = New DBSchema(zSchemaDoc)

		Return 0

	End Function

	Public Shared Function IsSchemaExisting(ByVal rstrSchemaPath As String, ByVal rzSchemaLevel As SchemaLevel) As Boolean
		Return File.Exists(GetSchemaFilePath(rstrSchemaPath, rzSchemaLevel))
	End Function

	''' <summary>
	''' build a schema file path string
	''' </summary>
	''' <param name="rstrSchemaPath">path for location of schema files</param>
	''' <param name="rzSchemaLevel">schema level</param>
	''' <returns>file path as string</returns>
	Public Shared Function GetSchemaFilePath(ByVal rstrSchemaPath As String, ByVal rzSchemaLevel As SchemaLevel) As String
		' With path "Schemas" and a level whose ToString is "1.2.3", this gives "Schemas\Cimera
		' Schema 1.2.3.xml" on Windows. A path that ends in a separator produces a doubled one.
		Return rstrSchemaPath & Path.DirectorySeparatorChar & "Cimera Schema " & rzSchemaLevel.ToString & ".xml"
	End Function

#End Region

#Region "XML Export"

	''' <summary>
	''' The PackageName attribute is added only when it is non-empty, and it comes before
	''' SchemaLevel.
	''' </summary>
	Public Shared Function CreateExtractRoot(ByVal rstrRootElementName As String, ByVal rstrSchemaLevel As String, Optional ByVal rstrPackageName As String = "") As XmlDocument

		Dim zXmlDoc As New XmlDocument

		Dim zXmlNode_Root As XmlNode = zXmlDoc.CreateElement(rstrRootElementName)

		If (rstrPackageName <> "") Then
			Dim zXmlAttr As XmlAttribute = zXmlDoc.CreateAttribute("PackageName")
			zXmlAttr.Value = rstrPackageName
			zXmlNode_Root.Attributes.Append(zXmlAttr)
		End If

		Dim zXmlAttr1 As XmlAttribute = zXmlDoc.CreateAttribute("SchemaLevel")
		zXmlAttr1.Value = rstrSchemaLevel
		zXmlNode_Root.Attributes.Append(zXmlAttr1)

		zXmlDoc.AppendChild(zXmlNode_Root)

		Return zXmlDoc

	End Function

	''' <summary>
	''' Returns the schema as an XML document
	''' </summary>
	Public Function ToXML() As XmlDocument

		'	Export the schema object as a string
		Dim strTempFilePath As String = FileOperations.GetTempFileName("xml")
		Dim strSchemaXML As String
		Using zXmlTextWriter As XmlTextWriter = New XmlTextWriter(strTempFilePath, System.Text.Encoding.UTF8)
			zXmlTextWriter.Formatting = Formatting.Indented

			zXmlTextWriter.WriteStartElement("Schema")
			zXmlTextWriter.WriteAttributeString("SchemaLevel", SchemaLevel.ToString)

			Tables.ToXML(zXmlTextWriter)
			Views.ToXML(zXmlTextWriter)

			zXmlTextWriter.WriteEndElement()

			zXmlTextWriter.Flush()
			zXmlTextWriter.Close()
		End Using

		strSchemaXML = ZalvaRen.Utilities.FileOperations.File_To_String(strTempFilePath)
		File.Delete(strTempFilePath)

		'	Load the string in a new XML Document and return it
		Dim zSchemaXMLDoc As New XmlDocument
		zSchemaXMLDoc.LoadXml(strSchemaXML)
		Return zSchemaXMLDoc

	End Function
#End Region

End Class
