' Provides two QueryBlock subclasses that only contribute WHERE-clause fragments to a larger SQL
' query; both throw from Evaluate, so they cannot be checked in memory. QueryLinkedItems keeps
' items linked through the OLK table by one valid link key, either to a single known object ID or
' to every result of a nested CIQuery rendered as a sub-select on CISVIEW. QueryStemsOfVersions
' keeps items whose CIObjID is the stem of any listed version, through the CIV table. Each class
' can wrap its fragment in NOT(...) and round-trips through positional and XML serialization, with
' the base QueryBlock state serialized first.
Option Explicit On
Option Strict On

<Serializable()> _
Public Class QueryLinkedItems
    Inherits QueryBlock

#Region "Declares"

    ''' <summary>
    ''' SourceObjectType selects which column of the outer row is matched against OLKOBJ1ID. The key
    ''' supplies the link ID and direction. Either mzQuery or mstrTargetObjectId supplies the other
    ''' end of the link.
    ''' </summary>
    Private meSourceObjectType As CIObject.CIObjectType
    Private mzValidLinkKey As ValidLinkKey
    Private mstrTargetObjectId As String = ""
    Private mzQuery As CIQuery

#End Region

#Region "Constructors"

    ''' <summary>
    ''' With this constructor TargetObjectId stays "", so BuildSQL relies on rzQuery, or on no
    ''' far-end filter if rzQuery is Nothing.
    ''' </summary>
    Public Sub New(reSourceObjectType As CIObject.CIObjectType, rzValidLinkKey As ValidLinkKey, rzQuery As CIQuery)
        meSourceObjectType = reSourceObjectType
        mzValidLinkKey = rzValidLinkKey
        mzQuery = rzQuery
    End Sub

    ''' <summary>
    ''' Create Query to get Linked Items when You Only Know One Side of the Link
    ''' </summary>
    ''' <param name="rstrSourceObjectId">Pass the VERSION object ID that you know is linked</param>
    ''' <param name="rzValidLinkKey">The VALID LINK from the TARGET item ID(s) (ie the one that is linked to) BACK TO the Source ITEM (ie the known one)</param>
    ''' <remarks>Because The Direction of the Validlink should always point from the Target, the Source Item is by definition a VERSION object</remarks>
    Public Sub New(rstrSourceObjectId As String, rzValidLinkKey As ValidLinkKey)
        ' The known item is stored as the target because BuildSQL filters it against OLKOBJ2ID.
        ' The source type is fixed to CIVersion so the outer match uses CIObjID. Query stays
        ' Nothing, so the single-ID branch of BuildSQL is the one used.
        mstrTargetObjectId = rstrSourceObjectId
        meSourceObjectType = CIObject.CIObjectType.CIVersion

        mzValidLinkKey = rzValidLinkKey.ToReverseKey()
    End Sub

    Public ReadOnly Property SourceObjectType() As CIObject.CIObjectType
        Get
            Return meSourceObjectType
        End Get
    End Property

    Public ReadOnly Property ValidLinkKey() As ValidLinkKey
        Get
            Return mzValidLinkKey
        End Get
    End Property

    Public ReadOnly Property Query() As CIQuery
        Get
            Return mzQuery
        End Get
    End Property

    ''' <summary>
    ''' Only Partially Populated.  Only returns if a ValidLinkKey and one side of the link were passed to the QueryLinkedItems object directly
    ''' </summary>
    Public ReadOnly Property TargetObjectId() As String
        Get
            Return mstrTargetObjectId
        End Get
    End Property

#End Region

#Region "Serializing Methods"

    ''' <summary>
    ''' Positional layout is 0 SourceObjectType as integer text, 1 key text, 2 optional nested
    ''' query, 3 optional target ID. The Count check accepts three-value objects and leaves
    ''' TargetObjectId as "".
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO.SerializedBaseClass)

        meSourceObjectType = CType(CInt(rzSO.GetString(0)), CIObject.CIObjectType)
        mzValidLinkKey = New ValidLinkKey(rzSO.GetString(1))
        If rzSO.IsNull(2) = False Then mzQuery = New CIQuery(rzSO.GetSO(2))
        If rzSO.Count > 3 Then mstrTargetObjectId = rzSO.GetString(3)
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overrides Function [SerializeObject]() As SerializedObject
        Return New SerializedObject("QueryLinkedItems", MyBase.SerializeObject, SourceObjectType, Me.ValidLinkKey.ToString, Me.Query, TargetObjectId)
    End Function

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject.SerializedBaseClass)

        meSourceObjectType = CType(CInt(rzXMLSerializedObject.GetValue("SourceObjectType")), CIObject.CIObjectType)
        mzValidLinkKey = New ValidLinkKey(rzXMLSerializedObject.GetValue("ValidLinkKey"))
        If rzXMLSerializedObject.Exists("Query") Then mzQuery = New CIQuery(rzXMLSerializedObject.GetSerializedObject("Query"))
        If rzXMLSerializedObject.Exists("TargetObjectId") Then mstrTargetObjectId = rzXMLSerializedObject.GetValue("TargetObjectId")
    End Sub

    ''' <summary>
    ''' SourceObjectType is written as its integer text so the XML constructor can read it back with
    ''' CInt.
    ''' </summary>
    Public Overrides Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
        Return rzXMLSerializer.CreateObjectNode("QueryLinkedItems", MyBase.XMLSerializeObject(rzXMLSerializer), _
            rzXMLSerializer.CreateNode("SourceObjectType", CInt(Me.SourceObjectType).ToString), _
            rzXMLSerializer.CreateNode("ValidLinkKey", Me.ValidLinkKey.ToString), _
            rzXMLSerializer.CreateNode("Query", Me.Query), _
            rzXMLSerializer.CreateNode("TargetObjectId", Me.TargetObjectId))
    End Function

#End Region

#Region "BuildSQL"

    ''' <summary>
    ''' For example, with a CIVersion source, key Id X, Direction D and target V1, the result is "
    ''' CIObjID IN (SELECT OLKOBJ1ID FROM OLK WHERE OLKVLKID='X' AND OLKDir='D' AND OLKOBJ2ID
    ''' ='V1')". With NOT set, it becomes " NOT( ... )". Single quotes in the key Id and target are
    ''' doubled before being put inside SQL literals.
    ''' </summary>
    Public Overrides Function BuildSQL(rzDBAccessor As Common.DBAccessor, rzQuery As Query) As String
        Dim lsbSQL As New Text.StringBuilder

        If Me.NOT Then lsbSQL.Append(" NOT(")

        ' Versions are matched by CIObjID, and every other source type by CIID.
        If Me.SourceObjectType = CIObject.CIObjectType.CIVersion Then
            lsbSQL.Append(" CIObjID IN (SELECT OLKOBJ1ID FROM OLK WHERE")
        Else
            lsbSQL.Append(" CIID IN (SELECT OLKOBJ1ID FROM OLK WHERE")
        End If

        lsbSQL.Append(" OLKVLKID='" & Replace(Me.ValidLinkKey.Id, "'", "''") & "'")
        lsbSQL.Append(" AND OLKDir='" & Me.ValidLinkKey.Direction.ToString & "'")

        If me.Query Is Nothing Then
            ' With no nested query and a blank target, no OLKOBJ2ID filter is added, so the
            ' fragment keeps every item having any link with this key and direction.
            If TargetObjectId.Trim <> "" Then
                lsbSQL.Append(" AND OLKOBJ2ID ='" & Replace(TargetObjectId, "'", "''") & "'")
            End If
        Else
            lsbSQL.Append(" AND OLKOBJ2ID IN (SELECT ")
            ' The sub-select returns CIID for the stem and non-versionable types and CIObjID for
            ' versions, picked from the nested query's own object type.
            Select Case Me.Query.CIObjType
                Case Common.CIObject.CIObjectType.NonVersionableCI, Common.CIObject.CIObjectType.CI, Common.CIObject.CIObjectType.VersionableCIStem
                    lsbSQL.Append("CIID")
                Case Common.CIObject.CIObjectType.CIVersion
                    lsbSQL.Append("CIObjID")
            End Select
            lsbSQL.Append(" FROM CISVIEW CIS WHERE ")
            ' The nested query renders its own condition with the same DB accessor, so its WHERE
            ' text is nested inside this fragment's IN clause.
            lsbSQL.Append(Me.Query.BuildSQL(rzDBAccessor))
            lsbSQL.Append(")")
        End If

        ' Closes the "IN (SELECT OLKOBJ1ID" opened by whichever branch ran above.
        lsbSQL.Append(")")

        If Me.NOT Then lsbSQL.Append(")")

        Return lsbSQL.ToString
    End Function

    Public Overrides Function BuildSQL_Debugging() As String
        Return ""
    End Function

#End Region

#Region "Evaluation Methods"

    ''' <summary>
    ''' Throws because these blocks only run as SQL in the database.
    ''' </summary>
    Public Overrides Function Evaluate(rzFields As IAccessFields) As Boolean
        Throw New CannotEvaluateQueryException("QueryLinkedItems::Evaluate - Cannot Evaluate a SubQuery and should never be called")
    End Function

#End Region

End Class

<Serializable()> _
Public Class QueryStemsOfVersions
    Inherits QueryBlock

#Region "Declares"

    ' Contains a list of Version ObjectIDs
    Private mzVersionObjIds As KeyList

#End Region

#Region "Constructors"

    Public Sub New(rzVersionObjIds As KeyList)
        mzVersionObjIds = rzVersionObjIds
    End Sub

    Public ReadOnly Property VersionObjectIds() As KeyList
        Get
            Return mzVersionObjIds
        End Get
    End Property

#End Region

#Region "Serializing Methods"

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO.SerializedBaseClass)

        mzVersionObjIds = New KeyList(rzSO.GetSO(0))
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overrides Function [SerializeObject]() As SerializedObject
        Return New SerializedObject("QueryStemsOfVersions", MyBase.SerializeObject(), mzVersionObjIds)
    End Function

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject.SerializedBaseClass)

        mzVersionObjIds = New KeyList(rzXMLSerializedObject.GetSerializedObject("VersionObjectIds"))
    End Sub

    Public Overrides Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
        Return rzXMLSerializer.CreateObjectNode("QueryStemsOfVersions", MyBase.XMLSerializeObject(rzXMLSerializer), _
                    rzXMLSerializer.CreateNode("VersionObjectIds", mzVersionObjIds))
    End Function

#End Region

#Region "BuildSQL"

    ''' <summary>
    ''' For example, IDs A and O'B yield "CIObjID IN (SELECT CIVCIID FROM CIV WHERE CIOBJID IN
    ''' ('A','O''B'))". Unlike QueryLinkedItems, this text has no leading space.
    ''' </summary>
    Public Overrides Function BuildSQL(rzDBAccessor As Common.DBAccessor, rzQuery As Query) As String
        Dim lsbSQL As New Text.StringBuilder

        If Me.NOT Then lsbSQL.Append(" NOT(")

        Dim lsbVersionObjIds As New Text.StringBuilder
        For Each lstrVersionObjId As String In mzVersionObjIds
            ' A comma is added only before the second and later IDs, so the list has no trailing
            ' separator.
            If lsbVersionObjIds.Length > 0 Then lsbVersionObjIds.Append(",")
            lsbVersionObjIds.Append("'" & Replace(lstrVersionObjId, "'", "''") & "'")
        Next

        lsbSQL.Append("CIObjID IN (SELECT CIVCIID FROM CIV WHERE CIOBJID IN (" & lsbVersionObjIds.ToString & "))")

        If Me.NOT Then lsbSQL.Append(")")

        Return lsbSQL.ToString
    End Function

    Public Overrides Function BuildSQL_Debugging() As String
        Return ""
    End Function

#End Region

#Region "Evaluation Methods"

    Public Overrides Function Evaluate(rzFields As IAccessFields) As Boolean
        Throw New CannotEvaluateQueryException("QueryStemsOfVersions::Evaluate - Cannot Evaluate a SubQuery and should never be called")
    End Function

#End Region

End Class
