''' <summary>
''' Describes a search over CI objects: which object types to return, three detail levels for items,
''' versions and version stems, flags for skipping items or linked items in a final state, a key
''' list that goes with the linked-item flag, and a record-limit switch. Like the other queries it
''' can be rebuilt from binary serialization, a SerializedObject or XML, restoring the Query base
''' first. BuildSQL turns the object type into a CIObjType filter and joins it with the SQL produced
''' by the Criteria tree, which receives this query so its blocks can read these settings.
''' </summary>
<Serializable()>
Public Class CIQuery
    Inherits Query
    Private meCIObjType As CIObject.CIObjectType
    Private meCIDetail As ge_CIDetail
    Private meCIVersionDetail As ge_CIDetail
    Private meCIVersionStemDetail As ge_CIDetail
    Private mblnIgnoreItemsInFinalState As Boolean
    Private mblnIgnoreLinkedItemsInFinalState As Boolean
    ''' <summary>
    ''' Starts as an empty KeyList; the constructors replace it only with a non-Nothing argument or
    ''' a newly built list, so ToString and XMLSerializeObject can call its ToString.
    ''' </summary>
    Private mzVlksToIgnoreLinkedItemsInFinalState As New KeyList
    Private mblnIgnoreRecordLimit As Boolean

    Public Sub New(ByVal reCIObjType As CIObject.CIObjectType, ByVal reCIDetail As ge_CIDetail, ByVal reCIVersionDetail As ge_CIDetail, ByVal reCIVersionStemDetail As ge_CIDetail, ByVal rzCriteria As QueryBlock, Optional ByVal rblnIgnoreItemsInFinalState As Boolean = False, Optional ByVal rblnIgnoreLinkedItemsInFinalState As Boolean = False, Optional ByVal rzVlksToIgnoreLinkedItemsInFinalState As KeyList = Nothing, Optional ByVal rblnIgnoreRecordLimit As Boolean = False)
        meCIObjType = reCIObjType
        meCIDetail = reCIDetail
        meCIVersionDetail = reCIVersionDetail
        ' Stem detail values above 3 are rejected with an ArgumentException; the deserializing
        ' constructors do not repeat this check.
        If reCIVersionStemDetail > 3 Then Throw New ArgumentException("CIVersionStemDetail may not be greater than UserData", "reCIVersionStemDetail")
        meCIVersionStemDetail = reCIVersionStemDetail
        Criteria = rzCriteria
        mblnIgnoreItemsInFinalState = rblnIgnoreItemsInFinalState
        mblnIgnoreLinkedItemsInFinalState = rblnIgnoreLinkedItemsInFinalState
        ' Passing Nothing keeps the empty list from the field initializer.
        If rzVlksToIgnoreLinkedItemsInFinalState IsNot Nothing Then mzVlksToIgnoreLinkedItemsInFinalState = rzVlksToIgnoreLinkedItemsInFinalState
        mblnIgnoreRecordLimit = rblnIgnoreRecordLimit
    End Sub

    ''' <summary>
    ''' A query whose Criteria the caller sets afterwards.
    ''' </summary>
    Public Sub New(ByVal reCIObjType As CIObject.CIObjectType, ByVal reCIDetail As ge_CIDetail, ByVal reCIVersionDetail As ge_CIDetail, ByVal reCIVersionStemDetail As ge_CIDetail)
        ' Criteria stays Nothing here; BuildSQL then returns only the object-type filter until a
        ' caller sets Criteria.
        Me.New(reCIObjType, reCIDetail, reCIVersionDetail, reCIVersionStemDetail, Nothing)
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Binary deserialization reads the text stored under "BASE" and rebuilds through the
        ' SerializedObject constructor below.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        ' **********************************************************
        ' constructor 2, rebuilds serialized object
        ' **********************************************************
        MyBase.New(rzSO.SerializedBaseClass)

        ' Positions 0 to 3 are read without a null check and must match the first four values
        ' passed in SerializeObject.
        meCIObjType = CType(rzSO.GetString(0), CIObject.CIObjectType)
        meCIDetail = CType(rzSO.GetString(1), ge_CIDetail)
        meCIVersionDetail = CType(rzSO.GetString(2), ge_CIDetail)
        meCIVersionStemDetail = CType(rzSO.GetString(3), ge_CIDetail)
        ' Positions 4 to 7 may be null; a null entry leaves the flag False or the key list empty.
        ' Position 6 is the record limit and 7 the key list, the same order SerializeObject writes
        ' them.
        If rzSO.IsNull(4) = False Then mblnIgnoreItemsInFinalState = rzSO.GetBool(4)
        If rzSO.IsNull(5) = False Then mblnIgnoreLinkedItemsInFinalState = rzSO.GetBool(5)
        If rzSO.IsNull(6) = False Then mblnIgnoreRecordLimit = rzSO.GetBool(6)
        If rzSO.IsNull(7) = False Then mzVlksToIgnoreLinkedItemsInFinalState = New KeyList(rzSO.GetSO(7))

    End Sub

    Public Overrides Function SerializeObject() As SerializedObject
        ' **********************************************************
        ' Serialize Object: collects all essential object members and 
        ' creates a lower object containing the serialized class.
        ' (Usually by calling the base/child implementation first)
        ' **********************************************************

        Return New SerializedObject("CIQuery", MyBase.SerializeObject, _
                                                     meCIObjType, _
                                                     meCIDetail, _
                                                     meCIVersionDetail, _
                                                     meCIVersionStemDetail, _
                                                     mblnIgnoreItemsInFinalState, _
                                                     mblnIgnoreLinkedItemsInFinalState, _
                                                     mblnIgnoreRecordLimit, _
                                                     mzVlksToIgnoreLinkedItemsInFinalState)
    End Function

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        ' **************************************************************
        ' Constructor 2, rebuilds from XML SerializedObject
        ' **************************************************************
        MyBase.New(rzXMLSerializedObject.SerializedBaseClass)

        meCIObjType = CType(rzXMLSerializedObject.GetValue("CIObjType"), CIObject.CIObjectType)
        meCIDetail = CType(rzXMLSerializedObject.GetValue("CIDetail"), ge_CIDetail)
        meCIVersionDetail = CType(rzXMLSerializedObject.GetValue("CIVDetail"), ge_CIDetail)
        meCIVersionStemDetail = CType(rzXMLSerializedObject.GetValue("CIVStemDetail"), ge_CIDetail)
        ' Optional nodes fall back to defaults: "False" for the flags and an empty string for the
        ' key list, which is still turned into a new KeyList.
        mblnIgnoreItemsInFinalState = CBool(rzXMLSerializedObject.GetValue("IgnoreItemsInFinalState", "False"))
        mblnIgnoreLinkedItemsInFinalState = CBool(rzXMLSerializedObject.GetValue("IgnoreLinkedItemsInFinalState", "False"))
        mzVlksToIgnoreLinkedItemsInFinalState = New KeyList(rzXMLSerializedObject.GetValue("VlksToIgnoreLinkedItemsInFinalState", ""))
        mblnIgnoreRecordLimit = CBool(rzXMLSerializedObject.GetValue("IgnoreRecordLimit", "False"))
    End Sub

    Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
        ' Node names here must match those read by the XML constructor; the key list is stored as
        ' its ToString text.
        Return rzXMLSerializer.CreateObjectNode("CIQuery", MyBase.XMLSerializeObject(rzXMLSerializer), _
                                                           rzXMLSerializer.CreateNode("CIObjType", CStr(meCIObjType)), _
                                                           rzXMLSerializer.CreateNode("CIDetail", CStr(meCIDetail)), _
                                                           rzXMLSerializer.CreateNode("CIVDetail", CStr(meCIVersionDetail)), _
                                                           rzXMLSerializer.CreateNode("CIVStemDetail", CStr(meCIVersionStemDetail)), _
                                                           rzXMLSerializer.CreateNode("IgnoreItemsInFinalState", CStr(mblnIgnoreItemsInFinalState)), _
                                                           rzXMLSerializer.CreateNode("IgnoreLinkedItemsInFinalState", CStr(mblnIgnoreLinkedItemsInFinalState)), _
                                                           rzXMLSerializer.CreateNode("IgnoreRecordLimit", CStr(mblnIgnoreRecordLimit)), _
                                                           rzXMLSerializer.CreateNode("VlksToIgnoreLinkedItemsInFinalState", mzVlksToIgnoreLinkedItemsInFinalState.ToString))
    End Function

    Public ReadOnly Property CIObjType() As CIObject.CIObjectType
        Get
            Return meCIObjType
        End Get
    End Property

    Public ReadOnly Property CIDetail() As ge_CIDetail
        Get
            Return meCIDetail
        End Get
    End Property

    Public ReadOnly Property CIVersionDetail() As ge_CIDetail
        Get
            Return meCIVersionDetail
        End Get
    End Property

    Public ReadOnly Property CIVersionStemDetail() As ge_CIDetail
        Get
            Return meCIVersionStemDetail
        End Get
    End Property

    ''' <summary>
    ''' The only property with a setter, so this flag can change after the query is built while the
    ''' other settings stay fixed.
    ''' </summary>
    Public Property IgnoreItemsInFinalState() As Boolean
        Get
            Return mblnIgnoreItemsInFinalState
        End Get
        Set(ByVal Value As Boolean)
            mblnIgnoreItemsInFinalState = Value
        End Set
    End Property

    Public ReadOnly Property IgnoreLinkedItemsInFinalState() As Boolean
        Get
            Return mblnIgnoreLinkedItemsInFinalState
        End Get
    End Property

    Public ReadOnly Property VlksToIgnoreLinkedItemsInFinalState() As KeyList
        Get
            Return mzVlksToIgnoreLinkedItemsInFinalState
        End Get
    End Property

    Public ReadOnly Property IgnoreRecordLimit() As Boolean
        Get
            Return mblnIgnoreRecordLimit
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Lists the type, detail levels, criteria, the IgnoreItemsInFinalState value and the key
        ' list, then appends the full XML form, which also carries the fields not listed as text.
        ' Convert.ToString yields an empty string when Criteria is Nothing.
        Return "Classname CIQuery:" & vbNewLine & _
               "CIObjectType: " & Me.CIObjType.ToString & vbNewLine & _
               "CIDetail: " & Me.CIDetail.ToString & vbNewLine & _
               "CIVersionDetail: " & Me.CIVersionDetail.ToString & vbNewLine & _
               "CIVersionStemDetail: " & Me.CIVersionStemDetail.ToString & vbNewLine & _
               "Criteria: " & vbNewLine & Convert.ToString(Criteria) & _
               vbNewLine & "GetItemsInFinalState: " & _
               vbNewLine & Me.IgnoreItemsInFinalState.ToString & vbNewLine & _
               "VlksToIgnoreLinkedItemsInFinalState" & vbNewLine & _
               Me.VlksToIgnoreLinkedItemsInFinalState.ToString & vbNewLine & _
               "Serialized:" & vbNewLine & Me.XMLSerializeObject(New CimeraXMLSerializer).OuterXml
    End Function

    Public Function BuildSQL(ByVal rzDBAccessor As DBAccessor) As String
        Dim lstrQueryCIObjType As String = ""
        ' Maps the object type to a CIObjType condition; the combined cases are bitwise Or values
        ' of the enum, so a value naming two types excludes the remaining one, and any value not
        ' listed adds no type filter.
        Select Case CIObjType
            Case CIObject.CIObjectType.VersionableCIStem
                lstrQueryCIObjType = "CIObjType=2" ' versionable ci stem
            Case CIObject.CIObjectType.NonVersionableCI
                lstrQueryCIObjType = "CIObjType=1" ' non-versionable ci
            Case CIObject.CIObjectType.CIVersion
                lstrQueryCIObjType = "CIObjType=4" ' ci version
            Case CIObject.CIObjectType.VersionableCIStem Or CIObject.CIObjectType.CIVersion
                lstrQueryCIObjType = "CIObjType <> 1" ' all versionable ci stems and versions
            Case CIObject.CIObjectType.CI
                lstrQueryCIObjType = "CIObjType <> 4" ' all versionable ci stems and non-versionable cis
            Case CIObject.CIObjectType.NonVersionableCI Or CIObject.CIObjectType.CIVersion
                lstrQueryCIObjType = "CIObjType <> 2" ' all versionable ci versions and non-versionable cis
        End Select

        'query now has to be transformed into a valid sql statement
        Dim lstrSQLInstr As String = ""
        ' With no Criteria the SQL part stays empty rather than failing.
        If Criteria IsNot Nothing Then
            lstrSQLInstr = Criteria.BuildSQL(rzDBAccessor, Me)
        End If

        Dim lstrSQLStatement As String = ""
        ' Joins the two parts with AND only when both are present: CIVersion with criteria text X
        ' gives "CIObjType=4 AND X", a type alone gives just the filter, and neither gives an
        ' empty string.
        If lstrQueryCIObjType <> "" And lstrSQLInstr <> "" Then
            lstrSQLStatement = lstrQueryCIObjType & " AND " & lstrSQLInstr
        ElseIf lstrQueryCIObjType <> "" Then
            lstrSQLStatement = lstrQueryCIObjType
        ElseIf lstrSQLInstr <> "" Then
            lstrSQLStatement = lstrSQLInstr
        End If

        Return lstrSQLStatement
    End Function

End Class
