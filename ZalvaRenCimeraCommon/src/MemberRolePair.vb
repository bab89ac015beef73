Imports System.Runtime.Serialization

''' <summary>
''' Keyed by "MEMBER|ROLE" in upper case, so the same member and role pair maps to one key.
''' </summary>
<Serializable()> Public Class MemberRolePairCollection
    Inherits SerializableKeyedCollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub
    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        ' Builds each entry from its serialized form. This goes through the one-argument Add,
        ' which does no duplicate check.
        Add(New MemberRolePair(rzSO))
    End Sub
    Public Overloads Sub Add(ByVal rzMemberRolePair As MemberRolePair)
        MyBase.AddItem(rzMemberRolePair, rzMemberRolePair.MemberIDRoleID)
    End Sub

    Public Overloads Sub Add(ByVal rstrMemberID As String, ByVal rstrRoleID As String)
        Dim mzMemberRolePair As New MemberRolePair(rstrMemberID, rstrRoleID)
        ' Only this overload checks Exists. Adding the same pair a second time is silently
        ' ignored.
        If Not Exists(mzMemberRolePair.MemberIDRoleID) Then
            Add(mzMemberRolePair)
        End If
    End Sub
    ''' <summary>
    ''' gets the MemberRolePair based on the index in the list
    ''' where index is just an integer based on the order in which it was added
    ''' to the WorkFlowMemberRoleCollection
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal rintIndex As Int32) As MemberRolePair
        Get
            Return MyBase.Item(rintIndex)
        End Get
    End Property

End Class
<Serializable()> Public Class MemberRolePair
    Implements ISerializable, ICimeraSerializable

    Private mstrMemberID As String ' may be userid or groupid
    Private mstrRoleID As String 'roleid

    Public Sub New(ByVal rstrMemberID As String, ByVal rstrRoleID As String)
        ' Upper-casing makes the key case-insensitive for pairs built from IDs. For example,
        ' ("u1", "r1") gets the key "U1|R1".
        mstrMemberID = rstrMemberID.ToUpper
        mstrRoleID = rstrRoleID.ToUpper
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
        ' Values are stored as read without upper-casing. They are still upper case after a
        ' round trip because SerializeObject writes the upper-cased fields.
        mstrMemberID = rzSO.GetString(0)
        mstrRoleID = rzSO.GetString(1)
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(MyClass.GetType.Name, Nothing, mstrMemberID, mstrRoleID)
    End Function
    ReadOnly Property MemberIDRoleID() As String
        Get
            ' The collection uses this as its key, so it must stay in step with Add and Exists
            ' in MemberRolePairCollection.
            Return mstrMemberID & "|" & mstrRoleID
        End Get
    End Property
    ReadOnly Property MemberID() As String
        Get
            Return mstrMemberID
        End Get
    End Property
    ReadOnly Property RoleID() As String
        Get
            Return mstrRoleID
        End Get
    End Property

End Class
