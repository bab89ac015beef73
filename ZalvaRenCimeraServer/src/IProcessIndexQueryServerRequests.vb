''' <summary>
''' IProcessIndexQueryServerRequests: the Server's internal interface for processing a batch of
''' index query requests within a data manager that is already started; IndexQueryServer
''' implements it.
''' </summary>
Public Interface IProcessIndexQueryServerRequests

    Function ProcessRequests(ByVal riDataManager As ICimeraDataManager,
                             ByVal rzServerRequests As ServerRequests,
                             ByVal rzExitData As Exits.ExitData,
                             ByVal rzErr As Common.ErrorInfo) As Integer

End Interface
