' Raised when a cache batch fails and the cache needs reloading.
Imports System


Public Class CacheIntegrityException
    Inherits Exception



End Class
