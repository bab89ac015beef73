' Holds the member-side and group-side pieces used by GroupMembershipsUmbrella.
' GroupMembershipCollection keys a member's GroupMembership objects by group ID, and each of those
' holds a KeyList of role IDs. GroupMemberListCollection keys GroupMemberList objects by group ID,
' each listing member IDs; it is the reverse index that the umbrella keeps in step with the
' memberships. Memberships are compared by flattening them to "GROUP|ROLE" strings. Validation
' checks ID prefixes, existence in the cache and, for groups, cyclic membership through
' MemberCredentials.
Imports ZalvaRen.Common

''' <summary>
''' Keyed by GroupObjectID, which the string constructor of GroupMembership upper-cases.
''' </summary>
<Serializable>
Public Class GroupMembershipCollection
    Inherits SerializableKeyedCollectionBase

    '-------------------------------------------------------
#Region "CONSTRUCTORS & DESERIALIZATION"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New(rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        Add(New GroupMembership(rzSO))
    End Sub
#End Region

    '-------------------------------------------------------
#Region "ADDING ITEMS"
    Public Overloads Sub Add(rzGroupMembership As GroupMembership)
        Me.AddItem(rzGroupMembership, rzGroupMembership.GroupObjectID)
    End Sub
    ''' <summary>
    ''' Get-or-create on the group, then adds the role. The second argument of the GroupMembership
    ''' constructor is not read.
    ''' </summary>
    Public Overloads Sub Add(rstrGroupObjID As String, rstrRoleObjID As String)
        Dim zGM As GroupMembership
        If Me.Exists(rstrGroupObjID) Then
            zGM = Me.Item(rstrGroupObjID)
        Else
            zGM = New GroupMembership(rstrGroupObjID, Nothing)
            Me.Add(zGM)
        End If
        zGM.Roles.Add(rstrRoleObjID)
    End Sub
#End Region

    '-------------------------------------------------------
#Region "COMPARISON"
    Public Function IsChanged(rzUpdatedGroupMemberships As GroupMembershipCollection) As Boolean
        ' True when the two "GROUP|ROLE" string lists differ in any entry.
        Return (Me.GetChanges(rzUpdatedGroupMemberships).DifferencesCount > 0)
    End Function
    Public Function GetChanges(rzNewGroupMemberships As GroupMembershipCollection) As StringsListComparisonResults
        Return Me.ToGroupRoleStrings.Compare(rzNewGroupMemberships.ToGroupRoleStrings)
    End Function

#End Region

    '-------------------------------------------------------
#Region "MAP TO OTHER COLLECTIONS"
    ''' <summary>
    ''' Example: GRP:ENG with ROL:A and ROL:B gives "GRP:ENG|ROL:A" and "GRP:ENG|ROL:B". A
    ''' membership with no roles adds nothing, so IsChanged cannot see that membership being added
    ''' or dropped.
    ''' </summary>
    Public Function ToGroupRoleStrings() As Strings
        Dim zS As New Strings

        Dim intCnt As Integer = Me.Count
        Dim intNdx As Integer
        Dim zGM As GroupMembership
        Dim strV As String
        For intNdx = 1 To intCnt
            zGM = Me(intNdx)

            strV = zGM.GroupObjectID
            For Each strR As String In zGM.Roles
                zS.Add(strV & "|" & strR)
            Next
        Next

        Return zS
    End Function
    ''' <summary>
    ''' The group ID goes in the first slot of each pair, so the result pairs groups with roles
    ''' rather than members with roles.
    ''' </summary>
    Public Function ToMemberRolePairs() As MemberRolePairCollection
        Dim zMRPC As New MemberRolePairCollection

        For Each zGM As GroupMembership In Me
            For Each zR As String In zGM.Roles
                zMRPC.Add(zGM.GroupObjectID, zR)
            Next
        Next

        ToMemberRolePairs = zMRPC
    End Function
    Public Function GetGroups() As KeyList
        GetGroups = Me.KeyList
    End Function

#End Region

    '-------------------------------------------------------
#Region "INDEXER"
    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As GroupMembership
        Get
            Item = CType(MyBase.Item(rintIndex), GroupMembership)
        End Get
    End Property
    ''' <summary>
    ''' Unlike GroupMemberCollection.Item, there is no fallback for an unknown group ID; the base
    ''' collection's lookup decides what happens.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal rstrGroupID As String) As GroupMembership
        Get
            Item = CType(MyBase.Item(rstrGroupID), GroupMembership)
        End Get
    End Property

#End Region

    '-------------------------------------------------------
#Region "VALIDATION"
    ''' <summary>
    ''' Validates each membership of rstrKeyMemberID. Then, when that member is a group, checks that
    ''' none of the groups it holds a role on already has a role on it.
    ''' </summary>
    Public Sub CacheValidation(rstrKeyMemberID As String, rzGroupMembershipsUmbrella As GroupMembershipsUmbrella, rzCache As CacheBase, rzCacheMsgs As CacheValidationMessages)

        For Each zGM As GroupMembership In Me
            zGM.CacheValidation(rzCache, rstrKeyMemberID, rzCacheMsgs)
        Next

        ' CHECK FOR CYCLE CHECKS
        ' Only relevant to groups (TREE)
        If rzCacheMsgs.MaxRc <= CacheValidationMessages.HighestMessageSeverity.Warning AndAlso _
                CacheBase.IsGroup(rstrKeyMemberID) AndAlso rzCache.Groups.Exists(rstrKeyMemberID) Then
            ' The cycle check runs only after the per-membership checks, only while MaxRc on the
            ' shared message set is no higher than Warning, and only for a key member that is an
            ' existing group.
            Dim zG As Group = rzCache.Groups.Item(rstrKeyMemberID)

            For Each zGM As GroupMembership In Me
                ' get list of the current groups this "group" is a member of.
                Dim zMC As New MemberCredentials(zGM.GroupObjectID, rzGroupMembershipsUmbrella)

                ' IS THE "GROUP" ONE OF THEIR GROUPS? THAT WOULD BE CYCLIC.
                If zMC.IsThisOneOfMyGroups(rstrKeyMemberID) Then
                    ' Example: key GRP:A holds a role on GRP:B, and the MemberCredentials built
                    ' for GRP:B reports GRP:A among its groups. The error then names both groups
                    ' in each direction.
                    Dim zG2 As Group = rzCache.Groups.Item(zGM.GroupObjectID)
                    rzCacheMsgs.AddError("Cyclic Group Membership is not allowed. " & vbCrLf & vbTab &
                            "Trying to assign group '" & zG.Name & "' a role on '" & zG2.Name & "'" & vbCrLf & vbTab &
                            "However group '" & zG2.Name & "' already has a role on '" & zG.Name & "'")
                End If
            Next
        End If
    End Sub
#End Region

End Class

<Serializable>
Public Class GroupMembership
    Implements System.Runtime.Serialization.ISerializable
    Implements ICimeraSerializable

    '-------------------------------------------------------
#Region "CONSTRUCTORS & DESERIALIZATION"
    Public Sub New(ByVal rstrGroupObjID As String, DummyParameter As Object)
        ' The ID is upper-cased and the role list starts empty. DummyParameter is not used.
        mstrGroupObjID = rstrGroupObjID.ToUpper
        mzRoles = New KeyList
    End Sub

    ''' <summary>
    ''' Errors accumulate: a role ID that lacks ROL: and is also missing from the cache adds two
    ''' messages. The self-role check runs only when the group exists.
    ''' </summary>
    Public Sub CacheValidation(rzCache As CacheBase, rstrKeyMemberID As String, rzCacheMsgs As CacheValidationMessages)

        If Me.GroupObjectID.StartsWith("GRP:") = False Then
            rzCacheMsgs.AddError("Group Membership defined for an invalid Group. A Group ID must begin with 'GRP:'")
        End If

        If rzCache.Exists(Me.GroupObjectID) = False Then
            rzCacheMsgs.AddError("Group Membership defined for a Group that does not exist. Missing Group ID ='" + Me.GroupObjectID + "'")
        ElseIf rstrKeyMemberID = Me.GroupObjectID Then
            rzCacheMsgs.AddError("Group has been assigned a Role on itself")
        End If

        For Each strId As String In Me.Roles

            If strId.StartsWith("ROL:") = False Then
                rzCacheMsgs.AddError("Group Membership defined for an invalid Role. A Role ID must begin with 'ROL:'. " +
                                     "The Group Membership is for Group:'" + Me.GroupObjectID + "'")
            End If


            If rzCache.Exists(strId) = False Then
                rzCacheMsgs.AddError("Group Membership defined for a Role that does not exist. Missing Role ID ='" + strId + "'. " +
                                     "The Group Membership is for Group:'" + Me.GroupObjectID + "'")
            End If

        Next

    End Sub
#End Region

    '-------------------------------------------------------
#Region "PROPERTIES"
    Private mstrGroupObjID As String
    Public ReadOnly Property GroupObjectID As String
        Get
            GroupObjectID = mstrGroupObjID
        End Get
    End Property

    Private mzRoles As KeyList
    Public ReadOnly Property Roles As KeyList
        Get
            Roles = mzRoles
        End Get
    End Property
#End Region

    '-------------------------------------------------------
#Region "DESERIALIZATION"
    Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overridable Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) _
        Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' The ISerializable form wraps the SerializedObject text under BASE, which the constructor
        ' above parses.
        info.AddValue("BASE", SerializeObject.ToString, GetType(String))
    End Sub

    Public Sub New(rzSO As SerializedObject)
        ' Reads slot 0 as the group ID, without upper-casing, and slot 1 as the role KeyList, in
        ' the order SerializeObject writes them.
        mstrGroupObjID = rzSO.GetString(0)
        mzRoles = New KeyList(rzSO.GetSO(1))
    End Sub
    Public Function SerializeObject() As SerializedObject _
                Implements ICimeraSerializable.SerializeObject
        'Caller must set IsTemplate if appropriate.
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrGroupObjID, mzRoles)
    End Function
#End Region

End Class

''' <summary>
''' The reverse index from group ID to the IDs of members holding a role on that group.
''' </summary>
<Serializable>
Public Class GroupMemberListCollection
    Inherits SerializableKeyedCollectionBase

    '-------------------------------------------------------
#Region "CONSTRUCTORS & DESERIALIZATION"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New(rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        Add(New GroupMemberList(rzSO))
    End Sub
#End Region

    '-------------------------------------------------------
#Region "ADDING ITEMS"
    ''' <summary>
    ''' Private, so entries are created only through the get-or-create Add below or through
    ''' NewMember during deserialization.
    ''' </summary>
    Private Overloads Sub Add(rzGroupMemberList As GroupMemberList)
        Me.AddItem(rzGroupMemberList, rzGroupMemberList.GroupID)
    End Sub


    Public Overloads Sub Add(rstrGroupObjID As String, rstrMemberObjID As String)
        Dim zGML As GroupMemberList
        If Me.Exists(rstrGroupObjID) Then
            zGML = Me.Item(rstrGroupObjID)
        Else
            zGML = New GroupMemberList(rstrGroupObjID)
            Me.Add(zGML)
        End If

        ' Member IDs stay unique within a group's list, so repeated adds do nothing extra.
        If zGML.MemberIDs.Contains(rstrMemberObjID) = False Then
            zGML.MemberIDs.Add(rstrMemberObjID)
        End If
    End Sub

#End Region

    '-------------------------------------------------------
#Region "INDEXER"
    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As GroupMemberList
        Get
            Item = CType(MyBase.Item(rintIndex), GroupMemberList)
        End Get
    End Property
    Default Public Overloads ReadOnly Property Item(ByVal rstrGroupID As String) As GroupMemberList
        Get
            Item = CType(MyBase.Item(rstrGroupID), GroupMemberList)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Removes the list keyed by the ID, which exists when that ID is itself a group with members.
    ''' Then removes the ID from every remaining list; lists that become empty stay in place.
    ''' </summary>
    Public Sub RemoveMember(ByVal rstrMemberObjID As String)
        If Me.Exists(rstrMemberObjID) Then
            Me.Remove(rstrMemberObjID)
        End If

        For Each zGML As GroupMemberList In Me
            If zGML.MemberIDs.Contains(rstrMemberObjID) Then
                zGML.MemberIDs.Remove(rstrMemberObjID)
            End If
        Next

    End Sub

End Class
