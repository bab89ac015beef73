Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports ZalvaRen.Cimera.UI

''' <summary>
''' A server with a workflow group "Team", a user MEMBER who holds the publisher role on it and a
''' user OTHER in no group, each logged on.
''' </summary>
Public Class PublishingFixture
    Inherits ServerFixture

    ''' <summary>
    ''' IDs the server returns when the fixture creates the group and the two users. GroupId serves
    ''' both as the owner of shared items and as the permitted group in the tests.
    ''' </summary>
    Public ReadOnly GroupId, MemberId, OtherId As String
    ''' <summary>
    ''' These sessions are logged on once and shared by every test in the class. Each test therefore
    ''' deletes what it creates, so that the owned and visible lists other tests compare stay
    ''' predictable.
    ''' </summary>
    Public ReadOnly Admin, Member, Other As Session

    Public Sub New()
        Admin = Logon()
        ' The group is created first because MEMBER's membership needs its ID. The ObjectID of the
        ' returned cache object becomes GroupId.
        GroupId = Update(Me, Admin, New ServerRequest_CreateSecurityCacheObject(New Group("", "Team", "", True, New Strings, 0), Nothing, "", SessionKey(Admin))).NewCacheObject.ObjectID
        Dim zMemberships As New GroupMembershipCollection
        ' The membership pairs the group ID with the publisher role. This is what later lets
        ' MEMBER create, update and delete the group's items while OTHER cannot.
        zMemberships.Add(GroupId, "ROL:$PUBLISHER")
        MemberId = NewUser("MEMBER", New MemberPrivileges(zMemberships))
        OtherId = NewUser("OTHER", New MemberPrivileges)
        ' Logons follow the creation of both users and use the password NewUser assigned to each.
        Member = Logon("MEMBER", "secret1")
        Other = Logon("OTHER", "secret1")
    End Sub

    Private Function NewUser(ByVal rstrUserid As String, ByVal rzPrivileges As MemberPrivileges) As String
        ' The user ID and the display name are both taken from rstrUserid. The access level is
        ' standard, which is why the administrator-only checks refuse both users.
        Dim zUser As New User("", rstrUserid, rstrUserid, "Test", "", "", "", "", "", "", "", "", "", False, True, User.eAccessLevel.Standard, 0)
        ' Admin creates the user with the given privileges and a fixed password. The function
        ' returns the new user's object ID.
        Return Update(Me, Admin, New ServerRequest_CreateSecurityCacheObject(zUser, rzPrivileges, "secret1", SessionKey(Admin))).NewCacheObject.ObjectID
    End Function

End Class

''' <summary>Saved queries and dashboards (publishable items) through the update and query services.</summary>
Public Class PublishableItemTests
    Implements IClassFixture(Of PublishingFixture)

    ''' <summary>
    ''' Both flags are combined so that the visible and owned lookups return queries and dashboards
    ''' together.
    ''' </summary>
    Private Const BothTypes As PublishableItemTypeFlags = PublishableItemTypeFlags.UserQuery Or PublishableItemTypeFlags.Dashboard
    Private ReadOnly mzServer As PublishingFixture

    Public Sub New(ByVal rzServer As PublishingFixture)
        mzServer = rzServer
    End Sub

    ''' <summary>
    ''' The category is always "Tests" and the view a grid. Callers pass Nothing as permitted groups
    ''' for private items and an empty KeyList for an item shown to everyone.
    ''' </summary>
    Private Function NewQuery(ByVal rstrName As String, ByVal rstrOwner As String, ByVal rzPermittedGroups As KeyList, Optional ByVal rstrCQL As String = "SELECT ITEMS") As UserQuery
        Return New UserQuery(New PublishingOptions(rstrName, "Tests", "", rstrOwner, rzPermittedGroups), rstrCQL, New QuerySymbolicCollection, UserQuery.ViewType.Grid)
    End Function

    ''' <summary>Creates the item as the session's user; returns its object ID ("" when refused).</summary>
    Private Function Create(ByVal rzSession As Session, ByVal rzItem As PublishableItem, ByRef rzErr As ErrorInfo) As String
        ' rzErr is ByRef, so callers read the RC or the message of this call from their own
        ' variable.
        Return Update(mzServer, rzSession, New ServerRequest_CreatePublishableItem(rzItem), rzErr).PublishableItem.ObjectID
    End Function

    ''' <summary>Deletes the items one by one as the session's user; each delete must succeed.</summary>
    Private Sub Delete(ByVal rzSession As Session, ByVal ParamArray rstrObjectIds() As String)
        ' One error object is reused. Each delete's RC is asserted before the next delete starts,
        ' so the first failure stops the loop, and the order of IDs matters when one item shows
        ' another.
        Dim zErr As ErrorInfo = Nothing
        For Each strObjectId As String In rstrObjectIds
            Update(mzServer, rzSession, New ServerRequest_DeletePublishableItem(strObjectId), zErr)
            Assert.Equal(0, zErr.RC)
        Next
    End Sub

    ''' <summary>
    ''' Lists the items of both types that the given user and group IDs may see, asked on the
    ''' session's behalf and returned through Sorted.
    ''' </summary>
    Private Function Visible(ByVal rzSession As Session, ByVal rstrUserObjId As String, ByVal rzGroupIds As KeyList) As String
        Dim zErr As ErrorInfo = Nothing
        Dim zResult = Query(mzServer, rzSession, New ServerRequest_GetVisiblePublishableItems(BothTypes, rstrUserObjId, rzGroupIds), zErr)
        Assert.Equal(0, zErr.RC)
        Return Sorted(zResult.PublishableItems)
    End Function

    Private Function Owned(ByVal rstrOwnerId As String) As String
        Dim zErr As ErrorInfo = Nothing
        ' The lookup always runs as Admin, so the result depends only on the owner ID and not on
        ' the caller's rights.
        Dim zResult = Query(mzServer, mzServer.Admin, New ServerRequest_GetOwnedPublishableItems(BothTypes, New KeyList(rstrOwnerId)), zErr)
        Assert.Equal(0, zErr.RC)
        Return Sorted(zResult.PublishableItems)
    End Function

    ''' <summary>
    ''' Sorting the IDs and joining them with commas gives one string that is independent of the
    ''' server's order. For example, IDs "b" and "a" give "a,b", and no items give "".
    ''' </summary>
    Private Shared Function Sorted(ByVal rzItems As PublishableItemCollection) As String
        Dim zIds As New List(Of String)
        For Each strId As String In rzItems.KeyList
            zIds.Add(strId)
        Next
        zIds.Sort()
        Return String.Join(",", zIds)
    End Function

    Private Function GetItem(ByVal rstrObjectId As String, ByRef rzErr As ErrorInfo) As PublishableItem
        ' Reads as OTHER, who is in no group. When the item does not exist, the result is Nothing
        ' and rzErr holds the error.
        Return Query(mzServer, mzServer.Other, New ServerRequest_GetPublishableItem(rstrObjectId), rzErr).PublishableItem
    End Function

    <Fact>
    Public Sub QueriesAndDashboardsAreCreatedSharedUpdatedAndDeleted()
        Dim zErr As ErrorInfo = Nothing
        ' The group is both owner and permitted group, so this is a shared query.
        Dim strQuery = Create(mzServer.Member, NewQuery("Open items", mzServer.GroupId, New KeyList(mzServer.GroupId)), zErr)
        Assert.Equal(0, zErr.RC)
        ' MEMBER is the owner and the permitted groups are Nothing, so the dashboard is private.
        Dim zDashboard As New Dashboard(New PublishingOptions("My board", "", "", mzServer.MemberId, Nothing), New DashboardElementList)
        Dim strDashboard = Create(mzServer.Member, zDashboard, zErr)
        Assert.Equal(0, zErr.RC)

        ' The group's query is seen by its member, the private dashboard by its owner only.
        Assert.Equal(strDashboard & "," & strQuery, Visible(mzServer.Member, mzServer.MemberId, New KeyList(mzServer.GroupId)))
        ' OTHER passes an empty group list and sees neither item.
        Assert.Equal("", Visible(mzServer.Other, mzServer.OtherId, New KeyList))
        Assert.Equal(strDashboard, Owned(mzServer.MemberId))
        ' Ownership splits by owner: the dashboard is under MEMBER, the query under the group.
        Assert.Equal(strQuery, Owned(mzServer.GroupId))

        ' Only the CQL differs from the original. SetObjectID on the next line makes the update
        ' target the existing query rather than a new one.
        Dim zChanged = NewQuery("Open items", mzServer.GroupId, New KeyList(mzServer.GroupId), "SELECT ITEMS WHERE [MYNAME]")
        zChanged.SetObjectID(strQuery)
        Update(mzServer, mzServer.Member, New ServerRequest_UpdatePublishableItem(zChanged), zErr)
        Assert.Equal(0, zErr.RC)
        ' Reading the item back as OTHER confirms that the stored CQL changed.
        Assert.Equal("SELECT ITEMS WHERE [MYNAME]", CType(GetItem(strQuery, zErr), UserQuery).CQL)

        Delete(mzServer.Member, strQuery, strDashboard)
        Assert.Null(GetItem(strQuery, zErr))
        ' After deletion the fetch returns Nothing and the error text carries CIS003E.
        Assert.Contains("CIS003E", zErr.ToString())
        Assert.Equal("", Owned(mzServer.MemberId))
    End Sub

    <Fact>
    Public Sub OnlyOwnersAndPublishersManageItems()
        ' zErr is reused, so each Assert.Contains checks only the message of the call just before
        ' it.
        Dim zErr As ErrorInfo = Nothing
        ' Publishing to a group needs the publisher role on it; showing an item to everyone needs an administrator.
        Create(mzServer.Other, NewQuery("Theirs", mzServer.GroupId, New KeyList(mzServer.GroupId)), zErr)
        Assert.Contains("User not authorised to publish to group 'Team'", zErr.ToString())
        ' A group owner with an empty permitted list would show the item to everyone. MEMBER's
        ' publisher role is not enough for that.
        Create(mzServer.Member, NewQuery("For all", mzServer.GroupId, New KeyList), zErr)
        Assert.Contains("Only an administrator can make a publishable item visible to all", zErr.ToString())
        ' OTHER tries to create a private item whose owner is MEMBER.
        Create(mzServer.Other, NewQuery("Not mine", mzServer.MemberId, Nothing), zErr)
        Assert.Contains("Only an administrator can manage private items owned by other users", zErr.ToString())

        ' Deleting a private item needs its owner, a group's item a publisher of the group.
        Dim strPrivate = Create(mzServer.Member, NewQuery("Private", mzServer.MemberId, Nothing), zErr)
        Dim strShared = Create(mzServer.Member, NewQuery("Shared", mzServer.GroupId, New KeyList(mzServer.GroupId)), zErr)
        ' OTHER is not the private item's owner, and the error text carries CIS224E.
        Update(mzServer, mzServer.Other, New ServerRequest_DeletePublishableItem(strPrivate), zErr)
        Assert.Contains("CIS224E", zErr.ToString())
        ' OTHER is not a publisher of Team, and the error text carries CIS225E.
        Update(mzServer, mzServer.Other, New ServerRequest_DeletePublishableItem(strShared), zErr)
        Assert.Contains("CIS225E", zErr.ToString())

        ' Updating needs the same: another user cannot make either item his own.
        Dim zTaken = NewQuery("Taken", mzServer.OtherId, Nothing)
        zTaken.SetObjectID(strPrivate)
        Update(mzServer, mzServer.Other, New ServerRequest_UpdatePublishableItem(zTaken), zErr)
        Assert.Contains("Only an administrator can manage private items owned by other users", zErr.ToString())
        zTaken.SetObjectID(strShared)
        Update(mzServer, mzServer.Other, New ServerRequest_UpdatePublishableItem(zTaken), zErr)
        Assert.Contains("User not authorised to publish to group 'Team'", zErr.ToString())
        ' The owned lists confirm that both refused updates left ownership as it was.
        Assert.Equal(strPrivate, Owned(mzServer.MemberId))
        Assert.Equal("", Owned(mzServer.OtherId))
        Delete(mzServer.Member, strPrivate, strShared)
    End Sub

    <Fact>
    Public Sub ItemsMustBeCompleteUniqueAndUnused()
        Dim zErr As ErrorInfo = Nothing
        ' The CQL references [REGION], but NewQuery supplies an empty symbolic collection, so
        ' creation fails and names the undefined symbolic.
        Create(mzServer.Admin, NewQuery("Needs a value", "USR:$ADMIN", Nothing, "SELECT ITEMS WHERE [REGION]"), zErr)
        Assert.Contains("The following symbolics are referenced but not defined: REGION", zErr.ToString())

        ' Public names are unique per category.
        Dim strQuery = Create(mzServer.Admin, NewQuery("Everyone's", mzServer.GroupId, New KeyList), zErr)
        Assert.Equal(0, zErr.RC)
        ' The same name in the same category is refused with CIS210E.
        Create(mzServer.Admin, NewQuery("Everyone's", mzServer.GroupId, New KeyList), zErr)
        Assert.Contains("CIS210E", zErr.ToString())
        ' A group's item with no permitted groups is seen by everyone.
        Assert.Contains(strQuery, Visible(mzServer.Other, mzServer.OtherId, New KeyList))

        ' A query that a dashboard shows cannot be deleted until the dashboard has gone.
        Dim zElements As New DashboardElementList
        ' The element refers to the query by its object ID, which links the dashboard to the
        ' query.
        zElements.Add(New DashboardElement(strQuery, "Shown", UserQuery.ViewType.Grid, 100, 100, False))
        Dim strDashboard = Create(mzServer.Admin, New Dashboard(New PublishingOptions("Board", "", "", "USR:$ADMIN", Nothing), zElements), zErr)
        ' The delete is refused with CIS057E while the dashboard still shows the query.
        Update(mzServer, mzServer.Admin, New ServerRequest_DeletePublishableItem(strQuery), zErr)
        Assert.Contains("CIS057E", zErr.ToString())
        ' The dashboard must go first. In the reverse order, Delete's RC assertion on the query
        ' would fail.
        Delete(mzServer.Admin, strDashboard, strQuery)
    End Sub

End Class
