''' <summary>
''' IProcessUpdateServerRequests: the Server's internal interface for processing a batch of
''' update requests within one data manager and for checking a user's access; CimeraDatabaseManager
''' implements it.
''' </summary>
Public Interface IProcessUpdateServerRequests

    Function ProcessRequests(ByVal rzUserCreds As Common.UserCredentials,
                             ByVal rstrSessionID As String,
                             ByVal riCimeraDataManager As ICimeraDataManager,
                             ByVal rzServerRequests As ServerRequests,
                             ByVal rzNotifications As Common.NotificationList,
                             ByVal rzReason As Common.ReasonInfo,
                             ByVal rzObjectBucket As Common.LiveObjects,
                             ByVal rzExitData As Exits.ExitData,
                             ByVal rzErr As Common.ErrorInfo) As Integer

    Function CheckAccess(ByVal rzUserCreds As Common.UserCredentials,
                         ByVal rstrClass As String, ByVal rstrResource As String,
                         ByRef reDesiredAccess As Common.ge_AccessLevel,
                         ByRef reUserAccessGranted As Common.ge_AccessLevel,
                         ByRef rzMatchingProfile As Common.ResourceAccessProfile,
                         ByRef rstrAccessMsg As String,
                         ByVal rzErr As Common.ErrorInfo) As Integer

End Interface
