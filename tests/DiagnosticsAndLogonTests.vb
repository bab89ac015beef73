Imports System.ServiceModel
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports ZalvaRen.Cimera.UI

''' <summary>On the shared server: health and diagnostics, the database list and the logon.</summary>
<Collection("Server")>
Public Class DiagnosticsAndLogonTests

    Private ReadOnly mzServer As ServerFixture
    Private ReadOnly mzUpdateServer As IUpdateServer

    Public Sub New(ByVal rzServer As ServerFixture)
        mzServer = rzServer
        ' The UpdateServer channel is taken from the shared fixture and serves both the health
        ' calls and the logon calls below.
        mzUpdateServer = rzServer.Channel(Of IUpdateServer)("UpdateServer")
    End Sub

    <Fact>
    Public Sub EachServiceAnswersItsHealthCalls()
        Dim zErr As New ErrorInfo
        ' Each of the four services answers Test with the same "TEST OK" string.
        Assert.Equal("TEST OK", mzUpdateServer.Test())
        Assert.Equal("TEST OK", mzServer.Channel(Of IQueryServer)("QueryServer").Test())
        Assert.Equal("TEST OK", mzServer.Channel(Of IIndexQueryServer)("IndexQueryServer").Test())
        Assert.Equal("TEST OK", mzServer.Channel(Of IReportingServer)("ReportingServer").Test())
        Assert.Equal(CimeraStatus.DBStatus.Running, mzUpdateServer.GetStatus())
        Assert.Equal(CimeraServiceStatus.Started, mzServer.Channel(Of IIndexingServer)("IndexingServer").GetStatus())
        Assert.Equal(CimeraServiceStatus.Started, mzServer.Channel(Of IReportingServer)("ReportingServer").GetStatus())

        Dim zInfo As New CimeraSystemInfo
        Assert.Equal(0, mzUpdateServer.GetSystemInfo(mzServer.DBID, zInfo, zErr))
        ' Only the ending of the path is checked, because the fixture's folder changes from run to
        ' run.
        Assert.EndsWith("CimeraDB.Config", zInfo.DBInfo_ConfigFilePath)
        Assert.Equal(CimeraServiceStatus.Started, zInfo.SchedulerStatus)
        Assert.Equal(CimeraServiceStatus.Started, zInfo.MessagingStatus)
        Assert.Contains("Scheduler started", zInfo.SchedulerLogRecentHistory)

        Dim zStatus As CimeraStatus = Nothing
        Assert.Equal(0, mzUpdateServer.GetSystemStatus(mzServer.DBID, zStatus, zErr))
        Assert.Equal(CimeraStatus.DBStatus.Running, zStatus.Status)
        Assert.Equal(CimeraDb.GetSchemaLevel.DataLevel, zStatus.DBSchemaLevel.DataLevel)
        Assert.True(zStatus.CacheLevel >= 0)
        ' zErr is shared by GetSystemInfo and GetSystemStatus, so this checks that neither call
        ' left more than a warning.
        Assert.True(zErr.RC <= 4, zErr.ToString())
    End Sub

    Private Class IndexedServer
        Inherits ServerFixture
        Public Sub New()
            ' This server of its own is started with the Indexed setting True; the second argument
            ' stays Nothing, as in the other fixtures here.
            MyBase.New(New Dictionary(Of String, String) From {{"Indexed", "True"}}, Nothing)
        End Sub
    End Class

    <Fact>
    Public Sub IndexingServerReportsTheManagerOfAnIndexedDatabase()
        ' Using disposes the extra server at the end of the test, and the shared server is not
        ' touched.
        Using zServer As New IndexedServer
            Dim zErr As New ErrorInfo
            Dim zInfo As New CimeraSystemInfo
            Assert.Equal(0, zServer.Channel(Of IIndexingServer)("IndexingServer").GetSystemInfo(zServer.DBID, zInfo, zErr))
            Assert.Equal(CimeraServiceStatus.Started, zInfo.IndexingServerStatus)
            Assert.Equal(CimeraServiceStatus.Started, zInfo.IndexingManagerStatus)
            Assert.Contains("Indexing Manager started", zInfo.IndexingManagerLogRecentHistory)
        End Using
    End Sub

    <Fact>
    Public Sub DiagnosticsOfAnUnknownDatabaseFail()
        Dim zErr As New ErrorInfo
        Assert.True(mzUpdateServer.GetSystemInfo("NODB", New CimeraSystemInfo, zErr) > 4)
        Assert.True(mzUpdateServer.GetSystemStatus("NODB", Nothing, zErr) > 4)
        Assert.Contains("CIS092", zErr.ToString())

        ' The indexing server answers for a database it has no indexing manager of with an error, not a fault.
        zErr = New ErrorInfo
        Assert.True(mzServer.Channel(Of IIndexingServer)("IndexingServer").GetSystemInfo("NODB", New CimeraSystemInfo, zErr) > 4)
        Assert.Contains("There is no Indexing Manager for database id NODB", zErr.ToString())
    End Sub

    <Fact>
    Public Sub BandWidthTestReturnsTheStringAsked()
        Dim zSession As Session = mzServer.Logon()
        Dim zRequests As New ServerRequests
        ' The request asks for a string 100000 characters long; the server fills ReturnString, and
        ' the assertion expects 100000 "X" characters.
        zRequests.Add(New ServerRequest_BandWidthTest(100000))
        Dim zErr As New ErrorInfo
        ' ServerFixture.Token turns the session into the security token that the server expects
        ' with each batch of requests.
        Assert.Equal(0, mzServer.Channel(Of IQueryServer)("QueryServer").ProcessRequests(ServerFixture.Token(zSession), zSession.CimeraDb, zRequests, Nothing, Nothing, Nothing, zErr))
        Assert.Equal(New String("X"c, 100000), CType(zRequests.List(0), ServerRequest_BandWidthTest).ReturnString)
    End Sub

    <Fact>
    Public Sub GetDBListListsTheRunningDatabaseWithoutUpdateCredentials()
        Dim zErr As New ErrorInfo
        Dim zDbs As CimeraDbCollection = Nothing
        Assert.Equal(0, mzUpdateServer.GetDBList(zDbs, "", zErr))
        Assert.Equal(1, zDbs.Count)
        ' With one database listed, the entry at 1 must be the fixture's database.
        Assert.Equal(mzServer.DBID, zDbs(1).DBID)
        ' The listing blanks the update password but keeps the query password "cimera".
        Assert.Equal("", zDbs(1).MainDb.DBUpdatePassword)
        Assert.Equal("cimera", zDbs(1).MainDb.DBQueryPassword)
        ' Named users see only the databases they are registered in.
        Assert.Equal(0, mzUpdateServer.GetDBList(zDbs, "ADMIN", zErr))
        Assert.Equal(1, zDbs.Count)
        Assert.Equal(0, mzUpdateServer.GetDBList(zDbs, "NOBODY", zErr))
        Assert.Equal(0, zDbs.Count)
    End Sub

    <Fact>
    Public Sub PasswordLogonGivesATokenTheServerAccepts()
        Dim zSession As Session = mzServer.Logon()
        ' The session's copy of the database details lacks the update password too.
        Assert.Equal("", zSession.CimeraDb.MainDb.DBUpdatePassword)
        Dim zErr As New ErrorInfo
        Assert.Equal(0, BandWidthTestOnUpdateServer(ServerFixture.Token(zSession), zErr))
        ' A session the server never issued is refused; so is the real session with a token made
        ' with another key, or one claiming Windows authentication ("SSPI"), which has no Windows caller here.
        Assert.True(BandWidthTestOnUpdateServer(New SecurityToken("NOSESSION", SecurityServices.GetKeyFromPassword("x")), zErr) > 4)
        ' A session id the server never issued is refused with CIS068 in the message.
        Assert.Contains("CIS068", zErr.ToString())
        Dim strSessionID As String = ServerFixture.Token(zSession).SessionID
        ' The real session id with a key made from another password must fail as well, so the key
        ' is checked and not only the session id.
        Assert.True(BandWidthTestOnUpdateServer(New SecurityToken(strSessionID, SecurityServices.GetKeyFromPassword("x")), New ErrorInfo) > 4)
        Assert.True(BandWidthTestOnUpdateServer(New SecurityToken(strSessionID, "SSPI"), New ErrorInfo) > 4)

        ' A logon leaves no database connection of its own open in the server.
        Dim intOpen As Integer = OpenDatabaseHandles()
        For intLogon As Integer = 1 To 3
            mzServer.Logon()
        Next
        ' The test passes when WaitFor reports the count at or below the baseline; on failure the
        ' message gives the counts before and after the logons.
        Assert.True(WaitFor(Function() OpenDatabaseHandles() <= intOpen, 10), "Handles on the database: " & intOpen & " before the logons, " & OpenDatabaseHandles() & " after")
    End Sub

    ''' <summary>How many open files of running programs are the server's database file (their links under /proc).</summary>
    Private Function OpenDatabaseHandles() As Integer
        ' find lists each file-descriptor link, under every process in /proc, whose target is the
        ' database path; errors from process folders that cannot be read go to /dev/null, and wc
        ' -l counts the lines.
        Dim zFind As New ProcessStartInfo("sh", "-c ""find /proc/[0-9]*/fd -lname '" & IO.Path.Combine(mzServer.Folder, "Cimera.db") & "' 2>/dev/null | wc -l""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using zProcess As Process = Process.Start(zFind)
            Dim strCount As String = zProcess.StandardOutput.ReadToEnd()
            zProcess.WaitForExit()
            ' wc prints the count with surrounding whitespace, so it is trimmed before CInt.
            Return CInt(strCount.Trim())
        End Using
    End Function

    Private Function BandWidthTestOnUpdateServer(ByVal rzToken As SecurityToken, ByRef rzErr As ErrorInfo) As Integer
        Dim zRequests As New ServerRequests
        zRequests.Add(New ServerRequest_BandWidthTest(10))
        ' A 10-character request is enough here; it only has to pass the token check, and its
        ' result shows whether the token was accepted.
        Return mzUpdateServer.ProcessRequests(rzToken, mzServer.DBID, zRequests, Nothing, Nothing, Nothing, rzErr)
    End Function

    <Fact>
    Public Sub WrongPasswordOrUnknownUserGetsNoSession()
        Dim zErr As New ErrorInfo
        Dim zSession As New Session(mzServer.BaseAddress, mzServer.DBID, "ADMIN", "wrong", zErr)
        ' A wrong password and an unknown user give different codes, CIU041 and CIS040, so each
        ' case is checked on its own.
        Assert.Contains("CIU041", zErr.ToString())
        zErr = New ErrorInfo
        zSession = New Session(mzServer.BaseAddress, mzServer.DBID, "NOBODY", "cimera", zErr)
        Assert.Contains("CIS040", zErr.ToString())
        ' A made-up authentication key for a real logon request is refused too.
        Dim strSessionID As String = "", strKey As String = ""
        ' Security_RequestLogon fills strSessionID and strKey ByRef; the next call sends "made-up"
        ' in place of the answer to that request.
        Assert.Equal(0, mzUpdateServer.Security_RequestLogon(mzServer.DBID, "ADMIN", strSessionID, strKey, zErr))
        Assert.True(mzUpdateServer.Security_AuthenticateLogon(mzServer.DBID, strSessionID, "made-up", Nothing, Nothing, Nothing, Nothing, Nothing, zErr) > 4)
    End Sub

    <Fact>
    Public Sub WindowsLogonFindsNoWindowsIdentityHere()
        Dim zErr As New ErrorInfo
        Dim strUser As String = ""
        ' The server reports Windows authentication off, and both calls that rely on a Windows
        ' caller fail with codes above 4.
        Assert.False(mzUpdateServer.UseWindowsAuthentication())
        Assert.True(mzUpdateServer.GetAuthenticatedUser(strUser, zErr) > 4)
        Assert.True(mzUpdateServer.Security_LogonAuthenticatedUser(mzServer.DBID, "", Nothing, Nothing, Nothing, Nothing, Nothing, zErr) > 4)
    End Sub

End Class
