''' <summary>
''' Adds the user ID and read filter to the member's resolved groups and roles.
''' ReadPermittedBucketsAndItemTypes stays Nothing until a caller sets it.
''' </summary>
Public Class UserCredentials
    Inherits MemberCredentials

    Private mstrUserID As String
    Private mzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes 'this will be filled with the List of Buckets and ItemTypes that the User has at least
    'Read Access On (via Bucket.ReadGroupObjectID AS WELL AS ItemType.GroupObjectID ACL Assignments Access via Dynamic Role Assignments Only IF need be)
    Public Sub New(ByVal rstrUserObjID As String, ByVal rstrUserID As String, ByVal rzGroupMemberships As GroupMembershipsUmbrella)
        ' The base constructor resolves all group and role pairs before the user ID is stored.
        MyBase.New(rstrUserObjID, rzGroupMemberships)
        mstrUserID = rstrUserID
    End Sub

    Public Property ReadPermittedBucketsAndItemTypes() As ReadPermittedBucketsAndItemTypes
        Set(ByVal value As ReadPermittedBucketsAndItemTypes)
            mzReadPermittedBucketsAndItemTypes = value
        End Set
        Get
            Return mzReadPermittedBucketsAndItemTypes
        End Get
    End Property
    ReadOnly Property Userid() As String
        Get
            Return mstrUserID
        End Get
    End Property
    ReadOnly Property UserObjectID() As String
        Get
            Return MyBase.MemberObjectID
        End Get
    End Property
End Class
