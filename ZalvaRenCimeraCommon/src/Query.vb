' Base for queries whose search criteria sit in a single QueryBlock tree held in Criteria. Binary
' serialization writes SerializeObject's string under "BASE". The matching deserialization
' constructor here always throws, so subclasses rebuild themselves through the SerializedObject or
' XMLSerializedObject constructors. Both constructors choose the concrete criteria type from the
' stored class name.
Imports System.Runtime.Serialization
Imports ZalvaRen.Utilities

<Serializable()> Public MustInherit Class Query
  Implements ISerializable
  Implements ICimeraSerializableXML

  Public Criteria As QueryBlock

  Protected Sub New()
  End Sub

  Protected Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements ISerializable.GetObjectData
    info.AddValue("BASE", SerializeObject.ToString, GetType(String))
  End Sub

  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    ' Any call throws, so each serializable subclass must provide its own deserialization
    ' constructor.
    Throw New NotImplementedException("Query::New(ByVal info As SerializationInfo, ByVal context As StreamingContext) called but should never be called")
  End Sub

  ''' <summary>
  ''' Query constructor
  ''' </summary>
  ''' <remarks></remarks>
  Protected Sub New(ByVal rzSO As SerializedObject)
    ' Criteria is read from position 0, the only field SerializeObject writes.
    Dim zSub As SerializedObject = rzSO.GetSO(0)
    ' A class name that matches none of these five cases leaves Criteria as Nothing.
    Select Case zSub.ClassName
      Case GetType(QueryCondition).Name
        Me.Criteria = New QueryCondition(zSub)
      Case GetType(QueryLinkedItems).Name
        Me.Criteria = New QueryLinkedItems(zSub)
      Case GetType(QueryStemsOfVersions).Name
        Me.Criteria = New QueryStemsOfVersions(zSub)
      Case GetType(QueryAND).Name
        Me.Criteria = New QueryAND(zSub)
      Case GetType(QueryOR).Name
        Me.Criteria = New QueryOR(zSub)
    End Select
  End Sub

  Public Overridable Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
    ' Writes the class name of Query itself, not of the subclass, unless a subclass overrides
    ' this.
    Return New SerializedObject(GetType(Query).Name, Nothing, Criteria)
  End Function


  Protected Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
    ' The XML path knows only three of the block types read by the SerializedObject constructor;
    ' QueryLinkedItems and QueryStemsOfVersions leave Criteria as Nothing here.
    Select Case rzXMLSerializedObject.GetSerializedObject("Criteria").ClassName
      Case GetType(QueryCondition).Name
        Me.Criteria = New QueryCondition(rzXMLSerializedObject.GetSerializedObject("Criteria"))
      Case GetType(QueryAND).Name
        Me.Criteria = New QueryAND(rzXMLSerializedObject.GetSerializedObject("Criteria"))
      Case GetType(QueryOR).Name
        Me.Criteria = New QueryOR(rzXMLSerializedObject.GetSerializedObject("Criteria"))
    End Select
  End Sub

  Public Overridable Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
    ' The child node name "Criteria" is the key that the XML constructor reads back.
    Return rzXMLSerializer.CreateObjectNode("Query", Nothing, rzXMLSerializer.CreateNode("Criteria", Criteria))
  End Function
End Class
