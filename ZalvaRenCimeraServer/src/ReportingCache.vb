Option Explicit On
Option Strict On


Imports ZalvaRen.Cimera.Common


''' <summary>
''' A cache used for reporting. Unlike the base cache, it holds every item type, both CI and Copy.
''' </summary>
Public Class ReportingCache
    Inherits CacheBase


    '==========================================
    ' Initialization Routines

    Public Sub New(ByRef rzCimeraDb As CimeraDb)
        MyBase.New(rzCimeraDb)
    End Sub


    ' Start
    ' Overloads the base class Start in order to initialize the ItemTypes object with all types (both CI and Copy).
    Public Overloads Function Start(ByRef rzDBAccessor As DBAccessor, ByRef rzErr As ErrorInfo) As Integer

        Dim RC As Integer

        ' Start with all Cimera CacheObjects
        Dim lstCO As CacheObjectCollection = Nothing
        ' The cache objects are read before any collection is replaced. If this read fails, the
        ' existing collections stay untouched.
        RC = CacheObjectControl.GetAllCacheObjects(rzDBAccessor, lstCO, rzErr)
        If RC > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC

        ' Intialize ALL collections
        mzCachedBuckets = New BucketCollection
        mzCachedTypes = New ItemTypes ' Note that this version of Start initializes ALL types.
        mzCachedLinks = New LinkCollection
        mzCachedValidLinks = New ValidLinkCollection
        mzCachedLifeCycles = New LifeCycleCollection
        mzCachedStatuses = New StatusCollection
        mzCachedUsers = New UserCollection
        mzCachedGroups = New GroupCollection
        mzCachedRoles = New RoleCollection

        ' Set mintCurrentCacheLevel to 0 since, for now, the cache contains nothing.
        mintCurrentCacheLevel = 0

        ' Now go back and add all the cache Objects
        For Each CO As CacheObject In lstCO
            AddCacheObject(CO, True)

            ' Set mintCurrentCacheLevel
            mintCurrentCacheLevel = Math.Max(mintCurrentCacheLevel, CO.CacheUpdateLevel)
        Next

        ' Built only after every object has been added, so each type can see all the others.
        mzCachedTypes.BuildAll()

        Return ErrorInfo.ReturnCodes.Good

    End Function

    ' StoreCacheObject
    ' Adds or replaces the given CacheObject, then updates the relevant collections.
    Public Function StoreCacheObject(rzDbAccessor As DBAccessor, rzCacheObject As CacheObject, rzErr As ErrorInfo) As Integer

        Dim RC As Integer

        ' Add or update the given CacheObject
        If Exists(rzCacheObject.ObjectID) Then
            ' The database is written first. The in-memory cache changes only when the write
            ' succeeds.
            RC = ReportingCacheObjectControl.UpdateCacheObject(rzDbAccessor, rzCacheObject, rzErr)
        Else
            RC = ReportingCacheObjectControl.AddCacheObject(rzDbAccessor, rzCacheObject, rzErr)
        End If
        If RC > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC

        'Do the update to the cache
        AddCacheObject(rzCacheObject, True)

        ' A changed item type leaves pending builds, and these must finish before the type
        ' collection is used.
        If TypeOf (rzCacheObject) Is ItemType Then CITypes.BuildAllPending()

        Return ErrorInfo.ReturnCodes.Good

    End Function

    ' DeleteCacheObject
    ' Deletes the given CacheObject, then updates the relevant collections.
    Public Function DeleteCacheObject(rzDbAccessor As DBAccessor, rstrCacheObjId As String, rzErr As ErrorInfo) As Integer

        ' Delete the given CacheObject
        Dim RC As Integer = ReportingCacheObjectControl.DeleteCacheObject(rzDbAccessor, rstrCacheObjId, rzErr)
        If RC > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC

        ' Update the cache
        RemoveCacheObject(rstrCacheObjId)

        Return ErrorInfo.ReturnCodes.Good

    End Function

End Class
