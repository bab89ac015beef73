Imports System.IO
Imports System.Xml
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports ZalvaRen.Cimera.UI

''' <summary>
''' A server whose database has a reporting database, a second SQLite file (Reporting.db) that the
''' reporting rebuild makes before the server starts, as an administrator would; its reporting
''' manager looks at the queue every second.
''' </summary>
Public Class ReportingServerFixture
    Inherits ServerFixture

    Public Sub New()
        MyBase.New(New Dictionary(Of String, String) From {{"ReportingDbEnabled", "True"}, {"ReportingDbDBType", "SQLITE"}, {"ReportingDbConnectionType", "ODBC"},
                       {"ReportingDbConnectionString", "Driver=SQLite3;Database=Reporting.db;Timeout=10000;JournalMode=WAL"}, {"ReportingDbUnicode", "False"},
                       {"ReportingDbOwner", ""}, {"ReportingDBUpdateUserid", "cimera"}, {"ReportingDBUpdatePassword", ""}, {"ReportingDBQueryUserid", "cimera"}, {"ReportingDBQueryPassword", ""}},
                   New Dictionary(Of String, String) From {{"ReportingSleepPeriodSeconds", "1"}, {"CimeraDbQueueUser", "cimera"}, {"ReportingDbUpdateUser", "cimera"}},
                   rzBeforeStart:=AddressOf BuildReportingDb)
        ' The access profiles a new database lacks: the administrator may do anything with any item.
        Dim zRequests As New List(Of ServerRequest)
        For Each strClass As String In {ResourceAccessProfile.BUCKETS, ResourceAccessProfile.ITEMS, ResourceAccessProfile.VALIDLINKS}
            zRequests.Add(New ServerRequest_CreateSecProfile(New ResourceAccessProfile("", strClass, "**", ge_AccessLevel.Administrator, New ResourceACL, 0)))
        Next
        Dim zErr As ErrorInfo = Nothing
        RequestSender.Send(Me, Logon(), zErr, zRequests.ToArray())
        Assert.True(zErr.RC <= 4, zErr.ToString())
    End Sub

    Private Shared Sub BuildReportingDb(ByVal rzFixture As ServerFixture)
        Dim zErr As New ErrorInfo
        Assert.True(Rebuild(rzFixture, "Reporting.db", "Database", zErr) = 0, zErr.ToString())
    End Sub

    ''' <summary>
    ''' ReportingDbBuilder.BuildReportingDb, called as an administrator's program would: on the
    ''' fixture's CimeraDB.Config with its files at absolute paths and the reporting database in
    ''' rstrFile, with the schema folder rstrSchemaFolder of the server's folder.
    ''' </summary>
    Public Shared Function Rebuild(ByVal rzFixture As ServerFixture, ByVal rstrFile As String, ByVal rstrSchemaFolder As String, ByVal rzErr As ErrorInfo) As Integer
        Dim zConfig As New XmlDocument
        zConfig.LoadXml(File.ReadAllText(Path.Combine(rzFixture.Folder, "CimeraDB.Config")).Replace("Database=Reporting.db", "Database=" & rstrFile).Replace("Database=", "Database=" & rzFixture.Folder & "/"))
        Dim zBuilder As New ReportingDbControl.ReportingDbBuilder(New CimeraDb(zConfig.SelectSingleNode("/Databases/Database")), Path.Combine(rzFixture.Folder, rstrSchemaFolder))
        ' Each phase is shown with its time, as an administrator's program shows it.
        AddHandler zBuilder.RebuildProgress, Sub(rstrPhase, rstrActivity, rzStopwatch, rintCopied, rintTotal) Console.WriteLine(rzStopwatch.Elapsed.ToString() & " " & rstrPhase)
        Return zBuilder.BuildReportingDb(rzErr)
    End Function

    ''' <summary>
    ''' The rows of a query on a database file of the server's folder, waiting up to 10 s for a
    ''' lock: columns joined by "|", rows by spaces.
    ''' </summary>
    Public Function Query(ByVal rstrFile As String, ByVal rstrSql As String) As String
        Using zProcess As Process = Process.Start(New ProcessStartInfo("sqlite3", "-cmd "".timeout 10000"" " & rstrFile & " """ & rstrSql & """") With {
                .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim strOutput As String = zProcess.StandardOutput.ReadToEnd() & zProcess.StandardError.ReadToEnd()
            zProcess.WaitForExit()
            Return strOutput.Trim().Replace(vbLf, " ")
        End Using
    End Function

End Class

''' <summary>
''' The reporting database kept up to date by the reporting manager the program starts,
''' rebuilt by ReportingDbBuilder, and the extract (XTR_) tables maintained through the update
''' server. Each test makes the item types and items it looks for.
''' </summary>
Public Class ReportingJobsTests
    Implements IClassFixture(Of ReportingServerFixture)

    Private ReadOnly mzServer As ReportingServerFixture

    Public Sub New(ByVal rzServer As ReportingServerFixture)
        mzServer = rzServer
    End Sub

#Region "Jobs"

    <Fact>
    Public Sub ReportingManagerReplicatesMetadataItemsVersionsAndLinks()
        Dim zAdmin As Session = mzServer.Logon()

        Dim zReportingServer As IReportingServer = mzServer.Channel(Of IReportingServer)("ReportingServer")
        Dim zErr As New ErrorInfo
        Dim eStatus As CimeraServiceStatus
        Assert.Equal(0, zReportingServer.GetReportingManagerStatus(mzServer.DBID, eStatus, zErr))
        Assert.Equal(CimeraServiceStatus.Running, eStatus)
        Dim zInfo As New CimeraSystemInfo
        Assert.Equal(0, zReportingServer.GetSystemInfo(mzServer.DBID, zInfo, zErr))
        Assert.Contains("Reporting Manager started", zInfo.ReportingManagerLogRecentHistory)
        ' The items are made after the log is read: its recent history keeps only the last 20 lines.
        Dim strType As String = Nothing
        Dim strIDs() As String = NewVersions(zAdmin, "Reported", "app01", strType)

        ' The queue is read and emptied; the type got its tables and views, the stem and the versions
        ' a row at each level of their type, the history link between the versions a row.
        WaitFor(Function() mzServer.Query("Cimera.db", "SELECT COUNT(*) FROM RPQ") = "0" AndAlso mzServer.Query("Reporting.db", "SELECT COUNT(*) FROM LK_History") = "1")
        Assert.Equal(strIDs(0) & "|app01|Reported|Reported Bucket|west wing|LX", mzServer.Query("Reporting.db", "SELECT ciobjid, ciname, citype, cibucket, location, model FROM Reported"))
        Assert.Equal(strIDs(1) & "|1|app01 " & strIDs(2) & "|2|app01", mzServer.Query("Reporting.db", "SELECT ciobjid, civersionname, ciname FROM Reported_Version ORDER BY civersionname"))
        Assert.Equal(strIDs(1) & "|" & strIDs(2), mzServer.Query("Reporting.db", "SELECT ParentId, ChildId FROM LK_History"))
        Assert.Equal("1", mzServer.Query("Reporting.db", "SELECT COUNT(*) FROM MTD WHERE MTDObjID='" & strType & "'"))
        Assert.NotEqual("0", mzServer.Query("Reporting.db", "SELECT SYSLastQueueId FROM SYS"))
    End Sub

    <Fact>
    Public Sub RebuildMakesTheReportingDatabaseFromTheMainOne()
        Dim zAdmin As Session = mzServer.Logon()
        Dim strType As String = Nothing
        Dim strIDs() As String = NewVersions(zAdmin, "Rebuilt", "printer01", strType)

        ' The second rebuild drops what the first made.
        Dim zErr As New ErrorInfo
        For intRun As Integer = 1 To 2
            Assert.True(ReportingServerFixture.Rebuild(mzServer, "Rebuilt.db", "Database", zErr) = 0, zErr.ToString(True, True))
        Next
        Assert.Equal(strIDs(0) & "|printer01|west wing|LX", mzServer.Query("Rebuilt.db", "SELECT ciobjid, ciname, location, model FROM Rebuilt"))
        Assert.Equal(strIDs(1) & "|1|Rebuilt Open " & strIDs(2) & "|2|Rebuilt Open", mzServer.Query("Rebuilt.db", "SELECT ciobjid, civersionname, cistatus FROM Rebuilt_Version ORDER BY civersionname"))
        Assert.Contains(strIDs(1) & "|" & strIDs(2), mzServer.Query("Rebuilt.db", "SELECT ParentId, ChildId FROM LK_History"))
        Assert.Equal(mzServer.Query("Cimera.db", "SELECT COUNT(*) FROM MTD"), mzServer.Query("Rebuilt.db", "SELECT COUNT(*) FROM MTD"))
        Assert.Equal("0|9.1.0", mzServer.Query("Rebuilt.db", "SELECT SYSLastQueueId, SYSDBSchema FROM SYS"))
    End Sub

    <Fact>
    Public Sub ExtractTablesAreCreatedReadUpdatedAndDropped()
        Dim zAdmin As Session = mzServer.Logon()
        Dim strType1 As String = Nothing
        Dim strItem1 As String = NewItem(zAdmin, "Extracted", "db01", strType1)

        Extract(zAdmin, ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.CreateExtractDataBase)
        Assert.Equal(strItem1 & "|db01", mzServer.Query("Cimera.db", "SELECT CIOBJID, CINAME FROM " & ExtractTable(strType1)))
        Assert.Equal("Create Complete", mzServer.Query("Cimera.db", "SELECT Status FROM XTR_T1Status"))
        ' The tables read from the database are those of the template made from the item types.
        Dim strTemplate As String = Extract(zAdmin, ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.GetMasterTemplateDatabase).ExtractDBSchema
        Dim strActual As String = Extract(zAdmin, ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.GetActualExtractDatabase).ExtractDBSchema
        Assert.Equal(TablesAndColumns(strTemplate), TablesAndColumns(strActual))
        Assert.Contains(ExtractTable(strType1), TablesAndColumns(strActual))

        ' An item of a type made after the create gets the type's table and its row on update.
        Dim strType2 As String = Nothing
        Dim strItem2 As String = NewItem(zAdmin, "Extracted Later", "db02", strType2)
        Extract(zAdmin, ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.UpdateExtractDataBase)
        Assert.Equal(strItem2 & "|db02", mzServer.Query("Cimera.db", "SELECT CIOBJID, CINAME FROM " & ExtractTable(strType2)))
        Assert.Equal("Update Complete", mzServer.Query("Cimera.db", "SELECT Status FROM XTR_T1Status"))

        Extract(zAdmin, ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.DropAllTables)
        Assert.Equal("", mzServer.Query("Cimera.db", "SELECT name FROM sqlite_master WHERE name GLOB 'XTR_T1*'"))

        ' The create and the drop of prefix T1 leave the tables of prefix T10.
        Send(zAdmin, New ServerRequest_ExtractDatabaseMaintenance(ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.CreateExtractDataBase, "T10", "Create"))
        Extract(zAdmin, ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.CreateExtractDataBase)
        Extract(zAdmin, ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.DropAllTables)
        Assert.Equal("Create Complete", mzServer.Query("Cimera.db", "SELECT Status FROM XTR_T10Status"))
        Assert.Equal(strItem2 & "|db02", mzServer.Query("Cimera.db", "SELECT CIOBJID, CINAME FROM " & ExtractTable(strType2).Replace("XTR_T1", "XTR_T10")))
    End Sub

#End Region

#Region "Rules"

    <Fact>
    Public Sub RebuildWithoutItsSchemaFileLeavesTheReportingDatabaseAsItWas()
        Dim zErr As New ErrorInfo
        Assert.True(ReportingServerFixture.Rebuild(mzServer, "Kept.db", "Database", zErr) = 0, zErr.ToString())
        Dim strTables As String = mzServer.Query("Kept.db", "SELECT name FROM sqlite_master")
        Assert.True(ReportingServerFixture.Rebuild(mzServer, "Kept.db", "NoSuchFolder", zErr) > 4)
        Assert.Contains("CIM278", zErr.ToString())
        Assert.Equal(strTables, mzServer.Query("Kept.db", "SELECT name FROM sqlite_master"))
    End Sub

    <Fact>
    Public Sub ReportingStatusOfAnUnknownDatabaseIsAnError()
        Dim zErr As New ErrorInfo
        Dim eStatus As CimeraServiceStatus
        Assert.True(mzServer.Channel(Of IReportingServer)("ReportingServer").GetReportingManagerStatus("NODB", eStatus, zErr) > 4)
        Assert.Contains("CIS001", zErr.ToString())
    End Sub

    <Fact>
    Public Sub ExtractUpdateOfTablesNeverCreatedFailsAndCreatesNone()
        Dim zErr As New ErrorInfo
        Post(mzServer.Logon(), zErr, New ServerRequest_ExtractDatabaseMaintenance(ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.UpdateExtractDataBase, "T9", "Update"))
        Assert.True(zErr.RC > 4)
        Assert.Contains("XTR_T9Status", zErr.ToString())
        Assert.Equal("", mzServer.Query("Cimera.db", "SELECT name FROM sqlite_master WHERE name GLOB 'XTR_T9*'"))
    End Sub

#End Region

#Region "Helpers"

    Private Sub WaitFor(ByVal rzCondition As Func(Of Boolean))
        Dim dteEnd As Date = Date.Now.AddSeconds(60)
        While Not rzCondition()
            If Date.Now > dteEnd Then Assert.Fail("Not replicated in time")
            Threading.Thread.Sleep(200)
        End While
    End Sub

    ''' <summary>Sends the requests to the update server; fails unless the answer and the errors are at most warnings.</summary>
    Private Function Send(ByVal rzSession As Session, ByVal ParamArray rzRequests() As ServerRequest) As List(Of ServerRequest)
        Dim zErr As New ErrorInfo
        Dim zAnswer As List(Of ServerRequest) = Post(rzSession, zErr, rzRequests)
        Assert.True(zErr.RC <= 4, zErr.ToString())
        Return zAnswer
    End Function

    ''' <summary>Sends the requests to the update server; the errors go into rzErr.</summary>
    Private Function Post(ByVal rzSession As Session, ByRef rzErr As ErrorInfo, ByVal ParamArray rzRequests() As ServerRequest) As List(Of ServerRequest)
        RequestSender.Send(mzServer, rzSession, rzErr, rzRequests)
        Return rzRequests.ToList()
    End Function

    Private Function Create(ByVal rzSession As Session, ByVal rzObject As CacheObject) As String
        Return CType(Send(rzSession, New ServerRequest_CreateCacheObject(rzObject))(0), ServerRequest_CreateCacheObject).NewCacheObject.ObjectID
    End Function

    ''' <summary>
    ''' An item (or stem) named rstrName of a new item type rstrType (one status, a Long Text field
    ''' location and a selection-list field model) in a new bucket; returns the item's id.
    ''' </summary>
    Private Function NewItem(ByVal rzSession As Session, ByVal rstrType As String, ByVal rstrName As String, ByRef rstrTypeID As String, Optional ByVal rblnVersionable As Boolean = False) As String
        Dim strStatus As String = Create(rzSession, New Status("", rstrType & " Open", "", False, False, False, False, 0))
        Dim strLifeCycle As String = Create(rzSession, New LifeCycle("", rstrType & " Cycle", strStatus, "", 0))
        ' Field ids are unique across the item types.
        Dim strField As String = rstrType.Replace(" ", "").ToUpper()
        Dim zType As New ItemType("", If(rblnVersionable, "TYP:$VER", "TYP:$NONVER"), New KeyList, rstrType, "", strLifeCycle, ItemType.CategoryType.Creatable, rblnVersionable, False, False, True, "[FLD:A$CINAME]", If(rblnVersionable, "[FLD:A$CIVERSIONNAME]", ""), "", New ItemThresholds, "", "", ItemType.UniquenessLevel.Unique, 0)
        zType.CIFields.Add(New FieldDef("FLD:T" & strField, FieldDef.FieldType.Text, "location", "", True, False, True, "", "", 0, "", True))
        zType.CIFields.Add(New FieldDef("FLD:A" & strField, FieldDef.FieldType.SelectionListUnrestricted, "model", "", True, False, True, "", "", 0, "", True))
        rstrTypeID = Create(rzSession, zType)
        Dim strBucket As String = Create(rzSession, New Bucket("", rstrType & " Bucket", "", New KeyList(rstrTypeID), 0))
        Dim zItem As CIObject = CType(Send(rzSession, New ServerRequest_GetNewCI(rstrTypeID, strBucket))(0), ServerRequest_GetNewCI).NewCI
        zItem.Fields("FLD:A$CINAME").Value = rstrName
        zItem.Fields("FLD:T" & strField).Value = "west wing"
        zItem.Fields("FLD:A" & strField).Value = "LX"
        Return CType(Send(rzSession, New ServerRequest_CreateCI(zItem))(0), ServerRequest_CreateCI).CICreated.ObjectID
    End Function

    ''' <summary>The stem named rstrName of a new versionable item type rstrType, its version 1 made from the stem and version 2 from version 1.</summary>
    Private Function NewVersions(ByVal rzSession As Session, ByVal rstrType As String, ByVal rstrName As String, ByRef rstrTypeID As String) As String()
        Dim zIDs As New List(Of String) From {NewItem(rzSession, rstrType, rstrName, rstrTypeID, True)}
        For intVersion As Integer = 1 To 2
            Dim zVersion As CIObject = CType(Send(rzSession, New ServerRequest_GetNewCIVersion(zIDs.Last, False))(0), ServerRequest_GetNewCIVersion).NewCIVersion
            zIDs.Add(CType(Send(rzSession, New ServerRequest_CreateCI(zVersion))(0), ServerRequest_CreateCI).CICreated.ObjectID)
        Next
        Return zIDs.ToArray
    End Function

    Private Function Extract(ByVal rzSession As Session, ByVal reAction As ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction) As ServerRequest_ExtractDatabaseMaintenance
        Return CType(Send(rzSession, New ServerRequest_ExtractDatabaseMaintenance(reAction, "T1", reAction.ToString))(0), ServerRequest_ExtractDatabaseMaintenance)
    End Function

    ''' <summary>The extract table of the non-versionable items of an item type (prefix T1).</summary>
    Private Shared Function ExtractTable(ByVal rstrTypeID As String) As String
        Return ("XTR_T1" & rstrTypeID & "_CI").ToValidSqlObjectName
    End Function

    ''' <summary>The table and column names of a schema's XML, in order.</summary>
    Private Shared Function TablesAndColumns(ByVal rstrSchema As String) As String
        Dim zSchema As New XmlDocument
        zSchema.LoadXml(rstrSchema)
        Return String.Join(",", zSchema.SelectNodes("//Table/@Name | //Column/@Name").Cast(Of XmlNode).Select(Function(zNode) zNode.Value))
    End Function

#End Region

End Class
