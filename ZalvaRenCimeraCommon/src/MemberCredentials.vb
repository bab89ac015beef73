''' <summary>
''' Flattened group and role pairs a member holds, either directly or through groups that are
''' themselves members of other groups. mzGroups and mzRoles are parallel lists, and the same
''' index in each forms one pair.
''' </summary>
Public Class MemberCredentials
    'Note that this memberobjectid applies to both members AND WORKFLOW OBJECTS
    Private mstrMemberObjectID As String
    Private mzGroups As KeyList
    Private mzRoles As KeyList

    Public Sub New(ByVal rstrMemberObjID As String, ByVal rzGroupMembershipsUmbrella As GroupMembershipsUmbrella)
        mstrMemberObjectID = rstrMemberObjID
        mzGroups = New KeyList
        mzRoles = New KeyList
        Me.DetermineGroupMemberships(mstrMemberObjectID, rzGroupMembershipsUmbrella)
        ' All adds happen inside DetermineGroupMemberships, so the lists are final here and
        ' can be trimmed.
        mzGroups.TrimToSize()
        mzRoles.TrimToSize()
    End Sub
    Private Sub DetermineGroupMemberships(ByVal rstrMemberObjID As String, ByVal rzGroupMembershipsUmbrella As GroupMembershipsUmbrella)
        ' A member or group with no GroupMembers record adds no pairs. This also ends the
        ' recursion for groups that belong to no other group.
        If rzGroupMembershipsUmbrella.GroupMembers.Exists(rstrMemberObjID) Then
            'these MemberPrivileges are EXCLUSIVELY for the Member with the GroupObjectID passed in
            Dim lzGroupMemberships As GroupMembershipCollection = rzGroupMembershipsUmbrella.GroupMembers.Item(rstrMemberObjID).GroupMemberships
            'now iterate thru the GroupMemberships attached to that GroupMembers record
            Dim lintAddResult As Int32
            Dim lintGroupMembershipCount As Int32 = lzGroupMemberships.Count
            Dim lintCurrentGroup As Int32
            ' The membership collection is indexed from 1.
            For lintCurrentGroup = 1 To lintGroupMembershipCount
                With lzGroupMemberships.Item(lintCurrentGroup)
                    'Note that any Group or Role memberships directly assigned to the user
                    'Are placed in such a way that AddGroupAndRole returns that it already exists therefore your
                    'user cannot get permission to that group via a role that is also assigned thru inheritance from a GroupObjectID in their
                    'constructed Hierarchy.  Or Said Differently, G2U GroupObjectID assignments appear first
                    For Each lstrRoleObjectID As String In .Roles  'roles in each GroupMember will NEVER be System Roles like OWNER
                        'Member is an Additive Member of the Group
                        lintAddResult = AddGroupAndRole(.GroupObjectID, lstrRoleObjectID)
                        ' Only a newly added pair is followed. Every recursive call therefore
                        ' adds a pair, and because pairs are finite the walk ends even when
                        ' groups nest in a cycle.
                        If lintAddResult = 0 Then
                            DetermineGroupMemberships(.GroupObjectID, rzGroupMembershipsUmbrella)
                        End If
                    Next
                End With
            Next
        End If
    End Sub
    Private Function AddGroupAndRole(ByVal rstrGroupObjID As String, ByVal rstrRoleObjID As String) As Integer
        '-->RETURN 0=Not Already Added Successfully   4=Already Exists
        If Me.GroupAndRoleCount > 0 Then
            Dim lintRow As Integer
            For lintRow = 1 To Me.GroupAndRoleCount
                ' Linear scan over all pairs, so building the lists is quadratic in the number
                ' of pairs.
                If GetGroupObjectID(lintRow) = rstrGroupObjID AndAlso GetRoleObjectID(lintRow) = rstrRoleObjID Then
                    Return 4
                End If
            Next
        End If
        'if we get to this point then this combination does not yet exist and needs to
        mzGroups.Add(rstrGroupObjID)
        mzRoles.Add(rstrRoleObjID)
        Return 0
    End Function
    ReadOnly Property MemberObjectID() As String
        Get
            Return mstrMemberObjectID
        End Get
    End Property
    Public Function IsThisOneOfMyGroups(ByVal rstrGroupObjID As String) As Boolean
        Return mzGroups.Contains(rstrGroupObjID)
    End Function
    Public Function GetGroupObjectID(ByVal rintIndex As Integer) As String
        ' Callers use 1-based indexes, while the KeyList is 0-based.
        Return mzGroups(rintIndex - 1)
    End Function
    Public Function GetRoleObjectID(ByVal rintIndex As Integer) As String
        Return mzRoles(rintIndex - 1)
    End Function
    ReadOnly Property GroupAndRoleCount() As Integer
        Get
            Return mzGroups.Count
        End Get
    End Property
End Class
