Option Explicit On
Imports System.Runtime.Serialization

''' <summary>
''' ReadPermittedBucketsAndItemTypes class represents the Buckets and ItemTypes a User may read
''' </summary>
<Serializable()> Public Class ReadPermittedBucketsAndItemTypes
    Implements ISerializable, ICimeraSerializable

    ''' <summary>
    ''' The lists are kept by reference, not copied. Each list is only read when its matching
    ''' ReadAll flag is False.
    ''' </summary>
    Private mzBucketsUserCanRead As KeyList 'this will be filled with the List of Buckets the User has at least Read Access On (via Bucket.ReadMemberGroupObjectID AS WELL AS ItemType.ACLMemberGroupObjectID ACL Assignments Access via Dynamic Role Assignments Only IF need be)
    Private mblnBucketsUserCanReadAll As Boolean 'this should be set to true for specified member types like Servers, Power Users, Administrators, etc
    Private mzItemTypesUserCanRead As KeyList 'this will be filled with the List of ItemTypes the User may have at least Read Access On (via Bucket.ReadMemberGroupObjectID AS WELL AS ItemType.ACLMemberGroupObjectID ACL Assignments Access via Dynamic Role Assignments Only IF need be)
    Private mblnItemTypesUserCanReadAll As Boolean 'this should be set to true for differing member types like Servers, Power Users, Administrators, etc

    ''' <summary>
    ''' Either list may be Nothing while its ReadAll flag is True, because the criteria and view
    ''' checks never touch it in that case.
    ''' </summary>
    Public Sub New(ByVal rzBucketsUserCanRead As KeyList, ByVal rblnBucketsUserCanReadAll As Boolean, ByVal rzItemTypesUserCanRead As KeyList, ByVal rblnItemTypesUserCanReadAll As Boolean)
        mblnBucketsUserCanReadAll = rblnBucketsUserCanReadAll
        mzBucketsUserCanRead = rzBucketsUserCanRead
        mblnItemTypesUserCanReadAll = rblnItemTypesUserCanReadAll
        mzItemTypesUserCanRead = rzItemTypesUserCanRead
    End Sub
    ' THIS IS FOR SERIALIZING A CLASS DERIVED FROM ISerializable (THIS IS PART 1 OF 2)
    ' NEXT STEP IS TO ADD CONSTRUCTOR TO CLASS WHICH ACTS AS DE-SERIALIZER (THIS IS PART 2 OF 2)
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("BASE", SerializeObject.ToString, GetType(String))
    End Sub
    Public Sub New(ByVal rzSO As SerializedObject)
        ' Field order is 0 buckets-all flag, 1 bucket list, 2 item-types-all flag, 3 item type
        ' list. Flags are written through CStr as "True" or "False" and read back with CBool.
        mblnBucketsUserCanReadAll = CBool(rzSO.GetString(0))
        mzBucketsUserCanRead = New KeyList(rzSO.GetSO(1))
        mblnItemTypesUserCanReadAll = CBool(rzSO.GetString(2))
        mzItemTypesUserCanRead = New KeyList(rzSO.GetSO(3))
    End Sub
    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(MyClass.GetType.Name, Nothing, mblnBucketsUserCanReadAll, mzBucketsUserCanRead, mblnItemTypesUserCanReadAll, mzItemTypesUserCanRead)
    End Function
    Public ReadOnly Property AdditionalCIQueryCriteria() As String
        Get
            Dim mstrAdditionalBucketCriteria As String = Me.AdditionalBucketCriteria
            Dim mstrAdditionalItemTypeCriteria As String = Me.AdditionalItemTypeCriteria
            ' Comparing to Nothing in VB also matches "", so a side with ReadAll set drops
            ' out. When both sides are ReadAll the result is "", meaning no extra filter.
            If mstrAdditionalBucketCriteria = Nothing Then
                Return mstrAdditionalItemTypeCriteria
            ElseIf mstrAdditionalItemTypeCriteria = Nothing Then
                Return mstrAdditionalBucketCriteria
            Else
                ' Both sides are restricted, so a row must pass both IN clauses. The outer
                ' parentheses keep the pair together when this string is joined to other
                ' criteria.
                Return "( " & mstrAdditionalBucketCriteria & " AND " & mstrAdditionalItemTypeCriteria & " )"
            End If
        End Get
    End Property
    Public ReadOnly Property AdditionalBucketCriteria() As String
        Get
            If Me.BucketsUserCanReadAll Then
                Return ""
            Else
                Dim mstrAdditionalBucketCriteria As String = " (CIBUCKET IN ("
                ' An empty list would give "IN ()", which is not valid SQL. The placeholder
                ' keeps the clause well formed for a user with no readable buckets.
                If Me.BucketsUserCanRead.Count > 0 Then
                    mstrAdditionalBucketCriteria &= Me.BucketsUserCanRead.ToString("'", ",")
                Else
                    mstrAdditionalBucketCriteria &= "'DUMMYINVALIDBKTIDTORETURNNOTHING'" 'this is to return no results when the user is not valid
                End If
                mstrAdditionalBucketCriteria &= ")) "
                Return mstrAdditionalBucketCriteria
            End If
        End Get
    End Property
    Public ReadOnly Property AdditionalItemTypeCriteria() As String
        Get
            If Me.ItemTypesUserCanReadAll Then
                Return ""
            Else
                Dim mstrAdditionalItemTypeCriteria As String = " (CITYPE IN ("
                ' Same placeholder rule as the bucket clause, using its own placeholder value.
                If Me.ItemTypesUserCanRead.Count > 0 Then
                    mstrAdditionalItemTypeCriteria &= Me.ItemTypesUserCanRead.ToString("'", ",")
                Else
                    mstrAdditionalItemTypeCriteria &= "'DUMMYINVALIDTYPIDTORETURNNOTHING'"
                End If
                mstrAdditionalItemTypeCriteria &= ")) "
                Return mstrAdditionalItemTypeCriteria
            End If
        End Get
    End Property
    Public Function IsUserAllowedToViewBucket(ByVal rstrBucketID As String) As Boolean
        ' The ReadAll flag short-circuits, so the list is not read when it is set.
        Return Me.BucketsUserCanReadAll OrElse Me.BucketsUserCanRead.Contains(rstrBucketID)
    End Function
    Public Function IsUserAllowedToViewItemType(ByVal rstrItemTypeID As String) As Boolean
        Return Me.ItemTypesUserCanReadAll OrElse Me.ItemTypesUserCanRead.Contains(rstrItemTypeID)
    End Function
    ''' <summary>
    ''' BucketsUserCanRead represents a List of all Buckets the User has ACL-Controlled Access On (via Item Level Services) for Buckets
    ''' </summary>
    ReadOnly Property BucketsUserCanRead() As KeyList
        Get
            Return mzBucketsUserCanRead
        End Get
    End Property
    ''' <summary>
    '''  BucketsUserCanReadAll is True when the User Type is a Server, a Power User, an Administrator, or any other user type that is allowed unrestricted Access to any Bucket (note that in this case, Module Security Access still applies)
    ''' </summary>
    ReadOnly Property BucketsUserCanReadAll() As Boolean
        Get
            Return mblnBucketsUserCanReadAll
        End Get
    End Property
    ''' <summary>
    ''' ItemTypesUserCanRead represents a List of all ItemTypes the User has some ACL-Controlled Access On (via Item Level Services) for ItemTypes
    ''' </summary>
    ReadOnly Property ItemTypesUserCanRead() As KeyList
        Get
            Return mzItemTypesUserCanRead
        End Get
    End Property
    ''' <summary>
    ''' ItemTypesUserCanReadAll is True when the User Type is a Server, a Power User, an Administrator, or any other user type that is allowed unrestricted Access to all Item Types (note that in this case, Module Security Access still applies)
    ''' </summary>
    ReadOnly Property ItemTypesUserCanReadAll() As Boolean
        Get
            Return mblnItemTypesUserCanReadAll
        End Get
    End Property
End Class
