Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports ZalvaRen.Cimera.UI

''' <summary>
''' Metadata administration (create, update, delete of cache objects) and the metadata cache
''' (GetEntireCache, GetCacheUpdates, the client's LocalCache), against the running server.
''' </summary>
Public Class MetadataTests
    Implements IClassFixture(Of ServerFixture)

    ''' <summary>
    ''' One fixture instance is shared by every test in this class, so objects created by one test
    ''' stay on the server for the next. Each test therefore uses names of its own.
    ''' </summary>
    Private ReadOnly mzServer As ServerFixture
    ''' <summary>
    ''' xUnit builds a new instance of this class for each Fact, so every test gets its own logon.
    ''' </summary>
    Private ReadOnly mzSession As Session
    Private ReadOnly mzUpdateServer As IUpdateServer
    ''' <summary>
    ''' Send overwrites this field on every call. Create reads it straight after its Send, and
    ''' nothing may be sent in between.
    ''' </summary>
    Private mzReturned As ServerRequest
    ''' <summary>
    ''' Send clears this before each call. Tests read its CacheLevel as the server's level after the
    ''' most recent request.
    ''' </summary>
    Private mzStatus As CimeraStatus

    Public Sub New(ByVal rzServer As ServerFixture)
        mzServer = rzServer
        mzSession = rzServer.Logon()
        ' Every request and cache read in these tests goes through this update-server channel
        ' rather than through client-side helpers.
        mzUpdateServer = rzServer.Channel(Of IUpdateServer)("UpdateServer")
    End Sub

#Region "Helpers"
    ''' <summary>Sends one request to the update server; keeps the request as it came back and the status.</summary>
    Private Function Send(ByVal rzRequest As ServerRequest) As ErrorInfo
        ' The server takes a collection of requests, so the single request is wrapped in one. The
        ' live objects returned through zBucket are not used.
        Dim zRequests As New ServerRequests
        Dim zBucket As LiveObjects = Nothing
        Dim zErr As New ErrorInfo
        zRequests.Add(rzRequest)
        ' This is cleared first, so a status left over from an earlier request cannot be mistaken
        ' for this one's.
        mzStatus = Nothing
        mzUpdateServer.ProcessRequests(ServerFixture.Token(mzSession), mzServer.DBID, zRequests, New ReasonInfo, zBucket, mzStatus, zErr)
        ' After the call, the first entry of the collection is taken as the answer. Only one
        ' request was added, so it is that request's result, which carries fields such as
        ' NewCacheObject.
        mzReturned = zRequests.List(0)
        ' Callers judge the result by RC. Up to 4 passes, since warnings are allowed, and anything
        ' above 4 is a refusal.
        Return zErr
    End Function

    ''' <summary>The message ids of the errors above warning level, e.g. "CIM212E CIS142E"; "" when the request went through.</summary>
    Private Shared Function Failed(ByVal rzErr As ErrorInfo) As String
        ' Errors with RC exactly 4 are left out. The ids keep their order in Errors, so tests can
        ' compare the whole sequence, for example "CIS100E CIS143E".
        Return String.Join(" ", From zError As CimeraError In rzErr.Errors Where zError.RC > 4 Select zError.MessageID)
    End Function

    ''' <summary>The texts of all messages, for the failure report and for refusals.</summary>
    Private Shared Function Texts(ByVal rzErr As ErrorInfo) As String
        ' Lines are joined with LF as "id text". This string serves both as the assertion message
        ' and as the text searched by Contains checks.
        Return String.Join(vbLf, From zError As CimeraError In rzErr.Errors Select zError.MessageID & " " & zError.MessageText)
    End Function

    ''' <summary>
    ''' The object returned is the server's copy, not the argument. Only that copy carries the
    ''' assigned ObjectID and the CacheUpdateLevel that a later Update must present.
    ''' </summary>
    Private Function Create(Of T As CacheObject)(ByVal rzObject As T) As T
        Dim zErr As ErrorInfo = Send(New ServerRequest_CreateCacheObject(rzObject))
        Assert.True(zErr.RC <= 4, Texts(zErr))
        Return DirectCast(DirectCast(mzReturned, ServerRequest_CreateCacheObject).NewCacheObject, T)
    End Function

    ''' <summary>
    ''' The object must carry the CacheUpdateLevel the server currently holds. An older level is
    ''' refused, as UpdatesMustBeCurrentAndChangeSomething shows.
    ''' </summary>
    Private Sub Update(ByVal rzObject As CacheObject)
        Dim zErr As ErrorInfo = Send(New ServerRequest_UpdateCacheObject(rzObject))
        Assert.True(zErr.RC <= 4, Texts(zErr))
    End Sub

    Private Sub Delete(ByVal rstrObjectID As String)
        Dim zErr As ErrorInfo = Send(New ServerRequest_DeleteCacheObject(rstrObjectID))
        Assert.True(zErr.RC <= 4, Texts(zErr))
    End Sub

    ''' <summary>
    ''' When the caller passes a variable, it receives the server's current cache level.
    ''' GetEntireCache must return 0 here.
    ''' </summary>
    Private Function EntireCache(Optional ByRef rintLevel As Integer = 0) As CacheObjectCollection
        Dim zObjects As CacheObjectCollection = Nothing
        Dim zErr As New ErrorInfo
        Assert.Equal(0, mzUpdateServer.GetEntireCache(mzServer.DBID, zObjects, rintLevel, zErr))
        Return zObjects
    End Function

    ''' <summary>A valid link part that allows items of one type.</summary>
    Private Shared Function Part(ByVal rstrTypeObjID As String) As ValidLinkPart
        ' The part allows one kind of item: non-versionable items of the given type, with an empty
        ' key list.
        Dim zPart As New ValidLinkPart(ge_AccessLevel.Update, 0, 0, False, False, False)
        zPart.ValidLinkTypes.Add(New ValidTypeCriteria(CIObject.CIObjectType.NonVersionableCI, rstrTypeObjID, New KeyList))
        Return zPart
    End Function

    ''' <summary>A creatable, non-versionable item type with the given life cycle.</summary>
    Private Shared Function NewItemType(ByVal rstrName As String, ByVal rstrLifeCycleObjID As String) As ItemType
        ' The new type is built with "TYP:$NONVER" as its third constructor argument. A type given
        ' no life cycle id is refused by the server, which NewObjectsAreValidated relies on.
        Dim zType As New ItemType(False, ItemType.CategoryType.Creatable, "TYP:$NONVER")
        zType.Name = rstrName
        zType.LifeCycleObjectId = rstrLifeCycleObjID
        Return zType
    End Function
#End Region

#Region "Metadata administration"
    <Fact>
    Public Sub BucketsStatusesAndLifeCyclesAreCreatedUpdatedAndDeleted()
        ' The statuses are created first because the life cycle refers to them by id.
        Dim zOpen = Create(New Status("", "Open", "", False, True, True, False, 0))
        Dim zDone = Create(New Status("", "Done", "", False, False, False, True, 0))
        Dim zCycle As New LifeCycle("", "Open then done", zOpen.ObjectID, "", 0)
        zCycle.TransitionSets.Add(New LifeCycleTransition(zOpen.ObjectID, zDone.ObjectID, True))
        ' zCycle is replaced by the server's copy, so that the Update below carries the assigned
        ' id and level.
        zCycle = Create(zCycle)
        Dim zBucket = Create(New Bucket("", "Hardware", "", Nothing, 0))
        ' The server assigns the id. An empty id in the request gets a "BKT:" prefix for a bucket.
        Assert.StartsWith("BKT:", zBucket.ObjectID)

        ' zOpen is the server's copy, so its level is current and this update is accepted.
        zOpen.Description = "Being worked on"
        Update(zOpen)
        zCycle.Description = "Two steps"
        Update(zCycle)
        ' The bucket is rebuilt from the created copy's id and CacheUpdateLevel, because the
        ' server compares that level with its own.
        Update(New Bucket(zBucket.ObjectID, "Hardware", "Servers and desks", Nothing, zBucket.CacheUpdateLevel))
        ' A single full read checks all three updates together.
        Dim zCache = EntireCache()
        Assert.Equal("Being worked on", DirectCast(zCache(zOpen.ObjectID), Status).Description)
        Assert.Equal("Two steps", zCache.GetLifeCycle(zCycle.ObjectID).Description)
        Assert.True(zCache.GetLifeCycle(zCycle.ObjectID).IsTransitionValid(zOpen.ObjectID, zDone.ObjectID))
        Assert.Equal("Servers and desks", DirectCast(zCache(zBucket.ObjectID), Bucket).Description)

        ' The order matters. The life cycle goes before its statuses, since a status still used by
        ' a life cycle is refused with "in use by the following lifecycles".
        Delete(zBucket.ObjectID)
        Delete(zCycle.ObjectID)
        Delete(zOpen.ObjectID)
        Delete(zDone.ObjectID)
        zCache = EntireCache()
        For Each strID In {zBucket.ObjectID, zCycle.ObjectID, zOpen.ObjectID, zDone.ObjectID}
            Assert.False(zCache.Exists(strID), strID)
        Next
    End Sub

    <Fact>
    Public Sub ItemTypesLinksAndValidLinksAreCreatedUpdatedAndDeleted()
        ' The objects form a chain, each created after what it names: status, life cycle, link,
        ' item type, valid link and bucket.
        Dim zNew = Create(New Status("", "New", "", False, True, False, False, 0))
        Dim zCycle = Create(New LifeCycle("", "Only new", zNew.ObjectID, "", 0))
        Dim zLink = Create(New Link("", "Uses", "", "uses", "is used by", Link.LinkType.Peer, 0))
        Dim strType As String = Create(NewItemType("Server", zCycle.ObjectID)).ObjectID
        Dim zValidLink = Create(New ValidLink("", "Server uses server", "", zLink.ObjectID, ValidLink.LinkType.Standard, False,
                                              CIObject.CIObjectType.Undefined, "", Part(strType), Part(strType), 0))
        ' The bucket lists the new type through a one-key KeyList. This is checked after the type
        ' is deleted.
        Dim zRoom = Create(New Bucket("", "Server room", "", New KeyList(strType), 0))

        zLink.ForwardText = "depends on"
        Update(zLink)
        zValidLink.Name = "Server depends on server"
        Update(zValidLink)
        ' The valid link has added its display items to the item type, so the type is taken anew.
        Dim zType = EntireCache().GetCIType(strType)
        zType.Description = "Machines that serve"
        zType.CIObjectSpecFormat = "Server [FLD:A$CINAME]"
        Update(zType)
        Dim zCache = EntireCache()
        Assert.Equal("depends on", zCache.GetLink(zLink.ObjectID).ForwardText)
        Assert.Equal("Server depends on server", zCache.GetValidLink(zValidLink.ObjectID).Name)
        Assert.Equal("Machines that serve", zCache.GetCIType(strType).Description)

        ' The valid link is deleted before the type, because deleting a type that a valid link
        ' still refers to is refused with CIM212E CIS144E.
        Delete(zValidLink.ObjectID)
        Delete(strType)
        Delete(zLink.ObjectID)
        zCache = EntireCache()
        ' Deleting the item type has taken it out of the bucket.
        Assert.Equal(0, DirectCast(zCache(zRoom.ObjectID), Bucket).ValidItemTypes.Count)
        ' The status, the life cycle and the bucket are left on the shared server.
        For Each strID In {zValidLink.ObjectID, strType, zLink.ObjectID}
            Assert.False(zCache.Exists(strID), strID)
        Next
    End Sub

    <Fact>
    Public Sub ObjectsInUseOrOfTheSystemAreNotDeleted()
        Dim zStatus = Create(New Status("", "Planned", "", False, True, False, False, 0))
        Dim zCycle = Create(New LifeCycle("", "Only planned", zStatus.ObjectID, "", 0))
        Dim zLink = Create(New Link("", "Feeds", "", "feeds", "is fed by", Link.LinkType.Peer, 0))
        Dim strType As String = Create(NewItemType("Power supply", zCycle.ObjectID)).ObjectID
        Create(New ValidLink("", "Supply feeds supply", "", zLink.ObjectID, ValidLink.LinkType.Standard, False,
                             CIObject.CIObjectType.Undefined, "", Part(strType), Part(strType), 0))

        ' The valid link created just above keeps the type in use.
        Dim zErr As ErrorInfo = Send(New ServerRequest_DeleteCacheObject(strType))
        Assert.Equal("CIM212E CIS144E", Failed(zErr))
        Assert.Contains("Deleting Item Type would leave Valid Link 'Supply feeds supply", Texts(zErr))
        zErr = Send(New ServerRequest_DeleteCacheObject(zStatus.ObjectID))
        Assert.Equal("CIM212E CIS144E", Failed(zErr))
        Assert.Contains("in use by the following lifecycles", Texts(zErr))
        ' System objects are refused too, but the first id differs with the object: CIS214E for
        ' the root type and CIS003E for the NONE bucket.
        Assert.Equal("CIS214E CIS144E", Failed(Send(New ServerRequest_DeleteCacheObject("TYP:$ROOT"))))
        Assert.Equal("CIS003E CIS144E", Failed(Send(New ServerRequest_DeleteCacheObject("BKT:NONE"))))
        ' The refused delete has left the type in place.
        Assert.True(EntireCache().Exists(strType))
        ' Users are deleted by the security request alone.
        Send(New ServerRequest_CreateSecurityCacheObject(New User("", "KEPT", "Kept", "User", "", "", "", "", "", "", "", "", "", False, True, User.eAccessLevel.Standard, 0), Nothing, "secret1", ServerFixture.SessionKey(mzSession)))
        ' The Send result is not checked here, so the new user's id is read from the returned
        ' request.
        Dim strUser As String = DirectCast(mzReturned, ServerRequest_CreateSecurityCacheObject).NewCacheObject.ObjectID
        ' A user goes through the generic delete only to be refused, with CIS001C as its first id.
        Assert.Equal("CIS001C CIS144E", Failed(Send(New ServerRequest_DeleteCacheObject(strUser))))
        Assert.True(EntireCache().Exists(strUser))
    End Sub
#End Region

#Region "Validation rules"
    <Fact>
    Public Sub NewObjectsAreValidated()
        Create(New Bucket("", "Network", "", Nothing, 0))
        ' "NETWORK" differs from "Network" only in case, yet it is refused as a duplicate name.
        Dim zErr As ErrorInfo = Send(New ServerRequest_CreateCacheObject(New Bucket("", "NETWORK", "", Nothing, 0)))
        Assert.Equal("CIM212E CIS142E", Failed(zErr))
        Assert.Contains("Name must be unique", Texts(zErr))

        ' The server refuses this status's set of flags. Its message names both 'Agent for Change'
        ' and 'Final'.
        zErr = Send(New ServerRequest_CreateCacheObject(New Status("", "Scrapped", "", False, False, True, True, 0)))
        Assert.Contains("'Agent for Change' and a 'Final' state", Texts(zErr))
        Assert.True(zErr.RC > 4)

        Dim zWaiting = Create(New Status("", "Waiting", "", False, True, False, False, 0))
        Dim zLoop As New LifeCycle("", "Loop", zWaiting.ObjectID, "", 0)
        ' The only transition leads from Waiting back to Waiting.
        zLoop.TransitionSets.Add(New LifeCycleTransition(zWaiting.ObjectID, zWaiting.ObjectID, True))
        zErr = Send(New ServerRequest_CreateCacheObject(zLoop))
        Assert.Contains("same Status defined for both 'From' and 'To'", Texts(zErr))
        Assert.True(zErr.RC > 4)

        zErr = Send(New ServerRequest_CreateCacheObject(NewItemType("Cable", "")))
        Assert.Contains("Lifecycle must be specified for a Creatable Item Type", Texts(zErr))
        Assert.True(zErr.RC > 4)

        ' A field id's part after FLD: may hold only letters, digits and $@_#-.
        Dim zBadField = NewItemType("Patch panel", "")
        ' The id holds a space, which is outside the allowed characters.
        zBadField.CIFields.Add(New FieldDef("FLD:APORT NAME", FieldDef.FieldType.Alphanumeric, "Port", "", True, False, True, "", "", 0, "", True))
        zErr = Send(New ServerRequest_CreateCacheObject(zBadField))
        Assert.Contains("Field Id 'FLD:APORT NAME' is invalid format", Texts(zErr))
        Assert.True(zErr.RC > 4)

        Dim zBadColouring = NewItemType("Patch lead", "")
        zBadColouring.CISections.Add(New FormSection("TAB:LEAD", "Lead"))
        ' Only the condition part of the threshold cannot be evaluated. Here the message text
        ' alone is checked, not the RC.
        zBadColouring.CISections("TAB:LEAD").Thresholds.Add("1 < < 2|Red|White")
        Assert.Contains("Error evaluating colouring condition '1 < < 2'", Texts(Send(New ServerRequest_CreateCacheObject(zBadColouring))))

        ' A given object id is checked: its prefix, and that it is not taken.
        Assert.Equal("CIS236E CIS142E", Failed(Send(New ServerRequest_CreateCacheObject(New Bucket("STA:X", "Racks", "", Nothing, 0)))))
        ' Both refusals end in CIS142E, as the other refused creates in this test do.
        Assert.Equal("CIS212E CIS142E", Failed(Send(New ServerRequest_CreateCacheObject(New Link("LNK:$ROOT", "Root", "", "a", "b", Link.LinkType.Peer, 0)))))
    End Sub

    ''' <summary>
    ''' This test passes as long as Create's RC ≤ 4 assertion holds for the blade. No field values
    ''' are checked.
    ''' </summary>
    <Fact>
    Public Sub ChildFieldRuleMarkedToOverrideReplacesTheParentRule()
        Dim zRacked = Create(New Status("", "Racked", "", False, True, False, False, 0))
        Dim zCycle = Create(New LifeCycle("", "Only racked", zRacked.ObjectID, "", 0))
        Dim zChassis As New ItemType(False, ItemType.CategoryType.Container, "TYP:$NONVER")
        zChassis.Name = "Chassis"
        zChassis.LifeCycleObjectId = zCycle.ObjectID
        zChassis.CIFields.Add(New FieldDef("FLD:ASLOT", FieldDef.FieldType.Alphanumeric, "Slot", "", True, False, True, "", "", 0, "", True))
        zChassis.CIFieldRules.Add(New FieldRule("FLD:ASLOT", "", "", "'TRUE'", "", "", "", "", "", ""))
        Dim zBlade As ItemType = NewItemType("Blade", zCycle.ObjectID)
        ' The chassis must exist before the blade, because the blade names the chassis's id as its
        ' container type.
        zBlade.ContainerTypeObjId = Create(zChassis).ObjectID
        ' The marker is written in lower case; the child's expression then stands alone.
        zBlade.CIFieldRules.Add(New FieldRule("FLD:ASLOT", "", "", "[overrides_parentfieldrule] 'FALSE'", "", "", "", "", "", ""))
        Create(zBlade)
    End Sub

    <Fact>
    Public Sub ReasonRulesNeedNoToStatus()
        Dim zLogged = Create(New Status("", "Logged", "", False, True, False, False, 0))
        Dim zType = NewItemType("Router", Create(New LifeCycle("", "Only logged", zLogged.ObjectID, "", 0)).ObjectID)
        ' A rule for every update of an item, whatever status it goes to: the form the server looks up.
        zType.ReasonRules.Add(New ReasonRule("Say why", CIObject.CIObjectType.NonVersionableCI, Activity.ActivityType.eActivity_UpdateCI, "", True, False))
        ' The rule carries no to-status. The server's copy must still return it for the object
        ' type and activity alone.
        Dim strType As String = Create(zType).ObjectID
        Assert.NotNull(EntireCache().GetCIType(strType).ReasonRules.FindRule(CIObject.CIObjectType.NonVersionableCI, Activity.ActivityType.eActivity_UpdateCI))
    End Sub

    <Fact>
    Public Sub UpdatesMustBeCurrentAndChangeSomething()
        Dim zBucket = Create(New Bucket("", "Storage", "", Nothing, 0))
        ' This update raises the server's level above the level held by zBucket.
        Update(New Bucket(zBucket.ObjectID, "Storage", "Disks", Nothing, zBucket.CacheUpdateLevel))
        ' The client's copy is now behind the server's.
        Assert.Equal("CIS100E CIS143E", Failed(Send(New ServerRequest_UpdateCacheObject(New Bucket(zBucket.ObjectID, "Storage", "Tapes", Nothing, zBucket.CacheUpdateLevel)))))
        ' A freshly read copy passes the level check. Sent unchanged, it is refused with CIS129E
        ' because it alters nothing.
        Dim zCurrent = DirectCast(EntireCache()(zBucket.ObjectID), Bucket)
        Assert.Equal("CIS129E CIS143E", Failed(Send(New ServerRequest_UpdateCacheObject(zCurrent))))
        ' Neither refused update has been applied.
        Assert.Equal("Disks", DirectCast(EntireCache()(zBucket.ObjectID), Bucket).Description)
    End Sub
#End Region

#Region "Metadata cache"
    <Fact>
    Public Sub GetCacheUpdatesSendsWhatChangedAfterTheClientsLevel()
        Dim intLevel As Integer
        ' The level is taken before any change, so the later GetCacheUpdates call covers the
        ' create, update and delete below.
        EntireCache(intLevel)
        Dim zKept = Create(New Bucket("", "Kept", "", Nothing, 0))
        Dim zGone = Create(New Bucket("", "Gone", "", Nothing, 0))
        Update(New Bucket(zKept.ObjectID, "Kept", "Changed", Nothing, zKept.CacheUpdateLevel))
        Delete(zGone.ObjectID)
        Dim intServerLevel As Integer
        Dim zCache = EntireCache(intServerLevel)
        Assert.True(zCache.Exists(zKept.ObjectID) AndAlso Not zCache.Exists(zGone.ObjectID))
        ' The status returned with the last Send, the Delete, reports the same level as a full
        ' read.
        Assert.Equal(intServerLevel, mzStatus.CacheLevel)

        Dim zChanged As CacheObjects = Nothing
        Dim strDeleted As String = Nothing
        ' intLevel is passed by reference and comes back as the server's level.
        Assert.Equal(0, mzUpdateServer.GetCacheUpdates(mzServer.DBID, zChanged, strDeleted, intLevel, New ErrorInfo))
        Assert.Equal(intServerLevel, intLevel)
        ' Kept was created and then updated, yet it comes back once, with its latest content. Gone
        ' was created and deleted after the level, so it appears only among the deleted ids.
        Assert.Equal({zKept.ObjectID}, zChanged.List.Select(Function(zObject) zObject.ObjectID))
        Assert.Equal("Changed", DirectCast(zChanged(0), Bucket).Description)
        ' With one deletion, the deleted ids string is exactly that id.
        Assert.Equal(zGone.ObjectID, strDeleted)
        ' A client at the current level is told so.
        Assert.Equal(1, mzUpdateServer.GetCacheUpdates(mzServer.DBID, zChanged, strDeleted, intLevel, New ErrorInfo))
    End Sub

    <Fact>
    Public Sub LocalCacheFollowsTheServer()
        ' A fresh folder is used for each run, so Start cannot find a local cache file left by
        ' another test.
        Dim strDir As String = IO.Path.Combine(mzServer.Folder, "client-" & Guid.NewGuid().ToString("N"))
        Dim zErr As New ErrorInfo
        Dim zLocal As New LocalCache(mzSession, mzSession.CimeraDb, strDir)
        Dim zEvents As New List(Of String)
        ' Each event is recorded as action and id, so the exact order of notifications can be
        ' checked.
        AddHandler zLocal.CacheObjectUpdate, Sub(reAction As ObjectAction, rstrObjID As String, rzObject As CacheObject) zEvents.Add(reAction.ToString & " " & rstrObjID)
        Assert.Equal(0, zLocal.Start(zErr))
        Dim intLevel As Integer
        EntireCache(intLevel)
        Assert.Equal(intLevel, zLocal.CacheLevel)
        Assert.True(zLocal.CITypes.Exists("TYP:$ROOT"))

        Dim zRacks = Create(New Bucket("", "Racks", "", Nothing, 0))
        Dim zShelves = Create(New Bucket("", "Shelves", "", Nothing, 0))
        ' The level passed is the one returned by the most recent Send, the second Create.
        Assert.Equal(0, zLocal.CheckForCacheUpdates(mzStatus.CacheLevel, zErr))
        Update(New Bucket(zRacks.ObjectID, "Racks", "19 inch", Nothing, zRacks.CacheUpdateLevel))
        Delete(zShelves.ObjectID)
        Assert.Equal(0, zLocal.CheckForCacheUpdates(mzStatus.CacheLevel, zErr))
        ' The first check reports the two creations. The second reports the update and then the
        ' deletion.
        Assert.Equal({"Created " & zRacks.ObjectID, "Created " & zShelves.ObjectID, "Update " & zRacks.ObjectID, "Delete " & zShelves.ObjectID}, zEvents)
        Assert.Equal("19 inch", zLocal.Buckets(zRacks.ObjectID).Description)
        Assert.False(zLocal.Buckets.Exists(zShelves.ObjectID))
        Assert.Equal(mzStatus.CacheLevel, zLocal.CacheLevel)

        ' A later start reads the local file; once emptied, it fetches the whole cache again.
        Dim zCables = Create(New Bucket("", "Cables", "", Nothing, 0))
        ' This cache starts from the file zLocal left behind. Cables was created after zLocal's
        ' last check, and Start does not fetch it.
        Dim zFromFile As New LocalCache(mzSession, mzSession.CimeraDb, strDir)
        Assert.Equal(0, zFromFile.Start(zErr))
        Assert.False(zFromFile.Buckets.Exists(zCables.ObjectID))
        Assert.Equal(0, LocalCache.Empty(mzServer.DBID, strDir, zErr))
        Dim zFromServer As New LocalCache(mzSession, mzSession.CimeraDb, strDir)
        ' With the file emptied, Start loads the whole cache from the server, Cables included.
        Assert.Equal(0, zFromServer.Start(zErr))
        Assert.True(zFromServer.Buckets.Exists(zCables.ObjectID))
        Assert.Equal(mzStatus.CacheLevel, zFromServer.CacheLevel)
        ' zErr has been reused since the start of the test, so this checks that no call up to here
        ' added an error above warning level.
        Assert.True(zErr.RC <= 4, Texts(zErr))

        ' Emptying, reloading or updating that fails inside its transaction rolls it back, leaving the file free for others.
        Dim zFile As New DBAccessor(New DbInfo("Cache", DbInfo.DBSystemType.SQLITE, DbInfo.DBConnectionType.ODBC, False,
                                               "Driver=SQLite3;Database=" & IO.Path.Combine(strDir, "LocalCache.mdb") & ";Timeout=1000", "", "Cache", "", "", "Cache", "", ""),
                                    DBAccessor.ConnectionMode.Full)
        ' The connection opens the local file directly. Dropping LCC, whose columns are given in
        ' the CREATE below, makes the cache's own operations fail.
        Assert.Equal(0, zFile.ExecuteCommand("DROP TABLE LCC", True, "", zErr))
        Assert.True(LocalCache.Empty(mzServer.DBID, strDir, New ErrorInfo) > 4)
        ' A second statement on the same file succeeds. It can only do so because the failed Empty
        ' released the file, as the rollback keeps it free.
        Assert.True(zFile.ExecuteCommand("DELETE FROM LCA WHERE 1 = 0", True, "", zErr) = 0, Texts(zErr))
        ' Both a check from level 0 and a check from the current level after a new object fail
        ' while LCC is missing.
        Assert.True(zFromServer.CheckForCacheUpdates(0, New ErrorInfo) > 4)
        Create(New Bucket("", "Trays", "", Nothing, 0))
        Assert.True(zFromServer.CheckForCacheUpdates(mzStatus.CacheLevel, New ErrorInfo) > 4)
        ' LCC is recreated with its two columns, so the cache's operations can succeed again.
        Assert.True(zFile.ExecuteCommand("CREATE TABLE LCC (LCCDBID VARCHAR(50) NOT NULL PRIMARY KEY, LCCCacheLevel INTEGER NOT NULL)", True, "", zErr) = 0, Texts(zErr))
        ' The test's own connection is closed so it does not hold the file.
        zFile.Disconnect(zErr)
        ' Once LCC is back, a check from level 0 succeeds.
        Assert.Equal(0, zFromServer.CheckForCacheUpdates(0, zErr))
    End Sub
#End Region

End Class
