''' <summary>
''' Adds XML save and restore. Derived classes implement both NewMember overloads.
''' </summary>
<Serializable()>
Public MustInherit Class XMLSerializableTypedArrayList
    Inherits SerializableTypedArrayList
    Implements ICimeraSerializableXML

    Protected Sub New()

    End Sub

    '// ==============================================================================================================
    '// INITIALIZATION
    '// ==============================================================================================================
#Region "INITIALIZATION"

    ''' <summary>
    ''' Called once per child node, in document order, during base construction.
    ''' </summary>
    Protected MustOverride Overloads Sub NewMember(ByVal rzXMLSerializedObject As XMLSerializedObject)

    ''' <summary>
    ''' Instantiates a new XMLSerializableTypedArrayList object
    ''' </summary>
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        Me.New()

        ' A node with no child objects leaves the list empty.
        For Each _child As XMLSerializedObject In rzXMLSerializedObject.GetSerializedObjects
            NewMember(_child)
        Next

    End Sub
#End Region

#Region "CONVERSION"

    ''' <summary>
    ''' This function converts the list object to an XML element.
    ''' </summary>
    Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject

        ' The whole list is passed as the node content.
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, Me)

    End Function

#End Region

    ''' <summary>
    ''' Protected instantiation constructor.
    ''' </summary>
    Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        ' Binary deserialization is handled by the text-format path of the base class.
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Instantiates a new XMLSerializableTypedArrayList object from a serialized object.
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

End Class
