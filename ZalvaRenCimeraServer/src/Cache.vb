''' <summary>
''' Keeps an in-memory copy of buckets, item types, links, valid links, life cycles, statuses,
''' users, groups and roles, plus a log of which object changed at which cache level. Start loads
''' all of it from the database. ProcessPendingCacheUpdates applies changes and appends them to the
''' log, and GetCacheUpdates reads the log backwards to tell a client at an older level what
''' changed. After the public constructor, mzCacheUpdates stays Nothing until Start loads it, so
''' Start must run before GetCacheUpdates.
''' </summary>
Public Class Cache
    Inherits Common.CacheBase

    ''' <summary>
    ''' Each entry pairs a level with an object ID, and a leading "-" on the ID marks a deletion.
    ''' GetCacheUpdates binary-searches this list by level, so it must stay in ascending level
    ''' order: Start loads it sorted and ProcessPendingCacheUpdates only appends.
    ''' </summary>
    Private mzCacheUpdates As CacheUpdateList

    Public Sub New(ByVal rzCimeraDb As Common.CimeraDb)
        MyBase.New(rzCimeraDb)
    End Sub
    ''' <summary>
    ''' Builds empty collections, fills them from the source's entire cache and takes the source's
    ''' level and a copy of its update list.
    ''' </summary>
    Private Sub New(ByVal rCache As Cache)
        MyBase.New(rCache.CimeraDb)
        mzCachedBuckets = New Common.BucketCollection
        mzCachedTypes = New Common.ItemTypes
        mzCachedLinks = New Common.LinkCollection
        mzCachedValidLinks = New Common.ValidLinkCollection
        mzCachedLifeCycles = New Common.LifeCycleCollection
        mzCachedStatuses = New Common.StatusCollection
        mzCachedUsers = New Common.UserCollection
        mzCachedGroups = New Common.GroupCollection
        mzCachedRoles = New Common.RoleCollection
        Dim lzCacheObjects As Common.CacheObjectCollection = Nothing
        Dim lintCacheLevel As Int32 = rCache.GetEntireCache(lzCacheObjects)
        For Each lzCacheObject As Common.CacheObject In New Common.CacheObjectCollection(lzCacheObjects.SerializeObject())
            MyBase.AddCacheObject(lzCacheObject, True)
        Next
        ' Item types are built once, after every object is in, the same order Start uses.
        Me.mzCachedTypes.BuildAll()
        ' The level comes from the same GetEntireCache call as the objects, so it matches that
        ' snapshot.
        Me.mintCurrentCacheLevel = lintCacheLevel
        If rCache.CacheUpdates IsNot Nothing Then
            ' A new list is made so later appends on either cache don't show in the other's log; a
            ' source with no log leaves this one Nothing.
            mzCacheUpdates = New CacheUpdateList
            For Each lzCacheUpdate As CacheUpdate In rCache.CacheUpdates
                mzCacheUpdates.Add(lzCacheUpdate)
            Next
        End If
    End Sub

#Region " Exported Methods "

    Public Function Start(ByRef rzDBAccessor As Common.DBAccessor, ByRef rzErr As Common.ErrorInfo) As Int32
        Dim lintRetVal As Int32
        Dim lzStatus As Common.CimeraStatus = Nothing

        Dim lzCacheObjects As Common.CacheObjectCollection = Nothing
        lintRetVal = CacheObjectControl.GetAllCacheObjects(rzDBAccessor, lzCacheObjects, rzErr)
        ' Codes 1 to 4 don't count as failure; only a value above 4 stops Start and is returned,
        ' here before any collection is replaced.
        If lintRetVal > 4 Then Return lintRetVal

        ' Collections are replaced rather than refilled, so objects gone from the database don't
        ' survive a restart.
        Me.mzCachedBuckets = New Common.BucketCollection
        Me.mzCachedTypes = New Common.ItemTypes
        Me.mzCachedLinks = New Common.LinkCollection
        Me.mzCachedValidLinks = New Common.ValidLinkCollection
        Me.mzCachedLifeCycles = New Common.LifeCycleCollection
        Me.mzCachedStatuses = New Common.StatusCollection
        Me.mzCachedUsers = New Common.UserCollection
        Me.mzCachedGroups = New Common.GroupCollection
        Me.mzCachedRoles = New Common.RoleCollection

        For Each lzCacheObject As Common.CacheObject In lzCacheObjects
            MyBase.AddCacheObject(lzCacheObject, True)
        Next
        Me.mzCachedTypes.BuildAll()

        lintRetVal = CacheLevelControl.GetAllCacheLevels(rzDBAccessor, mzCacheUpdates, rzErr)
        If lintRetVal > 4 Then Return lintRetVal

        lintRetVal = SystemStatusControl.GetSystemStatus(rzDBAccessor, lzStatus, rzErr)
        If lintRetVal > 4 Then Return lintRetVal

        ' The current level is read from the system status, not from the last log entry.
        Me.mintCurrentCacheLevel = lzStatus.CacheLevel

        Return 0
    End Function

    ''' <summary>
    ''' Adds call AddCacheObject with False and updates with True, both logged under the object's
    ''' CacheUpdateLevel. The level is raised only after the whole batch succeeds. Any exception,
    ''' even after part of the batch was applied, is replaced by a CacheIntegrityException.
    ''' </summary>
    Public Sub ProcessPendingCacheUpdates(ByVal rzPendingCacheUpdates As PendingCacheUpdateList, ByVal rintCacheLevel As Int32)
        Try
            For Each lzPendingCacheUpdate As PendingCacheUpdate In rzPendingCacheUpdates
                Select Case lzPendingCacheUpdate.Action
                    Case PendingCacheUpdate.CacheAction.eAdd
                        Me.CacheUpdates.Add(New CacheUpdate(lzPendingCacheUpdate.CacheObject.CacheUpdateLevel, lzPendingCacheUpdate.ObjectID))
                        MyBase.AddCacheObject(lzPendingCacheUpdate.CacheObject, False)
                    Case PendingCacheUpdate.CacheAction.eUpdate
                        Me.CacheUpdates.Add(New CacheUpdate(lzPendingCacheUpdate.CacheObject.CacheUpdateLevel, lzPendingCacheUpdate.ObjectID))
                        MyBase.AddCacheObject(lzPendingCacheUpdate.CacheObject, True)
                    Case PendingCacheUpdate.CacheAction.eDelete
                        ' A delete still needs its CacheObject, because the logged level is read
                        ' from it.
                        Me.CacheUpdates.Add(New CacheUpdate(lzPendingCacheUpdate.CacheObject.CacheUpdateLevel, "-" + lzPendingCacheUpdate.ObjectID))
                        MyBase.RemoveCacheObject(lzPendingCacheUpdate.ObjectID)
                End Select
            Next

            Me.CITypes.BuildAllPending()
            Me.SetCacheLevel(rintCacheLevel)
        Catch ex As Exception
            ' If something goes wrong assume the worse, cache will need to be reloaded
            Throw New CacheIntegrityException()
        End Try
    End Sub

    Friend Sub SetCacheLevel(ByVal rintCacheLevel As Int32)
        Me.mintCurrentCacheLevel = rintCacheLevel
    End Sub

    ''' <summary>
    ''' Returns 1 and leaves the outputs untouched when the caller is already current. Otherwise it
    ''' returns 0 with the objects changed after rintCacheLevel, the deleted IDs, and rintCacheLevel
    ''' moved to the last log entry's level.
    ''' </summary>
    Public Function GetCacheUpdates(ByRef rAddedUpdatedCacheObjects As Common.CacheObjects, ByRef rDeletedCacheObjectIds As String, _
                ByRef rintCacheLevel As Int32, ByRef rzErr As Common.ErrorInfo) As Int32
        If rintCacheLevel = mintCurrentCacheLevel Then Return 1

        Dim lzCacheEntryComparer As New CacheEntryComparer()
        Dim lintCacheLevelIndex As Int32
        lintCacheLevelIndex = Me.mzCacheUpdates.BinarySearch(rintCacheLevel, lzCacheEntryComparer)
        ' Example with log levels 3, 5, 8: a caller at 4 isn't found, the search gives -2, and Not
        ' turns it into 1, the first entry above 4. A caller at 5 is found at 1, so scanning
        ' starts at 2.
        If (lintCacheLevelIndex < 0) Then
            lintCacheLevelIndex = Not (lintCacheLevelIndex)
        Else
            lintCacheLevelIndex = lintCacheLevelIndex + 1
        End If

        Dim lintEndIndex As Int32 = Me.mzCacheUpdates.Count - 1

        rAddedUpdatedCacheObjects = New Common.CacheObjects
        Dim lzDeletedKeyList As New Common.KeyList

        ' Newest to oldest, so each ID is reported once in its latest state; a later delete hides
        ' earlier updates, and the reverse.
        For lintIndex As Int32 = lintEndIndex To lintCacheLevelIndex Step -1
            Dim lstrUpdatedObjID As String = Me.mzCacheUpdates(lintIndex).CachedObjectID
            Dim lblnDeleted As Boolean = lstrUpdatedObjID.StartsWith("-")
            If lblnDeleted Then
                lstrUpdatedObjID = lstrUpdatedObjID.Substring(1)
            End If
            ' only do updates for this ObjID if we have not encountered this one before, working backwards so we get most recent first
            If Not lzDeletedKeyList.Contains(lstrUpdatedObjID) AndAlso _
                    rAddedUpdatedCacheObjects.List.Find(Function(co As Common.CacheObject) co.ObjectID = lstrUpdatedObjID) Is Nothing Then
                ' Inserting at the front while walking backwards leaves both lists in ascending
                ' level order.
                If lblnDeleted Then
                    lzDeletedKeyList.Insert(0, lstrUpdatedObjID)
                Else
                    ' Both lookups return the object as it is now, not as it was at that entry's
                    ' level.
                    If lstrUpdatedObjID.StartsWith("TYP:", StringComparison.OrdinalIgnoreCase) Then
                        rAddedUpdatedCacheObjects.Insert(0, Me.mzCachedTypes.RawItemTypes.Item(lstrUpdatedObjID))
                    Else
                        rAddedUpdatedCacheObjects.Insert(0, MyBase.GetCachedObject(lstrUpdatedObjID))
                    End If
                End If
            End If
        Next
        rDeletedCacheObjectIds = lzDeletedKeyList.ToString()
        rintCacheLevel = Me.mzCacheUpdates(lintEndIndex).CacheLevel
        Return 0
    End Function

    ''' <summary>
    ''' Walks each collection with 1-based indexes in a fixed order, buckets first, and returns the
    ''' current level so the caller's snapshot and level match.
    ''' </summary>
    Public Function GetEntireCache(ByRef rzCacheObjects As Common.CacheObjectCollection) As Int32
        rzCacheObjects = New Common.CacheObjectCollection
        Dim lintIndex As Int32
        For lintIndex = 1 To Me.mzCachedBuckets.Count
            rzCacheObjects.Add(mzCachedBuckets.Item(lintIndex))
        Next
        For lintIndex = 1 To Me.mzCachedTypes.Count
            rzCacheObjects.Add(Me.mzCachedTypes.GetTypeDef(lintIndex))
        Next
        For lintIndex = 1 To Me.mzCachedLinks.Count
            rzCacheObjects.Add(Me.mzCachedLinks.Item(lintIndex))
        Next
        For lintIndex = 1 To Me.mzCachedValidLinks.Count
            rzCacheObjects.Add(Me.mzCachedValidLinks.Item(lintIndex))
        Next
        For lintIndex = 1 To Me.mzCachedLifeCycles.Count
            rzCacheObjects.Add(Me.mzCachedLifeCycles.Item(lintIndex))
        Next
        For lintIndex = 1 To Me.mzCachedStatuses.Count
            rzCacheObjects.Add(Me.mzCachedStatuses.Item(lintIndex))
        Next
        For lintIndex = 1 To Me.mzCachedUsers.Count
            rzCacheObjects.Add(Me.mzCachedUsers.Item(lintIndex))
        Next
        For lintIndex = 1 To Me.mzCachedGroups.Count
            rzCacheObjects.Add(Me.mzCachedGroups.Item(lintIndex))
        Next
        For lintIndex = 1 To Me.mzCachedRoles.Count
            rzCacheObjects.Add(Me.mzCachedRoles.Item(lintIndex))
        Next
        Return Me.mintCurrentCacheLevel
    End Function

    ' Friend members - necessary for clone
    Friend ReadOnly Property CacheUpdates() As CacheUpdateList
        Get
            Return mzCacheUpdates
        End Get
    End Property

    Public Function Clone() As Cache
        Return New Cache(Me)
    End Function

#End Region

End Class
