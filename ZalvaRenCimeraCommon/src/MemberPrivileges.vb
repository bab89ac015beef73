Imports System.Runtime.Serialization

''' <summary>
''' MemberPrivileges class represents all the privileges of a specific Member
''' </summary>
<Serializable()> Public Class MemberPrivileges
    Implements ISerializable, ICimeraSerializable

    ''' <summary>
    ''' Owned by this object and returned directly by GroupMemberships, so changes made through
    ''' the property change these privileges.
    ''' </summary>
    Private mzGroupMemberships As GroupMembershipCollection

    Public Sub New()
        mzGroupMemberships = New GroupMembershipCollection
    End Sub
    Public Sub New(ByVal rzGroupMemberships As GroupMembershipCollection)
        mzGroupMemberships = rzGroupMemberships
    End Sub

    ' THIS IS FOR SERIALIZING A CLASS DERIVED FROM ISerializable (THIS IS PART 1 OF 2)
    ' NEXT STEP IS TO ADD CONSTRUCTOR TO CLASS WHICH ACTS AS DE-SERIALIZER (THIS IS PART 2 OF 2)
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Reads back the single "BASE" string that GetObjectData writes, so the key and the
        ' SerializedObject layout must stay the same on both sides.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("BASE", SerializeObject.ToString, GetType(String))
    End Sub
    Public Sub New(ByVal rzSO As SerializedObject)
        ' Field 0 is the only value SerializeObject writes, and GetSO expects it to come back
        ' as a nested object rather than a plain string.
        mzGroupMemberships = New GroupMembershipCollection(rzSO.GetSO(0))
    End Sub
    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(MyClass.GetType.Name, Nothing, mzGroupMemberships)
    End Function

    Public ReadOnly Property GroupMemberships() As GroupMembershipCollection
        Get
            Return mzGroupMemberships
        End Get
    End Property
    ''' <summary>
    ''' compares this MemberPrivileges object with another to determine if changes are present
    ''' </summary>
    Public Function IsChanged(ByVal rzUpdatedMemberPrivileges As MemberPrivileges) As Boolean
        Return mzGroupMemberships.IsChanged(rzUpdatedMemberPrivileges.GroupMemberships)
    End Function

End Class
