''' <summary>
''' UpdateServerExits: the product's exit points of the Update Server (CimeraDatabaseManager),
''' called before and after a batch of requests is processed and after it is committed, and
''' their args. With no customer exit installed they return 0 and leave the args as they are,
''' so processing goes on unchanged. The server object and the data manager come in as Object,
''' because their types live in the Server assembly, which references this one.
''' </summary>
Public Class UpdateServerExits

    Public Shared Function BeforeProcessingRequests(ByVal rzArgs As UpdateServerPreProcExitArgs) As Integer
        Return 0
    End Function

    Public Shared Function AfterProcessingRequests(ByVal rzArgs As UpdateServerPostProcExitArgs) As Integer
        Return 0
    End Function

    Public Shared Function AfterProcessingCommit(ByVal rzArgs As UpdateServerPostCommitExitArgs) As Integer
        Return 0
    End Function

End Class

Public Class UpdateServerPreProcExitArgs

    Public ReadOnly Property ExitMessage As New ExitMessage

    Public Sub New(ByVal rzServer As Object, ByVal rzUserCreds As Common.UserCredentials, ByVal rstrSessionID As String,
                   ByVal riCimeraDataManager As Object, ByVal rzServerRequests As Server.ServerRequests,
                   ByVal rzNotifications As Common.NotificationList, ByVal rzReason As Common.ReasonInfo,
                   ByVal rzObjectBucket As Common.LiveObjects, ByVal rzExitData As ExitData)
    End Sub

End Class

Public Class UpdateServerPostProcExitArgs

    Public ReadOnly Property ExitMessage As New ExitMessage

    Public Sub New(ByVal rzServer As Object, ByVal rzUserCreds As Common.UserCredentials, ByVal rstrSessionID As String,
                   ByVal riCimeraDataManager As Object, ByVal rzServerRequests As Server.ServerRequests,
                   ByVal rzNotifications As Common.NotificationList, ByVal rzReason As Common.ReasonInfo,
                   ByVal rzObjectBucket As Common.LiveObjects, ByVal rzExitData As ExitData)
    End Sub

End Class

Public Class UpdateServerPostCommitExitArgs

    Public ReadOnly Property ExitMessage As New ExitMessage

    Public Sub New(ByVal rzUserCreds As Common.UserCredentials, ByVal rstrSessionID As String,
                   ByVal riCimeraDataManager As Object, ByVal rzServerRequests As Server.ServerRequests,
                   ByVal rzNotifications As Common.NotificationList, ByVal rzReason As Common.ReasonInfo,
                   ByVal rzObjectBucket As Common.LiveObjects, ByVal rzExitData As ExitData)
    End Sub

End Class
