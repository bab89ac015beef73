Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server

''' <summary>A server with an item type and a bucket the administrator may create and update items in.</summary>
Public Class ReconcileServerFixture
    Inherits ServerFixture

    ''' <summary>
    ''' The item type's ID is the reconcile target of every data source in the class.
    ''' </summary>
    Public ReadOnly TypeID As String
    ''' <summary>
    ''' The bucket's ID is written as a constant column value into each row the tests select.
    ''' </summary>
    Public ReadOnly BucketID As String

    Public Sub New()
        Dim zAdmin = Logon()
        ' Creation order follows the references: the life cycle needs the status, the item type
        ' needs the life cycle, and the bucket needs the item type.
        Dim strStatus = Update(Me, zAdmin, New ServerRequest_CreateCacheObject(New Status("", "Open", "", False, False, False, False, 0))).NewCacheObject.ObjectID
        Dim strLifeCycle = Update(Me, zAdmin, New ServerRequest_CreateCacheObject(New LifeCycle("", "Simple", strStatus, "", 0))).NewCacheObject.ObjectID
        TypeID = Update(Me, zAdmin, New ServerRequest_CreateCacheObject(New ItemType("", "TYP:$NONVER", New KeyList, "Server", "", strLifeCycle, ItemType.CategoryType.Creatable, False, False, False, True, "", "", "", New ItemThresholds, "", "", ItemType.UniquenessLevel.Unique, 0))).NewCacheObject.ObjectID
        BucketID = Update(Me, zAdmin, New ServerRequest_CreateCacheObject(New Bucket("", "Main", "", New KeyList(TypeID), 0))).NewCacheObject.ObjectID
        ' Grants create-level access on the bucket, and on the next line on items matching TypeID
        ' & ".**", so the administrator's reconcile can create items there.
        Update(Me, zAdmin, New ServerRequest_CreateSecProfile(New ResourceAccessProfile("", "BUCKETS", BucketID, ge_AccessLevel.Create, New ResourceACL, 0)))
        Update(Me, zAdmin, New ServerRequest_CreateSecProfile(New ResourceAccessProfile("", "ITEMS", TypeID & ".**", ge_AccessLevel.Create, New ResourceACL, 0)))
    End Sub

End Class

''' <summary>Reconciling an external data source (an SQLite file) into items.</summary>
Public Class ReconciliationTests
    Implements IClassFixture(Of ReconcileServerFixture)

    Private ReadOnly mzServer As ReconcileServerFixture

    Public Sub New(ByVal rzServer As ReconcileServerFixture)
        mzServer = rzServer
    End Sub

    ''' <summary>Makes the source (its SRC table from the statements) and a data source reading it with rstrSelect; reconciles it; returns its ID.</summary>
    Private Function Reconcile(ByVal rzSession As ZalvaRen.Cimera.UI.Session, ByVal rstrName As String, ByVal rstrSelect As String, ByRef rzErr As ErrorInfo, ParamArray rstrStatements() As String) As String
        ' MakeSource runs the statements against the named source and returns its connection
        ' string. Calling it again with the same name changes that source's existing table, as the
        ' first test does.
        Dim strConn As String = MakeSource(mzServer, rstrName, rstrStatements)
        ' The source reads rows with rstrSelect into items of the fixture's type, using the
        ' add-if-not-present option.
        Dim zSource As New ExternalDataSource("", rstrName, "", ExternalDataSource.DataSourceType.ODBC, strConn, rstrSelect, mzServer.TypeID, ExternalDataSource.ReconcileOptions.eAddIfNotPresent, New CimeraDateTime(""), 87, 0)
        ' Creation uses the call without error info. Only the reconcile's outcome reaches rzErr.
        Dim strID = Update(mzServer, rzSession, New ServerRequest_CreateExternalDataSource(zSource)).ExternalDataSource.ObjectID
        Update(mzServer, rzSession, New ServerRequest_ReconcileExternalDataSource(strID), rzErr)
        Return strID
    End Function

    ''' <summary>The name of each item of the type, by its UID.</summary>
    Private Function ItemNames(ByVal rzSession As ZalvaRen.Cimera.UI.Session) As Dictionary(Of String, String)
        ' Selects items at summary detail whose type field equals the fixture's type ID.
        Dim zQuery As New CIQuery(CIObject.CIObjectType.CI, ge_CIDetail.Summary, ge_CIDetail.None, ge_CIDetail.None, New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.Equal, mzServer.TypeID), False, False, Nothing, False)
        Dim zResults As LiveObjects = Nothing, zBucket As LiveObjects = Nothing, zErr As New ErrorInfo
        rzSession.Query(zQuery, zResults, zBucket, zErr)
        ' Return codes up to 4 are accepted. A higher code fails the test and shows the error
        ' text.
        Assert.True(zErr.RC <= 4, zErr.ToString())
        Dim zNames As New Dictionary(Of String, String)
        For Each zItem As CIObject In zResults
            ' The map is keyed by UID, so if two items shared a UID, the later one would overwrite
            ' the earlier.
            zNames(zItem.Fields("FLD:A$CIUID").Value) = zItem.Fields("FLD:A$CINAME").Value
        Next
        Return zNames
    End Function

    <Fact>
    Public Sub ReconcileCreatesAndUpdatesItems()
        Dim zSession = mzServer.Logon()
        Dim zErr As ErrorInfo = Nothing
        ' The aliases map the columns onto UID, name and bucket fields. The bucket ID is a quoted
        ' literal, so every row carries it.
        Dim strSelect As String = "SELECT UID AS ""FLD:A$CIUID"", NAME AS ""FLD:A$CINAME"", '" & mzServer.BucketID & "' AS ""FLD:O$CIBUCKET"" FROM SRC"
        Dim strID = Reconcile(zSession, "Servers", strSelect, zErr, "CREATE TABLE SRC (UID TEXT, NAME TEXT)", "INSERT INTO SRC VALUES ('A1','Alpha'),('B2','Beta')")
        Assert.True(zErr.RC <= 4, zErr.ToString())
        Assert.Equal("Alpha", ItemNames(zSession)("A1"))
        Assert.Equal("Beta", ItemNames(zSession)("B2"))
        ' A successful reconcile leaves a last-successful-run time on the data source.
        Assert.True(Query(mzServer, zSession, New ServerRequest_GetExternalDataSource(strID)).ExternalDataSource.LastSuccessfulRunUTC.IsNotNull)

        ' Changes the same source's table: B2 is renamed and C3 is added, while A1 is untouched.
        MakeSource(mzServer, "Servers", "UPDATE SRC SET NAME='Beta 2' WHERE UID='B2'", "INSERT INTO SRC VALUES ('C3','Gamma')")
        Update(mzServer, zSession, New ServerRequest_ReconcileExternalDataSource(strID), zErr)
        Assert.True(zErr.RC <= 4, zErr.ToString())
        Dim zNames = ItemNames(zSession)
        Assert.Equal({"Alpha", "Beta 2", "Gamma"}, {zNames("A1"), zNames("B2"), zNames("C3")})
        ' Three names (A1, B2 renamed and C3) show that B2 was updated in place rather than added
        ' a second time.
        Assert.Equal(3, zNames.Count)
    End Sub

    ''' <summary>A row with a blank UID is left out, and of rows with the same UID only the first is kept.</summary>
    <Fact>
    Public Sub RowsWithoutAUsableUidAreLeftOut()
        Dim zSession = mzServer.Logon()
        Dim zErr As ErrorInfo = Nothing
        ' The rows are a blank UID and two rows that share K1.
        Reconcile(zSession, "Keys", "SELECT UID AS ""FLD:A$CIUID"", NAME AS ""FLD:A$CINAME"", '" & mzServer.BucketID & "' AS ""FLD:O$CIBUCKET"" FROM SRC", zErr,
                  "CREATE TABLE SRC (UID TEXT, NAME TEXT)", "INSERT INTO SRC VALUES ('','Blank'),('K1','First'),('K1','Second')")
        ' One reconcile reports both codes in the same error.
        Assert.Contains("CIS167E", zErr.ToString())
        Assert.Contains("CIS159E", zErr.ToString())
        ' Of the two K1 rows, the first row's name is kept.
        Assert.Equal("First", ItemNames(zSession)("K1"))
        Assert.DoesNotContain("Blank", ItemNames(zSession).Values)
    End Sub

    ''' <summary>A source without a UID column, with a column that names no field, or that may create items without a bucket column, changes nothing.</summary>
    <Fact>
    Public Sub SourcesThatCannotBeReconciled()
        Dim zSession = mzServer.Logon()
        Dim zErr As ErrorInfo = Nothing
        ' Each of the three sources gets the same table and the single row X1, each under its own
        ' name.
        Dim strTable As String = "CREATE TABLE SRC (UID TEXT, NAME TEXT)", strRow As String = "INSERT INTO SRC VALUES ('X1','Never')"
        ' The select has no UID column, and the error text carries CIS146E.
        Reconcile(zSession, "NoUid", "SELECT NAME AS ""FLD:A$CINAME"", '" & mzServer.BucketID & "' AS ""FLD:O$CIBUCKET"" FROM SRC", zErr, strTable, strRow)
        Assert.Contains("CIS146E", zErr.ToString())
        ' The alias NoSuchField matches no field, and the message names it.
        Reconcile(zSession, "NoField", "SELECT UID AS ""FLD:A$CIUID"", NAME AS ""NoSuchField"", '" & mzServer.BucketID & "' AS ""FLD:O$CIBUCKET"" FROM SRC", zErr, strTable, strRow)
        Assert.Contains("NoSuchField", zErr.ToString())
        ' Without a bucket column, the add-if-not-present option cannot place new items, and the
        ' error text carries CIS147E.
        Reconcile(zSession, "NoBucket", "SELECT UID AS ""FLD:A$CIUID"", NAME AS ""FLD:A$CINAME"" FROM SRC", zErr, strTable, strRow)
        Assert.Contains("CIS147E", zErr.ToString())
        ' None of the three sources created X1.
        Assert.False(ItemNames(zSession).ContainsKey("X1"))
    End Sub

End Class
