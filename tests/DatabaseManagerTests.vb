Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports ZalvaRen.Cimera.UI

''' <summary>One database stopped, paused and started again, on a server of this class's own.</summary>
Public Class DatabaseManagerTests
    Implements IClassFixture(Of ServerFixture)

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so the channel is made again per
    ''' test, while the ServerFixture and its server are shared by both tests of the class.
    ''' </summary>
    Private ReadOnly mzServer As ServerFixture
    Private ReadOnly mzUpdateServer As IUpdateServer

    Public Sub New(ByVal rzServer As ServerFixture)
        mzServer = rzServer
        mzUpdateServer = rzServer.Channel(Of IUpdateServer)("UpdateServer")
    End Sub

    <Fact>
    Public Sub DatabaseStopsPausesAndStartsAgain()
        Dim zErr As New ErrorInfo
        ' A code of at most 4 is success or a warning; the message passed to Assert.True is zErr's
        ' text, so a refusal shows the server's reason.
        Assert.True(mzUpdateServer.PauseCimeraDBManager(mzServer.DBID, zErr) <= 4, zErr.ToString())
        AssertServed(False)
        Assert.True(mzUpdateServer.StartCimeraDBManager(mzServer.DBID, zErr) <= 4, zErr.ToString())
        AssertServed(True)

        ' Pausing and stopping both take the database out of the list and refuse logons, and only
        ' a start brings it back.
        Assert.True(mzUpdateServer.StopCimeraDBManager(mzServer.DBID, zErr) <= 4, zErr.ToString())
        AssertServed(False)
        ' A second stop of a stopped database fails, and so does a pause of a stopped one; both
        ' codes are above 4.
        Assert.True(mzUpdateServer.StopCimeraDBManager(mzServer.DBID, zErr) > 4)
        Assert.True(mzUpdateServer.PauseCimeraDBManager(mzServer.DBID, zErr) > 4)
        Assert.True(mzUpdateServer.StartCimeraDBManager(mzServer.DBID, zErr) <= 4, zErr.ToString())
        AssertServed(True)
        ' The restarted database has its scheduler running again.
        Dim zInfo As New CimeraSystemInfo
        Assert.Equal(0, mzUpdateServer.GetSystemInfo(mzServer.DBID, zInfo, zErr))
        Assert.Equal(CimeraServiceStatus.Started, zInfo.SchedulerStatus)
    End Sub

    <Fact>
    Public Sub StartOfARunningDatabaseWarnsAndOfAnUnknownOneFails()
        Dim zErr As New ErrorInfo
        ' This expects the database to be running when the test starts, which the other test also
        ' leaves it in, so a start only warns with exactly 4 and CIS108 in the message.
        Assert.Equal(4, mzUpdateServer.StartCimeraDBManager(mzServer.DBID, zErr))
        Assert.Contains("CIS108", zErr.ToString())
        ' NODB is an id the server does not serve; start and stop both fail, and the message
        ' carries CIS092.
        Assert.True(mzUpdateServer.StartCimeraDBManager("NODB", zErr) > 4)
        Assert.True(mzUpdateServer.StopCimeraDBManager("NODB", zErr) > 4)
        Assert.Contains("CIS092", zErr.ToString())
    End Sub

    ''' <summary>The database is listed and takes a logon, or (rblnServed False) neither.</summary>
    Private Sub AssertServed(ByVal rblnServed As Boolean)
        Dim zErr As New ErrorInfo
        Dim zDbs As CimeraDbCollection = Nothing
        mzUpdateServer.GetDBList(zDbs, "", zErr)
        ' With an empty user name the list is not narrowed to one user, and the fixture serves one
        ' database, so the count is 1 when it is served and 0 when paused or stopped.
        Assert.Equal(If(rblnServed, 1, 0), zDbs.Count)
        If rblnServed Then
            Assert.NotNull(mzServer.Logon())
        Else
            ' When the database takes no logon, the fixture's Logon is expected to throw
            ' InvalidOperationException rather than return a session.
            Assert.Throws(Of InvalidOperationException)(Function() mzServer.Logon())
        End If
    End Sub

End Class
