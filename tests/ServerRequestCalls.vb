Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server
Imports ZalvaRen.Cimera.UI

''' <summary>
''' Sends server requests in one batch on a logged-on session's behalf through the 001 contracts,
''' as a client does, and hands back the requests the server returned (they carry the results);
''' rzErr gets the server's errors.
''' </summary>
Public Module ServerRequestCalls

    Public Function SendUpdate(ByVal rzServer As ServerFixture, ByVal rzSession As Session, ByRef rzErr As ErrorInfo, ByVal ParamArray rzRequests() As ServerRequest) As ServerRequests
        Dim zRequests As ServerRequests = NewRequests(rzRequests)
        rzErr = New ErrorInfo
        rzServer.Channel(Of IUpdateServer)("UpdateServer").ProcessRequests(ServerFixture.Token(rzSession), rzServer.DBID, zRequests, New ReasonInfo, Nothing, Nothing, rzErr)
        Return zRequests
    End Function

    Public Function SendQuery(ByVal rzServer As ServerFixture, ByVal rzSession As Session, ByRef rzErr As ErrorInfo, ByVal ParamArray rzRequests() As ServerRequest) As ServerRequests
        Dim zRequests As ServerRequests = NewRequests(rzRequests)
        rzErr = New ErrorInfo
        rzServer.Channel(Of IQueryServer)("QueryServer").ProcessRequests(ServerFixture.Token(rzSession), rzSession.CimeraDb, zRequests, Nothing, Nothing, Nothing, rzErr)
        Return zRequests
    End Function

    ''' <summary>The session key, which encrypts a new user's password.</summary>
    Public Function SessionKey(ByVal rzSession As Session) As String
        Return CStr(GetType(Session).GetField("mstrSessionKey", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(rzSession))
    End Function

    Private Function NewRequests(ByVal rzRequests() As ServerRequest) As ServerRequests
        Dim zRequests As New ServerRequests
        For Each zRequest As ServerRequest In rzRequests
            zRequests.Add(zRequest)
        Next
        Return zRequests
    End Function

End Module
