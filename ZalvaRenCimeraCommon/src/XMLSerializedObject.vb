''' <summary>
''' Reads back XML made by CimeraXMLSerializer. XMLSerializedObject wraps a node whose child is an
''' SO element and navigates it with relative paths such as SO/Values/key; XMLSerializedObjectList
''' is a list whose Add, Insert and indexer take and return that type. The string constructor loads
''' a whole document, whose root is the SO element. Nested objects come from GetSerializedObject,
''' SerializedBaseClass or GetSerializedObjects, which wrap elements that again hold an SO child.
''' GetValue throws when a key is missing, its two-argument form returns the default instead, and
''' Exists treats empty text as missing.
''' </summary>
Public Class XMLSerializedObjectList
  Inherits TypedArrayList

  Public Overloads Sub Add(ByVal rzXMLSerializedObject As XMLSerializedObject)
    MyBase.Add(rzXMLSerializedObject)
  End Sub

  Public Overloads Sub Insert(ByVal rintPos As Integer, ByVal rzXMLSerializedObject As XMLSerializedObject)
    MyBase.Insert(rintPos, rzXMLSerializedObject)
  End Sub

  Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As XMLSerializedObject
    Get
      Item = CType(MyBase.Item(rintIndex), XMLSerializedObject)
    End Get
  End Property

End Class


Public Class XMLSerializedObject
  Private mzNode As Xml.XmlNode

  Public Sub New(ByVal rzNode As Xml.XmlNode)
    mzNode = rzNode
  End Sub

  Public Sub New(ByVal rstrXMLSerializedObject As String)
    Dim lzDoc As New Xml.XmlDocument

    lzDoc.XmlResolver = Nothing
    lzDoc.LoadXml(rstrXMLSerializedObject)

    mzNode = lzDoc
  End Sub

  Public ReadOnly Property ClassName() As String
    Get
      Return mzNode.SelectSingleNode("SO").Attributes("ClassName").Value
    End Get
  End Property

  Public ReadOnly Property SerializedBaseClass() As XMLSerializedObject
    Get
      Return New XMLSerializedObject(mzNode.SelectSingleNode("SO/BaseClass"))
    End Get
  End Property

  Public Function GetSerializedObject(ByVal rstrKey As String) As XMLSerializedObject
    ' rstrKey is placed into an XPath expression, so it must be a valid element name such as
    ' Item1; a missing key wraps Nothing instead of failing here.
    Return New XMLSerializedObject(mzNode.SelectSingleNode("SO/Values/" & rstrKey))
  End Function

  Public Function GetSerializedObjects() As XMLSerializedObjectList
    Dim lzList As New XMLSerializedObjectList

    If mzNode.ChildNodes.Count > 0 Then
      For Each lzNode As Xml.XmlNode In mzNode.SelectSingleNode("SO/Values").ChildNodes
        lzList.Add(New XMLSerializedObject(lzNode))
      Next
    End If

    Return lzList
  End Function

  Public Function GetValue(ByVal rstrKey As String) As String
    If mzNode Is Nothing Then
      Throw New KeyNotFoundException(Me.GetType, rstrKey)
    Else
      If mzNode.SelectSingleNode("SO/Values/" & rstrKey) Is Nothing Then
        Throw New XMLKeyNotFoundException(Me.GetType, mzNode, "SO/Values/" & rstrKey)
      Else
        Return mzNode.SelectSingleNode("SO/Values/" & rstrKey).InnerText
      End If
    End If
  End Function

  Public Function GetValue(ByVal rstrKey As String, ByVal rstrDefault As String) As String
    If mzNode Is Nothing Then
      Return rstrDefault
    Else
      If mzNode.SelectSingleNode("SO/Values/" & rstrKey) Is Nothing Then
        Return rstrDefault
      Else
        Return mzNode.SelectSingleNode("SO/Values/" & rstrKey).InnerText
      End If
    End If
  End Function

  Public Function GetValues() As Strings
    Dim lzStrings As New Strings

    If mzNode.ChildNodes.Count > 0 Then
      Dim lzNode As Xml.XmlNode
      lzNode = mzNode.SelectSingleNode("SO/Values")
      If lzNode IsNot Nothing Then
        For Each lzChildNode As Xml.XmlNode In lzNode.ChildNodes
          lzStrings.Add(lzChildNode.InnerText)
        Next
      End If
    End If

    Return lzStrings

  End Function

  Public Function Exists(ByVal rstrKey As String) As Boolean
    If mzNode.SelectSingleNode("SO/Values/" & rstrKey) Is Nothing OrElse mzNode.SelectSingleNode("SO/Values/" & rstrKey).InnerText = "" Then
      Return False
    Else
      Return True
    End If
  End Function

  Public Function XmlNode() As Xml.XmlNode
    Return mzNode
  End Function

End Class
