Imports System.Data.Odbc
Imports System.IO
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server

''' <summary>The whole server's start and stop (UpdateServer.Start/Stop as the program runs them).</summary>
Public Class ServerStartTests

    <Fact>
    Public Sub ServerStartsServesAndStopsCleanly()
        ' A server of its own in a Using block, so it is stopped and its folder deleted at the
        ' end.
        Using zServer As New ServerFixture
            Assert.Equal(CimeraStatus.DBStatus.Running, zServer.Channel(Of IUpdateServer)("UpdateServer").GetStatus())
            ' Closing standard input stops the program, which must exit with code 0.
            Assert.Equal(0, zServer.StopServer())
            ' Each database manager stopped and left its database marked Stopped.
            Using zConnection As New OdbcConnection("Driver=SQLite3;Database=" & Path.Combine(zServer.Folder, "Cimera.db"))
                zConnection.Open()
                ' The database file is read directly after the stop. Both sides are compared as
                ' Long because the ODBC scalar's type need not match the enum's.
                Assert.Equal(CLng(CimeraStatus.DBStatus.Stopped), CLng(New OdbcCommand("SELECT SYSStatus FROM SYS", zConnection).ExecuteScalar()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseLeftPausedRunsAtTheNextStartUnlessPausedFromOutside()
        Using zServer As New ServerFixture
            ' The database is paused through the service, then the server is stopped and started;
            ' the logon shows that the new start runs the database again.
            zServer.Channel(Of IUpdateServer)("UpdateServer").PauseCimeraDBManager(zServer.DBID, New ErrorInfo)
            Assert.Equal(0, zServer.StopServer())
            zServer.Start()
            zServer.Logon()
            Assert.Equal(0, zServer.StopServer())

            Using zConnection As New OdbcConnection("Driver=SQLite3;Database=" & Path.Combine(zServer.Folder, "Cimera.db"))
                zConnection.Open()
                ' Setting Paused in the file while the server is down counts as pausing from
                ' outside, so the next start fails with CIS187 in the output.
                Dim zCommand As New OdbcCommand("UPDATE SYS SET SYSStatus = ?", zConnection)
                zCommand.Parameters.AddWithValue("status", CInt(CimeraStatus.DBStatus.Paused))
                zCommand.ExecuteNonQuery()
            End Using
            Assert.Contains("CIS187", Assert.Throws(Of InvalidOperationException)(Sub() zServer.Start()).Message)
        End Using
    End Sub

    ''' <summary>A database that cannot open: the one enabled database fails, so the server must not report a start.</summary>
    Private Class UnreachableDatabaseServer
        Inherits ServerFixture
        Public Sub New()
            ' Points the database at a file in a folder that does not exist.
            MyBase.New(New Dictionary(Of String, String) From {{"ConnectionString", "Driver=SQLite3;Database=missing/none.db"}}, Nothing)
        End Sub
    End Class

    <Fact>
    Public Sub StartFailsWhenEveryDatabaseFails()
        ' Start throws from inside the constructor after disposing the fixture itself, so Dispose
        ' here is never reached. The message carries the program's output.
        Dim zEx = Assert.Throws(Of InvalidOperationException)(Sub() Call New UnreachableDatabaseServer().Dispose())
        Assert.Contains("CIS017", zEx.Message)
        ' The ready line never appeared.
        Assert.DoesNotContain("ready at", zEx.Message)
    End Sub

End Class
