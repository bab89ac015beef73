' Builds XML for ICimeraSerializableXML objects in the shape SO with a ClassName attribute,
' holding a BaseClass element and a Values element; XMLSerializedObject reads this shape back by
' path. Every node comes from the instance's own XmlDocument. XMLSerializeObject receives the
' serializer, so the object's child nodes belong to that same document; appending a node owned by
' another document would throw. The shared GetXMLFormattedString helpers load the XML into a fresh
' document and save it, which returns the same content re-emitted with indentation.
Imports System.Xml
Imports System.IO

Public Class CimeraXMLSerializer
  ''' <summary>
  ''' Owner document for every node this instance creates; only GetXMLFormattedString loads content
  ''' into it.
  ''' </summary>
  Private mzXMLDoc As New XmlDocument

  Public Function CreateNode(ByVal rstrKey As String, ByVal rstrValue As String) As XmlNode
    Dim lzNode As XmlElement

    lzNode = mzXMLDoc.CreateElement(rstrKey)
    lzNode.InnerText = rstrValue

    Return lzNode

  End Function

  ''' <summary>
  ''' A null object yields an empty element that carries only the key name.
  ''' </summary>
  Public Function CreateNode(ByVal rstrKey As String, ByVal rzXMLSerializableObject As ICimeraSerializableXML) As XmlNode
    Dim lzNode As XmlElement

    lzNode = mzXMLDoc.CreateElement(rstrKey)
    If Not rzXMLSerializableObject Is Nothing Then
      lzNode.AppendChild(rzXMLSerializableObject.XMLSerializeObject(Me))
    End If

    Return lzNode

  End Function

  ''' <summary>
  ''' The BaseClass element is always written, and it stays empty when no base class node is given.
  ''' </summary>
  Private Function CreateNodeBits(ByVal rstrClassName As String, ByVal rzSerializedBaseClass As XmlNode, ByVal rzValues As XmlElement) As XmlNode
    Dim lzObjNode As XmlElement
    Dim lzChildNode As XmlElement

    lzObjNode = mzXMLDoc.CreateElement("SO")

    lzObjNode.SetAttribute("ClassName", rstrClassName)

    lzChildNode = mzXMLDoc.CreateElement("BaseClass")
    lzObjNode.AppendChild(lzChildNode)
    If Not rzSerializedBaseClass Is Nothing Then
      lzChildNode.AppendChild(rzSerializedBaseClass)
    End If

    lzObjNode.AppendChild(rzValues)

    Return lzObjNode
  End Function

  Public Function CreateObjectNode(ByVal rstrClassName As String, ByVal rzSerializedBaseClass As XmlNode, ParamArray rzNodes() As XmlNode) As XmlNode
    Dim lzValues As XmlElement

    lzValues = mzXMLDoc.CreateElement("Values")
    For Each lzChild As XmlNode In rzNodes
      lzValues.AppendChild(lzChild)
    Next

    Return CreateNodeBits(rstrClassName, rzSerializedBaseClass, lzValues)

  End Function

  ''' <summary>
  ''' Writes one Item element with a key attribute per key, in the order of rzKeys rather than the
  ''' Hashtable's order; each key must map to an ICimeraSerializableXML value.
  ''' </summary>
  Public Function CreateObjectNode(ByVal rstrClassName As String, ByVal rzSerializedBaseClass As XmlNode, ByVal rzKeys As ArrayList, ByVal rzValues As Hashtable) As XmlNode
    Dim lzValues As XmlElement
    Dim lzChildNode As XmlElement

    lzValues = mzXMLDoc.CreateElement("Values")

    For Each lstrKey As String In rzKeys
      lzChildNode = mzXMLDoc.CreateElement("Item")
      lzChildNode.SetAttribute("key", lstrKey)
      lzChildNode.AppendChild(CType(rzValues.Item(lstrKey), ICimeraSerializableXML).XMLSerializeObject(Me))
      lzValues.AppendChild(lzChildNode)
    Next

    Return CreateNodeBits(rstrClassName, rzSerializedBaseClass, lzValues)
  End Function

  Public Function CreateObjectNode(ByVal rstrClassName As String, ByVal rzSerializedBaseClass As XmlNode, ByVal rzValues As XMLSerializableTypedArrayList) As XmlNode
    Dim lzValues As XmlElement
    Dim lzChildNode As XmlElement

    lzValues = mzXMLDoc.CreateElement("Values")

    ' Element names count from 1 while the list counts from 0, so the first entry becomes Item1.
    For lintIndex As Integer = 1 To rzValues.Count
      lzChildNode = mzXMLDoc.CreateElement("Item" & lintIndex)
      lzChildNode.AppendChild(CType(CType(rzValues, ArrayList)(lintIndex - 1), ICimeraSerializableXML).XMLSerializeObject(Me))
      lzValues.AppendChild(lzChildNode)
    Next

    Return CreateNodeBits(rstrClassName, rzSerializedBaseClass, lzValues)
  End Function

  Public Function CreateObjectNode(ByVal rstrClassName As String, ByVal rzSerializedBaseClass As XmlNode, ByVal rzValues As Strings) As XmlNode
    Dim lzValues As XmlElement
    Dim lzChildNode As XmlElement

    lzValues = mzXMLDoc.CreateElement("Values")

    ' Strings become text-only elements Value1, Value2 and so on, in list order; GetValues on the
    ' reading side collects them back by position.
    For lintIndex As Integer = 1 To rzValues.Count
      lzChildNode = mzXMLDoc.CreateElement("Value" & lintIndex)
      lzChildNode.InnerText = rzValues(lintIndex - 1)
      lzValues.AppendChild(lzChildNode)
    Next

    Return CreateNodeBits(rstrClassName, rzSerializedBaseClass, lzValues)
  End Function

  Public Shared Function GetXMLFormattedString(ByVal rzICimeraSerializableXML As ICimeraSerializableXML) As String
    Dim lzXMLSerializer As New CimeraXMLSerializer

    ' With no resolver, loading fetches no external DTDs or entities.
    lzXMLSerializer.mzXMLDoc.XmlResolver = Nothing
    ' The object is serialized with this same instance, and its OuterXml is then reloaded as the
    ' document's whole content so that Save writes it from the root.
    lzXMLSerializer.mzXMLDoc.LoadXml(rzICimeraSerializableXML.XMLSerializeObject(lzXMLSerializer).OuterXml)

    Using lMemoryStream As New MemoryStream
      lzXMLSerializer.mzXMLDoc.Save(lMemoryStream)
      lMemoryStream.Position = 0
      ' Position is reset above so the reader starts at the beginning of what Save wrote.
      Return New StreamReader(lMemoryStream).ReadToEnd
    End Using

  End Function

  Public Shared Function GetXMLFormattedString(ByVal rstrXMLUnformattedString As String) As String
    Dim lzXMLSerializer As New CimeraXMLSerializer

    lzXMLSerializer.mzXMLDoc.XmlResolver = Nothing
    lzXMLSerializer.mzXMLDoc.LoadXml(rstrXMLUnformattedString)

    Using lMemoryStream As New MemoryStream
      lzXMLSerializer.mzXMLDoc.Save(lMemoryStream)
      lMemoryStream.Position = 0
      Return New StreamReader(lMemoryStream).ReadToEnd
    End Using

  End Function

End Class
