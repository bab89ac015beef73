' Keeps the cached group memberships in two linked structures. GroupMemberCollection maps each
' member ID to the groups that member holds roles on, and to the roles it holds on each group.
' GroupMemberListCollection is the reverse index, mapping each group ID to the member IDs listed
' under it. Every add and remove in the umbrella updates both structures, so the lookups that read
' the reverse index agree with the scans that walk the member side. Users, groups and roles are
' told apart here only by the USR:, GRP: and ROL: prefixes of their IDs.
Imports ZalvaRen.Common

#Region "ACCESS RIGHTS"
''' <summary>
''' Owns both structures and hands them out through read-only properties. The collections themselves
''' stay mutable, so changes made outside these methods also skip the step that keeps the reverse
''' index in line.
''' </summary>
Public Class GroupMembershipsUmbrella
    '-------------------------------------------------------
#Region "CONSTRUCTORS & DESERIALIZATION"
    ''' <summary>
    ''' Both structures start empty; callers fill them through Add.
    ''' </summary>
    Public Sub New()
        mzGroupMembers = New GroupMemberCollection
        mzGroupMemberLists = New GroupMemberListCollection
    End Sub

#End Region

    '-------------------------------------------------------
#Region "PROPERTIES"
    Private mzGroupMembers As GroupMemberCollection
    Public ReadOnly Property GroupMembers As GroupMemberCollection
        Get
            GroupMembers = mzGroupMembers
        End Get
    End Property

    Private mzGroupMemberLists As GroupMemberListCollection
    Public ReadOnly Property GroupMemberLists As GroupMemberListCollection
        Get
            GroupMemberLists = mzGroupMemberLists
        End Get
    End Property
#End Region

    '-------------------------------------------------------
#Region "MODIFY"
    ' Adding/Updating
    Public Overloads Sub Add(rzGroupMember As GroupMember)
        mzGroupMembers.Add(rzGroupMember)

        ' Each membership lists the member under that group in the reverse index.
        ' GroupMemberListCollection.Add skips IDs already listed, so adding a member again does
        ' not duplicate it.
        For Each zGM As GroupMembership In rzGroupMember.GroupMemberships
            mzGroupMemberLists.Add(zGM.GroupObjectID, rzGroupMember.MemberObjectID)
        Next
    End Sub
    ''' <summary>
    ''' Adds one role for a member on a group, creating the member and the membership when they are
    ''' missing. Example: Add("USR:A", "GRP:B", "ROL:C") gives USR:A a GRP:B membership holding
    ''' ROL:C and lists USR:A under GRP:B.
    ''' </summary>
    Public Overloads Sub Add(rstrMemberObjID As String, rstrGroupObjID As String, rstrRoleObjID As String)
        '------------------------------------------------------------
        ' ADD/UPDATE ONE GROUP MEMBER
        '------------------------------------------------------------
        mzGroupMembers.Add(rstrMemberObjID, rstrGroupObjID, rstrRoleObjID)
        mzGroupMemberLists.Add(rstrGroupObjID, rstrMemberObjID)

    End Sub
    Public Sub GroupMemberListCollection()

    End Sub

    ' Removing
    Public Sub RemoveIfPresent(rstrUserGroupRoleObjID As String)
        ' Dispatches on the ID prefix. An ID with none of USR:, GRP: or ROL: leaves both
        ' structures untouched.
        If rstrUserGroupRoleObjID.StartsWith("USR:") OrElse
                rstrUserGroupRoleObjID.StartsWith("GRP:") Then
            Me.RemoveUserOrGroup(rstrUserGroupRoleObjID)
        End If

        If rstrUserGroupRoleObjID.StartsWith("ROL:") Then
            Me.RemoveRole(rstrUserGroupRoleObjID)
        End If
    End Sub

    ''' <summary>
    ''' Clears a user or group on both sides: its own memberships, the memberships other members
    ''' hold on it, and its appearances in every group list.
    ''' </summary>
    Private Sub RemoveUserOrGroup(rstrMemberObjID As String)
        ' REMOVE MEMBER
        mzGroupMembers.RemoveIfPresent(rstrMemberObjID)

        ' REMOVE MEMBER FROM OTHER GROUPS
        ' IF ANY GRPx/USRx OBJECT HAS A MEMBERSHIP TO THIS MEMBER OBJECT, REMOVE IT IF FOUND.

        If mzGroupMemberLists.Exists(rstrMemberObjID) Then
            ' When the ID is a key of the reverse index, its list holds the members that have a
            ' role on it.
            Dim zKL As KeyList = mzGroupMemberLists.Item(rstrMemberObjID).MemberIDs

            For Each strGrpID As String In zKL
                ' Each of those members loses its membership on the removed ID.
                ' GroupMemberCollection.Item returns a new, detached GroupMember for an unknown
                ' ID, so a listed member that is missing from the member side changes nothing
                ' here.
                mzGroupMembers.Item(strGrpID).GroupMemberships.Remove(rstrMemberObjID)
            Next
        End If

        ' REMOVE MEMBER FROM GROUPMEMBERLIST
        If rstrMemberObjID.StartsWith("USR:") OrElse
                rstrMemberObjID.StartsWith("GRP:") Then
            ' Drops the list keyed by this ID, then removes the ID from every other group's list.
            mzGroupMemberLists.RemoveMember(rstrMemberObjID)
        End If
    End Sub
    Private Sub RemoveRole(rstrRoleID As String)
        ' The member/group pairs are collected before the loop starts. The loop therefore walks a
        ' separate collection while mzGroupMembers is being changed.
        Dim zMGPC As MemberGroupPairCollection = Me.GetMembersUsingARole(rstrRoleID)

        For Each zMGP As MemberGroupPair In zMGPC
            ' Remove it from the main cache.
            mzGroupMembers.Item(zMGP.MemberID).GroupMemberships.Item(zMGP.GroupID).Roles.Remove(rstrRoleID)

            ' A membership left with no roles no longer counts, so the member leaves that group's
            ' list first. The same test is then repeated to drop the membership itself, and then
            ' the member if it has no memberships left.
            If mzGroupMembers.Item(zMGP.MemberID).GroupMemberships.Item(zMGP.GroupID).Roles.Count = 0 Then
                ' Remove it from the grouplists
                mzGroupMemberLists.Item(zMGP.GroupID).MemberIDs.Remove(zMGP.MemberID)
            End If

            If mzGroupMembers.Item(zMGP.MemberID).GroupMemberships.Item(zMGP.GroupID).Roles.Count = 0 Then
                mzGroupMembers.Item(zMGP.MemberID).GroupMemberships.Remove(zMGP.GroupID)

                If mzGroupMembers.Item(zMGP.MemberID).GroupMemberships.Count = 0 Then
                    ' If there are no more groups, remove the member altogether. This would lead to a smaller datastructure and a faster permission calculation.
                    mzGroupMembers.Remove(zMGP.MemberID)
                End If

            End If

        Next

    End Sub

    ' Updating all group memberships for a member.
    Public Sub UpdateGroupMemberships(ByVal rstrMemberObjID As String, rzGroupMemberships As GroupMembershipCollection)
        ' RemoveAdd: the member also leaves the member lists of the groups it held roles on
        For Each zGM As GroupMembership In mzGroupMembers.Item(rstrMemberObjID).GroupMemberships
            ' The old memberships must be read before RemoveIfPresent drops the member, because
            ' they are the only record of which group lists to clean. For an unknown member, Item
            ' returns an empty detached member, so this loop does nothing. Group lists left empty
            ' stay in the reverse index.
            mzGroupMemberLists.Item(zGM.GroupObjectID).MemberIDs.Remove(rstrMemberObjID)
        Next
        ' The member is replaced wholesale. The new GroupMember keeps the passed
        ' rzGroupMemberships collection itself, not a copy.
        mzGroupMembers.RemoveIfPresent(rstrMemberObjID)
        ' Delegate
        Me.Add(New GroupMember(rstrMemberObjID, rzGroupMemberships))
    End Sub
#End Region

    '-------------------------------------------------------
#Region "RETRIEVE MEMBERSHIPS"
    ''' <summary>
    ''' Resolves each group the member holds a role on to its Group object in rzCache, walking the
    ''' memberships by integer index from 1 to Count. An unknown member gives an empty collection.
    ''' </summary>
    Public Function GetGroupsMemberHasRoleOn(rstrMemberObjID As String, rzCache As CacheBase) As GroupCollection
        Dim zGC As New GroupCollection
        If mzGroupMembers.Exists(rstrMemberObjID) Then
            Dim zGMS As GroupMembershipCollection = mzGroupMembers.Item(rstrMemberObjID).GroupMemberships

            For intCnt As Integer = 1 To zGMS.Count
                zGC.Add(rzCache.Groups.Item(zGMS(intCnt).GroupObjectID))
            Next
        End If

        GetGroupsMemberHasRoleOn = zGC
    End Function

    ''' <summary>
    ''' Scans every member and every membership. One pair is added for each member/group combination
    ''' whose roles contain rstrRoleID, so a member holding the role on two groups yields two pairs.
    ''' </summary>
    Public Function GetMembersUsingARole(rstrRoleID As String) As MemberGroupPairCollection
        Dim zMGPC As New MemberGroupPairCollection

        For Each zMem As GroupMember In mzGroupMembers
            For Each zGM As GroupMembership In zMem.GroupMemberships
                If zGM.Roles.Contains(rstrRoleID) = True Then
                    zMGPC.Add(zMem.MemberObjectID, zGM.GroupObjectID)
                End If
            Next
        Next

        GetMembersUsingARole = zMGPC
    End Function
    ''' <summary>
    ''' Gives one pair per role. Example: USR:A holding ROL:X and ROL:Y on the group yields (USR:A,
    ''' ROL:X) and (USR:A, ROL:Y). This works from the member side, not from the reverse index.
    ''' </summary>
    Public Function GetMembersWithRoleOnGroup(rstrGroupObjID As String) As MemberRolePairCollection
        Dim zMRPC As New MemberRolePairCollection

        For Each zMem As GroupMember In mzGroupMembers
            If zMem.GroupMemberships.Exists(rstrGroupObjID) Then
                Dim zGM As GroupMembership = zMem.GroupMemberships.Item(rstrGroupObjID)

                For Each strRoleID As String In zGM.Roles
                    zMRPC.Add(zMem.MemberObjectID, strRoleID)
                Next
            End If
        Next

        GetMembersWithRoleOnGroup = zMRPC
    End Function
    Public Function GetGroupsWithRoleOnGroup(rstrGroupObjID As String, rzCache As CacheBase) As GroupCollection
        Dim zGC As New GroupCollection

        ' An empty group ID selects every group in the cache instead of the members of one group.
        If rstrGroupObjID = "" Then
            For Each zG As Group In rzCache.Groups
                zGC.Add(zG)
            Next
        ElseIf mzGroupMemberLists.Exists(rstrGroupObjID) Then
            Dim zKL As KeyList = mzGroupMemberLists.Item(rstrGroupObjID).MemberIDs
            For Each strMemberObjID As String In zKL
                ' The reverse list mixes users and groups, so only GRP: IDs are kept and resolved
                ' through rzCache.
                If strMemberObjID.StartsWith("GRP:") = True Then
                    Dim zG As Group = rzCache.Groups.Item(strMemberObjID)
                    zGC.Add(zG)
                End If
            Next
        End If

        GetGroupsWithRoleOnGroup = zGC
    End Function

    ''' <summary>
    ''' Builds a new reverse index limited to workflow groups and their enabled users. A workflow
    ''' group with no enabled user gets no entry, because its list is created only when the first
    ''' user is added.
    ''' </summary>
    Public Function GetGroupsAndUserMembers(rzCache As CacheBase) As GroupMemberListCollection
        Dim zGroupMemberLists As New GroupMemberListCollection

        ' Add all groups that are workflows
        For Each Group As Group In rzCache.Groups
            If (Group.IsWorkflow = True AndAlso mzGroupMemberLists.Exists(Group.ObjectID) = True) Then
                Dim zKL As KeyList = mzGroupMemberLists.Item(Group.ObjectID).MemberIDs
                For Each strMemberObjID As String In zKL
                    If strMemberObjID.StartsWith("USR:") = True Then
                        Dim zU As User = rzCache.Users.Item(strMemberObjID)
                        If zU.IsEnabled = True Then
                            zGroupMemberLists.Add(Group.ObjectID, zU.ObjectID)
                        End If
                    End If
                Next
            End If
        Next

        GetGroupsAndUserMembers = zGroupMemberLists
    End Function

    Public Function GetUsersWithRoleOnGroup(rstrGroupObjID As String, rzCache As CacheBase) As UserCollection
        Dim zUC As New UserCollection

        If rstrGroupObjID = "" Then
            For Each zU As User In rzCache.Users
                zUC.Add(zU)
            Next
        ElseIf mzGroupMemberLists.Exists(rstrGroupObjID) Then
            Dim zKL As KeyList = mzGroupMemberLists.Item(rstrGroupObjID).MemberIDs
            For Each strMemberObjID As String In zKL
                ' Same shape as GetGroupsWithRoleOnGroup, but keeps USR: IDs. Unlike
                ' GetGroupsAndUserMembers, it does not check whether users are enabled.
                If strMemberObjID.StartsWith("USR:") = True Then
                    Dim zU As User = rzCache.Users.Item(strMemberObjID)
                    zUC.Add(zU)
                End If
            Next
        End If

        GetUsersWithRoleOnGroup = zUC
    End Function
#End Region

End Class

''' <summary>
''' The member-side store, keyed by MemberObjectID, which the GroupMember string constructors
''' upper-case.
''' </summary>
<Serializable>
Public Class GroupMemberCollection
    Inherits SerializableKeyedCollectionBase

    '-------------------------------------------------------
#Region "CONSTRUCTORS & DESERIALIZATION"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Rebuilds one member from its SerializedObject form and adds it under its member ID.
    ''' </summary>
    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        Add(New GroupMember(rzSO))
    End Sub
#End Region

    '-------------------------------------------------------
#Region "ADDING ITEMS"
    Public Overloads Sub Add(rzGroupMember As GroupMember)
        Me.AddItem(rzGroupMember, rzGroupMember.MemberObjectID)
    End Sub
    ''' <summary>
    ''' Get-or-create: an existing member keeps its other memberships and only gains the role on the
    ''' given group.
    ''' </summary>
    Public Overloads Sub Add(rstrMemberObjID As String, rstrGroupObjID As String, rstrRoleObjID As String)
        '------------------------------------------------------------
        ' ADD/UPDATE ONE GROUP MEMBER
        '------------------------------------------------------------
        Dim zGM As GroupMember
        If Me.Exists(rstrMemberObjID) Then
            zGM = Me.Item(rstrMemberObjID)
        Else
            zGM = New GroupMember(rstrMemberObjID)
            Me.Add(zGM)
        End If

        zGM.GroupMemberships.Add(rstrGroupObjID, rstrRoleObjID)
    End Sub
    Public Overloads Sub RemoveIfPresent(rstrObjID As String)
        ' Checks Exists first, so removing an absent ID does nothing.
        If MyBase.Exists(rstrObjID) Then
            MyBase.Remove(rstrObjID)
        End If
    End Sub
#End Region

    '-------------------------------------------------------
#Region "INDEXER"
    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As GroupMember
        Get
            Item = CType(MyBase.Item(rintIndex), GroupMember)
        End Get
    End Property
    ''' <summary>
    ''' Never returns Nothing. An unknown ID yields a new GroupMember with no memberships, and that
    ''' member is not added to the collection. Callers can read its GroupMemberships without an
    ''' Exists check, but any changes made to it are lost.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal rstrObjID As String) As GroupMember
        Get
            If MyBase.Exists(rstrObjID) Then
                Item = CType(MyBase.Item(rstrObjID), GroupMember)
            Else
                Item = New GroupMember(rstrObjID)
            End If
        End Get
    End Property
#End Region

End Class

''' <summary>
''' One member (a user or a group) with its memberships. The string constructors upper-case the ID;
''' the SerializedObject constructor takes the ID as stored.
''' </summary>
<Serializable>
Public Class GroupMember
    Implements System.Runtime.Serialization.ISerializable
    Implements ICimeraSerializable

    '-------------------------------------------------------
#Region "CONSTRUCTORS & DESERIALIZATION"
    Public Sub New(ByVal rstrMemberObjID As String)
        mstrMemberObjID = rstrMemberObjID.ToUpper
        mzGroupMemberships = New GroupMembershipCollection
    End Sub

    Public Sub New(rstrMemberObjID As String, rzGroupMemberships As GroupMembershipCollection)
        mstrMemberObjID = rstrMemberObjID.ToUpper
        ' Stores rzGroupMemberships itself rather than a copy, so the member and the caller share
        ' one collection.
        mzGroupMemberships = rzGroupMemberships
    End Sub

    Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overridable Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) _
        Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' The ISerializable form is the SerializedObject text stored under the single key BASE,
        ' which the matching constructor parses back.
        info.AddValue("BASE", SerializeObject.ToString, GetType(String))
    End Sub

    Public Sub New(rzSO As SerializedObject)
        ' GetString(0) and GetSO(1) read back the member ID and memberships in the order
        ' SerializeObject passes them. The two methods must keep that order.
        mstrMemberObjID = rzSO.GetString(0)
        mzGroupMemberships = New GroupMembershipCollection(rzSO.GetSO(1))
    End Sub
    Public Function SerializeObject() As SerializedObject _
                Implements ICimeraSerializable.SerializeObject
        'Caller must set IsTemplate if appropriate.
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrMemberObjID, mzGroupMemberships)
    End Function
#End Region

    '-------------------------------------------------------
#Region "PROPERTIES"
    Private mstrMemberObjID As String
    Public ReadOnly Property MemberObjectID As String
        Get
            MemberObjectID = mstrMemberObjID
        End Get
    End Property

    Private mzGroupMemberships As GroupMembershipCollection
    Public ReadOnly Property GroupMemberships As GroupMembershipCollection
        Get
            GroupMemberships = mzGroupMemberships
        End Get
    End Property
#End Region

End Class
#End Region
