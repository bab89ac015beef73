''' <summary>
''' What happened to a cache object, as LocalCache.CacheObjectUpdate reports it. The values are
''' those of the server's CacheLevelControl.CacheObjectAction (eCreate, eUpdate, eDelete).
''' </summary>
Public Enum ObjectAction
    Created = 1
    Update = 2
    Delete = 3
End Enum
