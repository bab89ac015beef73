''' <summary>
''' ICimeraDataManager: the Server's internal interface of a data manager, which performs the
''' data changes of one batch of requests; CimeraDataManager implements it. The update, query
''' and index query servers hand it to their exits.
''' </summary>
Public Interface ICimeraDataManager

    Function Commit(ByRef rzErr As Common.ErrorInfo) As Integer
    Function Cancel(ByRef rzErr As Common.ErrorInfo) As Integer
    Function CreateCacheObject(ByVal rzCacheObject As Common.CacheObject, ByVal rzUser As Common.User, ByRef rzActivity As Common.Activity, ByRef rzErr As Common.ErrorInfo) As Integer
    Function UpdateCacheObject(ByVal rzUpdatedCacheObject As Common.CacheObject, ByRef rzActivity As Common.Activity, ByRef rzErr As Common.ErrorInfo) As Integer
    Function DeleteCacheObject(ByVal rzCacheObject As Common.CacheObject, ByRef rzActivity As Common.Activity, ByRef rzErr As Common.ErrorInfo) As Integer
    ReadOnly Property IsStarted As Boolean

End Interface
