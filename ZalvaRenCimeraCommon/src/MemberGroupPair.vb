' Keeps a keyed, serializable collection of member/group ID pairs. Each MemberGroupPair holds an
' uppercased member ID and group ID and exposes them joined as "MEMBER|GROUP", which the
' collection uses as the entry key. Both classes persist through the SerializedObject text format.
' The ISerializable path saves that text under "BASE" and rebuilds from it, and the collection
' turns each serialized entry back into a pair through NewMember.
Imports System.Runtime.Serialization

<Serializable()> Public Class MemberGroupPairCollection
    Inherits SerializableKeyedCollectionBase

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal rzMemberGroupPair As MemberGroupPair)
        MyBase.New()
        Add(rzMemberGroupPair)
    End Sub
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub
    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        Add(New MemberGroupPair(rzSO))
    End Sub
    Public Overloads Sub Add(ByVal rzMemberGroupPair As MemberGroupPair)
        ' The entry is keyed by MemberIDGroupID; what happens on a duplicate key through this
        ' overload is decided by AddItem.
        MyBase.AddItem(rzMemberGroupPair, rzMemberGroupPair.MemberIDGroupID)
    End Sub

    Public Overloads Sub Add(ByVal rstrMemberID As String, ByVal rstrGroupID As String)
        Dim mzMemberGroupPair As New MemberGroupPair(rstrMemberID, rstrGroupID)
        ' Skips a pair whose key already exists, so adding ("u1","g1") after ("U1","G1") leaves
        ' one entry, because both become "U1|G1".
        If Not Exists(mzMemberGroupPair.MemberIDGroupID) Then
            Add(mzMemberGroupPair)
        End If
    End Sub

    ''' <summary>
    ''' gets the MemberGroupPair based on the index in the list
    ''' where index is just an integer based on the order in which it was added
    ''' to the WorkFlowMemberGroupCollection
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal rintIndex As Int32) As MemberGroupPair
        Get
            Return MyBase.Item(rintIndex)
        End Get
    End Property

End Class
<Serializable()> Public Class MemberGroupPair
    Implements ISerializable, ICimeraSerializable

    Private mstrMemberID As String
    Private mstrGroupID As String

    Public Sub New(ByVal rstrMemberID As String, ByVal rstrGroupID As String)
        ' Uppercasing here makes keys match regardless of input case; the SerializedObject
        ' constructor below keeps the stored text as it is instead.
        mstrMemberID = rstrMemberID.ToUpper
        mstrGroupID = rstrGroupID.ToUpper
    End Sub

    ' THIS IS FOR SERIALIZING A CLASS DERIVED FROM ISerializable (THIS IS PART 1 OF 2)
    ' NEXT STEP IS TO ADD CONSTRUCTOR TO CLASS WHICH ACTS AS DE-SERIALIZER (THIS IS PART 2 OF 2)
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Rebuilds through the SerializedObject constructor from the text that GetObjectData saved
        ' under "BASE".
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("BASE", SerializeObject.ToString, GetType(String))
    End Sub
    Public Sub New(ByVal rzSO As SerializedObject)
        ' Indexes 0 and 1 must match the order member then group written by SerializeObject.
        mstrMemberID = rzSO.GetString(0)
        mstrGroupID = rzSO.GetString(1)
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(MyClass.GetType.Name, Nothing, mstrMemberID, mstrGroupID)
    End Function
    ReadOnly Property MemberIDGroupID() As String
        Get
            Return mstrMemberID & "|" & mstrGroupID
        End Get
    End Property
    ReadOnly Property MemberID() As String
        Get
            Return mstrMemberID
        End Get
    End Property
    ReadOnly Property GroupID() As String
        Get
            Return mstrGroupID
        End Get
    End Property

End Class
