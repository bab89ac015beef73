''' <summary>
''' Holds a query over CI links: one link detail value, two flags for hiding final-state objects on
''' either side, and the Criteria block tree inherited from Query. It can be rebuilt from binary
''' serialization, a SerializedObject or XML, and each path restores the base part first and then
''' its own three fields. BuildSQL hands the query itself to Criteria so the blocks can read these
''' settings while building the SQL text.
''' </summary>
<Serializable()>
Public Class CILinkQuery
    Inherits Query
    Private meCILinkDetail As ge_CILinkDetail
    Private mblnHideFinalStateObj1 As Boolean = False
    Private mblnHideFinalStateObj2 As Boolean = False

    ''' <summary>
    ''' Both hide flags default to False; Criteria is assigned here and is what BuildSQL later
    ''' relies on.
    ''' </summary>
    Public Sub New(ByVal reCILinkDetail As ge_CILinkDetail, ByVal rzCriteria As QueryBlock, Optional ByVal rblnHideFinalStateObj1 As Boolean = False, Optional ByVal rblnHideFinalStateObj2 As Boolean = False)
        meCILinkDetail = reCILinkDetail
        Criteria = rzCriteria
        mblnHideFinalStateObj1 = rblnHideFinalStateObj1
        mblnHideFinalStateObj2 = rblnHideFinalStateObj2
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Binary deserialization reads the text stored under "BASE" and reuses the
        ' SerializedObject constructor, so both paths restore the same fields.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        ' **********************************************************
        ' constructor 2, rebuilds serialized object
        ' **********************************************************
        MyBase.New(rzSO.SerializedBaseClass)

        ' Positions 0 to 2 must follow the order in which SerializeObject passes the detail and
        ' the two flags.
        meCILinkDetail = CType(rzSO.GetString(0), ge_CILinkDetail)
        mblnHideFinalStateObj1 = rzSO.GetBool(1)
        mblnHideFinalStateObj2 = rzSO.GetBool(2)

    End Sub

    Public Overrides Function SerializeObject() As SerializedObject
        ' **********************************************************
        ' Serialize Object: collects all essential object members and 
        ' creates a lower object containing the serialized class.
        ' (Usually by calling the base/child implementation first)
        ' **********************************************************

        Return New SerializedObject("CILinkQuery", MyBase.SerializeObject, _
                                                     meCILinkDetail, _
                                                     mblnHideFinalStateObj1, _
                                                     mblnHideFinalStateObj2)
    End Function

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        ' **************************************************************
        ' Constructor 2, rebuilds from XML SerializedObject
        ' **************************************************************
        MyBase.New(rzXMLSerializedObject.SerializedBaseClass)

        meCILinkDetail = CType(rzXMLSerializedObject.GetValue("CILinkDetail"), ge_CILinkDetail)
        ' The hide flags are optional in XML; when a node is missing the field keeps its default
        ' False, while the CILinkDetail node is read without a check.
        If rzXMLSerializedObject.Exists("HideFinalStateObj1") Then mblnHideFinalStateObj1 = CBool(rzXMLSerializedObject.GetValue("HideFinalStateObj1"))
        If rzXMLSerializedObject.Exists("HideFinalStateObj2") Then mblnHideFinalStateObj2 = CBool(rzXMLSerializedObject.GetValue("HideFinalStateObj2"))
    End Sub

    Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
        ' Values are written as text with CStr and read back by the XML constructor through CType
        ' and CBool, so the node names here and there must stay in step.
        Return rzXMLSerializer.CreateObjectNode("CILinkQuery", MyBase.XMLSerializeObject(rzXMLSerializer), _
                                                           rzXMLSerializer.CreateNode("CILinkDetail", CStr(meCILinkDetail)), _
                                                           rzXMLSerializer.CreateNode("HideFinalStateObj1", CStr(mblnHideFinalStateObj1)), _
                                                           rzXMLSerializer.CreateNode("HideFinalStateObj2", CStr(mblnHideFinalStateObj2)))
    End Function

    Public ReadOnly Property CILinkDetail() As ge_CILinkDetail
        Get
            Return meCILinkDetail
        End Get
    End Property

    Public ReadOnly Property HideFinalStateObject1() As Boolean
        Get
            Return mblnHideFinalStateObj1
        End Get
    End Property

    Public ReadOnly Property HideFinalStateObject2() As Boolean
        Get
            Return mblnHideFinalStateObj2
        End Get
    End Property

    Public Function BuildSQL(ByVal rzDBAccessor As DBAccessor) As String
        ' Criteria must be set before this is called; passing Me lets each block reach this
        ' query's link detail and hide flags.
        Return Criteria.BuildSQL(rzDBAccessor, Me)
    End Function
End Class
