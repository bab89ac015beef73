''' <summary>
''' Holds a query with one own setting, the GetActions flag, plus the Criteria block tree from
''' Query. It follows the same serialization chain as the other queries, restoring the base first
''' and then the flag. BuildSQL delegates to Criteria, passing the query itself along.
''' </summary>
<Serializable()>
Public Class TransactionLogQuery
    Inherits Query

    Private mblnGetActions As Boolean

    Public Sub New(ByVal rblnGetActions As Boolean, ByVal rzCriteria As QueryBlock)
        mblnGetActions = rblnGetActions
        Criteria = rzCriteria
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Binary deserialization reads the text stored under "BASE" and rebuilds through the
        ' SerializedObject constructor.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        ' **********************************************************
        ' constructor 2, rebuilds serialized object
        ' **********************************************************
        MyBase.New(rzSO.SerializedBaseClass)

        ' Position 0 holds the flag as text; Convert.ToBoolean accepts "True" or "False" in any
        ' letter case and throws on other text.
        mblnGetActions = Convert.ToBoolean(rzSO.GetString(0))

    End Sub

    Public Overrides Function SerializeObject() As SerializedObject
        ' **********************************************************
        ' Serialize Object: collects all essential object members and 
        ' creates a lower object containing the serialized class.
        ' (Usually by calling the base/child implementation first)
        ' **********************************************************

        Return New SerializedObject("TransactionLogQuery", MyBase.SerializeObject, _
                                                     mblnGetActions)
    End Function

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        ' **************************************************************
        ' Constructor 2, rebuilds from XML SerializedObject
        ' **************************************************************
        MyBase.New(rzXMLSerializedObject.SerializedBaseClass)

        ' GetValue is called without a default here, unlike the optional nodes in CIQuery, so the
        ' XML is expected to contain a GetActions node.
        mblnGetActions = CBool(rzXMLSerializedObject.GetValue("GetActions"))

    End Sub

    Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
        Return rzXMLSerializer.CreateObjectNode("TransactionLogQuery", MyBase.XMLSerializeObject(rzXMLSerializer), _
                                                           rzXMLSerializer.CreateNode("GetActions", CStr(mblnGetActions)))
    End Function

    Public ReadOnly Property IsGetActions() As Boolean
        Get
            Return mblnGetActions
        End Get
    End Property

    Public Function BuildSQL(ByVal rzDBAccessor As DBAccessor) As String
        ' Criteria must be set before this is called; passing Me lets the blocks reach
        ' IsGetActions.
        Return Criteria.BuildSQL(rzDBAccessor, Me)
    End Function

End Class
