Imports System.IO
Imports System.IO.Compression
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server

''' <summary>
''' The items fixture on an indexed database whose indexer sleeps no time between passes, with
''' what the index is to find: the rack RackOne (bucket Racks) owning the document Manual (notes
''' "walrus notes"; files notes.txt, spec.docx and scan.pdf uploaded to the item library), the
''' software officesuite with its version zebra, the servers alpha, bravo and charlie (rack 9)
''' and obsolete (rack 8), and a "cabled" link from alpha to bravo whose own field says fibreoptic.
''' </summary>
Public Class IndexedItemsFixture
    Inherits ItemsFixture

    ''' <summary>
    ''' Object ids set once in the constructor and read by the tests. Racks is a bucket id, and
    ''' NotesFile is the item library id of notes.txt, with its ILM: prefix.
    ''' </summary>
    Public ReadOnly Rack, Manual, Version, Alpha, Bravo, Obsolete, Racks, NotesFile As String

    Public Sub New()
        ' The first dictionary goes to the database attributes and the second to the app settings,
        ' through ItemsFixture's protected constructor, so MaxQueryRows 4 from ItemsFixture's
        ' public constructor is not set on this server.
        MyBase.New(New Dictionary(Of String, String) From {{"Indexed", "True"}}, New Dictionary(Of String, String) From {{"IndexingSleepPeriodMinutes", "0"}})
        Dim strLifeCycle As String = Create(New LifeCycle("", "Draft", Create(New Status("", "Draft", "", False, False, False, False, 0)), "", 0))
        ' The object spec format is the name field alone, which is why the hit path of Manual
        ' shows RACKONE and MANUAL.
        Dim strRack As String = Create(New ItemType("", "TYP:$NONVER", New KeyList, "Rack", "", strLifeCycle, ItemType.CategoryType.Creatable, False, False, False, True,
                                                     "[FLD:A$CINAME]", "", "", New ItemThresholds, "", "", ItemType.UniquenessLevel.NonUnique, 0))
        Dim zDocument As New ItemType("", "TYP:$NONVER", New KeyList, "Document", "", strLifeCycle, ItemType.CategoryType.Creatable, False, False, False, True,
                                      "[FLD:A$CINAME]", "", "", New ItemThresholds, "", "", ItemType.UniquenessLevel.NonUnique, 0)
        ' The indexer reads the text of the files in this field, so "xylophone" and "quartz" find
        ' Manual through it, while "walrus" comes from the notes field below.
        zDocument.CIFields.Add(New FieldDef("FLD:XFILES", FieldDef.FieldType.Attachments, "Files", "", True, False, True, "", "", 0, "", True))
        zDocument.CIFields.Add(New FieldDef("FLD:TNOTES", FieldDef.FieldType.Text, "Notes", "", True, False, True, "", "", 0, "", True))
        Dim strDocument As String = Create(zDocument)
        ' Racks holds only Rack and Documents only Document, so a reader of Racks alone sees
        ' RackOne but not Manual.
        Racks = Create(New Bucket("", "Racks", "", New KeyList(strRack), 0))
        Dim strDocuments As String = Create(New Bucket("", "Documents", "", New KeyList(strDocument), 0))
        ' Part(strDocument, 1) gives the document end a minimum and maximum of one link. This
        ' owner link is what puts RACKONE ahead of MANUAL in the hit path.
        Dim strHolds As String = Create(New ValidLink("", "Rack holds Document", "", Create(New Link("", "holds", "", "holds", "is held by", Link.LinkType.ParentChild, 0)),
                                                      ValidLink.LinkType.Owner, False, CIObject.CIObjectType.Undefined, "", Part(strRack, 0), Part(strDocument, 1), 0))
        Dim zCable As New Link("", "cabled", "", "cabled to", "cabled from", Link.LinkType.Peer, 0)
        ' The link type carries its own alphanumeric field, so a value set on one link is indexed
        ' as a link hit of its own.
        zCable.Fields.Add(New FieldDef("FLD:ACABLE", FieldDef.FieldType.Alphanumeric, "Cable", "", True, False, True, "", "", 0, "", True))
        Dim strCabled As String = Create(New ValidLink("", "Server cabled to Server", "", Create(zCable), ValidLink.LinkType.Standard, False, CIObject.CIObjectType.Undefined, "",
                                                       Part(ServerType, 0), Part(ServerType, 0), 0))

        ' Obsolete comes a second before the rest: the indexer takes the items of its cursor's last
        ' second again on each pass, and they are out of the index for a moment each time.
        Obsolete = NewItem(ServerType, "obsolete", "8").ObjectID
        ' Waiting past a full second puts every later item into a later whole second than
        ' Obsolete.
        Threading.Thread.Sleep(1100)
        ' RackOne is made here rather than with NewItem, which would place it in the Main bucket.
        Dim zRack As CIObject = Update(New ServerRequest_GetNewCI(strRack, Racks)).NewCI
        zRack.Fields("FLD:A$CINAME").Value = "RackOne"
        Rack = Update(New ServerRequest_CreateCI(zRack)).CICreated.ObjectID

        ' The files go to the item library as LocalILMManager sends them, under a GUID-prefixed name.
        Dim strLocal As String = Path.Combine(Folder, "upload")
        Directory.CreateDirectory(strLocal)
        File.WriteAllText(Path.Combine(strLocal, "notes.txt"), "the xylophone sits in rack nine")
        ' The PDF is written as raw bytes. The indexer logs that it has no filter for it, and
        ' "quasar" is never found.
        File.WriteAllBytes(Path.Combine(strLocal, "scan.pdf"), Text.Encoding.ASCII.GetBytes("%PDF-1.4 quasar"))
        ' A zip holding only word/document.xml is enough for the indexer to read "quartz
        ' specification" out of spec.docx.
        Using zDocx As New ZipArchive(New FileStream(Path.Combine(strLocal, "spec.docx"), FileMode.Create), ZipArchiveMode.Create)
            Using zWriter As New StreamWriter(zDocx.CreateEntry("word/document.xml").Open())
                zWriter.Write("<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body><w:p><w:r><w:t>quartz specification</w:t></w:r></w:p></w:body></w:document>")
            End Using
        End Using
        Dim zFiles As New FileAttachmentCollection
        For Each strName In {"notes.txt", "spec.docx", "scan.pdf"}
            ' Each library name is a new GUID, a space and the file name, so uploads never collide
            ' with files already in the library.
            Dim strLibraryName As String = Guid.NewGuid().ToString() & " " & strName
            Dim zErr As New ErrorInfo
            ' Return code 0 is required here, which is stricter than the code of 4 or less that
            ' Update accepts.
            Assert.Equal(0, Admin.UploadFile(strName, Path.Combine(Admin.CimeraDb.GetItemLibrary(), strLibraryName), Path.Combine(strLocal, strName), zErr))
            ' The entry's id is the library name with the ILM: prefix. The local path, size and a
            ' timestamp are stored beside it.
            zFiles.Add(New FileAttachmentsEntry(strName, "ILM:" & strLibraryName, Path.Combine(strLocal, strName), New FileInfo(Path.Combine(strLocal, strName)).Length, New CimeraDateTime(Now)))
        Next
        ' Index 1 is the first entry added, notes.txt, which is why the preview test finds that
        ' file's text through this id.
        NotesFile = zFiles(1).ItemLibraryID
        Dim zManual As CIObject = Update(New ServerRequest_GetNewCI(strDocument, strDocuments)).NewCI
        zManual.Fields("FLD:A$CINAME").Value = "Manual"
        zManual.Fields("FLD:TNOTES").Value = "walrus notes"
        zManual.Fields("FLD:XFILES").Value = zFiles.SerializeData().ToString()
        ' Because the link is made from the document through the reverse end, it runs from RackOne
        ' to Manual.
        zManual.LinkSets.CreateLink(New ValidLinkKey(strHolds, ValidLink.Direction.Reverse), Rack)
        Manual = Update(New ServerRequest_CreateCI(zManual)).CICreated.ObjectID

        ' NewItem makes the software stem officesuite, and the request asks for a new version of
        ' it.
        Dim zVersion As CIVersion = Update(New ServerRequest_GetNewCIVersion(NewItem(SoftwareType, "officesuite").ObjectID, False)).NewCIVersion
        zVersion.Fields("FLD:A$CIVERSIONNAME").Value = "zebra"
        Version = Update(New ServerRequest_CreateCI(zVersion)).CICreated.ObjectID

        ' The three servers of rack 9 are what "IRACK:9" counts. Obsolete sits in rack 8, so
        ' deleting it never changes that count.
        Alpha = NewItem(ServerType, "alpha", "9").ObjectID
        Bravo = NewItem(ServerType, "bravo", "9").ObjectID
        NewItem(ServerType, "charlie", "9")
        Dim zAlpha As CIObject = ForUpdate(Alpha)
        ' The field value goes on the new link itself, not on either server.
        zAlpha.LinkSets.CreateLink(New ValidLinkKey(strCabled, ValidLink.Direction.Forward), Bravo).Fields.Add(New FieldData("FLD:ACABLE", "", ge_AccessLevel.Update, "fibreoptic"))
        Update(New ServerRequest_UpdateCI(zAlpha))
    End Sub

    ''' <summary>
    ''' Sets both the minimum and the maximum to rintLinks, and marks the end required only when
    ''' rintLinks is above zero. The end accepts non-versionable items of the one type.
    ''' </summary>
    Private Shared Function Part(ByVal rstrType As String, ByVal rintLinks As Integer) As ValidLinkPart
        Dim zPart As New ValidLinkPart(ge_AccessLevel.Update, rintLinks, rintLinks, rintLinks > 0, False, True)
        zPart.ValidLinkTypes.Add(New ValidTypeCriteria(CIObject.CIObjectType.NonVersionableCI, rstrType, New KeyList))
        Return zPart
    End Function

    ''' <summary>One full-text query as a client sends it to the index query server (by default as one who may read everything); Nothing when nothing matched.</summary>
    Public Function Search(ByVal rstrQuery As String, Optional ByVal rintStart As Integer = 0, Optional ByVal rintCount As Integer = 10,
                           Optional ByVal rzPermitted As ReadPermittedBucketsAndItemTypes = Nothing, Optional ByRef rzErr As ErrorInfo = Nothing) As IndexQueryPage
        Dim zRequests As New ServerRequests
        ' The request goes into a ServerRequests list for ProcessRequests, and its results are
        ' read back from the same request object afterwards.
        zRequests.Add(New ServerRequest_IndexQuery(rstrQuery, rintStart, rintCount, If(rzPermitted, New ReadPermittedBucketsAndItemTypes(New KeyList, True, New KeyList, True))))
        rzErr = New ErrorInfo
        Channel(Of IIndexQueryServer)("IndexQueryServer").ProcessRequests(Token(Admin), Admin.CimeraDb, zRequests, Nothing, rzErr)
        Return DirectCast(zRequests.List(0), ServerRequest_IndexQuery).Results
    End Function

    ''' <summary>Searches until the query has rintTotalHits hits, at most 60 seconds (an item the indexer takes again is out of the index for a moment); returns the last page.</summary>
    Public Function Page(ByVal rstrQuery As String, ByVal rintTotalHits As Integer, Optional ByVal rintStart As Integer = 0, Optional ByVal rintCount As Integer = 10,
                         Optional ByVal rzPermitted As ReadPermittedBucketsAndItemTypes = Nothing) As IndexQueryPage
        Dim zPage As IndexQueryPage = Nothing
        ' The lambda stores each page in zPage, so the last search done is the one returned.
        WaitFor(Function()
                    zPage = Search(rstrQuery, rintStart, rintCount, rzPermitted)
                    Return zPage IsNot Nothing AndAlso zPage.TotalHits = rintTotalHits
                End Function, 60)
        Return zPage
    End Function

    ''' <summary>The ids of the items and links the query finds, in the order of the hits.</summary>
    Public Function Found(ByVal rstrQuery As String) As String()
        ' Uses Search's defaults, so only the first ten hits are returned.
        Dim zPage As IndexQueryPage = Search(rstrQuery)
        ' No page means no hits, and an empty array lets SequenceEqual and Length work unchanged.
        If zPage Is Nothing Then Return {}
        Return zPage.Results.Cast(Of IndexQueryResult).Select(Function(zResult) zResult.ObjectID).ToArray()
    End Function

End Class

''' <summary>The indexer the program starts indexes what the item jobs make, and IndexQueryServer searches it.</summary>
Public Class IndexingAndSearchTests
    Implements IClassFixture(Of IndexedItemsFixture)

    ''' <summary>
    ''' The fixture is shared by both tests of the class, so its items exist once and the first
    ''' test's deletion is also seen by the second.
    ''' </summary>
    Private ReadOnly mzItems As IndexedItemsFixture

    Public Sub New(ByVal rzItems As IndexedItemsFixture)
        mzItems = rzItems
    End Sub

    <Fact>
    Public Sub IndexerIndexesItemsVersionsLinksAndAttachmentsAndDeletes()
        ' Items are taken 30 seconds after their last change.
        Assert.True(WaitFor(Function() mzItems.Found("xylophone AND quartz").SequenceEqual({mzItems.Manual}) AndAlso mzItems.Found("zebra").SequenceEqual({mzItems.Version}) AndAlso
                                       mzItems.Found("fibreoptic").Length = 1 AndAlso mzItems.Found("obsolete").Length = 1, 120), mzItems.Output)
        ' Page waits for exactly one hit, and that hit is the link itself. It names alpha as
        ' source and bravo as target because the link was made forward from alpha.
        Dim zLink = DirectCast(mzItems.Page("fibreoptic", 1).Results(0), IndexQueryResult_Link)
        Assert.Equal({mzItems.Alpha, mzItems.Bravo}, {zLink.SourceItemObjectID, zLink.TargetItemObjectID})
        ' The PDF's text was never extracted, so its word gives no hits.
        Assert.Empty(mzItems.Found("quasar"))

        ' Deleting the item must also take it out of the index, which the next wait watches.
        mzItems.Update(New ServerRequest_DeleteCI(mzItems.Obsolete))
        Assert.True(WaitFor(Function() mzItems.Found("obsolete").Length = 0, 60))

        Dim zStatus As New Xml.XmlDocument
        ' The indexer rewrites the file on each pass: read it when it is whole.
        Assert.True(WaitFor(Function()
                                Try
                                    ' The file is reloaded on each try. An XmlException or
                                    ' IOException means the file is half-written or locked, so the
                                    ' wait goes on.
                                    zStatus.Load(Path.Combine(mzItems.Folder, "Index", "#status.xml"))
                                    Return True
                                Catch ex As Exception When TypeOf ex Is Xml.XmlException OrElse TypeOf ex Is IOException
                                    Return False
                                End Try
                            End Function, 10))
        ' Each cursor attribute must hold a value of the current year, which shows the indexer has
        ' moved through items, versions, links and actions.
        For Each strCursor In {"LastItemDateTime", "LastVersionDateTime", "LastLinkDateTime", "LastActionDateTime"}
            Assert.StartsWith(Date.UtcNow.Year.ToString(), zStatus.DocumentElement.GetAttribute(strCursor))
        Next
        Dim zErr As New ErrorInfo
        Dim zInfo As New CimeraSystemInfo
        Assert.Equal(CimeraServiceStatus.Started, mzItems.Channel(Of IIndexingServer)("IndexingServer").GetStatus())
        Assert.Equal(0, mzItems.Channel(Of IIndexingServer)("IndexingServer").GetSystemInfo(mzItems.DBID, zInfo, zErr))
        Assert.Equal(CimeraServiceStatus.Started, zInfo.IndexingManagerStatus)
        Assert.Contains("Added item: ", zInfo.IndexingManagerLogRecentHistory)
        ' ReadWrite sharing lets the log be opened while the indexer may still hold it open for
        ' writing.
        Using zLog As New StreamReader(New FileStream(Path.Combine(mzItems.Folder, "Logs", mzItems.DBID, "Indexer.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Dim strLog As String = zLog.ReadToEnd()
            Assert.Contains("Added item: " & mzItems.Manual, strLog)
            Assert.Contains("scan.pdf - No iFilter installed", strLog)
        End Using
    End Sub

    <Fact>
    Public Sub SearchFindsByFieldAndAttachmentPagesHidesAndPreviews()
        ' "IRACK:9" searches the Rack field by its id without the FLD: prefix, and it must count
        ' alpha, bravo and charlie.
        Assert.True(WaitFor(Function() mzItems.Found("walrus").Length = 1 AndAlso mzItems.Found("IRACK:9").Length = 3, 120), mzItems.Output)
        Dim zHit = DirectCast(mzItems.Page("walrus", 1).Results(0), IndexQueryResult_Item)
        Assert.Equal("Manual", zHit.ObjectSpec)
        ' The path is the owner's spec and id, an empty part, then the item's spec and id, with
        ' the specs upper-cased.
        Assert.Equal("RACKONE|" & mzItems.Rack & "||MANUAL|" & mzItems.Manual, zHit.Path)
        zHit = DirectCast(mzItems.Page("xylophone", 1).Results(0), IndexQueryResult_Item)
        ' "xylophone" appears only in notes.txt, so its match is an attachment match on the files
        ' field.
        Assert.Contains(zHit.FieldMatches.Cast(Of IndexQueryFieldMatch), Function(zMatch) zMatch.FieldID = "FLD:XFILES" AndAlso TypeOf zMatch Is IndexQueryFieldMatchAttachment)

        ' Pages of two: the first full, the second with the one left.
        Dim zPages As IndexQueryPage() = {mzItems.Page("IRACK:9", 3, 0, 2), mzItems.Page("IRACK:9", 3, 2, 2)}
        ' Both calls wait for a total of 3 hits, which holds whatever start and count are asked.
        ' Three distinct ids across the two pages then show that no item appears twice.
        Assert.Equal({2, 1}, zPages.Select(Function(zOne) zOne.Results.Count).ToArray())
        Assert.Equal(3, zPages(0).Results.Cast(Of IndexQueryResult).Concat(zPages(1).Results.Cast(Of IndexQueryResult)).Select(Function(zResult) zResult.ObjectID).Distinct().Count())

        ' A reader of the Racks bucket only: the document is counted, not shown.
        Dim zPage As IndexQueryPage = mzItems.Page("walrus OR rackone", 2, 0, 10, New ReadPermittedBucketsAndItemTypes(New KeyList(mzItems.Racks), False, New KeyList, True))
        Assert.Equal({mzItems.Rack}, zPage.Results.Cast(Of IndexQueryResult).Select(Function(zResult) zResult.ObjectID).ToArray())
        ' Manual matches "walrus" but lives in Documents, so it is counted as hidden.
        Assert.Equal(1, zPage.HiddenResultsCount)

        Dim zRequests As New ServerRequests
        zRequests.Add(New ServerRequest_IndexQueryGetAttachmentPreview(mzItems.NotesFile, "xylophone"))
        Dim zErr As New ErrorInfo
        Assert.Equal(0, mzItems.Channel(Of IIndexQueryServer)("IndexQueryServer").ProcessRequests(ServerFixture.Token(mzItems.Admin), mzItems.Admin.CimeraDb, zRequests, Nothing, zErr))
        Assert.Equal("the <span class='highlight'>xylophone</span> sits in rack nine", DirectCast(zRequests.List(0), ServerRequest_IndexQueryGetAttachmentPreview).HighlitText)

        ' An unclosed parenthesis makes the query fail: no page comes back and rzErr carries the
        ' error.
        Assert.Null(mzItems.Search("server AND (rack", rzErr:=zErr))
        Assert.Contains("CIS204", zErr.ToString())
    End Sub

End Class
