Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports ZalvaRen.Cimera.UI

''' <summary>
''' A server with MaxQueryRows 4 and the metadata items need, made by the administrator through
''' CreateCacheObject and CreateSecProfile: profiles that give everyone full access, a life cycle
''' Open then Closed, the unique non-versionable type Server (own field Rack, an integer 1..42 that
''' is mandatory and must be below 40), the versionable type Software and the type Cable (both
''' without object spec formats of their own), one bucket for all three and the valid link
''' "Server uses Server".
''' </summary>
Public Class ItemsFixture
    Inherits ServerFixture

    ''' <summary>
    ''' Logged on once in the constructor. Update, Refused and Read all send as this session unless
    ''' another is given.
    ''' </summary>
    Public ReadOnly Admin As Session
    Public ReadOnly ServerType, SoftwareType, CableType, Bucket, Uses As String

    Public Sub New()
        ' MaxQueryRows 4 lets the row-limit test reach the cap with five items. The database
        ' attributes are left Nothing.
        Me.New(Nothing, New Dictionary(Of String, String) From {{"MaxQueryRows", "4"}})
    End Sub

    Protected Sub New(ByVal rzDatabaseAttributes As IDictionary(Of String, String), ByVal rzAppSettings As IDictionary(Of String, String))
        MyBase.New(rzDatabaseAttributes, rzAppSettings)
        ' Logon must come before the first Update, which sends as Admin.
        Admin = Logon()
        For Each strClass In {ResourceAccessProfile.BUCKETS, ResourceAccessProfile.ITEMS, ResourceAccessProfile.VALIDLINKS}
            ' Later tests add narrower profiles over these, such as one bucket at Read or one
            ' type's items at Read. Their refusals show that the narrower profile decides for what
            ' it names.
            Update(New ServerRequest_CreateSecProfile(New ResourceAccessProfile("", strClass, "**", ge_AccessLevel.Administrator, New ResourceACL, 0)))
        Next
        Dim strOpen As String = Create(New Status("", "Open", "", False, False, False, False, 0))
        ' Closed differs from Open only in its last flag. The link query test relies on Open not
        ' being a final state.
        Create(New Status("", "Closed", "", False, False, False, True, 0))
        ' The life cycle starts at Open, so new items of all three types carry status Open, as the
        ' status deletion test shows.
        Dim strLifeCycle As String = Create(New LifeCycle("", "Open then closed", strOpen, "", 0))

        Dim zServer As New ItemType("", "TYP:$NONVER", New KeyList, "Server", "", strLifeCycle, ItemType.CategoryType.Creatable, False, False, False, True,
                                    "[FLD:A$CINAME]", "", "", New ItemThresholds, "", "", ItemType.UniquenessLevel.Unique, 0)
        ' Rack is mandatory and limited to 1..42, so an empty value, 43 or "x" is refused at
        ' creation.
        zServer.CIFields.Add(New FieldDef("FLD:IRACK", FieldDef.FieldType.Integer, "Rack", "", True, False, True, "1", "42", 0, "", True))
        ' The 'TRUE' condition makes this rule apply to every server, so 41 passes the range check
        ' but fails here.
        zServer.CIFieldRules.Add(New FieldRule("FLD:IRACK", "", "", "'TRUE'", "[THIS] < 40", "Rack must be below 40", "", "", "", ""))
        ' Because the type is Unique, a second server with the same name is refused with CIS047.
        ' The NonUnique Software type accepts two.
        ServerType = Create(zServer)
        ' Software is versionable and has an empty spec format, which the spec test later
        ' replaces.
        SoftwareType = Create(New ItemType("", "TYP:$VER", New KeyList, "Software", "", strLifeCycle, ItemType.CategoryType.Creatable, True, False, False, True,
                                           "", "", "", New ItemThresholds, "", "", ItemType.UniquenessLevel.NonUnique, 0))
        CableType = Create(New ItemType("", "TYP:$NONVER", New KeyList, "Cable", "", strLifeCycle, ItemType.CategoryType.Creatable, False, False, False, True,
                                        "", "", "", New ItemThresholds, "", "", ItemType.UniquenessLevel.NonUnique, 0))
        ' The bucket takes a comma-joined list of the three type ids.
        Bucket = Create(New Bucket("", "Main", "", New KeyList(ServerType & "," & SoftwareType & "," & CableType), 0))
        Uses = NewValidLink("Server uses Server", ServerType, ServerType, 0)
    End Sub

    ''' <summary>A valid link from items of one type to items of another; rintMinLinks is required of the source.</summary>
    Public Function NewValidLink(ByVal rstrName As String, ByVal rstrFromType As String, ByVal rstrToType As String, ByVal rintMinLinks As Integer) As String
        ' Every link made here has the labels "uses" and "is used by"; only its name differs.
        Dim strLink As String = Create(New Link("", rstrName, "", "uses", "is used by", Link.LinkType.Peer, 0))
        ' rintMinLinks is the source end's minimum. A maximum of 0 still lets one server use two
        ' others in the link test.
        Dim zFrom As New ValidLinkPart(ge_AccessLevel.Update, rintMinLinks, 0, False, False, True)
        zFrom.ValidLinkTypes.Add(New ValidTypeCriteria(CIObject.CIObjectType.NonVersionableCI, rstrFromType, New KeyList))
        Dim zTo As New ValidLinkPart(ge_AccessLevel.Update, 0, 0, False, False, True)
        zTo.ValidLinkTypes.Add(New ValidTypeCriteria(CIObject.CIObjectType.NonVersionableCI, rstrToType, New KeyList))
        ' Both ends take non-versionable items of one type each, so a software target on Uses is
        ' refused.
        Return Create(New ValidLink("", rstrName, "", strLink, ValidLink.LinkType.Standard, False, CIObject.CIObjectType.Undefined, "", zFrom, zTo, 0))
    End Function

    Public Function Create(ByVal rzObject As CacheObject) As String
        ' Returns the id the server assigned to the new object.
        Return Update(New ServerRequest_CreateCacheObject(rzObject)).NewCacheObject.ObjectID
    End Function

    ''' <summary>One request to the update server that must succeed; returns it as it came back.</summary>
    Public Function Update(Of T As ServerRequest)(ByVal rzRequest As T) As T
        Dim zErr As ErrorInfo = Nothing
        Dim zRequests() As ServerRequest = {rzRequest}
        ' Codes up to 4 count as success, so a warning passes. The error text becomes the failure
        ' message.
        Assert.True(RequestSender.Send(Me, Admin, zErr, zRequests) <= 4, zErr.ToString())
        ' The request is read back from the array after the send, so its output properties such as
        ' NewCI or CICreated are filled.
        Return DirectCast(zRequests(0), T)
    End Function

    ''' <summary>One request to the update server that must be refused (to the administrator unless another session is given); returns the errors' text.</summary>
    Public Function Refused(ByVal rzRequest As ServerRequest, Optional ByVal rzAs As Session = Nothing) As String
        Dim zErr As ErrorInfo = Nothing
        ' Any code above 4 counts as refused. A successful send fails the test with "not refused".
        Assert.True(RequestSender.Send(Me, If(rzAs, Admin), zErr, rzRequest) > 4, "not refused")
        Return zErr.ToString()
    End Function

    ''' <summary>One request to the query server, as the administrator's session sends its queries.</summary>
    Public Function Read(Of T As QueryServerRequest)(ByVal rzRequest As T, Optional ByRef rzErr As ErrorInfo = Nothing) As T
        Dim zRequests As New ServerRequests
        zRequests.Add(rzRequest)
        Dim zBucket As LiveObjects = Nothing
        rzErr = New ErrorInfo
        ' The session's private read permissions are taken by reflection, so the query server
        ' filters as it would for the administrator. If that field is renamed, GetField returns
        ' Nothing and every Read fails.
        Dim zReadPermitted = GetType(Session).GetField("mzReadPermittedBucketsAndItemTypes", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Admin)
        ' The bucket output is discarded; only the request's own results are returned.
        Channel(Of IQueryServer)("QueryServer").ProcessRequests(Token(Admin), Admin.CimeraDb, zRequests, zReadPermitted, zBucket, Nothing, rzErr)
        Return DirectCast(zRequests.List(0), T)
    End Function

    ''' <summary>A new item of the type in the bucket, with the name and (for a server) the rack given.</summary>
    Public Function NewItem(ByVal rstrType As String, ByVal rstrName As String, Optional ByVal rstrRack As String = "7") As CIObject
        ' Every item made here goes into the Main bucket.
        Dim zNew As CIObject = Update(New ServerRequest_GetNewCI(rstrType, Bucket)).NewCI
        zNew.Fields("FLD:A$CINAME").Value = rstrName
        ' Only servers have the Rack field, so other types ignore rstrRack. The default of 7 is
        ' below the rule's limit of 40.
        If zNew.Fields.Exists("FLD:IRACK") Then zNew.Fields("FLD:IRACK").Value = rstrRack
        Return Update(New ServerRequest_CreateCI(zNew)).CICreated
    End Function

    Public Function ForUpdate(ByVal rstrID As String) As CIObject
        ' Link sets are fetched so that callers can add links before sending the item back.
        Return Update(New ServerRequest_GetCIForUpdate(rstrID, ge_CIDetail.LinkSets, False, False)).CI
    End Function

End Class

''' <summary>
''' Items, links and queries: the item jobs through IUpdateServer.ProcessRequests, the reads
''' through IQueryServer and the client Session, on a server of this class's own (ItemsFixture).
''' Each test makes the items it uses under names of its own.
''' </summary>
Public Class ItemJobsTests
    Implements IClassFixture(Of ItemsFixture)

    Private ReadOnly mzItems As ItemsFixture

    Public Sub New(ByVal rzItems As ItemsFixture)
        mzItems = rzItems
    End Sub

    Private Function Forward(ByVal rstrValidLink As String) As String
        ' Tests name a valid link by its forward key string, the form that LinkSets and KeyList
        ' take.
        Return New ValidLinkKey(rstrValidLink, ValidLink.Direction.Forward).ToString()
    End Function

#Region "Jobs"

    <Fact>
    Public Sub ItemIsCreatedUpdatedSilentlyUpdatedAndDeleted()
        Dim zNew As CIObject = mzItems.Update(New ServerRequest_GetNewCI(mzItems.ServerType, mzItems.Bucket)).NewCI
        ' A new server starts with an empty rack that the administrator may update.
        Assert.Equal("", zNew.Fields("FLD:IRACK").Value)
        Assert.Equal(ge_AccessLevel.Update, zNew.Fields("FLD:IRACK").Access)
        zNew.Fields("FLD:A$CINAME").Value = "life"
        zNew.Fields("FLD:IRACK").Value = "3"
        Dim strID As String = mzItems.Update(New ServerRequest_CreateCI(zNew)).CICreated.ObjectID

        Dim zItem As CIObject = mzItems.ForUpdate(strID)
        Assert.Equal("3", zItem.Fields("FLD:IRACK").Value)
        zItem.Fields("FLD:IRACK").Value = "4"
        zItem.Fields("FLD:A$CIDESCRIPTION").Value = "changed"
        ' The item sent back by the server already shows the change.
        Assert.Equal("changed", mzItems.Update(New ServerRequest_UpdateCI(zItem)).UpdatedCI.Fields("FLD:A$CIDESCRIPTION").Value)

        zItem = mzItems.ForUpdate(strID)
        Assert.Equal("4", zItem.Fields("FLD:IRACK").Value)
        ' The updated time is kept so it can be compared after the silent update.
        Dim strUpdated As String = zItem.Fields("FLD:A$CIUPDATED").Value
        ' Updated times are whole seconds.
        Threading.Thread.Sleep(1100)
        zItem.Fields("FLD:IRACK").Value = "5"
        ' The silent update stores the new rack but leaves the updated time as it was, and the
        ' sleep above makes that difference visible.
        mzItems.Update(New ServerRequest_UpdateCI_Silent(zItem))
        zItem = mzItems.ForUpdate(strID)
        Assert.Equal("5", zItem.Fields("FLD:IRACK").Value)
        Assert.Equal(strUpdated, zItem.Fields("FLD:A$CIUPDATED").Value)

        mzItems.Update(New ServerRequest_DeleteCI(strID))
        ' Once deleted, the item can no longer be fetched for update.
        Assert.Contains("CIS245", mzItems.Refused(New ServerRequest_GetCIForUpdate(strID, ge_CIDetail.Fields, False, False)))
    End Sub

    <Fact>
    Public Sub UpdateAddsALinkAndALinkFromTheOtherEnd()
        Dim strA As String = mzItems.NewItem(mzItems.ServerType, "link a").ObjectID
        Dim strB As String = mzItems.NewItem(mzItems.ServerType, "link b").ObjectID
        Dim strC As String = mzItems.NewItem(mzItems.ServerType, "link c").ObjectID

        Dim zA As CIObject = mzItems.ForUpdate(strA)
        ' A uses B through the forward end.
        zA.LinkSets.CreateLink(Forward(mzItems.Uses), strB)
        mzItems.Update(New ServerRequest_UpdateCI(zA))
        ' C links to A through the reverse end, which makes a link from A to C.
        Dim zC As CIObject = mzItems.ForUpdate(strC)
        zC.LinkSets.CreateLink(New ValidLinkKey(mzItems.Uses, ValidLink.Direction.Reverse), strA)
        ' Saving C is what adds the link from A to C.
        mzItems.Update(New ServerRequest_UpdateCI(zC))

        Dim zTargets As KeyList = mzItems.ForUpdate(strA).LinkSets.GetLinkTargets(Forward(mzItems.Uses))
        Assert.Equal(2, zTargets.Count)
        Assert.True(zTargets.Contains(strB) AndAlso zTargets.Contains(strC))

        ' Deleting B also drops A's link to it, leaving only C.
        mzItems.Update(New ServerRequest_DeleteCI(strB))
        Assert.Equal(New KeyList(strC).ToString(), mzItems.ForUpdate(strA).LinkSets.GetLinkTargets(Forward(mzItems.Uses)).ToString())
    End Sub

    <Fact>
    Public Sub CopyTakesTheFieldsAndLinksOfTheItem()
        Dim strTarget As String = mzItems.NewItem(mzItems.ServerType, "copy target").ObjectID
        Dim zSource As CIObject = mzItems.ForUpdate(mzItems.NewItem(mzItems.ServerType, "copy source", "9").ObjectID)
        zSource.LinkSets.CreateLink(Forward(mzItems.Uses), strTarget)
        mzItems.Update(New ServerRequest_UpdateCI(zSource))

        ' The copy is made from a fresh fetch of the source, so it includes the link just saved.
        Dim zCopy As CIObject = mzItems.Update(New ServerRequest_GetNewCopiedCI(mzItems.ForUpdate(zSource.ObjectID))).CopiedCI
        ' The copy has no id until it is created, but it keeps the rack and the link.
        Assert.Equal("", zCopy.ObjectID)
        Assert.Equal("9", zCopy.Fields("FLD:IRACK").Value)
        zCopy.Fields("FLD:A$CINAME").Value = "copy"
        Dim zCreated As CIObject = mzItems.Update(New ServerRequest_CreateCI(zCopy)).CICreated
        ' A KeyList of one id prints as that id alone.
        Assert.Equal(strTarget, mzItems.ForUpdate(zCreated.ObjectID).LinkSets.GetLinkTargets(Forward(mzItems.Uses)).ToString())
    End Sub

    <Fact>
    Public Sub VersionsAreMadeFromTheStemAndFromAVersionAndGoWithIt()
        Dim strStem As String = mzItems.NewItem(mzItems.SoftwareType, "office").ObjectID
        ' The first version of a stem is named 1.
        Dim zFirst As CIVersion = mzItems.Update(New ServerRequest_GetNewCIVersion(strStem, False)).NewCIVersion
        Assert.Equal("1", zFirst.CIVersionName)
        Dim strFirst As String = mzItems.Update(New ServerRequest_CreateCI(zFirst)).CICreated.ObjectID
        ' Version ids start with CIV:.
        Assert.StartsWith("CIV:", strFirst)
        ' A version query brings its stem at the stem detail asked for, whatever the item detail.
        Dim zVersions As LiveObjects = Nothing
        Dim zStems As LiveObjects = Nothing
        Assert.Equal(0, mzItems.Admin.Query(New CIQuery(CIObject.CIObjectType.CIVersion, ge_CIDetail.None, ge_CIDetail.Summary, ge_CIDetail.Fields,
                                                        New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.EQ, strFirst)), zVersions, zStems, New ErrorInfo))
        Assert.Equal(ge_CIDetail.Fields, zStems.GetCIStem(strStem).Detail)

        ' True asks for a version made from a version. It is named 2 and keeps the same stem.
        Dim zSecond As CIVersion = mzItems.Update(New ServerRequest_GetNewCIVersion(strFirst, True)).NewCIVersion
        Assert.Equal("2", zSecond.CIVersionName)
        Assert.Equal(strStem, zSecond.CIStem)

        ' Deleting the stem also removes its versions, so the first one can no longer be fetched.
        mzItems.Update(New ServerRequest_DeleteCI(strStem))
        Assert.Contains("CIS245", mzItems.Refused(New ServerRequest_GetCIForUpdate(strFirst, ge_CIDetail.Fields, False, False)))
    End Sub

    <Fact>
    Public Sub ReadOnlyItemComesWithItsLinkedItemsAndLinks()
        ' Cables have no object spec format of their own: their spec is the one the root type gives.
        Dim strPatch As String = mzItems.NewValidLink("Cable patched to Cable", mzItems.CableType, mzItems.CableType, 0)
        Dim strUsed As String = mzItems.NewItem(mzItems.CableType, "read used").ObjectID
        Dim zItem As CIObject = mzItems.ForUpdate(mzItems.NewItem(mzItems.CableType, "read user").ObjectID)
        zItem.LinkSets.CreateLink(Forward(strPatch), strUsed)
        mzItems.Update(New ServerRequest_UpdateCI(zItem))

        ' The KeyList entry pairs the Cable type with the patch link's forward key in the form
        ' type|key, and the used cable then comes back among LinkedItems.
        Dim zRead = mzItems.Read(New ServerRequest_GetReadOnlyCI(zItem.ObjectID, ge_CIDetail.LinkSets, True, New KeyList(mzItems.CableType & "|" & Forward(strPatch)), False, Nothing))
        Assert.True(zRead.LinkedItems.Exists(strUsed))
        Dim zLink As CILink = zRead.CI.LinkSets.GetFirstLink(Forward(strPatch))
        ' Fetched on its own, the link names the item as source and the used cable as target.
        Dim zGot As CILink = mzItems.Read(New ServerRequest_GetCILink(zLink.ObjectID)).CILink
        Assert.Equal(zItem.ObjectID, zGot.SourceObjectID)
        Assert.Equal(strUsed, zGot.TargetObjectID)
        ' The patch link's forward key is the only valid link key among the item's links.
        Assert.Equal(Forward(strPatch), mzItems.Read(New ServerRequest_GetCILinkValidLinkKeys(zItem.ObjectID)).ValidLinkKeys.ToString())
        Assert.Equal("read user", mzItems.Read(New ServerRequest_GetObjectSpec(zItem.ObjectID)).ObjectSpec.ToString())
    End Sub

    <Fact>
    Public Sub QueryFindsItemsBySystemFieldAndByOwnField()
        ' Rack 21 is used only by this test, so exactly two items match it.
        mzItems.NewItem(mzItems.ServerType, "query one", "21")
        mzItems.NewItem(mzItems.ServerType, "query two", "21")
        Dim zErr As New ErrorInfo
        Dim zResults As LiveObjects = Nothing
        Dim zBucket As LiveObjects = Nothing

        ' The query is sent through the client session. The name condition finds one item, and the
        ' rack condition finds both.
        Assert.Equal(0, mzItems.Admin.Query(New CIQuery(CIObject.CIObjectType.CI, ge_CIDetail.Fields, ge_CIDetail.None, ge_CIDetail.None,
                                                        New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.EQ, "query two")), zResults, zBucket, zErr))
        Assert.Equal(1, zResults.Count)
        Assert.Equal(0, mzItems.Admin.Query(New CIQuery(CIObject.CIObjectType.CI, ge_CIDetail.Fields, ge_CIDetail.None, ge_CIDetail.None,
                                                        New QueryCondition("FLD:IRACK", QueryCondition.QueryOperator.EQ, "21")), zResults, zBucket, zErr))
        Assert.Equal(2, zResults.Count)
    End Sub

    <Fact>
    Public Sub QueryReturnsAtMostMaxQueryRowsWithAWarning()
        ' Rack 22 belongs to this test alone, and its five items exceed MaxQueryRows by one.
        For intItem As Integer = 1 To 5
            mzItems.NewItem(mzItems.ServerType, "many " & intItem, "22")
        Next
        Dim zErr As New ErrorInfo
        Dim zResults As LiveObjects = Nothing
        ' The call returns 4 with CIS303 in the errors, and four rows come back.
        Assert.Equal(4, mzItems.Admin.Query(New CIQuery(CIObject.CIObjectType.CI, ge_CIDetail.Fields, ge_CIDetail.None, ge_CIDetail.None,
                                                        New QueryCondition("FLD:IRACK", QueryCondition.QueryOperator.EQ, "22")), zResults, Nothing, zErr))
        Assert.Equal(4, zResults.Count)
        Assert.Contains("CIS303", zErr.ToString())
    End Sub

    <Fact>
    Public Sub ObjectSpecsOfTheItemsOfATypeFollowItsNewFormat()
        Dim strID As String = mzItems.NewItem(mzItems.SoftwareType, "spec").ObjectID
        Dim zCache As CacheObjectCollection = Nothing
        ' The type is taken from a full copy of the cache, so its other properties go back
        ' unchanged.
        mzItems.Channel(Of IUpdateServer)("UpdateServer").GetEntireCache(mzItems.DBID, zCache, 0, New ErrorInfo)
        Dim zType As ItemType = zCache.GetCIType(mzItems.SoftwareType)
        zType.CIObjectSpecFormat = "Software [FLD:A$CINAME]"
        mzItems.Update(New ServerRequest_UpdateCacheObject(zType))
        ' Existing items keep their old spec until this request recomputes the specs of the type's
        ' items.
        mzItems.Update(New ServerRequest_UpdateObjectSpecForItemsOfItemType(mzItems.SoftwareType, True, False))
        Assert.Equal("Software spec", mzItems.Read(New ServerRequest_GetObjectSpec(strID)).ObjectSpec.ToString())
    End Sub

    <Fact>
    Public Sub HistoryEntryIsAddedAndThenEdited()
        Dim zCache As CacheObjectCollection = Nothing
        mzItems.Channel(Of IUpdateServer)("UpdateServer").GetEntireCache(mzItems.DBID, zCache, 0, New ErrorInfo)
        ' Logbook reuses Cable's life cycle, read from the cache.
        Dim zLogbook As New ItemType("", "TYP:$NONVER", New KeyList, "Logbook", "", zCache.GetCIType(mzItems.CableType).LifeCycleObjectId, ItemType.CategoryType.Creatable, False, False, False, True,
                                     "", "", "", New ItemThresholds, "", "", ItemType.UniquenessLevel.NonUnique, 0)
        zLogbook.CIFields.Add(New FieldDef("FLD:HLOG", FieldDef.FieldType.History, "Log", "", True, False, True, "", "", 0, "", True))
        Dim strType As String = mzItems.Create(zLogbook)
        Dim strBucket As String = mzItems.Create(New Bucket("", "Logbooks", "", New KeyList(strType), 0))

        Dim zNew As CIObject = mzItems.Update(New ServerRequest_GetNewCI(strType, strBucket)).NewCI
        zNew.Fields("FLD:A$CINAME").Value = "logged"
        ' A new entry goes in through a change list serialized into the field's value.
        Dim zAdded As New HistoryEntryListChanges
        zAdded.Add(New HistoryEntry("UTC") With {.Text = "first"})
        zNew.Fields("FLD:HLOG").Value = zAdded.SerializeData.ToString
        Dim strID As String = mzItems.Update(New ServerRequest_CreateCI(zNew)).CICreated.ObjectID

        ' The entry is edited: it goes back with its id and a new text.
        Dim zItem As CIObject = mzItems.ForUpdate(strID)
        ' The entry read back carries its id, which makes the server treat the change as an edit.
        Dim zEntry As HistoryEntry = New HistoryEntryList(zItem.Fields("FLD:HLOG").Value).Item(0)
        zEntry.Text = "second"
        Dim zEdited As New HistoryEntryListChanges
        zEdited.Add(zEntry)
        zItem.Fields("FLD:HLOG").Value = zEdited.SerializeData.ToString
        mzItems.Update(New ServerRequest_UpdateCI(zItem))

        Dim zHistory As New HistoryEntryList(mzItems.ForUpdate(strID).Fields("FLD:HLOG").Value)
        ' One entry rather than two shows that the edit replaced the first text, and the edited
        ' timestamp is set.
        Assert.Equal(1, zHistory.Count)
        Assert.Equal("second", zHistory(0).Text)
        Assert.True(zHistory(0).EditedTimestamp.IsNotNull)
    End Sub

    <Fact>
    Public Sub NextAvailableNumbersAreConsecutive()
        Dim intFirst As Integer = mzItems.Update(New ServerRequest_GetNextAvailableNumber("NEXTNUMBERTEST")).NextAvailableNumber
        ' Each request takes the next number of the same named counter, so the second is one more
        ' than the first.
        Assert.Equal(intFirst + 1, mzItems.Update(New ServerRequest_GetNextAvailableNumber("NEXTNUMBERTEST")).NextAvailableNumber)
    End Sub

    <Fact>
    Public Sub TransactionQueryFindsTheActivitiesOfAnItem()
        ' The item is created and then updated once, so two activities are expected.
        Dim zItem As CIObject = mzItems.ForUpdate(mzItems.NewItem(mzItems.ServerType, "audited").ObjectID)
        zItem.Fields("FLD:A$CIDESCRIPTION").Value = "audited once"
        mzItems.Update(New ServerRequest_UpdateCI(zItem))

        Dim zActivities As ActivityCollection = mzItems.Read(New ServerRequest_TransactionQuery(
            New TransactionLogQuery(True, New QueryCondition("FLD:A$ACTPRIMARYOBJID", QueryCondition.QueryOperator.EQ, zItem.ObjectID)))).Results
        Dim zTypes As New List(Of Activity.ActivityType)
        For Each zActivity As Activity In zActivities
            zTypes.Add(zActivity.Type)
        Next
        ' Activities of the same second come in the order of their ids.
        zTypes.Sort()
        ' Sorting by the type value makes the comparison independent of which activity the query
        ' returned first.
        Assert.Equal({Activity.ActivityType.CICreate, Activity.ActivityType.CIUpdate}, zTypes.ToArray())
    End Sub

    <Fact>
    Public Sub LinkQueryOfTargetNumbersCanLeaveOutSourcesInAFinalState()
        Dim strTarget As String = mzItems.NewItem(mzItems.ServerType, "numbers target").ObjectID
        Dim zSource As CIObject = mzItems.ForUpdate(mzItems.NewItem(mzItems.ServerType, "numbers source").ObjectID)
        zSource.LinkSets.CreateLink(Forward(mzItems.Uses), strTarget)
        mzItems.Update(New ServerRequest_UpdateCI(zSource))

        ' The source is Open, which is not a final state, so its target is found.
        Dim zErr As ErrorInfo = Nothing
        ' NumbersOnly asks only for link numbers, and the condition selects links by their source
        ' item id.
        Dim zQuery As New CILinkQuery(ge_CILinkDetail.NumbersOnly, New QueryCondition("FLD:A$OLKOBJ1ID", QueryCondition.QueryOperator.EQ, zSource.ObjectID), True, False)
        Dim zResults As LiveObjects = mzItems.Read(New ServerRequest_Query(zQuery, Nothing), zErr).Results
        ' A warning is allowed here, as it is in Update.
        Assert.True(zErr.RC <= 4, zErr.ToString())
        Assert.Equal(1, zResults.Count)
        ' The results are keyed by the target item's id.
        Assert.True(zResults.Exists(strTarget))
    End Sub

    <Fact>
    Public Sub IntegrityCheckReportsAnItemWithoutItsRequiredLink()
        Dim strLinked As String = mzItems.NewItem(mzItems.CableType, "cable linked").ObjectID
        Dim strLoose As String = mzItems.NewItem(mzItems.CableType, "cable loose").ObjectID
        Dim strServer As String = mzItems.NewItem(mzItems.ServerType, "cabled").ObjectID
        ' The valid link is made after the cables exist, and it requires at least one link from
        ' each cable.
        Dim strPlugs As String = mzItems.NewValidLink("Cable plugs into Server", mzItems.CableType, mzItems.ServerType, 1)
        Dim zLinked As CIObject = mzItems.ForUpdate(strLinked)
        zLinked.LinkSets.CreateLink(Forward(strPlugs), strServer)
        mzItems.Update(New ServerRequest_UpdateCI(zLinked))

        ' The check covers links of this one valid link only.
        Dim zErrors As ItemIntegrityErrorsCollection = mzItems.Update(New ServerRequest_CheckItemIntegrity(ServerRequest_CheckItemIntegrity.eCheckRequired.CILinks,
                                                                      New KeyList(Forward(strPlugs)), New KeyList, New KeyList)).Errors
        ' The loose cable has no plug link and is reported, while the linked one is not.
        Assert.True(zErrors.Exists(strLoose))
        Assert.False(zErrors.Exists(strLinked))
    End Sub

#End Region

#Region "Rules"

    <Theory>
    <InlineData("", "CIS020")>
    <InlineData("41", "CIS023")>
    <InlineData("43", "CIS023")>
    <InlineData("x", "CIS023")>
    Public Sub FieldRulesRefuseAnItem(ByVal rstrRack As String, ByVal rstrError As String)
        Dim zNew As CIObject = mzItems.Update(New ServerRequest_GetNewCI(mzItems.ServerType, mzItems.Bucket)).NewCI
        ' Each case gets its own name, so uniqueness never refuses it first. An empty value is
        ' missing (CIS020); 41 fails the rule, 43 the range and "x" the integer type, all with
        ' CIS023.
        zNew.Fields("FLD:A$CINAME").Value = "rule " & rstrRack
        zNew.Fields("FLD:IRACK").Value = rstrRack
        Assert.Contains(rstrError, mzItems.Refused(New ServerRequest_CreateCI(zNew)))
    End Sub

    <Fact>
    Public Sub SecondItemOfANameIsRefusedOnlyWhereTheTypeIsUnique()
        ' A second server named twin is refused. NewItem asserts success, so the two software
        ' twins prove that Software allows duplicates.
        mzItems.NewItem(mzItems.ServerType, "twin")
        Dim zTwin As CIObject = mzItems.Update(New ServerRequest_GetNewCI(mzItems.ServerType, mzItems.Bucket)).NewCI
        zTwin.Fields("FLD:A$CINAME").Value = "twin"
        zTwin.Fields("FLD:IRACK").Value = "7"
        Assert.Contains("CIS047", mzItems.Refused(New ServerRequest_CreateCI(zTwin)))

        mzItems.NewItem(mzItems.SoftwareType, "twin")
        mzItems.NewItem(mzItems.SoftwareType, "twin")
    End Sub

    <Fact>
    Public Sub UpdateOfAStaleCopyIsRefused()
        Dim strID As String = mzItems.NewItem(mzItems.ServerType, "stale").ObjectID
        ' Both copies are fetched before any change is made.
        Dim zFirst As CIObject = mzItems.ForUpdate(strID)
        Dim zSecond As CIObject = mzItems.ForUpdate(strID)
        ' Updated times are whole seconds.
        Threading.Thread.Sleep(1100)
        zFirst.Fields("FLD:IRACK").Value = "8"
        ' The first update moves the item's updated time to a later second.
        mzItems.Update(New ServerRequest_UpdateCI(zFirst))
        zSecond.Fields("FLD:IRACK").Value = "9"
        ' The second copy still has the old time and is refused with CIS042.
        Assert.Contains("CIS042", mzItems.Refused(New ServerRequest_UpdateCI(zSecond)))
    End Sub

    <Fact>
    Public Sub LinkToATypeTheValidLinkDoesNotNameIsRefused()
        Dim strSoftware As String = mzItems.NewItem(mzItems.SoftwareType, "not a server").ObjectID
        Dim zItem As CIObject = mzItems.ForUpdate(mzItems.NewItem(mzItems.ServerType, "wrong link").ObjectID)
        zItem.LinkSets.CreateLink(Forward(mzItems.Uses), strSoftware)
        ' Uses accepts only servers at its target end, so a software target is refused with
        ' CIM260.
        Assert.Contains("CIM260", mzItems.Refused(New ServerRequest_UpdateCI(zItem)))
    End Sub

    <Fact>
    Public Sub BucketAndStatusThatItemsCarryAreNotDeleted()
        Dim zItem As CIObject = mzItems.NewItem(mzItems.ServerType, "kept in main")
        ' The Main bucket still holds items, so it cannot be deleted.
        Assert.Contains("cannot be deleted as it has", mzItems.Refused(New ServerRequest_DeleteCacheObject(mzItems.Bucket)))
        ' The item's status field holds the id of Open, which is in use.
        Assert.Contains("items with a status of 'Open'", mzItems.Refused(New ServerRequest_DeleteCacheObject(zItem.Fields("FLD:O$CISTATUS").Value)))
        ' The refusals left the item in its bucket.
        Assert.Equal(mzItems.Bucket, mzItems.ForUpdate(zItem.ObjectID).Fields("FLD:O$CIBUCKET").Value)
    End Sub

    <Fact>
    Public Sub BucketProfileWithoutAddAccessRefusesNewItems()
        Dim strLocked As String = mzItems.Create(New Bucket("", "Locked", "", New KeyList(mzItems.ServerType), 0))
        ' A Read profile on this one bucket refuses even the administrator a new item there, with
        ' CIS013.
        mzItems.Update(New ServerRequest_CreateSecProfile(New ResourceAccessProfile("", ResourceAccessProfile.BUCKETS, strLocked, ge_AccessLevel.Read, New ResourceACL, 0)))
        Assert.Contains("CIS013", mzItems.Refused(New ServerRequest_GetNewCI(mzItems.ServerType, strLocked)))
    End Sub

    <Fact>
    Public Sub ItemsProfileOfANonVersionableTypeRefusesUpdatesToUsersItDoesNotName()
        Dim zACL As New ResourceACL
        zACL.Add(New ResourceACLEntry("", "USR:$ADMIN", ge_AccessLevel.Administrator))
        ' Server items default to Read, with an ACL entry giving USR:$ADMIN Administrator.
        mzItems.Update(New ServerRequest_CreateSecProfile(New ResourceAccessProfile("", ResourceAccessProfile.ITEMS, mzItems.ServerType & ".CI.*", ge_AccessLevel.Read, zACL, 0)))
        Dim strKey As String = ServerFixture.SessionKey(mzItems.Admin)
        ' The user is created under the administrator's session key with the password pw.
        mzItems.Update(New ServerRequest_CreateSecurityCacheObject(New User("", "viewer", "First", "Last", "", "", "", "", "", "", "", "", "", False, True, User.eAccessLevel.Standard, 0), Nothing, "pw", strKey))
        Dim zItem As CIObject = mzItems.ForUpdate(mzItems.NewItem(mzItems.ServerType, "guarded").ObjectID)
        ' viewer is refused with CIS014. The administrator then sends the same copy and succeeds,
        ' so the refused attempt left the item unchanged.
        Assert.Contains("CIS014", mzItems.Refused(New ServerRequest_UpdateCI(zItem), mzItems.Logon("viewer", "pw")))
        mzItems.Update(New ServerRequest_UpdateCI(zItem))
    End Sub

    <Fact>
    Public Sub LinkChangeNeedsTheAccessTheValidLinkAsksOfItsSource()
        ' Source items of "Cable tied to Cable" need full control; the user "linker" may only update cables.
        Dim zFrom As New ValidLinkPart(ge_AccessLevel.FullControl, 0, 0, False, False, True)
        zFrom.ValidLinkTypes.Add(New ValidTypeCriteria(CIObject.CIObjectType.NonVersionableCI, mzItems.CableType, New KeyList))
        Dim zTo As New ValidLinkPart(ge_AccessLevel.Update, 0, 0, False, False, True)
        zTo.ValidLinkTypes.Add(New ValidTypeCriteria(CIObject.CIObjectType.NonVersionableCI, mzItems.CableType, New KeyList))
        Dim strTied As String = mzItems.Create(New ValidLink("", "Cable tied to Cable", "", mzItems.Create(New Link("", "Cable tied to Cable", "", "tied to", "tied from", Link.LinkType.Peer, 0)),
                                                             ValidLink.LinkType.Standard, False, CIObject.CIObjectType.Undefined, "", zFrom, zTo, 0))
        ' linker's id is needed for the ACL below.
        Dim strLinker As String = mzItems.Update(New ServerRequest_CreateSecurityCacheObject(New User("", "linker", "First", "Last", "", "", "", "", "", "", "", "", "", False, True, User.eAccessLevel.Standard, 0),
                                                                                             Nothing, "pw", ServerFixture.SessionKey(mzItems.Admin))).NewCacheObject.ObjectID
        Dim zACL As New ResourceACL
        zACL.Add(New ResourceACLEntry("", strLinker, ge_AccessLevel.Update))
        ' The profile's default is Administrator, but its ACL holds linker to Update on Cable
        ' items.
        mzItems.Update(New ServerRequest_CreateSecProfile(New ResourceAccessProfile("", ResourceAccessProfile.ITEMS, mzItems.CableType & ".CI.*", ge_AccessLevel.Administrator, zACL, 0)))

        Dim strTarget As String = mzItems.NewItem(mzItems.CableType, "tie target").ObjectID
        Dim zSource As CIObject = mzItems.ForUpdate(mzItems.NewItem(mzItems.CableType, "tie source").ObjectID)
        zSource.LinkSets.CreateLink(Forward(strTied), strTarget)
        ' linker may update cables, but the valid link demands full control of the source, so the
        ' change is refused with CIS291. The administrator's update then succeeds.
        Assert.Contains("CIS291", mzItems.Refused(New ServerRequest_UpdateCI(zSource), mzItems.Logon("linker", "pw")))
        mzItems.Update(New ServerRequest_UpdateCI(zSource))
    End Sub

#End Region

End Class
