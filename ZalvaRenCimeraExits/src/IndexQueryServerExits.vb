''' <summary>
''' IndexQueryServerExits: the product's exit points of the Index Query Server, called before
''' and after a batch of requests is processed, and their args. With no customer exit installed
''' they return 0 and leave the args as they are, so processing goes on unchanged. The server
''' object and the data manager come in as Object, because their types live in the Server
''' assembly, which references this one.
''' </summary>
Public Class IndexQueryServerExits

    Public Shared Function BeforeProcessingRequests(ByVal rzArgs As IndexQueryServerPreProcExitArgs) As Integer
        Return 0
    End Function

    Public Shared Function AfterProcessingRequests(ByVal rzArgs As IndexQueryServerPostProcExitArgs) As Integer
        Return 0
    End Function

End Class

Public Class IndexQueryServerPreProcExitArgs

    Public ReadOnly Property ExitMessage As New ExitMessage

    Public Sub New(ByVal rzServer As Object, ByVal riDataManager As Object, ByVal rzServerRequests As Server.ServerRequests,
                   ByVal rzExitData As ExitData)
    End Sub

End Class

Public Class IndexQueryServerPostProcExitArgs

    Public ReadOnly Property ExitMessage As New ExitMessage

    Public Sub New(ByVal rzServer As Object, ByVal riDataManager As Object, ByVal rzServerRequests As Server.ServerRequests,
                   ByVal rzExitData As ExitData)
    End Sub

End Class
