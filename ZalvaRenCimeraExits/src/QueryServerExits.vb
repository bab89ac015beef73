''' <summary>
''' QueryServerExits: the product's exit points of the Query Server, called before and after a
''' batch of requests is processed, and their args. With no customer exit installed they return
''' 0 and leave the args as they are, so processing goes on unchanged. The server object and the
''' data manager come in as Object, because their types live in the Server assembly, which
''' references this one.
''' </summary>
Public Class QueryServerExits

    Public Shared Function BeforeProcessingRequests(ByVal rzArgs As QueryServerPreProcExitArgs) As Integer
        Return 0
    End Function

    Public Shared Function AfterProcessingRequests(ByVal rzArgs As QueryServerPostProcExitArgs) As Integer
        Return 0
    End Function

End Class

Public Class QueryServerPreProcExitArgs

    Public ReadOnly Property ExitMessage As New ExitMessage

    Public Sub New(ByVal rzServer As Object, ByVal riDataManager As Object, ByVal rzServerRequests As Server.ServerRequests,
                   ByVal rzObjectBucket As Common.LiveObjects, ByVal rzExitData As ExitData)
    End Sub

End Class

Public Class QueryServerPostProcExitArgs

    Public ReadOnly Property ExitMessage As New ExitMessage

    Public Sub New(ByVal rzServer As Object, ByVal riDataManager As Object, ByVal rzServerRequests As Server.ServerRequests,
                   ByVal rzObjectBucket As Common.LiveObjects, ByVal rzExitData As ExitData)
    End Sub

End Class
