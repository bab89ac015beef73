''' <summary>
''' Objects that write themselves to the compact positional SerializedObject form.
''' </summary>
Public Interface ICimeraSerializable
    Function SerializeObject() As SerializedObject
End Interface

''' <summary>
''' Objects that also write themselves as XML through a CimeraXMLSerializer.
''' </summary>
Public Interface ICimeraSerializableXML
    Inherits ICimeraSerializable
    Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
End Interface

''' <summary>
''' Objects whose field values a query condition can be evaluated against.
''' </summary>
Public Interface IAccessFields
    ReadOnly Property Fields As FieldDataCollection
End Interface

''' <summary>
''' Objects that hold link sets.
''' </summary>
Public Interface IAccessLinkSets
    ReadOnly Property LinkSets As LinkSetCollection
End Interface

''' <summary>
''' Form sections and display items that ask for a place among their siblings.
''' </summary>
Public Interface INegotiatePosition
    Function GetPreferredPosition() As PreferredPositionEnum
    Function GetPositionNegotiation() As PositionNegotiationEnum
End Interface
