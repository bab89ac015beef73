''' <summary>
''' IProcessQueryServerRequests: the Server's internal interface for processing a batch of query
''' requests within a data manager that is already started; QueryServer implements it.
''' </summary>
Public Interface IProcessQueryServerRequests

    Function ProcessRequests(ByVal riDataManager As ICimeraDataManager,
                             ByVal rzServerRequests As ServerRequests,
                             ByVal rzReadPermittedBucketsAndItemTypes As Common.ReadPermittedBucketsAndItemTypes,
                             ByVal rzObjectBucket As Common.LiveObjects,
                             ByVal rzExitData As Exits.ExitData,
                             ByVal rzErr As Common.ErrorInfo) As Integer

End Interface
