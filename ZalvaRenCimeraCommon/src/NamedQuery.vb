' NamedQuery pairs an upper-cased object ID and a display name with a query held either as a
' structured CIQuery or as CQL text, and can round-trip through a positional SerializedObject or
' an XML node. NamedQueryCollection keys these objects by ObjectID and can hand back a second
' collection of the same objects in name order. QueryLibrary builds CIQuery objects that fetch
' items, stems and versions by a list of object IDs, differing only in the detail levels
' requested.
Option Explicit On
Option Strict On

Imports System.Text
Imports System.Runtime.Serialization

<Serializable()> _
Public Class NamedQueryCollection
    Inherits SerializableKeyedCollectionBase

#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
#End Region

#Region "Serializing Methods"
    ''' <summary>
    ''' Rebuilds one member from its positional SerializedObject and adds it through Add, so
    ''' restored members are keyed by ObjectID exactly like members added in code.
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        Me.Add(New NamedQuery(rzSO))
    End Sub
#End Region

#Region "Method To Add a NamedQuery To the Collection"

    ''' <summary>
    ''' The key is ObjectID, which the name/query, name/CQL and XML constructors upper-case, so IDs
    ''' differing only in case map to the same key.
    ''' </summary>
    Public Sub Add(rzNamedQuery As NamedQuery)
        AddItem(rzNamedQuery, rzNamedQuery.ObjectID)
    End Sub

    Public Sub AddReplace(rzNamedQuery As NamedQuery)
        AddReplaceItem(rzNamedQuery, rzNamedQuery.ObjectID)
    End Sub

#End Region

#Region "Gets the Collection Item Given the Index or the Property ID"

    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As NamedQuery
        Get
            Return DirectCast(MyBase.GetItem(rintIndex), NamedQuery)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal rstrObjID As String) As NamedQuery
        Get
            Return DirectCast(MyBase.GetItem(rstrObjID), NamedQuery)
        End Get
    End Property

#End Region
#Region "Get Items In Name Sorted Order"

    ''' <summary>
    ''' Returns a new collection holding the same NamedQuery instances, not copies, ordered by Name.
    ''' Any exception falls back to returning Me unsorted, so a caller cannot tell whether sorting
    ''' happened.
    ''' </summary>
    Public Function SortByName() As NamedQueryCollection
        Try
            ' --- Create new collection of ObjectIDs sorted by item name
            Dim lzSortedNames As New StringCollection
            For Each lzNamedQuery As NamedQuery In Me
                ' Each entry stores the ObjectID with the Name as its sort key, so after sorting,
                ' reading by position yields IDs in name order.
                lzSortedNames.Add(lzNamedQuery.ObjectID, lzNamedQuery.Name)
            Next
            lzSortedNames.SortByKey(KeyedCollectionBase.ge_CollectionKeyType.eCollectionString, False)

            '  --- Build new collection in name sorted order
            Dim lzItemsSortedByName As New NamedQueryCollection
            ' The StringCollection is read from index 1 to Count; each ID is then looked up in Me
            ' to recover the original object.
            For lintIndex As Integer = 1 To lzSortedNames.Count
                lzItemsSortedByName.Add(Me(lzSortedNames(lintIndex)))
            Next

            Return (lzItemsSortedByName)

        Catch ex As Exception
            Return (Me)
        End Try
    End Function

#End Region
End Class

<Serializable()> _
Public Class NamedQuery
    Inherits CimeraObject
    Implements ICimeraSerializableXML

#Region "Declares"

    ''' <summary>
    ''' A query is held in one of two forms. The name/query constructor sets mstrCQL to "" and the
    ''' name/CQL constructor leaves mzQuery as Nothing. The XML constructor leaves mstrCQL as
    ''' Nothing when no CQL node exists.
    ''' </summary>
    Private mstrObjID, mstrName, mstrCQL As String
    Private mzQuery As CIQuery

#End Region

#Region "Constructors"

    ''' <summary>
    ''' ToUpper makes the stored ID case-normalised, and a Nothing ID throws here.
    ''' </summary>
    Public Sub New(rstrObjID As String, rstrName As String, rzQuery As CIQuery)
        mstrObjID = rstrObjID.ToUpper
        mstrName = rstrName
        mzQuery = rzQuery
        mstrCQL = ""
    End Sub
    Public Sub New(rstrObjID As String, rstrName As String, rstrCQL As String)
        mstrObjID = rstrObjID.ToUpper
        mstrName = rstrName
        mzQuery = Nothing
        mstrCQL = rstrCQL
    End Sub
#End Region

#Region "Serializing Methods"
    ''' <summary>
    ''' Positional layout is 0 ObjectID, 1 Name, 2 CQL, 3 optional CIQuery, matching SerializeObject
    ''' below. The ID is not upper-cased again because the serialized value came from the already
    ''' normalised field.
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)
        mstrObjID = rzSO.GetString(0)
        mstrName = rzSO.GetString(1)
        mstrCQL = rzSO.GetString(2)
        If rzSO.IsNull(3) = False Then mzQuery = New CIQuery(rzSO.GetSO(3))
    End Sub
    ''' <summary>
    ''' Binary serialization carries the whole object as the positional string stored under "BASE".
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub
    Public Overrides Function SerializeObject() As SerializedObject
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrObjID, mstrName, mstrCQL, mzQuery)
    End Function

    ''' <summary>
    ''' Either the CIQuery node or the CQL node may be absent. Whichever is missing leaves its field
    ''' as Nothing.
    ''' </summary>
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        mstrObjID = rzXMLSerializedObject.GetValue("ObjectID").ToUpper
        mstrName = rzXMLSerializedObject.GetValue("Name")

        If rzXMLSerializedObject.Exists("CIQuery") Then mzQuery = New CIQuery(rzXMLSerializedObject.GetSerializedObject("CIQuery"))
        If rzXMLSerializedObject.Exists("CQL") Then mstrCQL = rzXMLSerializedObject.GetValue("CQL")
    End Sub

    ''' <summary>
    ''' Only one query form is written. When mzQuery is set, the CQL text is dropped from the XML,
    ''' so it would not survive an XML round-trip.
    ''' </summary>
    Public Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
        If mzQuery Is Nothing Then
            'Use the CQL for Saving
            Return rzXMLSerializer.CreateObjectNode("NamedQuery", Nothing, _
                rzXMLSerializer.CreateNode("ObjectID", mstrObjID), _
                rzXMLSerializer.CreateNode("Name", mstrName), _
                rzXMLSerializer.CreateNode("CQL", mstrCQL))
        Else
            Return rzXMLSerializer.CreateObjectNode("NamedQuery", Nothing, _
                rzXMLSerializer.CreateNode("ObjectID", mstrObjID), _
                rzXMLSerializer.CreateNode("Name", mstrName), _
                rzXMLSerializer.CreateNode("CIQuery", mzQuery))
        End If
    End Function

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property ObjectID As String
        Get
            Return mstrObjID
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return mstrName
        End Get
    End Property
    Public ReadOnly Property CIQuery() As CIQuery
        Get
            Return mzQuery
        End Get
    End Property
    Public ReadOnly Property CQL As String
        Get
            Return mstrCQL
        End Get
    End Property

#End Region

End Class

Public Class QueryLibrary

#Region "Queries for VIEWS"

    ''' <summary>
    ''' Build Up query to get data for PL_PL_Views etc. Everything is partial.
    ''' </summary>
    ''' <param name="rzCIandVersionIDs">ItemIds from which to retrieve data from the database</param>
    Public Shared Function BuildQuery_ItemsFromIDs_PLPLPL(rzCIandVersionIDs As KeyList) As CIQuery

        ' Each ID becomes one value of a single IN condition on the A$CIOBJID field.
        Dim lzQueryCondition As New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.eIN)
        For Each lstrVersionID As String In rzCIandVersionIDs
            lzQueryCondition.AddValue(lstrVersionID)
        Next

        ' The three ORed object types let the same ID list match non-versionable items,
        ' versionable stems and versions. Every detail argument here is a partial or user-data
        ' level rather than a full one.
        Dim lzQuery As New CIQuery _
                ( CIObject.CIObjectType.NonVersionableCI Or CIObject.CIObjectType.VersionableCIStem Or CIObject.CIObjectType.CIVersion, _
                  ge_CIDetail.ePartialLinks, ge_CIDetail.ePartialLinks, ge_CIDetail.eUserData, _
                  lzQueryCondition, False, False, Nothing, False)

        Return lzQuery
    End Function

    ''' <summary>
    ''' Build Up query to get data for OSOSOS Views etc. Everything is partial.
    ''' </summary>
    ''' <param name="rzCIandVersionIDs">ItemIds from which to retrieve data from the database</param>
    Public Shared Function BuildQuery_ItemsFromIDs_OSOSOS(rzCIandVersionIDs As KeyList) As CIQuery

        Dim lzQueryCondition As New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.eIN)
        For Each lstrVersionID As String In rzCIandVersionIDs
            lzQueryCondition.AddValue(lstrVersionID)
        Next

        ' Identical to the partial-links builder above except that all three detail arguments
        ' request eObjectSpec.
        Dim lzQuery As New CIQuery _
                (CIObject.CIObjectType.NonVersionableCI Or CIObject.CIObjectType.VersionableCIStem Or CIObject.CIObjectType.CIVersion, _
                  ge_CIDetail.eObjectSpec, ge_CIDetail.eObjectSpec, ge_CIDetail.eObjectSpec, _
                  lzQueryCondition, False, False, Nothing, False)

        Return lzQuery
    End Function


#End Region

End Class
