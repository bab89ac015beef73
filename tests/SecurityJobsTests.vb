Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports ZalvaRen.Cimera.UI

''' <summary>
''' Users, groups, roles, access profiles and passwords, run against a server of this class's own
''' (its profiles would change what other classes' items may do) through IUpdateServer.ProcessRequests.
''' Each test makes the objects it uses, so the order of the tests does not matter.
''' </summary>
Public Class SecurityJobsTests
    Implements IClassFixture(Of ServerFixture)

    ''' <summary>
    ''' The one server that xUnit makes for this class and passes to each test's instance. Objects
    ''' the tests create stay on it for the class's lifetime, so each test uses userids and names of
    ''' its own.
    ''' </summary>
    Private ReadOnly mzServer As ServerFixture

    Public Sub New(ByVal rzServer As ServerFixture)
        mzServer = rzServer
    End Sub

#Region "Jobs"

    <Fact>
    Public Sub UsersGroupsAndRolesAreCreatedUpdatedAndDeleted()
        Dim zAdmin As Session = mzServer.Logon()
        Dim strRole As String = Create(zAdmin, New Role("", "Crud Role", "r", 0))
        Dim strGroup As String = Create(zAdmin, New Group("", "Crud Group", "g", True, New Strings, 0))
        ' The user is created as a member of the group, holding the role there, and the privileges
        ' query below must show that membership.
        Dim strUser As String = Create(zAdmin, NewUser("crud"), Privileges(strGroup, strRole), "pw")
        Assert.True(Get1(Of ServerRequest_GetMemberPrivileges)(zAdmin, New ServerRequest_GetMemberPrivileges(strUser)).MemberPrivileges.GroupMemberships.Exists(strGroup))

        ' The three updates go in one batch. Each carries the update level just read from the
        ' cache, and the empty MemberPrivileges leave the user in no group, which the count of
        ' zero below checks.
        Send(zAdmin, 4, New ServerRequest_UpdateRole(New Role(strRole, "Crud Role 2", "r", Cached(strRole).CacheUpdateLevel)),
             New ServerRequest_UpdateGroup(New Group(strGroup, "Crud Group 2", "g", True, New Strings, Cached(strGroup).CacheUpdateLevel), New MemberPrivileges),
             New ServerRequest_UpdateUser(NewUser("crud2", strUser, Cached(strUser).CacheUpdateLevel), New MemberPrivileges))
        ' Cached reads the server's cache again, so the new names prove that the batch was
        ' applied.
        Assert.Equal("Crud Role 2", Cached(strRole).CacheObjectName)
        Assert.Equal("Crud Group 2", Cached(strGroup).CacheObjectName)
        Assert.Equal("crud2", Cached(strUser).CacheObjectName)
        Assert.Equal(0, Get1(Of ServerRequest_GetMemberPrivileges)(zAdmin, New ServerRequest_GetMemberPrivileges(strUser)).MemberPrivileges.GroupMemberships.Count)

        ' The user, group and role are deleted in one batch. After that, Cached finds none of
        ' them.
        Send(zAdmin, 4, New ServerRequest_DeleteSecurityCacheObject(strUser), New ServerRequest_DeleteSecurityCacheObject(strGroup), New ServerRequest_DeleteSecurityCacheObject(strRole))
        Assert.Null(Cached(strUser))
        Assert.Null(Cached(strGroup))
        Assert.Null(Cached(strRole))
    End Sub

    <Fact>
    Public Sub DisabledUserIsForcedOffAndRefusedLogonUntilEnabled()
        Dim zAdmin As Session = mzServer.Logon()
        Dim strUser As String = Create(zAdmin, NewUser("dis"), Nothing, "pw")
        Dim zUser As Session = mzServer.Logon("dis", "pw")

        ' Disabling must still count as success (rc up to 4) while its messages carry CIS134. The
        ' session that the user opened before is then refused with CIS068, and a new logon fails
        ' with CIS139.
        Assert.Contains("CIS134", Send(zAdmin, 4, New ServerRequest_DisableUser(strUser)).ToString())
        Assert.Contains("CIS068", Send(zUser, 8, New ServerRequest_GetMemberPrivileges(strUser)).ToString())
        Assert.Contains("CIS139", Assert.Throws(Of InvalidOperationException)(Function() mzServer.Logon("dis", "pw")).Message)

        ' Once enabled, the same password logs on again; Logon throws if it does not.
        Send(zAdmin, 4, New ServerRequest_EnableUser(strUser))
        mzServer.Logon("dis", "pw")
    End Sub

    <Fact>
    Public Sub MembershipQueriesAnswerFromTheMemberships()
        Dim zAdmin As Session = mzServer.Logon()
        Dim strRole As String = Create(zAdmin, New Role("", "Query Role", "r", 0))
        Dim strGroup As String = Create(zAdmin, New Group("", "Query Group", "g", True, New Strings, 0))
        ' The subgroup is itself a member of the group with the role, next to two users. So the
        ' group has three members holding the role but only two user members.
        Dim strSubGroup As String = Create(zAdmin, New Group("", "Query Subgroup", "g", True, New Strings, 0), Privileges(strGroup, strRole))
        Dim strUser1 As String = Create(zAdmin, NewUser("query1"), Privileges(strGroup, strRole), "pw")
        Dim strUser2 As String = Create(zAdmin, NewUser("query2"), Privileges(strGroup, strRole), "pw")

        ' Seven queries go in one batch. Send returns the request objects in the order they were
        ' passed, so each answer is read back by its index.
        Dim zResults = Send(zAdmin, 4, New ServerRequest_GetGroupsMemberHasRoleOn(strSubGroup), New ServerRequest_GetMembersWithRoleOnGroup(strGroup),
                            New ServerRequest_GetMembersUsingARole(strRole), New ServerRequest_GetItemsAssignedUsingARole(strRole),
                            New ServerRequest_GetUsersWithRoleOnGroup(strGroup), New ServerRequest_GetMemberPrivileges(strUser1),
                            New ServerRequest_GetGroupsAndUserMembers()).List
        Assert.True(CType(zResults(0), ServerRequest_GetGroupsMemberHasRoleOn).Groups.Exists(strGroup))
        Dim zGroupRoles = CType(zResults(1), ServerRequest_GetMembersWithRoleOnGroup).GroupRoles
        Assert.Equal(3, zGroupRoles.Count)
        ' Entries are keyed member|role, so both the subgroup and a user appear.
        Assert.True(zGroupRoles.Exists(strSubGroup & "|" & strRole) AndAlso zGroupRoles.Exists(strUser2 & "|" & strRole))
        ' Here the key is member|group.
        Assert.True(CType(zResults(2), ServerRequest_GetMembersUsingARole).MembersUsingRole.Exists(strUser1 & "|" & strGroup))
        ' No item was assigned using the role, so this list is empty.
        Assert.Equal(0, CType(zResults(3), ServerRequest_GetItemsAssignedUsingARole).LOResults.Count)
        ' Two users: the subgroup holds the role but is not counted as a user.
        Assert.Equal(2, CType(zResults(4), ServerRequest_GetUsersWithRoleOnGroup).Users.Count)
        Assert.True(CType(zResults(5), ServerRequest_GetMemberPrivileges).MemberPrivileges.GroupMemberships(strGroup).Roles.Contains(strRole))
        ' Two member IDs, for the two users, although three members hold the role.
        Assert.Equal(2, CType(zResults(6), ServerRequest_GetGroupsAndUserMembers).GroupsAndMembers(strGroup).MemberIDs.Count)

        ' A member taken out of the group leaves the group's member lists.
        Send(zAdmin, 4, New ServerRequest_UpdateUser(NewUser("query2", strUser2, Cached(strUser2).CacheUpdateLevel), New MemberPrivileges))
        ' With query2's memberships emptied, the group's user list and member count drop from two
        ' to one.
        zResults = Send(zAdmin, 4, New ServerRequest_GetUsersWithRoleOnGroup(strGroup), New ServerRequest_GetGroupsAndUserMembers()).List
        Assert.False(CType(zResults(0), ServerRequest_GetUsersWithRoleOnGroup).Users.Exists(strUser2))
        Assert.Equal(1, CType(zResults(1), ServerRequest_GetGroupsAndUserMembers).GroupsAndMembers(strGroup).MemberIDs.Count)
    End Sub

    <Fact>
    Public Sub AccessProfilesAreKeptAndAnItemRequestIsRefused()
        Dim zAdmin As Session = mzServer.Logon()
        ' Both profiles grant Create by default and have empty access lists, one for the bucket
        ' and one for items of the type, so the first new-item request below succeeds.
        CreateProfile(zAdmin, "BUCKETS", "BKT:JOB", ge_AccessLevel.Create, New ResourceACL)
        Dim strItems As String = CreateProfile(zAdmin, "ITEMS", "TYP:$VER.CIS", ge_AccessLevel.Create, New ResourceACL)
        Send(zAdmin, 4, New ServerRequest_GetNewCI("TYP:$VER", "BKT:JOB"))
        Assert.True(Get1(Of ServerRequest_GetSecProfiles)(zAdmin, New ServerRequest_GetSecProfiles()).Profiles.Exists(strItems))

        ' The profile is read first because the update must carry its current update level.
        Dim zProfile = Get1(Of ServerRequest_GetSecProfile)(zAdmin, New ServerRequest_GetSecProfile(strItems)).Profile
        Send(zAdmin, 4, New ServerRequest_UpdateSecProfile(New ResourceAccessProfile(strItems, "ITEMS", "TYP:$VER.CIS", ge_AccessLevel.Read, New ResourceACL, zProfile.UpdateLevel)))
        Assert.Equal(ge_AccessLevel.Read, Get1(Of ServerRequest_GetSecProfile)(zAdmin, New ServerRequest_GetSecProfile(strItems)).Profile.UACC)
        ' With the item profile lowered to Read, the same request that succeeded before is
        ' refused.
        Assert.Contains("Request Denied", Send(zAdmin, 8, New ServerRequest_GetNewCI("TYP:$VER", "BKT:JOB")).ToString())

        Send(zAdmin, 4, New ServerRequest_DeleteSecProfile(strItems))
        ' Reading the deleted profile is refused with CIS003.
        Assert.Contains("CIS003", Send(zAdmin, 8, New ServerRequest_GetSecProfile(strItems)).ToString())
        ' With no profile left for the item, the request is still refused, now reporting that no
        ' profile matches.
        Assert.Contains("No Profile matches", Send(zAdmin, 8, New ServerRequest_GetNewCI("TYP:$VER", "BKT:JOB")).ToString())
    End Sub

    <Fact>
    Public Sub NewPasswordLogsOnAndTheOldOneIsRefused()
        Dim zAdmin As Session = mzServer.Logon()
        Dim strUser As String = Create(zAdmin, NewUser("pswd"), Nothing, "old1")
        Dim zUser As Session = mzServer.Logon("pswd", "old1")

        ' The user changes his own password by giving the current one. The session key goes along
        ' with the passwords.
        Send(zUser, 4, New ServerRequest_SetPassword(strUser, "old1", "new1", ServerFixture.SessionKey(zUser)))
        ' The new password must log on, and Logon throws if it does not.
        mzServer.Logon("pswd", "new1")
        ' The old password is now refused at logon with CIU041 in the exception's message.
        Assert.Contains("CIU041", Assert.Throws(Of InvalidOperationException)(Function() mzServer.Logon("pswd", "old1")).Message)
    End Sub

#End Region

#Region "Access rules"

    <Fact>
    Public Sub ProfileAccessListDecidesByGroupAndUser()
        Dim zAdmin As Session = mzServer.Logon()
        Dim strRole As String = Create(zAdmin, New Role("", "Acl Role", "r", 0))
        Dim strGroup As String = Create(zAdmin, New Group("", "Acl Group", "g", True, New Strings, 0))
        Create(zAdmin, NewUser("aclin"), Privileges(strGroup, strRole), "pw")
        Dim strBarred As String = Create(zAdmin, NewUser("aclbarred"), Privileges(strGroup, strRole), "pw")
        ' aclout is not put in the group, so no access list entry names it.
        Create(zAdmin, NewUser("aclout"), Nothing, "pw")
        ' The group may create in the bucket, one of its members may not (a group-and-user entry
        ' outranks a group entry), and everyone else gets the profile's default: no access.
        Dim zACL As New ResourceACL
        zACL.Add(New ResourceACLEntry(strGroup, "", ge_AccessLevel.Create))
        zACL.Add(New ResourceACLEntry(strGroup, strBarred, ge_AccessLevel.None))
        CreateProfile(zAdmin, "BUCKETS", "BKT:ACL", ge_AccessLevel.None, zACL)

        ' One request object is sent by all three users, and only the access-refusal code CIS013
        ' is checked.
        Dim zGetNewCI As New ServerRequest_GetNewCI("TYP:$VER", "BKT:ACL")
        ' -1 accepts either outcome: aclin must not be refused for access, whatever else the
        ' request reports.
        Assert.DoesNotContain("CIS013", Send(mzServer.Logon("aclin", "pw"), -1, zGetNewCI).ToString())
        Assert.Contains("CIS013", Send(mzServer.Logon("aclbarred", "pw"), 8, zGetNewCI).ToString())
        ' With no entry for aclout, the profile's default of None decides.
        Assert.Contains("CIS013", Send(mzServer.Logon("aclout", "pw"), 8, zGetNewCI).ToString())
    End Sub

    <Fact>
    Public Sub PasswordIsSetOnlyWithTheCurrentOneOrByAnAdministrator()
        Dim zAdmin As Session = mzServer.Logon()
        Dim strUser As String = Create(zAdmin, NewUser("pwrule1"), Nothing, "pw")
        Dim strOther As String = Create(zAdmin, NewUser("pwrule2"), Nothing, "pw")
        Dim zUser As Session = mzServer.Logon("pwrule1", "pw")

        ' A wrong current password is refused with CIS084.
        Assert.Contains("CIS084", Send(zUser, 8, New ServerRequest_SetPassword(strUser, "wrong", "new1", ServerFixture.SessionKey(zUser))).ToString())
        ' A user may not set another user's password, which is refused with CIS082.
        Assert.Contains("CIS082", Send(zUser, 8, New ServerRequest_SetPassword(strOther, "", "new1", ServerFixture.SessionKey(zUser))).ToString())
        ' The administrator sets the other user's password with no current one, and the new
        ' password then logs on.
        Send(zAdmin, 4, New ServerRequest_SetPassword(strOther, "", "byadmin", ServerFixture.SessionKey(zAdmin)))
        mzServer.Logon("pwrule2", "byadmin")
    End Sub

    <Fact>
    Public Sub UserChangesAreRefusedWhereTheRulesSay()
        Dim zAdmin As Session = mzServer.Logon()
        Dim strUser As String = Create(zAdmin, NewUser("rules"), Nothing, "pw")
        Dim zUser As Session = mzServer.Logon("rules", "pw")

        ' Only an administrator manages users; a user may change his own contact details only.
        Assert.Contains("CIS091", Send(zUser, 8, New ServerRequest_CreateSecurityCacheObject(NewUser("rules2"), Nothing, "pw", ServerFixture.SessionKey(zUser))).ToString())
        ' Userids are unique without regard to case.
        Assert.Contains("Userid must be unique. There is another user with the Userid 'RULES'",
                        Send(zAdmin, 8, New ServerRequest_CreateSecurityCacheObject(NewUser("RULES"), Nothing, "pw", ServerFixture.SessionKey(zAdmin))).ToString())
        ' The level is read once and reused. The user's own update below raises it, which makes
        ' this value stale for the administrator's later update.
        Dim intLevel As Integer = Cached(strUser).CacheUpdateLevel
        ' Making himself an administrator is refused, although the ID, userid and level are all
        ' correct.
        Assert.Contains("CIS091", Send(zUser, 8, New ServerRequest_UpdateUser(NewUser("rules", strUser, intLevel, rblnAdministrator:=True), New MemberPrivileges)).ToString())
        ' Changing only his e-mail address is allowed.
        Send(zUser, 4, New ServerRequest_UpdateUser(NewUser("rules", strUser, intLevel, "rules@example.com"), New MemberPrivileges))
        ' A copy read before that change is stale; a signed-on user and a system user stay.
        Assert.Contains("CIS100", Send(zAdmin, 8, New ServerRequest_UpdateUser(NewUser("rules", strUser, intLevel), New MemberPrivileges)).ToString())
        ' The user still holds the session opened above, so deleting him is refused with CIS132.
        Assert.Contains("CIS132", Send(zAdmin, 8, New ServerRequest_DeleteSecurityCacheObject(strUser)).ToString())
        ' The system user USR:$SYSTEM cannot be deleted (CIS214).
        Assert.Contains("CIS214", Send(zAdmin, 8, New ServerRequest_DeleteSecurityCacheObject("USR:$SYSTEM")).ToString())
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Sends the requests in one batch. rintExpected 4: the call must succeed (return code up to
    ''' 4); 8: it must be refused; -1: either. Returns the requests as the server answered them and
    ''' its messages.
    ''' </summary>
    Private Function Send(ByVal rzSession As Session, ByVal rintExpected As Integer, ByVal ParamArray rzRequests() As ServerRequest) As Answer
        Dim zErr As ErrorInfo = Nothing
        ' RequestSender.Send returns the batch's return code, and the server's messages that the
        ' assert and Answer show come back through zErr.
        Dim intRC As Integer = RequestSender.Send(mzServer, rzSession, zErr, rzRequests)
        ' Only whether rc is above 4 is compared. Expecting 4 passes for rc 0 to 4, and expecting
        ' 8 passes for any rc above 4; rc 8 with rintExpected 4 fails and shows the messages. A
        ' negative rintExpected checks nothing.
        If rintExpected >= 0 Then Assert.True((intRC > 4) = (rintExpected > 4), "rc " & intRC & ": " & zErr.ToString())
        ' List holds the same request objects that were sent, now filled in by the server.
        Return New Answer With {.List = rzRequests.ToList(), .Err = zErr}
    End Function

    Private Class Answer
        Public List As List(Of ServerRequest)
        Public Err As ErrorInfo
        Public Overrides Function ToString() As String
            ' Tests search the server's messages by calling ToString on the Answer.
            Return Err.ToString()
        End Function
    End Class

    Private Function Get1(Of T As ServerRequest)(ByVal rzSession As Session, ByVal rzRequest As T) As T
        ' Sends one request that must succeed and returns it, answered, as its own type.
        Return CType(Send(rzSession, 4, rzRequest).List(0), T)
    End Function

    Private Function Create(ByVal rzAdmin As Session, ByVal rzObject As CacheObject, Optional ByVal rzPrivileges As MemberPrivileges = Nothing, Optional ByVal rstrPassword As String = "") As String
        ' The session key goes with the password. The result is the ID that the server gave the
        ' new object.
        Return Get1(rzAdmin, New ServerRequest_CreateSecurityCacheObject(rzObject, rzPrivileges, rstrPassword, ServerFixture.SessionKey(rzAdmin))).NewCacheObject.ObjectID
    End Function

    Private Function CreateProfile(ByVal rzAdmin As Session, ByVal rstrClass As String, ByVal rstrName As String, ByVal reUACC As ge_AccessLevel, ByVal rzACL As ResourceACL) As String
        ' An empty ID and update level 0 describe a new profile, and the ID that the server
        ' assigns is returned.
        Return Get1(rzAdmin, New ServerRequest_CreateSecProfile(New ResourceAccessProfile("", rstrClass, rstrName, reUACC, rzACL, 0))).NewProfile.ObjectID
    End Function

    ''' <summary>The object as the server's cache holds it now, or Nothing.</summary>
    Private Function Cached(ByVal rstrObjID As String) As CacheObject
        Dim zObjects As CacheObjectCollection = Nothing
        Dim intLevel As Integer
        ' Reads the whole cache over a direct channel rather than through a session, so it sees
        ' the state after each batch; the cache's overall level is ignored.
        mzServer.Channel(Of IUpdateServer)("UpdateServer").GetEntireCache(mzServer.DBID, zObjects, intLevel, New ErrorInfo)
        ' The collection is indexed from 1 to Count.
        For intIndex As Integer = 1 To zObjects.Count
            If zObjects.GetCacheObject(intIndex).ObjectID = rstrObjID Then Return zObjects.GetCacheObject(intIndex)
        Next
        ' Nothing when no object has the ID, as after a delete.
        Return Nothing
    End Function

    Private Shared Function NewUser(ByVal rstrUserid As String, Optional ByVal rstrObjID As String = "", Optional ByVal rintLevel As Integer = 0,
                                    Optional ByVal rstrEmail As String = "", Optional ByVal rblnAdministrator As Boolean = False) As User
        ' An empty ID and level 0 create a user; an update passes the user's ID and current update
        ' level. Every user here gets the same first and last names and the Standard access level.
        Return New User(rstrObjID, rstrUserid, "First", "Last", rstrEmail, "", "", "", "", "", "", "", "", rblnAdministrator, True, User.eAccessLevel.Standard, rintLevel)
    End Function

    Private Shared Function Privileges(ByVal rstrGroup As String, ByVal rstrRole As String) As MemberPrivileges
        Dim zPrivileges As New MemberPrivileges
        ' One membership: the given group, with the given role.
        zPrivileges.GroupMemberships.Add(rstrGroup, rstrRole)
        Return zPrivileges
    End Function


#End Region

End Class
