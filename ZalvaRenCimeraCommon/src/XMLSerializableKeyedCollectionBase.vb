''' <summary>
''' Adds XML save and restore on top of the text format. Derived classes must implement both
''' NewMember overloads.
''' </summary>
<Serializable()>
Public MustInherit Class XMLSerializableKeyedCollectionBase
    Inherits SerializableKeyedCollectionBase
    Implements ICimeraSerializableXML

    '//==============================================================================================================
    '// INITIALIZATION
    '//==============================================================================================================

#Region "INITIALIZATION"
    ''' <summary>
    ''' XML counterpart of NewMember. It is called once per child node, in document order, during
    ''' base construction.
    ''' </summary>
    Protected MustOverride Overloads Sub NewMember(ByVal rzXMLSerializedObject As XMLSerializedObject)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copy constructor for typed SerializableObjectLists.
    ''' </summary>
    Public Sub New(ByVal rzObjects As SerializableKeyedCollectionBase)

        ''Initialize this object as a shallow copy of the passed object
        MyBase.New(rzObjects)
    End Sub

    ''' <summary>
    ''' Adds an item to the list after first verifying that it is not already in the collection
    ''' </summary>
    Protected Overloads Sub AddItem(ByVal rzSerializableObject As ICimeraSerializable, ByVal rstrKey As String)
        MyBase.AddItem(rzSerializableObject, rstrKey)
    End Sub

    ''' <summary>
    ''' Adds an item to the list after first verifying that it is not already in the collection
    ''' </summary>
    Protected Overloads Sub AddItem(ByVal rzXMLSerializableObject As ICimeraSerializableXML, ByVal rstrKey As String)
        ' ICimeraSerializableXML items also satisfy the ICimeraSerializable overload, so this
        ' forwards to the same base method. StringCollection casts to this type to select this
        ' overload.
        MyBase.AddItem(rzXMLSerializableObject, rstrKey)
    End Sub

    ''' <summary>
    ''' Replaces an existing item in the list or adds the item if the index is not used 
    ''' </summary>
    Protected Overloads Sub AddReplaceItem(ByVal rzSerializableObject As ICimeraSerializable, ByVal rstrKey As String)
        MyBase.AddReplaceItem(rzSerializableObject, rstrKey)
    End Sub

    ''' <summary>
    ''' Adds an item into the list after a specified location. String based method call.
    ''' </summary>
    Protected Overloads Sub AddItemAfter(ByVal rzSerializableObject As ICimeraSerializable, ByVal rstrKey As String, ByVal rintIndex As Integer)
        MyBase.AddItemAfter(rzSerializableObject, rstrKey, rintIndex)
    End Sub

    ''' <summary>
    ''' Declares a constructor required to allow the Collections list to implement the ISerializable interface
    ''' </summary>
    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        ' Binary deserialization goes through the text format, not XML.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    ''' <summary>
    ''' Creates a new object from a serialized object
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    ''' <summary>
    ''' Instantiates a new object from an XML serialized object.
    ''' </summary>
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)

        Me.New()

        ' An object with no child nodes leaves the collection empty.
        For Each _child As XMLSerializedObject In rzXMLSerializedObject.GetSerializedObjects
            NewMember(_child)
        Next

    End Sub
#End Region

#Region "XML CONVERSION"

    ''' <summary>
    ''' This function converts the collection object to an XML node.
    ''' </summary>
    Public Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject

        ' Keys and values are passed separately.
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, Me.mzKeys, Me.mzValues)

    End Function

#End Region

End Class
