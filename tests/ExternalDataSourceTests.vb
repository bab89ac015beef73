Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server

''' <summary>External data sources over the running server; the source is an SQLite file reached through ODBC.</summary>
Public Class ExternalDataSourceTests
    Implements IClassFixture(Of ServerFixture)

    ' CimeraTimeZone 87 is "UTC", the one Windows time zone name that Mono also knows.
    Private Const UTC As Integer = 87
    Private ReadOnly mzServer As ServerFixture

    Public Sub New(ByVal rzServer As ServerFixture)
        mzServer = rzServer
    End Sub

    Private Shared Function NewSource(ByVal rstrName As String, ByVal rstrConn As String, ByVal rstrSql As String) As ExternalDataSource
        ' The id is left empty, and the test takes the ObjectID from the server's answer; the last
        ' run is empty and the update level starts at 0.
        Return New ExternalDataSource("", rstrName, "", ExternalDataSource.DataSourceType.ODBC, rstrConn, rstrSql, "TYP:$NONVER", ExternalDataSource.ReconcileOptions.eAddIfNotPresent, New CimeraDateTime(""), UTC, 0)
    End Function

    <Fact>
    Public Sub ExternalDataSourceLifecycle()
        ' The string returned here is used as the ODBC connection string for every request below.
        Dim strConn As String = MakeSource(mzServer, "Lifecycle", "CREATE TABLE SRC (UID TEXT, NAME TEXT)", "INSERT INTO SRC VALUES ('A1','Alpha'),('B2','Beta')")
        Dim zSession = mzServer.Logon()
        Dim zErr As ErrorInfo = Nothing

        Update(mzServer, zSession, New ServerRequest_TestExternalDataSourceConnection(ExternalDataSource.DataSourceType.ODBC, strConn), zErr)
        ' A connection that works gives CIS161I, and an unknown ODBC driver gives CIS160E.
        Assert.Contains("CIS161I", zErr.ToString())
        Update(mzServer, zSession, New ServerRequest_TestExternalDataSourceConnection(ExternalDataSource.DataSourceType.ODBC, "Driver=NoSuchDriver;Database=x"), zErr)
        Assert.Contains("CIS160E", zErr.ToString())
        Dim zTest = Update(mzServer, zSession, New ServerRequest_TestExternalDataSource(ExternalDataSource.DataSourceType.ODBC, strConn, "SELECT UID, NAME FROM SRC", New CimeraDateTime(""), UTC), zErr)
        Assert.Equal(0, zErr.RC)
        Assert.Equal("Beta", zTest.Results.Tables(0).Rows(1)("NAME"))
        ' A line comment ends at a bare line feed too, so the line after it is still run.
        zTest = Update(mzServer, zSession, New ServerRequest_TestExternalDataSource(ExternalDataSource.DataSourceType.ODBC, strConn, "SELECT UID, NAME FROM SRC -- only B2" & vbLf & "WHERE UID = 'B2'", New CimeraDateTime(""), UTC), zErr)
        ' Had the comment run to the end of the text, the WHERE would be lost and both rows would
        ' come back; one row, "Beta", shows that the WHERE was run.
        Assert.Equal(0, zErr.RC)
        Assert.Equal(1, zTest.Results.Tables(0).Rows.Count)
        Assert.Equal("Beta", zTest.Results.Tables(0).Rows(0)("NAME"))
        ' A user who is not an administrator may not test a source.
        Dim zUser As New User("", "EDSTESTER", "Eds", "Tester", "", "", "", "", "", "", "", "", "", False, True, User.eAccessLevel.Standard, 0)
        ' The new user has Standard access and the password secret1, and the request is made under
        ' the administrator's session key.
        Update(mzServer, zSession, New ServerRequest_CreateSecurityCacheObject(zUser, Nothing, "secret1", ServerFixture.SessionKey(zSession)))
        Dim zTester = mzServer.Logon("EDSTESTER", "secret1")
        Update(mzServer, zTester, New ServerRequest_TestExternalDataSourceConnection(ExternalDataSource.DataSourceType.ODBC, strConn), zErr)
        ' The connection test and the query test are both refused with CIS091E for this user.
        Assert.Contains("CIS091E", zErr.ToString())
        Update(mzServer, zTester, New ServerRequest_TestExternalDataSource(ExternalDataSource.DataSourceType.ODBC, strConn, "SELECT UID, NAME FROM SRC", New CimeraDateTime(""), UTC), zErr)
        Assert.Contains("CIS091E", zErr.ToString())

        Dim strID = Update(mzServer, zSession, New ServerRequest_CreateExternalDataSource(NewSource("Lifecycle", strConn, "SELECT UID FROM SRC")), zErr).ExternalDataSource.ObjectID
        Assert.True(zErr.RC = 0, zErr.ToString())
        Assert.Equal(1, Query(mzServer, zSession, New ServerRequest_GetExternalDataSources()).ExternalDataSources.Count)
        Dim zSource = Query(mzServer, zSession, New ServerRequest_GetExternalDataSource(strID)).ExternalDataSource
        Assert.Equal("SELECT UID FROM SRC", zSource.SQL)

        ' zChanged keeps the UpdateLevel it was read with, so the server sees a change made from
        ' the latest copy.
        Dim zChanged As New ExternalDataSource(strID, "Lifecycle 2", "changed", zSource.Type, zSource.ConnectionString, zSource.SQL, zSource.ItemType, zSource.Options, zSource.LastSuccessfulRunUTC, UTC, zSource.UpdateLevel)
        Update(mzServer, zSession, New ServerRequest_UpdateExternalDataSource(zChanged), zErr)
        Assert.True(zErr.RC = 0, zErr.ToString())
        zSource = Query(mzServer, zSession, New ServerRequest_GetExternalDataSource(strID)).ExternalDataSource
        ' The level was 0 at creation, and one accepted update raises it to 1.
        Assert.Equal({"Lifecycle 2", "changed", "1"}, {zSource.Name, zSource.Description, CStr(zSource.UpdateLevel)})

        Update(mzServer, zSession, New ServerRequest_DeleteExternalDataSource(strID), zErr)
        Assert.True(zErr.RC = 0, zErr.ToString())
        Query(mzServer, zSession, New ServerRequest_GetExternalDataSource(strID), zErr)
        ' After the delete, reading the same id fails with CIS003E.
        Assert.Contains("CIS003E", zErr.ToString())
    End Sub

    ''' <summary>A second source of the same name, a change made from an old copy and an update that changes nothing are refused.</summary>
    <Fact>
    Public Sub UpdatesThatMustBeRefused()
        Dim zSession = mzServer.Logon()
        Dim zErr As ErrorInfo = Nothing
        Dim strID = Update(mzServer, zSession, New ServerRequest_CreateExternalDataSource(NewSource("Refused", "Driver=SQLite3;Database=x", "SELECT 1"))).ExternalDataSource.ObjectID

        Update(mzServer, zSession, New ServerRequest_CreateExternalDataSource(NewSource("Refused", "Driver=SQLite3;Database=y", "SELECT 2")), zErr)
        ' A second source with a taken name is refused with CIS163E, even though its connection
        ' and SQL differ.
        Assert.Contains("CIS163E", zErr.ToString())
        Dim zSource = Query(mzServer, zSession, New ServerRequest_GetExternalDataSource(strID)).ExternalDataSource
        ' Sending back the copy just read, with nothing changed, gives only the warning CIS099W.
        Update(mzServer, zSession, New ServerRequest_UpdateExternalDataSource(zSource), zErr)
        Assert.Contains("CIS099W", zErr.ToString())
        ' The stale copy carries a level one below the level just read, as a copy taken before an
        ' earlier update would, and changes its SQL; the server refuses it with CIS164E.
        Dim zStale As New ExternalDataSource(strID, "Refused", "", zSource.Type, zSource.ConnectionString, "SELECT 3", zSource.ItemType, zSource.Options, zSource.LastSuccessfulRunUTC, UTC, zSource.UpdateLevel - 1)
        Update(mzServer, zSession, New ServerRequest_UpdateExternalDataSource(zStale), zErr)
        Assert.Contains("CIS164E", zErr.ToString())
    End Sub

    ''' <summary>A test run hands back at most 500 rows, with a warning, in columns of the source's types; a run with no rows hands back its empty table.</summary>
    <Fact>
    Public Sub TestRunIsCutAt500Rows()
        Dim strConn As String = MakeSource(mzServer, "Many", "CREATE TABLE N (I INTEGER)", "WITH RECURSIVE C(I) AS (SELECT 1 UNION ALL SELECT I + 1 FROM C WHERE I < 501) INSERT INTO N SELECT I FROM C")
        Dim zErr As ErrorInfo = Nothing
        Dim zTest = Update(mzServer, mzServer.Logon(), New ServerRequest_TestExternalDataSource(ExternalDataSource.DataSourceType.ODBC, strConn, "SELECT I FROM N", New CimeraDateTime(""), UTC), zErr)
        Assert.Equal(500, zTest.Results.Tables(0).Rows.Count)
        Assert.Contains("CIS166W", zErr.ToString())
        Assert.NotEqual(GetType(String), zTest.Results.Tables(0).Columns("I").DataType)

        ' No row of 1 to 501 is above 600; the result still holds its table, with no rows.
        zTest = Update(mzServer, mzServer.Logon(), New ServerRequest_TestExternalDataSource(ExternalDataSource.DataSourceType.ODBC, strConn, "SELECT I FROM N WHERE I > 600", New CimeraDateTime(""), UTC), zErr)
        Assert.Equal(0, zTest.Results.Tables(0).Rows.Count)
    End Sub

End Class
