Imports System.Data.Odbc
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports ZalvaRen.Cimera.UI

''' <summary>
''' Sends one request as a client does: update-server requests through IUpdateServer.ProcessRequests,
''' query requests through IQueryServer.ProcessRequests with the session's database; hands back the
''' request as the server returned it, and the server's messages in rzErr.
''' </summary>
Public Module RequestSender

    Public Function Update(Of T As ServerRequest)(ByVal rzServer As ServerFixture, ByVal rzSession As Session, ByVal rzRequest As T, Optional ByRef rzErr As ErrorInfo = Nothing) As T
        Dim zRequests() As ServerRequest = {rzRequest}
        Send(rzServer, rzSession, rzErr, zRequests)
        Return DirectCast(zRequests(0), T)
    End Function

    ''' <summary>Sends the requests in one batch to the update server as the session's user; the requests come back in place with their results. Returns the call's return code.</summary>
    Public Function Send(ByVal rzServer As ServerFixture, ByVal rzAs As Session, ByRef rzErr As ErrorInfo, ByVal ParamArray rzRequests() As ServerRequest) As Integer
        Dim zRequests As New ServerRequests
        For Each zRequest In rzRequests
            zRequests.Add(zRequest)
        Next
        Dim zBucket As LiveObjects = Nothing
        rzErr = New ErrorInfo
        Dim intRC As Integer = rzServer.Channel(Of IUpdateServer)("UpdateServer").ProcessRequests(ServerFixture.Token(rzAs), rzServer.DBID, zRequests, New ReasonInfo, zBucket, Nothing, rzErr)
        For intIndex As Integer = 0 To rzRequests.Length - 1
            rzRequests(intIndex) = zRequests.List(intIndex)
        Next
        Return intRC
    End Function

    Public Function Query(Of T As ServerRequest)(ByVal rzServer As ServerFixture, ByVal rzSession As Session, ByVal rzRequest As T, Optional ByRef rzErr As ErrorInfo = Nothing) As T
        Dim zRequests As New ServerRequests
        Dim zBucket As LiveObjects = Nothing
        zRequests.Add(rzRequest)
        rzErr = New ErrorInfo
        rzServer.Channel(Of IQueryServer)("QueryServer").ProcessRequests(ServerFixture.Token(rzSession), rzSession.CimeraDb, zRequests, Nothing, zBucket, Nothing, rzErr)
        Return DirectCast(zRequests.List(0), T)
    End Function

    ''' <summary>Makes an SQLite file in the server's folder with the given statements; returns its ODBC connection string.</summary>
    Public Function MakeSource(ByVal rzServer As ServerFixture, ByVal rstrName As String, ParamArray rstrStatements() As String) As String
        Dim strConn As String = "Driver=SQLite3;Database=" & IO.Path.Combine(rzServer.Folder, rstrName & ".db")
        Using zConn As New OdbcConnection(strConn)
            zConn.Open()
            For Each strStatement As String In rstrStatements
                Using zCmd As OdbcCommand = zConn.CreateCommand()
                    zCmd.CommandText = strStatement
                    zCmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return strConn
    End Function

    ''' <summary>Waits up to rintSeconds for rzCondition to hold; returns whether it did.</summary>
    Public Function WaitFor(ByVal rzCondition As Func(Of Boolean), ByVal rintSeconds As Integer) As Boolean
        Dim dteEnd As Date = Now.AddSeconds(rintSeconds)
        Do Until rzCondition()
            If Now > dteEnd Then Return False
            Threading.Thread.Sleep(250)
        Loop
        Return True
    End Function

End Module
