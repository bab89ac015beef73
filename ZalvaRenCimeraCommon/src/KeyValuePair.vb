Imports System.Runtime.Serialization

''' <summary>
''' String key and value pair, saved three ways: binary under "BASE", the SerializedObject text
''' format and XML with Key and Value nodes.
''' </summary>
<Serializable()>
Public Class KeyValuePair
    Implements ISerializable
    Implements ICimeraSerializableXML

#Region "INITIALIZATION"

    ''' <summary>
    ''' Both fields are private and set only in constructors, so a pair cannot change after being
    ''' added. Its key therefore stays matched to its collection key.
    ''' </summary>
    Private mstrKey, mstrValue As String

    ''' <summary>
    ''' Creates a New KeyValuePair object.
    ''' </summary>
    Public Sub New(ByVal rstrKey As String, ByVal rstrValue As String)
        mstrKey = rstrKey
        mstrValue = rstrValue
    End Sub

    ''' <summary>
    ''' Declares a constructor required to allow the class to implement the ISerializable interface
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Binary deserialization goes through the text format, using the same "BASE" key that
        ' GetObjectData writes.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    ''' <summary>
    ''' Declares a method required to allow the class to implement the ISerializable interface
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("BASE", Me.SerializeObject.ToString, GetType(String))
    End Sub

    ''' <summary>
    ''' Instantiates a new KeyValuePair object.
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)
        ' Position 0 is the key and position 1 is the value. This order must match the arguments
        ' in SerializeObject.
        mstrKey = rzSO.GetString(0)
        mstrValue = rzSO.GetString(1)
    End Sub
#End Region

#Region "CONVERSION"

    ''' <summary>
    ''' Serializes the object for saving.
    ''' </summary>
    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject

        ' Key comes first, then value. Changing this order breaks reading in the constructor
        ' above.
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrKey, mstrValue)
    End Function

    ''' <summary>
    ''' Instantiates a new KeyValuePair object from an XML serialized object.
    ''' </summary>
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        ' The element names "Key" and "Value" must match those written by XMLSerializeObject.
        mstrKey = rzXMLSerializedObject.GetValue("Key")
        mstrValue = rzXMLSerializedObject.GetValue("Value")
    End Sub

    ''' <summary>
    ''' This function converts the KeyValuePair object to an XML object.
    ''' </summary>
    Public Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject

        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, rzXMLSerializer.CreateNode("Key", mstrKey), rzXMLSerializer.CreateNode("Value", mstrValue))

    End Function

#End Region

#Region "PROPERTIES"

    ''' <summary>
    ''' Gets the KeyValuePair key.
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get
            Return mstrKey
        End Get
    End Property

    ''' <summary>
    ''' Gets the KeyValuePair value.
    ''' </summary>
    Public ReadOnly Property Value() As String
        Get
            Return mstrValue
        End Get
    End Property

#End Region

End Class
