Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Exits
Imports System.Threading
Imports System.IO

Public Class CimeraDatabaseManager
    Implements IProcessUpdateServerRequests
    ' Eventually a Cimera server will handle multiple Cimera databases. Each of these databases
    ' will be managed by a CimeraDatabaseManager.
    '
    ' CimeraDatabaseManager obtains it's own dbAccessor for it's sole use. It will Disconnect
    ' when it is stopped.
    '
    ' CimeraDatabaseManager has 3 components:
    '   Cache - contains the cached objects  (read only for ad-hoc queries)
    '   ResourceAccessManager - administers security and resource access resources
    '   SharedResourceManager - adminsters the resource locks used between threads

    ' List of objects
    Dim mzCimeraDb As CimeraDb
    ''' <summary>
    ''' The manager's own ReadWrite connection, opened in Start and used for status writes, cache
    ''' and RAM startup and the restart helpers; Stop disconnects it and sets it to Nothing. A few
    ''' request paths (EmailCustomRequest, reconciliation, object spec updates, and the CIS003
    ''' message in UpdateCacheObject) use this connection rather than the accessor of the batch's
    ''' CimeraDataManager.
    ''' </summary>
    Dim mzDBAccessor As DBAccessor
    ''' <summary>
    ''' Built new from mzCimeraDb on every Start and set to Nothing by Stop; RestartCache reloads
    ''' the same instance in place. Validators and processors read item types, statuses, valid
    ''' links, buckets, users and groups from it.
    ''' </summary>
    Dim mzCache As Cache
    ''' <summary>
    ''' Created in Start after the cache has been loaded, because its constructor takes the cache;
    ''' it supplies credentials, logons, administrator checks and access checks, and is Nothing
    ''' while the manager is stopped.
    ''' </summary>
    Dim mzRAM As ResourceAccessManager
    ''' <summary>
    ''' Grants the named locks requested by GetLock; it is recreated on every Start and set to
    ''' Nothing by Stop after the exclusive lock has been released.
    ''' </summary>
    Dim mzSRM As SharedResourceManager
    ''' <summary>
    ''' Created once in the constructor and kept across Stop and Start, unlike the cache, RAM and
    ''' lock manager, so the scheduler properties and job requests always have an object to call.
    ''' </summary>
    Dim mzScheduler As Scheduler
    ''' <summary>
    ''' Supplied by the caller and never replaced here; its Queue may be Nothing, in which case
    ''' ProcessRequests builds no NotificationList and SendNotification refuses.
    ''' </summary>
    Dim mzMsgMgr As MessagingManager
    ''' <summary>
    ''' Only this in-memory value is consulted by GetLock and the public methods; Start writes
    ''' Running to the database before changing it, and Pause writes Pausing before changing it.
    ''' </summary>
    Dim meSystemStatus As CimeraStatus.DBStatus          ' Current status of this database
    ''' <summary>
    ''' Copied from the stored status in Start once its DataLevel has matched the server's;
    ''' GetSystemStatus reports it only while Running.
    ''' </summary>
    Dim mzSchemaLevel As SchemaLevel        ' DB Schema Level


    ''' <summary>
    ''' Leaves the manager Stopped with no connection, cache or RAM; only the Scheduler is built
    ''' here, and it is given this instance. Start must be called before any lock, logon or request
    ''' method can succeed.
    ''' </summary>
    Public Sub New(ByRef rzCimeraDb As CimeraDb, rzMsgMgr As MessagingManager)

        mzCimeraDb = rzCimeraDb
        mzMsgMgr = rzMsgMgr
        meSystemStatus = CimeraStatus.DBStatus.Stopped

        mzScheduler = New Scheduler(Me)
    End Sub

    ''' <summary>
    ''' Brings the manager to Running. From Pausing it only flips the status back and records it;
    ''' from Stopped it connects, checks the stored status and schema level, then builds the lock
    ''' manager, cache and RAM in that order before marking Running. Calling it while Running fails
    ''' with CIS108.
    ''' </summary>
    Public Function Start(ByRef rzErr As ErrorInfo) As Integer
        ' Startup the DB Manager so that it becomes operational
        Dim nRC As Integer

        If meSystemStatus = CimeraStatus.DBStatus.Running Then
            Return rzErr.AddError(CimeraServerError.CIS108(mzCimeraDb.DBID))
        End If
        ' Resuming after Pause reuses the connection, cache and RAM left in place by the earlier
        ' Start; none of the checks or rebuilding below run on this path, and the Try block's
        ' Finally is not involved.
        If meSystemStatus = CimeraStatus.DBStatus.Pausing Then
            meSystemStatus = CimeraStatus.DBStatus.Running
            Return SystemStatusControl.SetSystemStatus(mzDBAccessor, meSystemStatus, rzErr)
        End If

        Try
            ' Opened before any check so the stored status can be read; if a check below fails or
            ' throws, meSystemStatus is still not Running, so the Finally block closes this
            ' connection again.
            mzDBAccessor = New DBAccessor(mzCimeraDb.MainDb, DBAccessor.ConnectionMode.ReadWrite)
            Dim zCurrentStatus As CimeraStatus = Nothing

            ' Need to check the system status and the schema level
            nRC = SystemStatusControl.GetSystemStatus(mzDBAccessor, zCurrentStatus, rzErr)
            ' Throughout this class a code above RC.OKWarn is treated as failure and returned at
            ' once, while warnings let processing continue with their messages left in rzErr.
            If nRC > RC.OKWarn Then Return nRC
            ' A database whose stored status is Empty is refused with CIS186, which quotes the
            ' stored schema level.
            If zCurrentStatus.Status = CimeraStatus.DBStatus.Empty Then
                Return rzErr.AddError(CimeraServerError.CIS186(mzCimeraDb.DBID, zCurrentStatus.DBSchemaLevel.ToString))
            End If
            ' A database paused from outside this manager stays unavailable here; only the stored
            ' status carries that state, since meSystemStatus is still Stopped at this point.
            If zCurrentStatus.Status = CimeraStatus.DBStatus.Paused Then
                ' This Cimera DB has been externally paused
                Return rzErr.AddError(CimeraServerError.CIS187(mzCimeraDb.DBID))
            End If
            ' Only the DataLevel part of the schema level is compared with
            ' CimeraDb.GetSchemaLevel; the rest of the stored level does not block a start.
            If zCurrentStatus.DBSchemaLevel.DataLevel <> CimeraDb.GetSchemaLevel.DataLevel Then
                ' The datbase is at the wrong schema level (mismatch between server and datbase)
                Return rzErr.AddError(CimeraServerError.CIS176(mzCimeraDb.DBID, zCurrentStatus.DBSchemaLevel.ToString, CimeraDb.GetSchemaLevel.DataLevel))
            End If
            ' The stored level is kept so GetSystemStatus can report it without another database
            ' read.
            mzSchemaLevel = zCurrentStatus.DBSchemaLevel
            ' The lock manager, cache and RAM are created new on each start, in this order,
            ' because the ResourceAccessManager constructor receives the already-created cache.
            mzSRM = New SharedResourceManager
            mzCache = New Cache(mzCimeraDb)
            ' The cache loads through the manager's connection; a failure returns here and the
            ' Finally block disconnects and adds CIS111.
            nRC = mzCache.Start(mzDBAccessor, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' RAM starts only after the cache has loaded, since it is built on that cache and
            ' started with the same connection.
            mzRAM = New ResourceAccessManager(mzCimeraDb, mzCache)
            nRC = mzRAM.Start(mzDBAccessor, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' The database is marked Running before the in-memory field; if this write fails the
            ' field stays Stopped, so the Finally block still tears down the connection.
            nRC = SystemStatusControl.SetSystemStatus(mzDBAccessor, CimeraStatus.DBStatus.Running, rzErr)
            If nRC > RC.OKWarn Then Return nRC
            meSystemStatus = CimeraStatus.DBStatus.Running

            ' The scheduler's return code is not checked, so a scheduler start problem does not
            ' undo the database start.
            mzScheduler.Start(Common.CimeraServiceStatus.Stopped, rzErr)

            ' A successful start ends by adding CIS112 to rzErr and returning the code AddError
            ' gives for that message.
            Return rzErr.AddError(CimeraServerError.CIS112(mzCimeraDb.DBID))
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            ' Runs on every path out of the Try. Any early return or exception leaves
            ' meSystemStatus not Running, so the connection is dropped and CIS111 is added after
            ' whatever message caused the exit. A new ErrorInfo receives disconnect errors so they
            ' do not mix with the caller's.
            If meSystemStatus <> CimeraStatus.DBStatus.Running Then
                If mzDBAccessor IsNot Nothing Then
                    If mzDBAccessor.IsConnected Then
                        mzDBAccessor.Disconnect(New ErrorInfo)
                        mzDBAccessor = Nothing
                    End If
                End If
                rzErr.AddError(CimeraServerError.CIS111(mzCimeraDb.DBID))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Takes the exclusive database lock, stops the scheduler, marks the status Stopped, releases
    ''' the lock, then writes Stopped to the database and tears down. Calling it while already
    ''' Stopped fails with CIS109.
    ''' </summary>
    Public Function [Stop](ByRef rzErr As ErrorInfo) As Integer
        ' Stop the CimeraDatabase Manager
        If meSystemStatus = CimeraStatus.DBStatus.Stopped Then
            Return rzErr.AddError(CimeraServerError.CIS109(mzCimeraDb.DBID))
        End If

        ' Acquire an exclusive lock so that nothing is in the database while we shut down
        Dim zResourceLock As SharedResourceLock = Nothing
        ' The exclusive request is queued behind the locks other threads already hold, so shutdown
        ' proceeds only once the SharedResourceManager grants it.
        GetLock_CimeraDBManager(SharedResourceRequest.ResourceAccess.Exclusive, zResourceLock, rzErr)

        ' Stop the Scheduler
        mzScheduler.Stop(True, Nothing, rzErr)
        ' Stopped is set while the exclusive lock is still held, so a thread that was queued for a
        ' lock gets it afterwards and then fails GetLock's second status check with CIS063.
        meSystemStatus = CimeraStatus.DBStatus.Stopped

        ' Released before teardown so waiting threads are not left queued on a lock manager that
        ' is about to be discarded.
        zResourceLock.Release()

        ' Stopped is written to the database only if the connection is still open; the cache, RAM
        ' and lock manager are then dropped, so RAM returns Nothing until the next Start.
        If mzDBAccessor IsNot Nothing Then
            If mzDBAccessor.IsConnected Then
                SystemStatusControl.SetSystemStatus(mzDBAccessor, CimeraStatus.DBStatus.Stopped, rzErr)
                mzDBAccessor.Disconnect(rzErr)
            End If
            mzDBAccessor = Nothing
        End If
        mzCache = Nothing
        mzRAM = Nothing
        mzSRM = Nothing
        Return rzErr.AddError(CimeraServerError.CIS113(mzCimeraDb.DBID))

    End Function

    ''' <summary>
    ''' Only a Running manager can be paused. Once meSystemStatus is Pausing, GetLock refuses every
    ''' new lock, while locks already granted are not revoked; Start resumes from this state without
    ''' reconnecting.
    ''' </summary>
    Public Function Pause(ByRef rzErr As ErrorInfo) As Integer
        ' Puasethe CimeraDatabase Manager
        Dim nRC As Integer

        If meSystemStatus <> CimeraStatus.DBStatus.Running Then
            Return rzErr.AddError(CimeraServerError.CIS110(mzCimeraDb.DBID))
        End If

        ' The stored status is written first; if that write fails the in-memory status stays
        ' Running and no pause takes effect.
        nRC = SystemStatusControl.SetSystemStatus(mzDBAccessor, CimeraStatus.DBStatus.Pausing, rzErr)
        If nRC > RC.OKWarn Then Return nRC

        meSystemStatus = CimeraStatus.DBStatus.Pausing
        Return rzErr.AddError(CimeraServerError.CIS114(mzCimeraDb.DBID))
    End Function

    Public ReadOnly Property Status() As CimeraStatus.DBStatus
        Get
            Return meSystemStatus
        End Get
    End Property

    ''' <summary>
    ''' Reloads the existing cache instance through mzDBAccessor, using a new ErrorInfo so the
    ''' caller's errors are untouched. Failure is raised as CimeraDatabaseManagerException instead
    ''' of returned; when called from a Catch block of ProcessRequests, that exception leaves
    ''' ProcessRequests after its Finally runs.
    ''' </summary>
    Private Function RestartCache() As Integer
        Dim zNewErrorInfo As New ErrorInfo
        Dim nRC As Integer = mzCache.Start(mzDBAccessor, zNewErrorInfo)
        If nRC > RC.OKWarn Then
            Throw New CimeraDatabaseManagerException()
        End If
        Return RC.OK
    End Function

    ''' <summary>
    ''' Reloads the cache first and then restarts RAM on top of it, since RAM is built on the cache;
    ''' either failure throws CimeraDatabaseManagerException, and success returns RC.OK.
    ''' </summary>
    Private Function RestartRAM() As Integer
        RestartCache()
        Dim zNewErrorInfo As New ErrorInfo
        Dim nRC As Integer = mzRAM.Start(mzDBAccessor, zNewErrorInfo)
        If nRC > RC.OKWarn Then
            Throw New CimeraDatabaseManagerException()
        End If
        Return RC.OK
    End Function

#Region "Exclusive Locking Controls"
    ''' <summary>
    ''' Lock on the resource name "CimeraDatabaseManager", requested by Stop, the cache readers, the
    ''' logon methods and ProcessRequests; Shared for reads, logons and ordinary updates, Exclusive
    ''' for Stop and NAKUpdate batches.
    ''' </summary>
    Public Function GetLock_CimeraDBManager(ByVal rzLockType As SharedResourceRequest.ResourceAccess, _
                                            ByRef rzDatabaseLock As SharedResourceLock, _
                                            ByRef rzErr As ErrorInfo) As Integer
        Return GetLock("CimeraDatabaseManager", rzLockType, rzDatabaseLock, rzErr)
    End Function

    ''' <summary>
    ''' A second, separately named resource that is requested only in Exclusive mode;
    ''' ProcessRequests takes it after the exclusive database lock for NAKUpdate batches.
    ''' </summary>
    Public Function GetLock_NAK_Exclusive(ByRef rzNAKExclusiveLock As SharedResourceLock, _
                                                   ByRef rzErr As ErrorInfo) As Integer
        Return GetLock("NAK Update", SharedResourceRequest.ResourceAccess.Exclusive, rzNAKExclusiveLock, rzErr)
    End Function

    ''' <summary>
    ''' Status is checked before the request is queued and again after the lock is granted. On the
    ''' second failure rzLock is already set and goes back to the caller still held, and the callers
    ''' release a non-Nothing lock themselves. If the enqueue or request construction throws, any
    ''' lock obtained is released and CIS001 is returned.
    ''' </summary>
    Private Function GetLock(ByVal rstrResourceName As String, _
                             ByVal rzLockType As SharedResourceRequest.ResourceAccess, _
                             ByRef rzLock As SharedResourceLock, _
                             ByRef rzErr As ErrorInfo) As Integer
        Try
            If meSystemStatus <> CimeraStatus.DBStatus.Running Then
                ' We cannot get locks if the database is not available
                Return rzErr.AddError(CimeraServerError.CIS063(mzCimeraDb.DBID, _
                                                               meSystemStatus.ToString, rstrResourceName, rzLockType))
            End If
            rzLock = mzSRM.Enqueue(New SharedResourceRequest(rstrResourceName, Thread.CurrentThread, rzLockType))
            If meSystemStatus <> CimeraStatus.DBStatus.Running Then
                ' The database was paused while we were waiting for the lock
                Return rzErr.AddError(CimeraServerError.CIS063(mzCimeraDb.DBID, _
                                                               meSystemStatus.ToString, rstrResourceName, rzLockType))
            End If
            Return RC.OK
        Catch ex As Exception
            If rzLock IsNot Nothing Then
                rzLock.Release()
            End If

            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Queues one notification outside any request batch. With no messaging manager or no queue it
    ''' returns 8 and records nothing in an ErrorInfo; otherwise the request is enqueued and RC.OK
    ''' returned, with delivery left to the MessagingManager.
    ''' </summary>
    Public Function SendNotification(ByVal rzNotification As MessagingManagerRequest) As Integer
        If (mzMsgMgr Is Nothing) OrElse (mzMsgMgr.Queue Is Nothing) Then
            ' No messaging manager has been started up
            Return 8
        End If

        mzMsgMgr.Queue.Enqueue(rzNotification)
        Return RC.OK
    End Function

    ''' <summary>
    ''' Nothing before the first Start and after Stop, so callers must check the status before using
    ''' it.
    ''' </summary>
    Public ReadOnly Property RAM() As ResourceAccessManager
        'Return reference to the RAM
        Get
            Return mzRAM
        End Get
    End Property

    Public ReadOnly Property CimeraDb As CimeraDb
        Get
            Return mzCimeraDb
        End Get
    End Property

    ''' <summary>
    ''' These three properties read from mzScheduler, which exists from construction onward, so they
    ''' do not depend on Start having been called.
    ''' </summary>
    Public ReadOnly Property SchedulerConfig As Common.SchedulerConfiguration
        Get
            Return mzScheduler.Config
        End Get
    End Property

    Public ReadOnly Property SchedulerStatus() As CimeraServiceStatus
        Get
            Return mzScheduler.Status
        End Get
    End Property

    Public ReadOnly Property SchedulerLog As DatabaseLog
        Get
            Return mzScheduler.Log
        End Get
    End Property

#Region "Additional Control Methods"
    ''' <summary>
    ''' Reports the in-memory state, not the stored one. While not Running only Status and the
    ''' CacheLevel marker are filled and DBSchemaLevel keeps whatever a new CimeraStatus holds;
    ''' while Running the cache level and the level saved by Start are added.
    ''' </summary>
    Public Function GetSystemStatus(ByRef rzStatus As CimeraStatus, _
                                    ByRef rzErr As ErrorInfo) As Integer
        ' For various reasons we need a function to return information about the state
        ' of the Cimera Server
        Try
            rzStatus = New CimeraStatus
            rzStatus.Status = meSystemStatus
            If meSystemStatus <> CimeraStatus.DBStatus.Running Then
                ' Set the cache level to -1 as a signal that it is invalid. It does not
                ' mean that the status is not available from the database
                rzStatus.CacheLevel = -1
                Return RC.OK
            End If
            rzStatus.CacheLevel = mzCache.CacheLevel
            rzStatus.DBSchemaLevel = mzSchemaLevel
            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Fills rzCacheObjects from the cache under a Shared database lock and returns the level from
    ''' Cache.GetEntireCache. The lock's own code is what is returned, so a warning from GetLock
    ''' passes through, and the lock is released in Finally even when the copy throws.
    ''' </summary>
    Public Function GetEntireCache(ByRef rzCacheObjects As CacheObjectCollection, _
                                   ByRef rintCacheLevel As Integer, _
                                   ByRef rzErr As ErrorInfo) As Integer
        ' Recreate the cache in terms of CacheObjects
        Dim zLock As SharedResourceLock = Nothing
        Try
            ' Get a shared resource lock so we go ahead once nobody else is doing
            ' anything with the database. We do not want to cache to be changing
            ' while we are re-creating it
            Dim nRC As Integer = GetLock_CimeraDBManager(SharedResourceRequest.ResourceAccess.Shared, zLock, rzErr)
            If nRC > RC.OKWarn Then Return nRC
            rintCacheLevel = mzCache.GetEntireCache(rzCacheObjects)
            Return nRC
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If zLock IsNot Nothing Then
                zLock.Release()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns what Cache.GetCacheUpdates reports as added, updated and deleted, with deleted IDs
    ''' in a single string, plus the level reached; unlike GetEntireCache, the cache call's own
    ''' return code is passed back.
    ''' </summary>
    Public Function GetCacheUpdates(ByRef rAddedUpdatedCacheObjects As CacheObjects, _
                                    ByRef rDeletedCacheObjectIds As String, _
                                    ByRef rintCacheLevel As Integer, _
                                    ByRef rzErr As ErrorInfo) As Integer
        ' Recreate the cache in terms of CacheObjects
        Dim zLock As SharedResourceLock = Nothing
        Try
            ' Get a shared resource lock so we go ahead once nobody else is doing
            ' anything with the database. We do not want to cache to be changing
            ' while we are re-creating it
            Dim nRC As Integer = GetLock_CimeraDBManager(SharedResourceRequest.ResourceAccess.Shared, zLock, rzErr)
            If nRC > RC.OKWarn Then Return nRC
            nRC = mzCache.GetCacheUpdates(rAddedUpdatedCacheObjects, rDeletedCacheObjectIds, rintCacheLevel, rzErr)
            Return nRC
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If zLock IsNot Nothing Then
                zLock.Release()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Hands back the object returned by mzCache.Clone, taken under a Shared lock; on success it
    ''' returns RC.OK, so a warning from the lock request is not passed on.
    ''' </summary>
    Public Function GetCacheClone(ByRef rClonedCache As Cache, _
                                  ByRef rzErr As ErrorInfo) As Integer
        ' Recreate the cache in terms of CacheObjects
        Dim zLock As SharedResourceLock = Nothing
        Try
            ' Get a shared resource lock so we go ahead once nobody else is doing
            ' anything with the database. We do not want to cache to be changing
            ' while we are re-creating it
            Dim nRC As Integer = GetLock_CimeraDBManager(SharedResourceRequest.ResourceAccess.Shared, zLock, rzErr)
            If nRC > RC.OKWarn Then Return nRC
            rClonedCache = mzCache.Clone
            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If zLock IsNot Nothing Then
                zLock.Release()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Asks RAM directly with no lock and no status check, unlike InternalLogon; mzRAM is Nothing
    ''' while the manager is stopped.
    ''' </summary>
    Friend Function IsUserRegistered(ByVal rstrWindowsUserID As String) As Boolean
        ' Check if a UserID is registered with Cimera
        Return mzRAM.IsUserRegistered(rstrWindowsUserID)
    End Function

    ''' <summary>
    ''' Logs a user on through RAM by user ID alone, with no authentication key among its inputs,
    ''' under a Shared lock; Friend restricts callers to this assembly.
    ''' </summary>
    Friend Function InternalLogon(ByVal rstrUserid As String, ByRef rstrSessionID As String, _
                          ByRef rzUserCreds As UserCredentials, ByRef rzErr As ErrorInfo) As Integer

        Dim zLock As SharedResourceLock = Nothing

        Try
            Dim nRC As Integer = GetLock_CimeraDBManager(SharedResourceRequest.ResourceAccess.Shared, zLock, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return mzRAM.InternalLogon(rstrUserid, rstrSessionID, rzUserCreds, rzErr)

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If zLock IsNot Nothing Then
                zLock.Release()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Completes a logon for a user the caller has already authenticated: RAM creates the session,
    ''' the session's credentials supply the readable buckets and item types, a Connect activity is
    ''' logged, and a copy of the database description is returned with its update credentials
    ''' blanked, followed by the current status.
    ''' </summary>
    Public Function Security_LogonAuthenticatedUser(ByVal rstrUserID As String, _
                                                    ByRef rstrSessionID As String, _
                                                    ByRef rzCimeraDb As CimeraDb, _
                                                    ByRef rzUser As User, _
                                                    ByRef rzMemberPrivileges As MemberPrivileges, _
                                                    ByRef rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes, _
                                                    ByRef rzStatus As CimeraStatus, _
                                                    ByRef rzErr As ErrorInfo) As Integer

        Dim zLock As SharedResourceLock = Nothing

        Try
            Dim nRC As Integer = GetLock_CimeraDBManager(SharedResourceRequest.ResourceAccess.Shared, zLock, rzErr)
            If nRC > RC.OKWarn Then Return nRC
            nRC = mzRAM.LogonAuthenticatedUser(rstrUserID, rstrSessionID, rzUser, rzMemberPrivileges, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Dim zUserCredentials As UserCredentials = Nothing
            mzRAM.GetUserCredentials(rstrSessionID, zUserCredentials, rzErr)
            If nRC > RC.OKWarn Then Return nRC
            ' Credentials are looked up by the session ID that LogonAuthenticatedUser has just
            ' filled in, and only their read permissions are passed back.
            rzReadPermittedBucketsAndItemTypes = zUserCredentials.ReadPermittedBucketsAndItemTypes

            ' Log the activity
            Dim zDBAccessor As New DBAccessor(mzCimeraDb.MainDb, DBAccessor.ConnectionMode.ReadWrite)
            ' The activity is written on a separate ReadWrite connection opened just for it, not
            ' on mzDBAccessor, and that connection is disconnected right after; the activity names
            ' the user as its primary object.
            Dim zActivity As New Activity(rstrSessionID, rzUser.ObjectID, Activity.ActivityType.eActivity_Connect)
            zActivity.SetPrimaryObject(rzUser.ObjectID, rzUser.ToString)
            nRC = TransactionLogControl.WriteActivity(zDBAccessor, zActivity, rzErr)
            zDBAccessor.Disconnect(rzErr)

            ' We must not pass back any database access credentials
            rzCimeraDb = New CimeraDb(mzCimeraDb.SerializeObject)
            ' The returned object is a new CimeraDb built from mzCimeraDb.SerializeObject, and the
            ' blanking below is applied to that copy's MainDb and, when one exists, its
            ' ReportingDb.
            rzCimeraDb.MainDb.SetDBUpdateUseridAndSetting("", "")
            rzCimeraDb.MainDb.SetDBUpdatePassword("")
            If rzCimeraDb.ReportingDb IsNot Nothing Then
                rzCimeraDb.ReportingDb.SetDBUpdateUseridAndSetting("", "")
                rzCimeraDb.ReportingDb.SetDBUpdatePassword("")
            End If

            ' This assignment replaces the WriteActivity code, so the method's result comes from
            ' GetSystemStatus.
            nRC = GetSystemStatus(rzStatus, rzErr)

            Return nRC

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If zLock IsNot Nothing Then
                zLock.Release()
            End If
        End Try
    End Function


    ''' <summary>
    ''' First step of the key-based logon: RAM creates the session and returns its ID and an
    ''' encrypted session key; Security_AuthenticateLogon later receives that session ID with an
    ''' authentication key.
    ''' </summary>
    Public Function Security_RequestLogon(ByVal rstrUserid As String, ByRef rstrSessionID As String, _
                              ByRef rstrEncryptedSessionKey As String, ByRef rzErr As ErrorInfo) As Integer

        Dim zLock As SharedResourceLock = Nothing

        Try
            Dim nRC As Integer = GetLock_CimeraDBManager(SharedResourceRequest.ResourceAccess.Shared, zLock, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            nRC = mzRAM.Logon(rstrUserid, rstrSessionID, rstrEncryptedSessionKey, rzErr)

            Return nRC
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If zLock IsNot Nothing Then
                zLock.Release()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Second step after Security_RequestLogon: RAM checks the authentication key for the session
    ''' and fills the user and privileges, then the same sequence as Security_LogonAuthenticatedUser
    ''' follows: read permissions from the credentials, a Connect activity on its own connection, a
    ''' credential-blanked copy of the database description, and the current status.
    ''' </summary>
    Public Function Security_AuthenticateLogon(ByVal rstrSessionID As String, _
                                   ByVal rstrAuthenticationKey As String, _
                                   ByRef rzCimeraDb As CimeraDb, _
                                   ByRef rzUser As User, _
                                   ByRef rzMemberPrivileges As MemberPrivileges, _
                                   ByRef rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes, _
                                   ByRef rzStatus As CimeraStatus, _
                                   ByRef rzErr As ErrorInfo) As Integer

        Dim zLock As SharedResourceLock = Nothing

        Try
            Dim nRC As Integer = GetLock_CimeraDBManager(SharedResourceRequest.ResourceAccess.Shared, zLock, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            nRC = mzRAM.Authenticate(rstrSessionID, rstrAuthenticationKey, rzUser, rzMemberPrivileges, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Dim zUserCredentials As UserCredentials = Nothing
            mzRAM.GetUserCredentials(rstrSessionID, zUserCredentials, rzErr)
            If nRC > RC.OKWarn Then Return nRC
            rzReadPermittedBucketsAndItemTypes = zUserCredentials.ReadPermittedBucketsAndItemTypes

            ' Log the activity
            Dim zDBAccessor As New DBAccessor(mzCimeraDb.MainDb, DBAccessor.ConnectionMode.ReadWrite)
            Dim zActivity As New Activity(rstrSessionID, rzUser.ObjectID, Activity.ActivityType.eActivity_Connect)
            zActivity.SetPrimaryObject(rzUser.ObjectID, rzUser.ToString)
            nRC = TransactionLogControl.WriteActivity(zDBAccessor, zActivity, rzErr)
            zDBAccessor.Disconnect(rzErr)

            ' We must not pass back any database access credentials
            rzCimeraDb = New CimeraDb(mzCimeraDb.SerializeObject)
            rzCimeraDb.MainDb.SetDBUpdateUseridAndSetting("", "")
            rzCimeraDb.MainDb.SetDBUpdatePassword("")
            If rzCimeraDb.ReportingDb IsNot Nothing Then
                rzCimeraDb.ReportingDb.SetDBUpdateUseridAndSetting("", "")
                rzCimeraDb.ReportingDb.SetDBUpdatePassword("")
            End If

            ' As in the other logon method, the status lookup's code replaces the activity write's
            ' code as the result.
            nRC = GetSystemStatus(rzStatus, rzErr)

            Return nRC
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If zLock IsNot Nothing Then
                zLock.Release()
            End If
        End Try
    End Function

#End Region

#Region "Process Update Requests"


#Region "Process Server Requests"
    ''' <summary>
    ''' Runs a client batch as one unit. It picks the data manager mode and locks from the most
    ''' demanding DBAccessRequired in the batch, resolves the caller's credentials, runs the
    ''' requests through the private ProcessRequests, commits if a transaction was started, then
    ''' runs the post-commit exit, queues notifications and returns the status. A failure before the
    ''' commit leaves the started data manager to be cancelled in Finally.
    ''' </summary>
    Public Function ProcessRequests(ByRef rzSecurityToken As Common.SecurityToken, _
                             ByRef rzServerRequests As ServerRequests, _
                             ByRef rzReason As ReasonInfo, _
                             ByRef rzObjectBucket As LiveObjects, _
                             ByRef rzStatus As CimeraStatus, _
                             ByRef rzErr As ErrorInfo) As Integer

        ' Execute a set of requests from the client
        Dim nRC As Integer
        Dim zResourceLock As SharedResourceLock = Nothing
        Dim zNAKExclusiveLock As SharedResourceLock = Nothing
        Dim zCimeraDataManager As CimeraDataManager = Nothing

        Try
            ' A new bucket is created on every call, so anything the caller's reference held
            ' before is replaced.
            rzObjectBucket = New LiveObjects

            ' We need to work out what resources we will need. Then acquire those resources
            ' We must acquire the resources even before we start our data manager because this
            ' may result in a change in DB/Cache/RAM state
            Dim nMostDemandingDbAccessRequired As ServerRequest.DBAccessLevel = ServerRequest.DBAccessLevel.None
            ' Levels are compared with >, so the result depends on DBAccessLevel's enum order: one
            ' NAKUpdate request in a batch of reads sends the whole batch down the NAK path. An
            ' empty list leaves the level at None.
            For Each zRequest As ServerRequest In rzServerRequests.List
                If zRequest.DBAccessRequired > nMostDemandingDbAccessRequired Then
                    nMostDemandingDbAccessRequired = zRequest.DBAccessRequired
                End If
            Next

            ' Next decode what resources we will be using and acquire the resource lock
            Dim deMode As CimeraDataManager.Mode
            ' The three read levels acquire no lock here and leave zResourceLock Nothing, yet
            ' still use a ReadWriteNoTransaction data manager; the update levels select ReadWrite.
            Select Case nMostDemandingDbAccessRequired
                Case ServerRequest.DBAccessLevel.None,
                     ServerRequest.DBAccessLevel.ReadCache,
                     ServerRequest.DBAccessLevel.ReadDB
                    deMode = CimeraDataManager.Mode.ReadWriteNoTransaction

                Case ServerRequest.DBAccessLevel.UpdateCache,
                     ServerRequest.DBAccessLevel.UpdateDB
                    deMode = CimeraDataManager.Mode.ReadWrite            ' Changes to the database and cache during this request are committed
                    ' For normal CImera database updates we need a shared resource locks
                    nRC = GetLock_CimeraDBManager(SharedResourceRequest.ResourceAccess.Shared, zResourceLock, rzErr)

                Case ServerRequest.DBAccessLevel.NAKUpdate
                    deMode = CimeraDataManager.Mode.ReadWrite            ' Changes to the database and cache during this request are committed
                    ' For NAK updates we need an exclusive lock to avoid duplicate numbers
                    nRC = GetLock_CimeraDBManager(SharedResourceRequest.ResourceAccess.Exclusive, zResourceLock, rzErr)

            End Select
            ' A refused lock returns before any data manager or credentials exist; Finally still
            ' releases whatever lock GetLock handed back.
            If nRC > RC.OKWarn Then
                Return nRC
            End If

            ' If we are doing a NAK update then get an exclusive lock on the database in order to
            ' avoid duplicate numbers being issued
            If nMostDemandingDbAccessRequired = ServerRequest.DBAccessLevel.NAKUpdate Then
                ' Requested only after the exclusive database lock has been granted, so the two
                ' locks are always requested in the same order.
                nRC = GetLock_NAK_Exclusive(zNAKExclusiveLock, rzErr)
                If nRC > RC.OKWarn Then Return nRC
            End If

            ' Get the details of the user making the request
            Dim zUserCreds As UserCredentials = Nothing
            ' Credentials come from the security token; a token RAM does not accept ends the batch
            ' before any request runs.
            nRC = mzRAM.GetUserCredentials(rzSecurityToken, zUserCreds, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' Work out what session we are working with
            Dim strSessionId As String = rzSecurityToken.SessionID

            ' Create a list to receive system notifications
            Dim zNotificationList As NotificationList = Nothing
            ' The list exists only when the messaging queue does; processors treat a Nothing list
            ' as no notifications, and EmailCustomRequest rejects its request in that case.
            If mzMsgMgr.Queue IsNot Nothing Then
                zNotificationList = New NotificationList
            End If

            ' Created here but not started; the private ProcessRequests starts it when the first
            ' request needing database access arrives, so a batch made only of None requests never
            ' starts it and skips the commit below.
            zCimeraDataManager = New CimeraDataManager(mzCimeraDb, deMode, mzCache, mzRAM)
            Dim zExitData As New ExitData
            nRC = ProcessRequests(zUserCreds, strSessionId, zCimeraDataManager, rzServerRequests,
                                  zNotificationList, rzReason, rzObjectBucket, zExitData, rzErr)

            ' Deal with a problem
            If nRC > RC.OKWarn Then Return nRC

            ' Commit anything that needs committing
            If zCimeraDataManager.IsStarted Then
                ' Commit failure is reported as CIS019. On success the reference is cleared so the
                ' Finally block does not try to cancel a committed manager.
                nRC = zCimeraDataManager.Commit(rzErr)
                If nRC > RC.OKWarn Then
                    Return rzErr.AddError(CimeraServerError.CIS019)
                End If
                zCimeraDataManager = Nothing
            End If

            ' Invoke the UpdateServer Post Processing exit. We will only do this if the DB update has been successful
            Dim zArgs As New UpdateServerPostCommitExitArgs(zUserCreds, strSessionId, Nothing, rzServerRequests, zNotificationList,
                                                                 rzReason, rzObjectBucket, zExitData)
            ' Built with Nothing for the data manager because the work is already committed. A
            ' code above OK from the exit is recorded as CIS185, and one above OKWarn returns
            ' before notifications are sent, although the commit already stands.
            nRC = Exits.UpdateServerExits.AfterProcessingCommit(zArgs)
            If nRC > RC.OK Then
                rzErr.AddError(CimeraServerError.CIS185("UpdateServerPostCommitExit", nRC, zArgs.ExitMessage.Text, zArgs.ExitMessage.Diagnostics))
                If nRC > RC.OKWarn Then Return nRC
            End If

            ' Send the notifications
            ' Place all of the notifyees on the messaging manager queue for delivery
            If (mzMsgMgr.Queue IsNot Nothing) AndAlso (zNotificationList IsNot Nothing) Then
                ' Notifications gathered by all requests in the batch are queued only here, after
                ' commit and the post-commit exit, so a batch that fails earlier sends none.
                For Each zRequest As MessagingManagerRequest In zNotificationList
                    mzMsgMgr.Queue.Enqueue(zRequest)
                Next
            End If

            ' Return current status
            nRC = GetSystemStatus(rzStatus, rzErr)
            Return nRC

        Catch ex As RAMIntegrityException
            ' Integrity exceptions arrive here from processors such as UpdateCacheObject and
            ' DeleteCacheObject that rethrow them. RAM and cache are reloaded from the database
            ' and the restart's RC.OK is returned; Finally still cancels a started data manager,
            ' and a failed reload throws out of this method.
            Return RestartRAM()
        Catch ex As CacheIntegrityException
            ' Only the cache is reloaded here; RAM keeps its state.
            Return RestartCache()
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            ' Runs on every exit: a data manager still referenced and started was not committed
            ' and is cancelled, then the database lock and the NAK lock are released in that
            ' order.
            If zCimeraDataManager IsNot Nothing Then
                If zCimeraDataManager.IsStarted Then
                    zCimeraDataManager.Cancel(rzErr)
                End If
            End If
            If zResourceLock IsNot Nothing Then
                zResourceLock.Release()
            End If
            If zNAKExclusiveLock IsNot Nothing Then
                zNAKExclusiveLock.Release()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Dispatcher used by the public ProcessRequests and exposed through
    ''' IProcessUpdateServerRequests. It runs the pre-processing exit, then the requests in list
    ''' order, returning at the first failure, then the post-processing exit. Results go back inside
    ''' the request objects and rzObjectBucket; commit and notification delivery are left to the
    ''' caller.
    ''' </summary>
    Private Function ProcessRequests(zUserCreds As UserCredentials, _
                                     rstrSessionID As String, _
                                     riCimeraDataManager As ICimeraDataManager, _
                                     rzServerRequests As ServerRequests, _
                                     rzNotifications As NotificationList, _
                                     rzReason As ReasonInfo, _
                                     rzObjectBucket As LiveObjects, _
                                     rzExitData As ExitData, _
                                     rzErr As ErrorInfo) As Integer _
                                     Implements IProcessUpdateServerRequests.ProcessRequests
        ' Execute a set of requests from the client
        Dim nRC As Integer

        ' Invoke the UpdateServer Pre Processing exit
        Dim zArgs As New UpdateServerPreProcExitArgs(Me, zUserCreds, rstrSessionID, riCimeraDataManager, rzServerRequests, rzNotifications,
                                                     rzReason, rzObjectBucket, rzExitData)
        nRC = Exits.UpdateServerExits.BeforeProcessingRequests(zArgs)
        If nRC > RC.OK Then
            rzErr.AddError(CimeraServerError.CIS185("UpdateServerPreProcExit", nRC, zArgs.ExitMessage.Text, zArgs.ExitMessage.Diagnostics))
            If nRC > RC.OKWarn Then Return nRC
        End If


        ' The interface passes an ICimeraDataManager but the processors below need the concrete
        ' class; any other implementation makes this DirectCast throw InvalidCastException.
        Dim zCimeraDataManager As CimeraDataManager = DirectCast(riCimeraDataManager, CimeraDataManager)

        ' Process each request
        For Each zRequest As ServerRequest In rzServerRequests.List

            ' Requests at level None run without starting the data manager; the first request at
            ' any other level starts it and later ones reuse it. Example: a batch whose first
            ' request is None and second UpdateDB starts it only when the second is reached.
            If zRequest.DBAccessRequired <> ServerRequest.DBAccessLevel.None Then
                If Not zCimeraDataManager.IsStarted Then
                    nRC = zCimeraDataManager.Start(rzErr)
                    If nRC > RC.OKWarn Then Return nRC
                End If
            End If

            ' Select Case True takes the first TypeOf that matches, so a request class inheriting
            ' from another listed class must appear before that class to reach its own branch.
            Select Case True
                Case TypeOf zRequest Is QueryServerRequest
                    nRC = QueryServer.ProcessRequest(DirectCast(zRequest, QueryServerRequest), zCimeraDataManager,
                                                     rzObjectBucket, zUserCreds.ReadPermittedBucketsAndItemTypes, rzErr)

                Case TypeOf zRequest Is ServerRequest_GetCIForUpdate
                    Dim zReq = DirectCast(zRequest, ServerRequest_GetCIForUpdate)
                    nRC = CIControl.GetCIForUpdate(zUserCreds, mzCache, mzRAM, zCimeraDataManager.DBAccessor,
                                                   zReq.CIObjectID, zReq.RequiredDetail, zReq.CI, rzObjectBucket,
                                                   zReq.LinkedItemsRequired, zReq.IgnoreLinkedItemsInFinalState, zReq.LinkedItems, rzErr)
                    ' Read and update branches like this one wrap a processor failure in their own
                    ' CIS code on top of the processor's messages; branches without such a block
                    ' rely on the shared check after the Select.
                    If nRC > RC.OKWarn Then
                        Return rzErr.AddError(CimeraServerError.CIS062)
                    End If

                Case TypeOf zRequest Is ServerRequest_CreateCI
                    ' Create a CI
                    nRC = CreateCI(zUserCreds, rstrSessionID, zCimeraDataManager, DirectCast(zRequest, ServerRequest_CreateCI),
                                   rzReason, rzNotifications, rzErr)
                    ' CreateCI moves the object from CIToCreate into CICreated before returning,
                    ' which is why the bucket entry below reads CICreated.
                    If nRC > RC.OKWarn Then
                        Return rzErr.AddError(CimeraServerError.CIS019)
                    End If

                    ' Add this CI to the livebucket
                    rzObjectBucket.AddOrUpdate(DirectCast(zRequest, ServerRequest_CreateCI).CICreated.ToObjectSpec)

                ' ServerRequest_UpdateCI_Silent shares this branch and is cast to
                ' ServerRequest_UpdateCI, so it must derive from that class; UpdateCI tells the
                ' two apart by runtime type to set the silent flag.
                Case TypeOf zRequest Is ServerRequest_UpdateCI,
                     TypeOf zRequest Is ServerRequest_UpdateCI_Silent
                    ' Update the CI (or version). After the update the CI has been updated to reflect the changes.
                    ' Check whether the status has changed and hence whether we should send out a Status Change activity
                    ' instead of a CI Update activity
                    nRC = UpdateCI(zUserCreds, rstrSessionID, zCimeraDataManager, DirectCast(zRequest, ServerRequest_UpdateCI),
                                   rzReason, rzNotifications, rzErr)
                    If nRC > RC.OKWarn Then
                        Return rzErr.AddError(CimeraServerError.CIS053)
                    End If
                    ' After a successful update the request holds the re-read, updated CI in
                    ' UpdatedCI, and its object spec is added or refreshed in the bucket.
                    rzObjectBucket.AddOrUpdate(DirectCast(zRequest, ServerRequest_UpdateCI).UpdatedCI.ToObjectSpec)

                Case TypeOf zRequest Is ServerRequest_GetNewCI
                    ' Get a template CI for use by the Client
                    Dim zReq As ServerRequest_GetNewCI = DirectCast(zRequest, ServerRequest_GetNewCI)
                    ' The two template calls below receive the cache and RAM but not the data
                    ' manager's accessor, unlike GetNewCIVersion.
                    nRC = CIControl.GetNewCI(zUserCreds, mzCache, mzRAM, zReq.TypeObjID, _
                                             zReq.BucketObjID, zReq.NewCI, rzErr)

                Case TypeOf zRequest Is ServerRequest_GetNewCopiedCI
                    ' Get a template Copy CI for use by the Client
                    Dim zReq As ServerRequest_GetNewCopiedCI = DirectCast(zRequest, ServerRequest_GetNewCopiedCI)
                    nRC = CIControl.GetNewCopiedCI(zUserCreds, mzCache, mzRAM, zReq.CIObjectToCopy, _
                                                   zReq.CopiedCI, rzErr)

                Case TypeOf zRequest Is ServerRequest_GetNewCIVersion
                    ' Get a template CI Version for use by the Client
                    Dim zReq As ServerRequest_GetNewCIVersion = DirectCast(zRequest, ServerRequest_GetNewCIVersion)
                    nRC = CIControl.GetNewCIVersion(zUserCreds, mzCache, mzRAM, zCimeraDataManager.DBAccessor, _
                                                    zReq.FromCIObjID, zReq.NewCIVersion, _
                                                    rzObjectBucket, zReq.LinkedItemsRequired, zReq.LinkedItems, rzErr)

                Case TypeOf zRequest Is ServerRequest_DeleteCI
                    ' Delete a CI (or version). This will also delete all of its versions
                    nRC = DeleteCI(zUserCreds, rstrSessionID, zCimeraDataManager, DirectCast(zRequest, ServerRequest_DeleteCI),
                                   rzReason, rzErr)
                    If nRC > RC.OKWarn Then
                        Return rzErr.AddError(CimeraServerError.CIS054)
                    End If

                Case TypeOf zRequest Is ServerRequest_CreateExternalDataSource
                    ' The external data source, scheduled job and publishable item branches have
                    ' no wrapping error of their own; their codes are checked after the Select.
                    nRC = CreateExternalDataSource(zUserCreds, rstrSessionID, zCimeraDataManager, DirectCast(zRequest, ServerRequest_CreateExternalDataSource), rzErr)

                Case TypeOf zRequest Is ServerRequest_UpdateExternalDataSource
                    nRC = UpdateExternalDataSource(zUserCreds, rstrSessionID, zCimeraDataManager, DirectCast(zRequest, ServerRequest_UpdateExternalDataSource), rzErr)

                Case TypeOf zRequest Is ServerRequest_DeleteExternalDataSource
                    nRC = DeleteExternalDataSource(zUserCreds, rstrSessionID, zCimeraDataManager, DirectCast(zRequest, ServerRequest_DeleteExternalDataSource), rzErr)

                Case TypeOf zRequest Is ServerRequest_ReconcileExternalDataSource
                    nRC = ReconcileExternalDataSource(zUserCreds, rstrSessionID, zCimeraDataManager, DirectCast(zRequest, ServerRequest_ReconcileExternalDataSource), rzErr)

                ' Both test requests are refused for non-administrators and work from connection
                ' details carried in the request.
                Case TypeOf zRequest Is ServerRequest_TestExternalDataSourceConnection
                    Dim zTestRequest As ServerRequest_TestExternalDataSourceConnection = DirectCast(zRequest, ServerRequest_TestExternalDataSourceConnection)
                    nRC = TestExternalDataSourceConnection(zUserCreds, zTestRequest, rzErr)

                Case TypeOf zRequest Is ServerRequest_TestExternalDataSource
                    Dim zTestRequest As ServerRequest_TestExternalDataSource = DirectCast(zRequest, ServerRequest_TestExternalDataSource)
                    nRC = TestExternalDataSource(zUserCreds, zTestRequest, rzErr)

                Case TypeOf zRequest Is ServerRequest_GetScheduledJobs
                    ' Stored jobs are read through the data manager's connection, while queue and
                    ' running-task information come from the live scheduler.
                    nRC = GetScheduledJobs(zCimeraDataManager, DirectCast(zRequest, ServerRequest_GetScheduledJobs), rzErr)

                Case TypeOf zRequest Is ServerRequest_RunScheduledJob
                    nRC = RunScheduledJob(zCimeraDataManager, DirectCast(zRequest, ServerRequest_RunScheduledJob), rzErr)

                Case TypeOf zRequest Is ServerRequest_CreateScheduledJob
                    nRC = CreateScheduledJob(zUserCreds, rstrSessionID, zCimeraDataManager, DirectCast(zRequest, ServerRequest_CreateScheduledJob), rzErr)

                Case TypeOf zRequest Is ServerRequest_UpdateScheduledJob
                    nRC = UpdateScheduledJob(zUserCreds, rstrSessionID, zCimeraDataManager, DirectCast(zRequest, ServerRequest_UpdateScheduledJob), rzErr)

                Case TypeOf zRequest Is ServerRequest_DeleteScheduledJob
                    nRC = DeleteScheduledJob(zUserCreds, rstrSessionID, zCimeraDataManager, DirectCast(zRequest, ServerRequest_DeleteScheduledJob), rzErr)

                Case TypeOf zRequest Is ServerRequest_GetScheduledJobLogsList
                    Dim zReq = DirectCast(zRequest, ServerRequest_GetScheduledJobLogsList)
                    ' Log listings come straight from the scheduler with no database access, and
                    ' this branch sets RC.OK itself.
                    zReq.LogFiles = mzScheduler.GetJobLogsList(zReq.JobObjectID)
                    nRC = RC.OK

                Case TypeOf zRequest Is ServerRequest_GetScheduledJobLogData
                    Dim zReq = DirectCast(zRequest, ServerRequest_GetScheduledJobLogData)
                    nRC = mzScheduler.GetJobLogData(zReq.JobObjectID, zReq.LogFileName, zReq.LogFileData, rzErr)

                Case TypeOf zRequest Is ServerRequest_CreateCacheObject
                    ' Create a Cache Object
                    nRC = CreateCacheObject(zUserCreds, rstrSessionID, zCimeraDataManager,
                                   DirectCast(zRequest, ServerRequest_CreateCacheObject), rzErr)
                    If nRC > RC.OKWarn Then
                        Return rzErr.AddError(CimeraServerError.CIS142(DirectCast(zRequest, ServerRequest_CreateCacheObject).NewCacheObject.CacheType))
                    End If

                Case TypeOf zRequest Is ServerRequest_UpdateCacheObject
                    ' Update a Cache Object
                    nRC = UpdateCacheObject(zUserCreds, rstrSessionID, zCimeraDataManager,
                                   DirectCast(zRequest, ServerRequest_UpdateCacheObject), rzErr)
                    If nRC > RC.OKWarn Then
                        Return rzErr.AddError(CimeraServerError.CIS143(DirectCast(zRequest, ServerRequest_UpdateCacheObject).UpdatedCacheObject.CacheType))
                    End If

                    ' Update ObjectSpecs for Items of a given type
                Case TypeOf zRequest Is ServerRequest_UpdateObjectSpecForItemsOfItemType
                    ' Object spec updates are handed mzDBAccessor rather than
                    ' zCimeraDataManager.DBAccessor; a failure is wrapped as CIS240.
                    nRC = UpdateObjectSpecForItemsOfItemType(zUserCreds, CType(zRequest, ServerRequest_UpdateObjectSpecForItemsOfItemType), rzErr)
                    If nRC > RC.OKWarn Then
                        Return rzErr.AddError(CimeraServerError.CIS240)
                    End If

                    ' Email a custom request
                Case TypeOf zRequest Is ServerRequest_EmailCustomRequest
                    ' Only adds a notification to the batch's list; the mail is queued with the
                    ' other notifications after commit, and the processor fails with CIS241 when
                    ' no list exists.
                    nRC = EmailCustomRequest(zUserCreds, mzCache, mzDBAccessor, DirectCast(zRequest, ServerRequest_EmailCustomRequest), rzNotifications, rzErr)

                    If nRC > RC.OKWarn Then
                        Return nRC
                    End If

                Case TypeOf zRequest Is ServerRequest_DeleteCacheObject
                    nRC = DeleteCacheObject(zUserCreds, rstrSessionID, zCimeraDataManager,
                                   DirectCast(zRequest, ServerRequest_DeleteCacheObject), rzErr)
                    If nRC > RC.OKWarn Then
                        Return rzErr.AddError(CimeraServerError.CIS144)
                    End If

                Case TypeOf zRequest Is ServerRequest_GetNextAvailableNumber
                    ' The number is issued through the data manager's connection; this branch
                    ' takes no lock itself, and the exclusive locks exist only when the batch's
                    ' highest DBAccessRequired is NAKUpdate. A failure is wrapped as CIS269 naming
                    ' the key.
                    nRC = NAKControl.GetNextAvailableNumber(DirectCast(zRequest, ServerRequest_GetNextAvailableNumber).KeyName,
                                                            zCimeraDataManager.DBAccessor,
                                                            DirectCast(zRequest, ServerRequest_GetNextAvailableNumber).NextAvailableNumber,
                                                            rzErr)
                    If nRC > RC.OKWarn Then
                        Return rzErr.AddError(CimeraServerError.CIS269(DirectCast(zRequest, ServerRequest_GetNextAvailableNumber).KeyName))
                    End If

                Case TypeOf zRequest Is ServerRequest_SetPassword
                    Dim zSetPassword As ServerRequest_SetPassword = DirectCast(zRequest, ServerRequest_SetPassword)
                    ' Security and user administration requests from here on are delegated to RAM,
                    ' which receives the credentials and, for changes, the session ID and the data
                    ' manager.
                    nRC = mzRAM.SetPassword(zUserCreds, rstrSessionID, zCimeraDataManager, zSetPassword, rzErr)

                Case TypeOf zRequest Is ServerRequest_CreateSecurityCacheObject
                    Dim zCreateSecurityRequest As ServerRequest_CreateSecurityCacheObject = DirectCast(zRequest, ServerRequest_CreateSecurityCacheObject)
                    nRC = mzRAM.CreateSecurityCacheObject(zUserCreds, rstrSessionID, zCimeraDataManager, zCreateSecurityRequest, rzErr)

                Case TypeOf zRequest Is ServerRequest_UpdateSecurityCacheObject
                    Dim zUpdateSecurityRequest As ServerRequest_UpdateSecurityCacheObject = DirectCast(zRequest, ServerRequest_UpdateSecurityCacheObject)
                    nRC = mzRAM.UpdateSecurityCacheObject(zUserCreds, rstrSessionID, zCimeraDataManager, _
                                                         zUpdateSecurityRequest, rzErr)

                Case TypeOf zRequest Is ServerRequest_DeleteSecurityCacheObject
                    Dim zDeleteRequest As ServerRequest_DeleteSecurityCacheObject = DirectCast(zRequest, ServerRequest_DeleteSecurityCacheObject)
                    nRC = mzRAM.DeleteSecurityCacheObject(zUserCreds, rstrSessionID, zCimeraDataManager, _
                                                         zDeleteRequest, rzErr)

                Case TypeOf zRequest Is ServerRequest_EnableUser
                    Dim zReq As ServerRequest_EnableUser = DirectCast(zRequest, ServerRequest_EnableUser)
                    nRC = mzRAM.EnableUser(zUserCreds, rstrSessionID, zCimeraDataManager, zReq.UserObjectID, rzErr)

                Case TypeOf zRequest Is ServerRequest_DisableUser
                    Dim zReq As ServerRequest_DisableUser = DirectCast(zRequest, ServerRequest_DisableUser)
                    nRC = mzRAM.DisableUser(zUserCreds, rstrSessionID, zCimeraDataManager, zReq.UserObjectID, rzErr)

                Case TypeOf zRequest Is ServerRequest_GetSecProfiles
                    Dim zReq As ServerRequest_GetSecProfiles = DirectCast(zRequest, ServerRequest_GetSecProfiles)
                    nRC = mzRAM.GetSecProfiles(zUserCreds, zCimeraDataManager, zReq.Profiles, rzErr)

                Case TypeOf zRequest Is ServerRequest_GetSecProfile
                    Dim zReq As ServerRequest_GetSecProfile = DirectCast(zRequest, ServerRequest_GetSecProfile)
                    nRC = mzRAM.GetSecProfile(zUserCreds, zCimeraDataManager, zReq.ProfileID, zReq.Profile, rzErr)

                Case TypeOf zRequest Is ServerRequest_CreateSecProfile
                    Dim zReq As ServerRequest_CreateSecProfile = DirectCast(zRequest, ServerRequest_CreateSecProfile)
                    nRC = mzRAM.CreateProfile(zUserCreds, rstrSessionID, zCimeraDataManager, zReq.NewProfile, rzErr)

                Case TypeOf zRequest Is ServerRequest_UpdateSecProfile
                    Dim zReq As ServerRequest_UpdateSecProfile = DirectCast(zRequest, ServerRequest_UpdateSecProfile)
                    nRC = mzRAM.UpdateProfile(zUserCreds, rstrSessionID, zCimeraDataManager, zReq.UpdatedProfile, rzErr)

                Case TypeOf zRequest Is ServerRequest_DeleteSecProfile
                    Dim zReq As ServerRequest_DeleteSecProfile = DirectCast(zRequest, ServerRequest_DeleteSecProfile)
                    nRC = mzRAM.DeleteProfile(zUserCreds, rstrSessionID, zCimeraDataManager, zReq.ProfileObjectID, rzErr)

                Case TypeOf zRequest Is ServerRequest_GetGroupsMemberHasRoleOn
                    Dim zReq As ServerRequest_GetGroupsMemberHasRoleOn = DirectCast(zRequest, ServerRequest_GetGroupsMemberHasRoleOn)
                    ' These RAM lookups return their result directly with no code, so the branch
                    ' sets nRC to RC.OK itself.
                    zReq.Groups = mzRAM.GetGroupsMemberHasRoleOn(zReq.MemberObjID)
                    nRC = RC.OK

                Case TypeOf zRequest Is ServerRequest_GetMembersWithRoleOnGroup
                    Dim zReq As ServerRequest_GetMembersWithRoleOnGroup = DirectCast(zRequest, ServerRequest_GetMembersWithRoleOnGroup)
                    zReq.GroupRoles = mzRAM.GetMembersWithRoleOnGroup(zReq.GroupID)
                    nRC = RC.OK

                Case TypeOf zRequest Is ServerRequest_GetMembersUsingARole
                    Dim zReq As ServerRequest_GetMembersUsingARole = DirectCast(zRequest, ServerRequest_GetMembersUsingARole)
                    zReq.MembersUsingRole = mzRAM.GetMembersUsingARole(zReq.RoleID)
                    nRC = RC.OK

                Case TypeOf zRequest Is ServerRequest_GetItemsAssignedUsingARole
                    Dim zReq As ServerRequest_GetItemsAssignedUsingARole = CType(zRequest, ServerRequest_GetItemsAssignedUsingARole)
                    nRC = mzRAM.GetItemsAssignedUsingARole(zReq.RoleID, zCimeraDataManager, zReq.LOResults, rzObjectBucket, rzErr)

                Case TypeOf zRequest Is ServerRequest_GetUsersWithRoleOnGroup
                    Dim zReq As ServerRequest_GetUsersWithRoleOnGroup = DirectCast(zRequest, ServerRequest_GetUsersWithRoleOnGroup)
                    zReq.Users = mzRAM.GetUsersWithRoleOnGroup(zReq.GroupObjID)

                Case TypeOf zRequest Is ServerRequest_GetMemberPrivileges
                    Dim zReq As ServerRequest_GetMemberPrivileges = DirectCast(zRequest, ServerRequest_GetMemberPrivileges)
                    nRC = mzRAM.GetMemberPrivileges(zUserCreds, zReq.UserObjID, zReq.MemberPrivileges, rzErr)

                Case TypeOf zRequest Is ServerRequest_GetGroupsAndUserMembers
                    Dim zReq As ServerRequest_GetGroupsAndUserMembers = DirectCast(zRequest, ServerRequest_GetGroupsAndUserMembers)
                    nRC = mzRAM.GetGroupsAndUserMembers(zUserCreds, zReq.GroupsAndMembers, rzErr)

                Case TypeOf zRequest Is ServerRequest_ControlScheduler
                    ' For the moment we only allow Admin users to control the Scheduler as it can have such a significant impact
                    If Not mzRAM.GetUser(zUserCreds.UserObjectID).IsAdministrator Then
                        Return rzErr.AddError(CimeraServerError.CIS310)
                    End If
                    Dim zReq = DirectCast(zRequest, ServerRequest_ControlScheduler)
                    ' Any action other than Start is treated as Stop; this call passes False as
                    ' the first argument, where the manager's own Stop passes True.
                    If zReq.ActionRequired = ServerRequest_ControlScheduler.Action.Start Then
                        nRC = mzScheduler.Start(zReq.Status, rzErr)
                    Else
                        nRC = mzScheduler.Stop(False, zReq.Status, rzErr)
                    End If

                Case TypeOf zRequest Is ServerRequest_CreatePublishableItem
                    ' Create a PublishableItem - a Dashboard or User Query
                    nRC = CreatePublishableItem(zUserCreds, rstrSessionID, zCimeraDataManager,
                                   CType(zRequest, ServerRequest_CreatePublishableItem), rzErr)

                Case TypeOf zRequest Is ServerRequest_UpdatePublishableItem
                    ' Update a Publishable item
                    nRC = UpdatePublishableItem(zUserCreds, rstrSessionID, zCimeraDataManager,
                                   CType(zRequest, ServerRequest_UpdatePublishableItem), rzErr)

                Case TypeOf zRequest Is ServerRequest_DeletePublishableItem
                    ' Delete a PublishableItem - a Dashboard or User Query
                    nRC = DeletePublishableItem(zUserCreds, rstrSessionID, zCimeraDataManager,
                                   CType(zRequest, ServerRequest_DeletePublishableItem), rzErr)

                Case TypeOf zRequest Is ServerRequest_CheckItemIntegrity
                    ' Deal with an Item Integrity Check request
                    nRC = CheckItemIntegrity(zUserCreds, rstrSessionID, zCimeraDataManager, CType(zRequest, ServerRequest_CheckItemIntegrity), rzErr)

                ' Extract table maintenance works on the data manager's connection and the cache,
                ' with the credentials and session ID passed through.
                Case TypeOf zRequest Is ServerRequest_ExtractDatabaseMaintenance
                    ' Create, update, read or drop the extract (XTR_) tables
                    nRC = ExtractDatabaseControl.ExtractDatabaseMaintenance(zUserCreds, rstrSessionID, zCimeraDataManager.DBAccessor, mzCache, CType(zRequest, ServerRequest_ExtractDatabaseMaintenance), rzErr)

                Case Else
                    ' An unrecognised request type ends the batch with CIS162 naming the class;
                    ' requests earlier in the list have already run against the data manager.
                    Return rzErr.AddError(CimeraServerError.CIS162(zRequest.GetType.Name))

            End Select

            ' Shared failure check for every branch, including those that only set nRC; a warning
            ' lets the loop continue to the next request.
            If nRC > RC.OKWarn Then
                Return nRC
            End If
        Next

        ' Invoke the UpdateServer Post Processing exit
        Dim zPostArgs As New UpdateServerPostProcExitArgs(Me, zUserCreds, rstrSessionID, riCimeraDataManager, rzServerRequests,
                                                          rzNotifications, rzReason, rzObjectBucket, rzExitData)
        ' Runs only after all requests succeeded, with the same data manager, bucket and
        ' notification list, before the caller commits.
        nRC = Exits.UpdateServerExits.AfterProcessingRequests(zPostArgs)
        If nRC > RC.OK Then
            rzErr.AddError(CimeraServerError.CIS185("UpdateServerPostProcExit", nRC, zPostArgs.ExitMessage.Text, zPostArgs.ExitMessage.Diagnostics))
            If nRC > RC.OKWarn Then Return nRC
        End If

        Return RC.OK
    End Function
#End Region

#Region "Request Processors"

    ''' <summary>
    ''' Creates one CI: checks the reason rule for CICreate, creates it through CIControl with an
    ''' Activity carrying the reason, logs the activity, moves CIToCreate into CICreated, and adds
    ''' an assignee notification when the new CI has a non-empty assignee.
    ''' </summary>
    Private Function CreateCI(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String, _
                              ByRef rzDataManager As CimeraDataManager, _
                              ByVal rzRequest As ServerRequest_CreateCI, ByRef rzReason As ReasonInfo, _
                              ByRef rzNotifications As NotificationList, _
                              ByRef rzErr As ErrorInfo) As Integer
        Dim nRC As Integer

        Try
            ' Check that this user is allowed to make such changes, including reason. 
            nRC = CheckReason(rzUserCreds, rzDataManager.DBAccessor, _
                                  rzReason, rzRequest.CIToCreate, Activity.ActivityType.CICreate, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' Create the Activity object for the requested CI change. We will access this 
            ' later when we write out Activity information
            Dim zActivity As Activity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, _
                                                     Activity.ActivityType.CICreate, rzReason)

            ' Now perform the ChangeCI
            nRC = CIControl.CreateCI(rzUserCreds, mzCache, mzRAM, rzDataManager.DBAccessor, zActivity, _
                                     rzRequest.CIToCreate, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' Now let's write out the activity details
            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' Complete the update of the server request
            rzRequest.CICreated = rzRequest.CIToCreate
            ' After this the request carries the created CI only in CICreated, which is what the
            ' dispatcher adds to the bucket.
            rzRequest.CIToCreate = Nothing

            ' Create any notifications
            If rzNotifications IsNot Nothing Then
                ' Assignee notifications need both a notification list and an assignee field on
                ' the CI; CIs without FLD:O$CIASSIGNEE create none.
                If rzRequest.CICreated.Fields.Exists("FLD:O$CIASSIGNEE") Then
                    Dim strCurrentAssignee As String = rzRequest.CICreated.Fields("FLD:O$CIASSIGNEE").Value
                    If strCurrentAssignee <> "" Then
                        ' The object spec put in the message is the CI's string form with object
                        ' references resolved through the cache.
                        CreateAssigneeNotifications(rzDataManager.DBAccessor.DbInfo.CimeraDb, _
                                                    strCurrentAssignee, mzCache.ResolveObjectReferences(rzRequest.CICreated.ToString), _
                                                    rzRequest.CICreated.ObjectID, rzNotifications, rzUserCreds)
                    End If
                End If
            End If

            ' Refresh the CI's FieldInfos
            rzRequest.CICreated.ApplyChanges()

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Re-reads the stored CI for update, decides whether the change is a status promotion for the
    ''' reason check, applies the client's changes through CIControl.UpdateCI, logs the activity,
    ''' and replaces CIToUpdate in the request with the re-read, updated CI.
    ''' </summary>
    Private Function UpdateCI(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String, _
                              ByRef rzCimeraDataManager As CimeraDataManager, _
                              ByVal rzRequest As ServerRequest_UpdateCI, ByRef rzReason As ReasonInfo, _
                              ByRef rzNotifications As NotificationList, _
                              ByRef rzErr As ErrorInfo) As Integer
        Dim nRC As Integer

        Try
            ' Retrieve the current CI
            Dim zNewCI As CIObject = Nothing
            ' The stored CI is fetched with link-set detail, no bucket, linked items not required
            ' and the ignore-final-state flag True; zNewCI is then passed to CIControl.UpdateCI
            ' together with the client's CIToUpdate.
            nRC = CIControl.GetCIForUpdate(rzUserCreds, mzCache, mzRAM, rzCimeraDataManager.DBAccessor, rzRequest.CIToUpdate.ObjectID, _
                                           ge_CIDetail.LinkSets, zNewCI, Nothing, False, True, Nothing, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' Determine the type of activity that will take place. Is it easy to determine according to the status change
            Dim eActivityType As Activity.ActivityType = Nothing
            eActivityType = Activity.ActivityType.CIUpdate
            ' eActivityType only selects the reason rule. Example: a changed FLD:O$CISTATUS on a
            ' CI that has a status makes the rule lookup use eActivity_PromoteCI, while the
            ' Activity logged below is still CIUpdate.
            If rzRequest.CIToUpdate.HasStatus Then
                If rzRequest.CIToUpdate.Fields("FLD:O$CISTATUS").IsChanged Then
                    eActivityType = Activity.ActivityType.eActivity_PromoteCI
                End If
            End If

            ' Check that this user is allowed to make such changes, including reason. 
            nRC = CheckReason(rzUserCreds, rzCimeraDataManager.DBAccessor, _
                              rzReason, zNewCI, eActivityType, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' Now perform the UpdateCI
            Dim zActivity As Activity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, _
                                                     Activity.ActivityType.CIUpdate, rzReason)

            ' A silent update is recognised by the request's runtime type alone.
            Dim bSilent As Boolean = (TypeOf rzRequest Is ServerRequest_UpdateCI_Silent)
            nRC = CIControl.UpdateCI(rzUserCreds, mzCache, mzRAM, rzCimeraDataManager.DBAccessor, zActivity, zNewCI, rzRequest.CIToUpdate, bSilent, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' Now let's write out the changes to Activity
            nRC = TransactionLogControl.WriteActivity(rzCimeraDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' Complete the update of the server request
            rzRequest.CIToUpdate = Nothing
            rzRequest.UpdatedCI = zNewCI

            ' Create any notifications
            If rzNotifications IsNot Nothing Then
                If zNewCI.Fields.Exists("FLD:O$CIASSIGNEE") Then
                    Dim strCurrentAssignee As String = zNewCI.Fields("FLD:O$CIASSIGNEE").Value
                    If strCurrentAssignee <> "" Then
                        ' Notifies only when the assignee or the status changed, read from zNewCI
                        ' after CIControl.UpdateCI and before ApplyChanges below. Example: a
                        ' status change with the same assignee still notifies that assignee.
                        If zNewCI.Fields("FLD:O$CIASSIGNEE").IsChanged OrElse zNewCI.Fields("FLD:O$CISTATUS").IsChanged Then
                            CreateAssigneeNotifications(rzCimeraDataManager.DBAccessor.DbInfo.CimeraDb, _
                                                        zNewCI.Fields("FLD:O$CIASSIGNEE").Value, mzCache.ResolveObjectReferences(zNewCI.ToString), _
                                                        zNewCI.ObjectID, rzNotifications, rzUserCreds)
                        End If
                    End If
                End If
            End If
            ' Refresh the CI's FieldInfos
            rzRequest.UpdatedCI.ApplyChanges()

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Loads the target first so the reason rule and CIControl.DeleteCI get the stored object. A
    ''' "CIV:" ID is a version and is loaded along with stems; any other ID is loaded as a CI and
    ''' zCIStem stays Nothing. An ID the query does not return fails with CIS003.
    ''' </summary>
    Private Function DeleteCI(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String, _
                              ByRef rzDataManager As CimeraDataManager, _
                              ByVal rzRequest As ServerRequest_DeleteCI, ByRef rzReason As ReasonInfo, _
                              ByRef rzErr As ErrorInfo) As Integer
        Dim nRC As Integer

        Try
            Dim zCIObject As CIObject = Nothing
            Dim zCIStem As CIStem = Nothing

            If rzRequest.CIObjectID.StartsWith("CIV:") Then
                ' Retrieve the CI Version to be deleted and (if required) the linked items. 
                ' Deleting a version does not change the stem.
                Dim zVersions As LiveObjects = Nothing
                Dim zStems As LiveObjects = Nothing
                Dim zqc As New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.Equal, rzRequest.CIObjectID)
                Dim zCIQuery As New CIQuery(CIObject.CIObjectType.CIVersion, ge_CIDetail.AllAttributes, _
                                            ge_CIDetail.Complete, ge_CIDetail.AllAttributes, _
                                            zqc, False, False, Nothing, False)
                ' Versions and stems come back from this one query; the version's stem is then
                ' picked from zStems by its CIStem value.
                nRC = CIControl.Query(rzDataManager.DBAccessor, zCIQuery, zVersions, zStems, Nothing, Nothing, rzErr)
                If nRC > RC.OKWarn Then Return nRC

                If Not zVersions.Exists(rzRequest.CIObjectID) Then
                    Return rzErr.AddError(CimeraServerError.CIS003(rzRequest.CIObjectID, rzDataManager.DBAccessor.DbInfo))
                End If
                zCIObject = zVersions.GetCIObject(rzRequest.CIObjectID)
                ' For a version both the version and its stem go to CIControl.DeleteCI; the CI
                ' path passes Nothing for the stem.
                zCIStem = zStems.GetCIStem(DirectCast(zCIObject, CIVersion).CIStem)

            Else
                Dim zCIs As LiveObjects = Nothing
                Dim zqc As New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.Equal, rzRequest.CIObjectID)
                Dim zCIQuery As New CIQuery(CIObject.CIObjectType.CI, ge_CIDetail.Complete, _
                                            ge_CIDetail.NoDetail, ge_CIDetail.NoDetail, _
                                            zqc, False, False, Nothing, False)
                nRC = CIControl.Query(rzDataManager.DBAccessor, zCIQuery, zCIs, Nothing, Nothing, Nothing, rzErr)
                If nRC > RC.OKWarn Then Return nRC

                If Not zCIs.Exists(rzRequest.CIObjectID) Then
                    Return rzErr.AddError(CimeraServerError.CIS003(rzRequest.CIObjectID, rzDataManager.DBAccessor.DbInfo))
                End If
                zCIObject = zCIs.GetCIObject(rzRequest.CIObjectID)
            End If

            ' Check that this user is allowed to make such changes, including reason. 
            nRC = CheckReason(rzUserCreds, rzDataManager.DBAccessor, _
                              rzReason, zCIObject, Activity.ActivityType.CIDelete, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' Create the Activity object for the requested CI change. We will access this 
            ' later when we write out Activity information
            Dim zActivity As Activity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, _
                                         Activity.ActivityType.CIDelete, rzReason)

            ' Now perform the DeleteCI
            nRC = CIControl.DeleteCI(rzUserCreds, mzCache, mzRAM, rzDataManager.DBAccessor, zActivity, _
                                     zCIObject, zCIStem, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' Now let's write out the changes to Activity
            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Applies the reason rule for the affected item type, object type and activity, then validates
    ''' any reason items supplied, even when no rule exists. Each reason item must load in one
    ''' query, have an item type listed in the affected type's ReasonTypeObjectIDs, be in a status
    ''' whose IsChange is set, and be updatable by the user; the first failure returns.
    ''' </summary>
    Private Function CheckReason(ByRef rzUserCreds As UserCredentials, _
                                 ByRef rzDBAccessor As DBAccessor, _
                                 ByRef rzReasonInfo As ReasonInfo, _
                                 ByRef rzAffectedCI As CIObject, _
                                 ByVal reActivityType As Activity.ActivityType, _
                                 ByRef rzErr As ErrorInfo) As Integer

        Dim nRC As Integer

        ' Work out the cache object for the reason rule
        Dim zReasonRule As ReasonRule = mzCache.CITypes(rzAffectedCI.CIType).ReasonRules.FindRule(rzAffectedCI.ObjType, reActivityType)

        ' Check that a ReasonInfo has been provided if required
        If zReasonRule IsNot Nothing Then

            If rzReasonInfo Is Nothing Then
                Return rzErr.AddError(CimeraServerError.CIS075)
            End If

            ' Check that a comment is present if mandated by the reason rule
            If zReasonRule.IsCommentRequired AndAlso rzReasonInfo.ReasonText = "" OrElse
                zReasonRule.IsCIRequired AndAlso rzReasonInfo.ReasonCIInfos.Count = 0 Then
                ' AndAlso binds tighter than OrElse, so the test reads (comment required and text
                ' empty) or (reason items required and none given). Example: a rule requiring only
                ' a comment passes with text and zero reason items.
                Return rzErr.AddError(CimeraServerError.CIS076(zReasonRule))
            End If
        End If

        If rzReasonInfo IsNot Nothing AndAlso rzReasonInfo.ReasonCIInfos.Count > 0 Then
            ' Check that all of the reason CIs specified are of the appropriate ItemType
            ' Retrieve the valid item types for a reason linked item.
            Dim zReasonTypeObjectIDs As KeyList = mzCache.CITypes(rzAffectedCI.CIType).ReasonTypeObjectIDs
            ' All reason item IDs go into one In query rather than one query per item.
            Dim zqc As New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.In, rzReasonInfo.ReasonCIInfos.KeyList)
            Dim zCIQuery As New CIQuery(CIObject.CIObjectType.CI, ge_CIDetail.Fields, ge_CIDetail.Fields, _
                                        ge_CIDetail.Fields, zqc, False, False, Nothing, False)
            Dim zCIs As LiveObjects = Nothing
            nRC = CIControl.Query(rzDBAccessor, zCIQuery, zCIs, Nothing, Nothing, Nothing, rzErr)
            If nRC > RC.OKWarn Then Return nRC
            For Each strReasonCIObjID As String In rzReasonInfo.ReasonCIInfos
                ' Ensure that this ItemType is valid according the valid links setup
                ' and that we can read this ObjectID
                Dim zCIObject As CIObject = zCIs.GetCIObject(strReasonCIObjID)
                Dim bIsValid As Boolean = False
                ' The item's type must equal one of the listed IDs exactly; descendants of a
                ' listed type are not accepted here.
                For Each strValidTypeID As String In zReasonTypeObjectIDs
                    If zCIObject.CIType = strValidTypeID Then
                        bIsValid = True
                        Exit For
                    End If
                Next
                If Not bIsValid Then
                    Return rzErr.AddError(CimeraServerError.CIS077(zCIObject))
                End If

                ' Ensure that the Status on this item can be used in applying the reason
                ' Get the change permitted field from the current status
                Dim zStatus As Status = mzCache.Statuses(zCIObject.Fields("FLD:O$CISTATUS").Value)
                ' The status is looked up in the cache by the reason item's FLD:O$CISTATUS value;
                ' a status without IsChange makes the item unusable as a reason (CIS123).
                If Not zStatus.IsChange Then
                    Return rzErr.AddError(CimeraServerError.CIS123(zCIObject, zStatus.Name, zStatus.ObjectID))
                End If

                ' Finally we need to check that the user has the access rights to 
                ' modify this CI
                Dim strAccessMsg As String = ""
                Dim zMatchingProfile As ResourceAccessProfile = Nothing
                ' Update access is required on the reason item itself; the matching profile and
                ' resolved access message are quoted in CIS078.
                nRC = CIControl.CheckCIAccess(rzUserCreds, mzCache, mzRAM, rzDBAccessor, strReasonCIObjID, _
                                              zCIs, ge_AccessLevel.Update, zMatchingProfile, strAccessMsg, rzErr)
                If nRC > RC.OKWarn Then
                    Return rzErr.AddError(CimeraServerError.CIS078(zCIObject, rzUserCreds.Userid, _
                                                                   mzCache.ResolveObjectReferences(strAccessMsg), _
                                                                   zMatchingProfile.ToString(mzCache)))
                End If
            Next
        End If

        Return RC.OK
    End Function

    ''' <summary>
    ''' Adds e-mail notifications for a CI's assignee. The assignee value is split on '/' and
    ''' element 1 is read, so it needs at least one '/'. When element 1 starts with "USR:" that user
    ''' is notified; otherwise the group named by element 0 supplies the addresses. Example:
    ''' "X/USR:Y" notifies user USR:Y.
    ''' </summary>
    Private Sub CreateAssigneeNotifications(ByVal rCimeraDb As CimeraDb, _
                                            ByVal rstrAssignee As String, ByVal rstrObjSpec As String, _
                                            ByVal rstrObjId As String, _
                                            ByRef rzNotifications As NotificationList, _
                                            ByRef rzCurrentUserCreds As UserCredentials)
        ' Create a user or group notification

        Dim zCurrentUser As User = mzCache.Users(rzCurrentUserCreds.UserObjectID)
        Dim astrAssignee() As String = rstrAssignee.Split("/"c)
        Dim zUser As User
        If astrAssignee(1).StartsWith("USR:") Then
            ' An individual user
            zUser = mzCache.Users(astrAssignee(1))
            ' Users without an address are skipped, and the user making the change is not notified
            ' of their own assignment.
            If zUser.EmailAddress <> "" AndAlso zUser.ObjectID <> zCurrentUser.ObjectID Then
                rzNotifications.Add(New EmailNotificationAssignedUser(rCimeraDb, _
                                                                      zUser.EmailAddress, zCurrentUser.ToString, rstrObjId, rstrObjSpec, _
                                                                      zUser.FullName))
            End If

        Else
            ' A group of users
            Dim zGroup As Group
            zGroup = mzCache.Groups(astrAssignee(0))
            For Each strEmailAddress As String In zGroup.Notifyees
                ' Addresses are trimmed and upper-cased before comparison, so the current user's
                ' own address is skipped regardless of case or spacing; the upper-cased form is
                ' also what goes into the notification.
                strEmailAddress = strEmailAddress.Trim.ToUpper
                If strEmailAddress <> "" AndAlso strEmailAddress <> zCurrentUser.EmailAddress.Trim.ToUpper Then
                    rzNotifications.Add(New EmailNotificationAssignedGroup(rCimeraDb, _
                                                                           strEmailAddress, zCurrentUser.ToString, rstrObjId, rstrObjSpec, _
                                                                           zGroup.Name))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds a custom mail built from the request's message and the sending user's cache entry; it
    ''' reaches the MessagingManager only when the public ProcessRequests queues the list after
    ''' commit.
    ''' </summary>
    Private Function EmailCustomRequest(ByRef rzUserCreds As UserCredentials, ByRef rzCache As Cache, ByRef rzDBAccessor As DBAccessor, _
                                        ByVal rzRequest_EmailCustomRequest As ServerRequest_EmailCustomRequest, _
                                        ByRef rzNotifications As NotificationList, _
                                        ByRef rzErr As ErrorInfo) As Integer
        If rzNotifications Is Nothing Then
            Return rzErr.AddError(CimeraServerError.CIS241(mzMsgMgr.Status))
        Else
            rzNotifications.Add(New Common.EmailCustomRequest( _
                                    rzDBAccessor.DbInfo.CimeraDb, _
                                    rzRequest_EmailCustomRequest.CimeraMailMessage, _
                                    rzCache.Users(rzUserCreds.UserObjectID)))
            Return RC.OK
        End If
    End Function

    ''' <summary>
    ''' Creates the source through ExternalDataSourceControl with a create activity and logs it;
    ''' unlike update and delete, no SetPrimaryObject call is made here before the log write.
    ''' </summary>
    Private Function CreateExternalDataSource(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String,
                                          ByRef rzDataManager As CimeraDataManager,
                                          rzRequest As ServerRequest_CreateExternalDataSource,
                                          ByRef rzErr As ErrorInfo) As Integer

        Dim nRC As Integer

        Try
            Dim zActivity As Activity = New Activity(rstrSessionID, rzUserCreds.UserObjectID,
                                                     Activity.ActivityType.eActivity_CreateExternalDataSource)

            nRC = ExternalDataSourceControl.CreateExternalDataSource(rzUserCreds, mzCache, mzRAM, rzDataManager.DBAccessor,
                                                                     zActivity, rzRequest.ExternalDataSource, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Loads the stored source by the request's ObjectID first; the activity names the stored
    ''' version, and the control call receives both the stored and the requested versions.
    ''' </summary>
    Private Function UpdateExternalDataSource(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String,
                                          ByRef rzDataManager As CimeraDataManager,
                                          rzRequest As ServerRequest_UpdateExternalDataSource,
                                          ByRef rzErr As ErrorInfo) As Integer

        Dim nRC As Integer

        Try
            ' Retrieve the ExternalDataSource to be updated
            Dim zExternalDataSource As ExternalDataSource = Nothing
            nRC = ExternalDataSourceControl.GetExternalDataSource(rzDataManager.DBAccessor, rzRequest.ExternalDataSource.ObjectID,
                                                                           zExternalDataSource, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Dim zActivity As Activity = New Activity(rstrSessionID, rzUserCreds.UserObjectID,
                                                     Activity.ActivityType.eActivity_UpdateExternalDataSource)

            zActivity.SetPrimaryObject(zExternalDataSource.ObjectID, zExternalDataSource.ToString)
            nRC = ExternalDataSourceControl.UpdateExternalDataSource(rzUserCreds, mzCache, mzRAM, rzDataManager.DBAccessor,
                                                                     zActivity, zExternalDataSource,
                                                                     rzRequest.ExternalDataSource, rzErr)
            If nRC > RC.OKWarn Then Return nRC
            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Loads the stored source because the request carries only an ID; the activity and the control
    ''' call both use the loaded object.
    ''' </summary>
    Private Function DeleteExternalDataSource(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String,
                                          ByRef rzDataManager As CimeraDataManager,
                                          rzRequest As ServerRequest_DeleteExternalDataSource,
                                          ByRef rzErr As ErrorInfo) As Integer

        Dim nRC As Integer

        Try
            ' Retrieve the ExternalDataSource to be updated
            Dim zExternalDataSource As ExternalDataSource = Nothing
            nRC = ExternalDataSourceControl.GetExternalDataSource(rzDataManager.DBAccessor, rzRequest.ObjectID,
                                                                           zExternalDataSource, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Dim zActivity As Activity = New Activity(rstrSessionID, rzUserCreds.UserObjectID,
                                                     Activity.ActivityType.eActivity_DeleteExternalDataSource)

            zActivity.SetPrimaryObject(zExternalDataSource.ObjectID, zExternalDataSource.ToString)

            nRC = ExternalDataSourceControl.DeleteExternalDataSource(rzUserCreds, mzCache, mzRAM, rzDataManager.DBAccessor,
                                                                     zActivity, zExternalDataSource, rzErr)
            If nRC > RC.OKWarn Then Return nRC
            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Runs a Reconciler over one stored source; it is given this manager, the cache and
    ''' mzDBAccessor rather than the batch's accessor. A failure adds CIS248 on top of the
    ''' reconciler's own messages.
    ''' </summary>
    Private Function ReconcileExternalDataSource(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String,
                                          ByRef rzDataManager As CimeraDataManager,
                                          rzRequest As ServerRequest_ReconcileExternalDataSource,
                                          ByRef rzErr As ErrorInfo) As Integer
        Dim nRC As Integer

        Try
            ' Retrieve the ExternalDataSource to be updated
            Dim zExternalDataSource As ExternalDataSource = Nothing
            nRC = ExternalDataSourceControl.GetExternalDataSource(rzDataManager.DBAccessor, rzRequest.ObjectID,
                                                                           zExternalDataSource, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Dim zReconciler As New Reconciler(Me, mzCache, mzDBAccessor, rzUserCreds, zExternalDataSource, rstrSessionID)
            nRC = zReconciler.Reconcile(rzErr)
            If nRC > RC.OKWarn Then
                rzErr.AddError(CimeraServerError.CIS248)
                Return nRC
            End If

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function


    ''' <summary>
    ''' Administrator-only trial of the request's SQL against the source it describes, with the last
    ''' successful run time and time zone passed through; results are written into the request and
    ''' no activity is logged.
    ''' </summary>
    Private Function TestExternalDataSource(ByRef rzUserCreds As UserCredentials, ByRef zServerRequest As ServerRequest_TestExternalDataSource,
                                             ByRef rzErr As ErrorInfo) As Integer
        Try
            If Not mzRAM.GetUser(rzUserCreds.UserObjectID).IsAdministrator Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If
            Return ExternalDataSourceControl.TestExternalDataSource(zServerRequest.DataSourceType, zServerRequest.ConnectionString,
                                                                     zServerRequest.SQL, zServerRequest.LastSuccessfulRunUTC,
                                                                     zServerRequest.TimeZoneIndex,
                                                                     zServerRequest.Results, rzErr)
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function
    ''' <summary>
    ''' Administrator-only connection test using the request's source type and connection string;
    ''' nothing from this database is read beyond the user check.
    ''' </summary>
    Private Function TestExternalDataSourceConnection(ByRef rzUserCreds As UserCredentials, ByRef zServerRequest As ServerRequest_TestExternalDataSourceConnection,
                                             ByRef rzErr As ErrorInfo) As Integer
        Try
            If Not mzRAM.GetUser(rzUserCreds.UserObjectID).IsAdministrator Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If
            Return ExternalDataSourceControl.TestExternalDataSourceConnection(zServerRequest.DataSourceType, zServerRequest.ConnectionString,
                                                                     rzErr)
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Fills the request with the stored jobs read through the data manager, then adds the
    ''' scheduler's status, queued jobs and current tasks from the live scheduler.
    ''' </summary>
    Private Function GetScheduledJobs(ByVal rzDataManager As CimeraDataManager,
                                      rzRequest As ServerRequest_GetScheduledJobs,
                                       ByRef rzErr As ErrorInfo) As Integer
        Try
            Dim nRC = ScheduleControl.GetAllJobs(rzDataManager.DBAccessor, rzRequest.ScheduledJobs, False, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' Add in status information
            rzRequest.SchedulerStatus = SchedulerStatus
            rzRequest.QueuedJobs = mzScheduler.GetQueuedJobs
            rzRequest.RunningJobs = mzScheduler.GetCurrentTasks

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Loads the job by ID and hands it to the scheduler for an ad hoc run; the method returns
    ''' RC.OK once RunAdhocScheduledJob returns, whatever code it gave.
    ''' </summary>
    Private Function RunScheduledJob(ByVal rzDataManager As CimeraDataManager, ByVal rzRequest As ServerRequest_RunScheduledJob, ByRef rzErr As ErrorInfo) As Integer
        Try
            Dim zScheduledJob As ScheduledJob = Nothing
            Dim nRC = ScheduleControl.GetJob(rzDataManager.DBAccessor, rzRequest.ScheduledJobId, zScheduledJob, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            nRC = mzScheduler.RunAdhocScheduledJob(zScheduledJob, rzErr)

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Creates the job through ScheduleControl with a create activity and then logs that activity;
    ''' a failure in either step returns its code.
    ''' </summary>
    Private Function CreateScheduledJob(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String,
                                          ByRef rzDataManager As CimeraDataManager,
                                          rzRequest As ServerRequest_CreateScheduledJob,
                                          ByRef rzErr As ErrorInfo) As Integer

        Dim nRC As Integer

        Try
            Dim zActivity As Activity = New Activity(rstrSessionID, rzUserCreds.UserObjectID,
                                                     Activity.ActivityType.eActivity_CreateScheduledJob)

            nRC = ScheduleControl.CreateScheduledJob(rzUserCreds, mzCache, mzRAM, rzDataManager.DBAccessor,
                                                                      zActivity, rzRequest.ScheduledJob, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Loads the stored job by the request's ObjectID; the activity names the stored job, and both
    ''' the stored and requested versions go to ScheduleControl.UpdateScheduledJob.
    ''' </summary>
    Private Function UpdateScheduledJob(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String,
                                          ByRef rzDataManager As CimeraDataManager,
                                          rzRequest As ServerRequest_UpdateScheduledJob,
                                          ByRef rzErr As ErrorInfo) As Integer

        Dim nRC As Integer

        Try
            ' Retrieve the ScheduledJob to be updated
            Dim zScheduledJob As ScheduledJob = Nothing
            nRC = ScheduleControl.GetJob(rzDataManager.DBAccessor, rzRequest.ScheduledJob.ObjectID,
                                                                           zScheduledJob, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Dim zActivity As Activity = New Activity(rstrSessionID, rzUserCreds.UserObjectID,
                                                     Activity.ActivityType.eActivity_UpdateScheduledJob)

            zActivity.SetPrimaryObject(zScheduledJob.ObjectID, zScheduledJob.ToString)
            nRC = ScheduleControl.UpdateScheduledJob(rzUserCreds, mzCache, mzRAM, rzDataManager.DBAccessor,
                                                                     zActivity, zScheduledJob,
                                                                     rzRequest.ScheduledJob, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Loads the stored job because the request carries only an ID, names it in the activity,
    ''' deletes it and logs the activity.
    ''' </summary>
    Private Function DeleteScheduledJob(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String,
                                          ByRef rzDataManager As CimeraDataManager,
                                          rzRequest As ServerRequest_DeleteScheduledJob,
                                          ByRef rzErr As ErrorInfo) As Integer

        Dim nRC As Integer

        Try
            ' Retrieve the ScheduledJob to be updated
            Dim zScheduledJob As ScheduledJob = Nothing
            nRC = ScheduleControl.GetJob(rzDataManager.DBAccessor, rzRequest.ObjectID,
                                                                           zScheduledJob, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Dim zActivity As Activity = New Activity(rstrSessionID, rzUserCreds.UserObjectID,
                                                     Activity.ActivityType.eActivity_DeleteScheduledJob)

            zActivity.SetPrimaryObject(zScheduledJob.ObjectID, zScheduledJob.ToString)

            nRC = ScheduleControl.DeleteScheduledJob(rzUserCreds, mzCache, mzRAM, rzDataManager.DBAccessor,
                                                                     zActivity, zScheduledJob, rzErr)
            If nRC > RC.OKWarn Then Return nRC
            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' The activity type depends on whether the request's item is a UserQuery or a Dashboard; the
    ''' control call receives that Activity and the log write follows.
    ''' </summary>
    Private Function CreatePublishableItem(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String, _
                                      ByRef rzDataManager As CimeraDataManager, _
                                      ByVal rzRequest As ServerRequest_CreatePublishableItem, _
                                      ByRef rzErr As ErrorInfo) As Integer

        Dim nRC As Integer

        Try
            Dim zActivity As Activity = Nothing
            Select Case True
                Case TypeOf rzRequest.PublishableItem Is UserQuery
                    zActivity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, Activity.ActivityType.UserQueryCreate)
                Case TypeOf rzRequest.PublishableItem Is Dashboard
                    zActivity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, Activity.ActivityType.DashboardCreate)
            End Select

            nRC = PublishableItemControl.CreateItem(rzUserCreds, mzCache, mzRAM, rzDataManager.DBAccessor, _
                                                      zActivity, rzRequest.PublishableItem, _
                                                      rzErr)
            If nRC > RC.OKWarn Then Return nRC

            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' The activity type is taken from the type of the item in the request, while the primary
    ''' object is the stored item loaded by its ObjectID.
    ''' </summary>
    Private Function UpdatePublishableItem(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String, _
                                      ByRef rzDataManager As CimeraDataManager, _
                                      ByVal rzRequest As ServerRequest_UpdatePublishableItem, _
                                      ByRef rzErr As ErrorInfo) As Integer
        Dim nRC As Integer

        Try
            ' Retrieve the PublishableItem to be updated
            Dim zPublishableItem As PublishableItem = Nothing
            nRC = PublishableItemControl.GetItem(rzDataManager.DBAccessor, rzRequest.PublishableItem.ObjectID, _
                                   zPublishableItem, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Dim zActivity As Activity = Nothing
            Dim eActivityType As Activity.ActivityType = Nothing
            Select Case True
                Case TypeOf rzRequest.PublishableItem Is UserQuery
                    eActivityType = Activity.ActivityType.UserQueryUpdate
                Case TypeOf rzRequest.PublishableItem Is Dashboard
                    eActivityType = Activity.ActivityType.DashboardUpdate
            End Select
            zActivity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, eActivityType)
            zActivity.SetPrimaryObject(zPublishableItem.ObjectID, zPublishableItem.ToString)

            nRC = PublishableItemControl.UpdateItem(rzUserCreds, mzCache, mzRAM, rzDataManager.DBAccessor, _
                                                      zActivity, zPublishableItem, rzRequest.PublishableItem, _
                                                      rzErr)
            If nRC > RC.OKWarn Then Return nRC

            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' With only an ID in the request, the activity type is derived from the ID through
    ''' GetCimeraObjectTypeFromObjectId.
    ''' </summary>
    Private Function DeletePublishableItem(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String, _
                                      ByRef rzDataManager As CimeraDataManager, _
                                      ByVal rzRequest As ServerRequest_DeletePublishableItem, _
                                      ByRef rzErr As ErrorInfo) As Integer
        Dim nRC As Integer

        Try
            ' Retrieve the PublishableItem to be deleted. Has to exist
            Dim zPublishableItem As PublishableItem = Nothing
            nRC = PublishableItemControl.GetItem(rzDataManager.DBAccessor, rzRequest.ObjectID, _
                                   zPublishableItem, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Dim eActivityType As Activity.ActivityType = Nothing
            Select Case GetCimeraObjectTypeFromObjectId(rzRequest.ObjectID)
                Case CimeraObjectType.UserQuery
                    eActivityType = Activity.ActivityType.UserQueryDelete
                Case CimeraObjectType.Dashboard
                    eActivityType = Activity.ActivityType.DashboardDelete
            End Select

            Dim zActivity As New Activity(rstrSessionID, rzUserCreds.UserObjectID, eActivityType)
            zActivity.SetPrimaryObject(zPublishableItem.ObjectID, zPublishableItem.ToString)

            nRC = PublishableItemControl.DeleteItem(rzUserCreds, mzCache, mzRAM, rzDataManager.DBAccessor, _
                                                      zActivity, zPublishableItem, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Resets the request's Errors, then runs each check whose bit is set in CheckRequired; only
    ''' the CILinks check exists here. Example: with the CILinks bit set the And mask equals CILinks
    ''' and CILinkControl.IntegrityCheck runs; without it nRC stays 0 and nothing runs.
    ''' </summary>
    Private Function CheckItemIntegrity(ByRef rzUserCreds As UserCredentials, ByVal rstrSessionID As String, _
                                      ByRef rzDataManager As CimeraDataManager, _
                                      ByVal rzRequest As ServerRequest_CheckItemIntegrity, _
                                      ByRef rzErr As ErrorInfo) As Integer
        Try
            Dim nRC As Integer = 0
            rzRequest.Errors = New ItemIntegrityErrorsCollection

            If (rzRequest.CheckRequired And ServerRequest_CheckItemIntegrity.eCheckRequired.CILinks) = ServerRequest_CheckItemIntegrity.eCheckRequired.CILinks Then
                ' Start off with checking Item Links
                nRC = CILinkControl.IntegrityCheck(rzDataManager.DBAccessor, rzRequest.ValidLinkKeys, rzRequest.ItemTypeKeys,
                                                   rzRequest.ItemIds, rzRequest.Errors, mzCache, rzErr)
            End If

            Return nRC
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function


    ''' <summary>
    ''' Administrator-only creation of a cache object: restore-style checks when an ObjectID is
    ''' supplied, validation, creation through the data manager, a display item sync for valid
    ''' links, then the log write. Its Catch turns every exception, integrity ones included, into
    ''' CIS001, unlike UpdateCacheObject and DeleteCacheObject, which rethrow them.
    ''' </summary>
    Private Function CreateCacheObject(ByVal rzUserCreds As UserCredentials, ByVal rstrSessionID As String, _
                                       ByVal rzDataManager As CimeraDataManager, _
                                       ByVal rzRequest As ServerRequest_CreateCacheObject, _
                                       ByVal rzErr As ErrorInfo) As Integer
        ' Create a Cache Object and store it in the database
        ' Caveats:
        ' -Must be an administrator
        ' -Cannot create Bucket objects in Default Groups

        Try
            ' Check that the requesting User is an Admin User
            If Not mzRAM.GetUser(rzUserCreds.UserObjectID).IsAdministrator Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If

            ' If the new CacheObject contains an ObjectID then this is the processing of a database
            ' restore, so check that this object has a valid ObjectID and has not already been added 
            ' (or restored)
            Dim zNewCacheObject = rzRequest.NewCacheObject
            Dim zUser = mzRAM.GetUser(rzUserCreds.UserObjectID)

            ' A supplied ObjectID must have a valid format (CIS236), must not already be cached
            ' (CIS212), and, for a system ID, needs a system user (CIS239); each case returns
            ' rzErr.RC after adding the error.
            If zNewCacheObject.ObjectID <> "" Then
                If Not zNewCacheObject.IsObjectIdValid Then
                    rzErr.AddError(CimeraServerError.CIS236(zNewCacheObject, zNewCacheObject.GetObjectIdPrefix))
                    Return rzErr.RC
                End If
                If mzCache.Exists(zNewCacheObject.ObjectID) Then
                    rzErr.AddError(CimeraServerError.CIS212(zNewCacheObject.ObjectID))
                    Return rzErr.RC
                End If
                ' If the ObjectId implys that this is a system Object then ensure that
                ' the user is a system user (which they should be if this is a database restore)
                If CacheBase.IsSystem(zNewCacheObject.ObjectID) AndAlso Not zUser.IsSystemUser Then
                    rzErr.AddError(CimeraServerError.CIS239(zNewCacheObject.CacheType,
                                                              zNewCacheObject.CacheObjectName, zNewCacheObject.ObjectID))
                    Return rzErr.RC
                End If
            End If

            ' Validate the potential cache update
            Dim nRC = ValidateCacheObjectCreate(zNewCacheObject, zUser, rzDataManager, rzErr)
            If nRC > RC.OKWarn Then
                Return nRC
            End If

            ' Create the Activity object for the requested Cache Object creation. 
            Dim zActivity As Activity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, _
                                                     Activity.GetActivityType(Activity.ActivityMode.Create, zNewCacheObject),
                                                     New ReasonInfo)
            ' Create the Cache Object
            nRC = rzDataManager.CreateCacheObject(zNewCacheObject, zUser, zActivity, rzErr)
            If nRC > RC.OKWarn Then
                Return nRC
            End If

            ' A new valid link can require new link display items on item type forms, so every
            ' item type is compared against the requirements built from this link.
            If TypeOf zNewCacheObject Is ValidLink Then
                ' We need to check that all ItemType Form Display Items have the
                ' correct ValidLink Display Items (including Section
                ' This should not need to occur if the field definitions are correct
                nRC = EnsureValidLinkDisplayItemsAreCorrect(rzDataManager, DirectCast(zNewCacheObject, ValidLink),
                                                             BuildListOfValidLinkDisplayItemRequirements(DirectCast(zNewCacheObject, ValidLink)), zActivity, rzErr)
                If nRC > RC.OKWarn Then Return nRC
            End If

            ' Write out the activity record
            zActivity.SetPrimaryObject(zNewCacheObject.ObjectID, zNewCacheObject.ToString)

            ' The primary object is set just above, after the create call, so an object that
            ' arrived without an ObjectID is recorded with whatever ID it carries by then.
            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Runs the object's own CacheValidation against the cache, copies its messages into rzErr and
    ''' stops on Error severity; otherwise dispatches on type. User, Group and Role get CIS001 since
    ''' RAM handles them. The type validators' return values are ignored; the result is rzErr.RC, so
    ''' only what they add to rzErr counts.
    ''' </summary>
    Private Function ValidateCacheObjectCreate(ByVal rzCacheObject As CacheObject, ByVal rzUser As User, _
                                               ByRef rzDataManager As CimeraDataManager, _
                                               ByRef rzErr As ErrorInfo) As Integer
        ' Does any necessary validation on a potential new Cache Update including integrity checks
        ' Work out what class we are dealing with and handle appropriately
        ' Check what type we are supposed to be validating


        Dim zCacheMgs As New CacheValidationMessages(rzUser)
        rzCacheObject.CacheValidation(mzCache, zCacheMgs)
        zCacheMgs.WriteToErrorInfo(rzCacheObject, rzErr)
        If zCacheMgs.HighestSeverity = CacheValidationMessages.HighestMessageSeverity.Error Then
            Return rzErr.RC
        End If

        Select Case True
            Case TypeOf rzCacheObject Is User
                Dim zException As New Exception("Trying to validate for create a User Cache Object in the Cimera Database Manager. Users are processed in the Resource Access Manager")
                rzErr.AddError(CimeraServerError.CIS001(zException))

            Case TypeOf rzCacheObject Is Group
                Dim zException As New Exception("Trying to validate for create a Group Cache Object in the Cimera Database Manager. Groups are processed in the Resource Access Manager")
                rzErr.AddError(CimeraServerError.CIS001(zException))

            Case TypeOf rzCacheObject Is Role
                Dim zException As New Exception("Trying to validate for create a Role Cache Object in the Cimera Database Manager. Roles are processed in the Resource Access Manager")
                rzErr.AddError(CimeraServerError.CIS001(zException))

            Case TypeOf rzCacheObject Is Bucket
                ValidateBucketCreate(rzCacheObject, rzErr)

            Case TypeOf rzCacheObject Is Status
                ValidateStatusCreate(rzCacheObject, rzErr)

            Case TypeOf rzCacheObject Is LifeCycle
                ValidateLifeCycleCreate(rzCacheObject, rzErr)

            Case TypeOf rzCacheObject Is Link
                ValidateLinkCreate(rzCacheObject, rzErr)

            Case TypeOf rzCacheObject Is ValidLink
                ValidateValidLinkCreate(rzCacheObject, rzErr)

            Case TypeOf rzCacheObject Is ItemType
                ' Example: a new item type with an empty ObjectID is cloned and the clone given
                ' "TYP:@TEMP_NEW_TYPE_ID@" before validation, while the object in the request
                ' keeps its empty ID.
                If rzCacheObject.ObjectID = "" Then
                    ' This has not yet been given an ObjectID so how will mzCache
                    ' know which is which when it resolves ObjectIDs?
                    ' Clone it and give it a temporary ObjectID before validation
                    Dim zNewCacheObject As ItemType = DirectCast(rzCacheObject, ItemType).Clone
                    zNewCacheObject.SetObjectID("TYP:@TEMP_NEW_TYPE_ID@")
                    ValidateItemTypeCreate(zNewCacheObject, rzUser, rzErr)
                Else
                    ValidateItemTypeCreate(rzCacheObject, rzUser, rzErr)
                End If
        End Select
        Return rzErr.RC

    End Function

    ''' <summary>
    ''' Applies the system-object rule first (CIS220, named from the cached object), then
    ''' CacheValidation, then returns the type validator's own result. Types not listed pass with
    ''' RC.OK.
    ''' </summary>
    Private Function ValidateCacheObjectUpdate(ByVal rzUpdatedCacheObject As CacheObject, ByVal rzUser As User, _
                                               ByVal rzDataManager As CimeraDataManager, _
                                               ByVal rzErr As ErrorInfo) As Integer
        ' Does any necessary validation on a potential new Cache Update including integrity checks
        ' Work out what class we are dealing with and handle appropriately
        Dim zExistingCacheObject As CacheObject = mzCache.GetCachedObject(rzUpdatedCacheObject.ObjectID)

        ' First make sure that the user can update this object.
        ' System objects can only be updated by a System user
        If CacheBase.IsSystem(rzUpdatedCacheObject.ObjectID) AndAlso Not rzUser.IsSystemUser Then
            Return rzErr.AddError(CimeraServerError.CIS220(rzUpdatedCacheObject.CacheType, zExistingCacheObject.CacheObjectName,
                                                            zExistingCacheObject.ObjectID))
        End If

        ' Check whether there are any other issues with this update
        Dim zCacheMgs As New CacheValidationMessages(rzUser)
        rzUpdatedCacheObject.CacheValidation(mzCache, zCacheMgs)
        zCacheMgs.WriteToErrorInfo(rzUpdatedCacheObject, rzErr)
        If zCacheMgs.HighestSeverity = CacheValidationMessages.HighestMessageSeverity.Error Then
            Return rzErr.RC
        End If

        Select Case True
            Case TypeOf rzUpdatedCacheObject Is User
                Dim zException As New Exception("Trying to validate for update a User Cache Object in the Cimera Database Manager. Users are processed in the Resource Access Manager")
                Return rzErr.AddError(CimeraServerError.CIS001(zException))

            Case TypeOf rzUpdatedCacheObject Is Group
                Dim zException As New Exception("Trying to validate for update a Group Cache Object in the Cimera Database Manager. Groups are processed in the Resource Access Manager")
                Return rzErr.AddError(CimeraServerError.CIS001(zException))

            Case TypeOf rzUpdatedCacheObject Is Role
                Dim zException As New Exception("Trying to validate for update a Role Cache Object in the Cimera Database Manager. Roles are processed in the Resource Access Manager")
                Return rzErr.AddError(CimeraServerError.CIS001(zException))

            Case TypeOf rzUpdatedCacheObject Is Bucket
                Return ValidateBucketUpdate(rzUpdatedCacheObject, rzErr)

            Case TypeOf rzUpdatedCacheObject Is Status
                Return ValidateStatusUpdate(rzUpdatedCacheObject, rzErr)

            Case TypeOf rzUpdatedCacheObject Is LifeCycle
                Return ValidateLifeCycleUpdate(rzUpdatedCacheObject, rzErr)

            Case TypeOf rzUpdatedCacheObject Is Link
                Return ValidateLinkUpdate(rzUpdatedCacheObject, rzErr)

            Case TypeOf rzUpdatedCacheObject Is ValidLink
                Return ValidateValidLinkUpdate(rzUpdatedCacheObject, rzDataManager, rzErr)

            Case TypeOf rzUpdatedCacheObject Is ItemType
                Return ValidateItemTypeUpdate(rzUpdatedCacheObject, rzUser, rzErr)

            Case Else
                Return RC.OK
        End Select
    End Function

    ''' <summary>
    ''' Dispatches on the CimeraObjectType enum rather than TypeOf. The Bucket, Status, LifeCycle,
    ''' Link and ItemType validators add messages to zCacheMgs, copied into rzErr after the Select;
    ''' the ValidLink validator writes to rzErr itself and returns early. A type not listed leaves
    ''' nRC unset.
    ''' </summary>
    Private Function ValidateCacheObjectDelete(ByVal rzCacheObjectToDelete As CacheObject, ByVal rzUser As User, _
                                               ByRef rzDataManager As CimeraDataManager, _
                                               ByRef rzErr As ErrorInfo) As Integer
        Dim nRC As Integer

        ' HAs an object been marked as a system object? Only a System user can delete them
        If CacheBase.IsSystem(rzCacheObjectToDelete.ObjectID) AndAlso Not rzUser.IsSystemUser Then
            Return rzErr.AddError(CimeraServerError.CIS214(rzCacheObjectToDelete.CacheType, rzCacheObjectToDelete.CacheObjectName, rzCacheObjectToDelete.ObjectID))
        End If

        ' Check whether there are any other issues with this delete
        Dim zCacheMgs As New CacheValidationMessages(rzUser)

        Select Case rzCacheObjectToDelete.CimeraObjectType
            Case CimeraObjectType.User
                Dim zException As New Exception("Trying to validate for delete a User Cache Object in the Cimera Database Manager. Groups are processed in the Resource Access Manager")
                Return rzErr.AddError(CimeraServerError.CIS001(zException))

            Case CimeraObjectType.Group
                Dim zException As New Exception("Trying to validate for delete a Group Cache Object in the Cimera Database Manager. Groups are processed in the Resource Access Manager")
                Return rzErr.AddError(CimeraServerError.CIS001(zException))

            Case CimeraObjectType.Role
                Dim zException As New Exception("Trying to validate for delete a Role Cache Object in the Cimera Database Manager. Roles are processed in the Resource Access Manager")
                Return rzErr.AddError(CimeraServerError.CIS001(zException))

            Case CimeraObjectType.Bucket
                nRC = ValidateBucketDelete(rzCacheObjectToDelete, rzDataManager, zCacheMgs, rzErr)

            Case CimeraObjectType.Status
                nRC = ValidateStatusDelete(rzCacheObjectToDelete, rzDataManager, zCacheMgs, rzErr)

            Case CimeraObjectType.LifeCycle
                nRC = ValidateLifeCycleDelete(rzCacheObjectToDelete, rzDataManager, zCacheMgs)

            Case CimeraObjectType.Link
                nRC = ValidateLinkDelete(rzCacheObjectToDelete, rzDataManager, zCacheMgs)

            Case CimeraObjectType.ValidLink
                Return ValidateValidLinkDelete(rzCacheObjectToDelete, rzDataManager, rzErr)

            Case CimeraObjectType.ItemType
                nRC = ValidateItemTypeDelete(CType(rzCacheObjectToDelete, ItemType), rzDataManager, zCacheMgs, rzErr)

        End Select
        zCacheMgs.WriteToErrorInfo(rzCacheObjectToDelete, rzErr)
        Return nRC

    End Function


    ''' <summary>
    ''' Administrator-only update of an existing cache object: existence, update-level and
    ''' has-changed checks, validation, the update through the data manager, valid link follow-up
    ''' work, then the log write.
    ''' </summary>
    Private Function UpdateCacheObject(ByVal rzUserCreds As UserCredentials, ByVal rstrSessionID As String, _
                                       ByVal rzDataManager As CimeraDataManager, _
                                       ByVal rzRequest As ServerRequest_UpdateCacheObject, _
                                       ByRef rzErr As ErrorInfo) As Integer
        ' Update an existing cache object in the Cimera database
        ' Caveats:
        ' -Must be an administrator

        Try
            ' Check that the requesting User is an Admin User
            If Not mzRAM.GetUser(rzUserCreds.UserObjectID).IsAdministrator Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If

            ' Retrieve the updated cache object 
            Dim zUpdatedCacheObject = rzRequest.UpdatedCacheObject

            ' Check that the object being updated still exists.
            If Not mzCache.Exists(zUpdatedCacheObject.ObjectID) Then
                Return rzErr.AddError(CimeraServerError.CIS003(zUpdatedCacheObject.ObjectID, mzDBAccessor.DbInfo))
            End If

            ' And also that its CacheUpdateLevel matches the CacheUpdateLevel of the object on hand
            Dim zExistingCacheObject As CacheObject = Nothing
            ' Item types are fetched through CITypes.GetTypeDef rather than GetCachedObject;
            ' DeleteCacheObject makes the same split.
            If TypeOf zUpdatedCacheObject Is ItemType Then
                zExistingCacheObject = mzCache.CITypes.GetTypeDef(zUpdatedCacheObject.ObjectID)
            Else
                zExistingCacheObject = mzCache.GetCachedObject(zUpdatedCacheObject.ObjectID)
            End If
            ' The client's copy must carry the same CacheUpdateLevel as the cached object.
            ' Example: a client read at level 7 while the cache now holds level 8, so the request
            ' is refused with CIS100.
            If zExistingCacheObject.CacheUpdateLevel <> zUpdatedCacheObject.CacheUpdateLevel Then
                Return rzErr.AddError(CimeraServerError.CIS100(zExistingCacheObject.ObjectID))
            End If

            ' Finally, check that this request actually represents a change.
            If Not zUpdatedCacheObject.IsChanged(zExistingCacheObject) Then
                Return rzErr.AddError(CimeraServerError.CIS129(zExistingCacheObject.CacheType, _
                                                               zExistingCacheObject.CacheObjectName))
            End If

            ' Validate the potential cache update
            Dim nRC = ValidateCacheObjectUpdate(zUpdatedCacheObject, mzRAM.GetUser(rzUserCreds.UserObjectID), rzDataManager, rzErr)
            If nRC > RC.OKWarn Then
                Return nRC
            End If

            ' Create the Activity object for the requested CI change. We will access this 
            ' later when we write out Activity information
            Dim zActivity As Activity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, _
                                                     Activity.GetActivityType(Activity.ActivityMode.Update, _
                                                                                zUpdatedCacheObject),
                                                                                New ReasonInfo)
            ' The activity is named with the existing object's string form, that is, as it was
            ' before this update.
            zActivity.SetPrimaryObject(zUpdatedCacheObject.ObjectID, zExistingCacheObject.ToString)

            ' Update the Cache Object
            nRC = rzDataManager.UpdateCacheObject(zUpdatedCacheObject, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            If TypeOf zUpdatedCacheObject Is ValidLink Then
                ' We need to check that all ItemType Form Display Items have the 
                ' correct ValidLink Display Items (including Section
                ' This should not need to occur if the field definitions are correct 
                Dim zValidLink As ValidLink = DirectCast(zUpdatedCacheObject, ValidLink)
                nRC = EnsureValidLinkDisplayItemsAreCorrect(rzDataManager, zValidLink,
                                                             BuildListOfValidLinkDisplayItemRequirements(DirectCast(zUpdatedCacheObject, ValidLink)), zActivity, rzErr)
                If nRC > RC.OKWarn Then Return nRC

                ' If the link type has changed from Bidirectional to SetParent, then we
                ' need to permorm additional work
                Dim zOldValidLink As ValidLink = DirectCast(zExistingCacheObject, ValidLink)
                ' Only a change from Bidirectional to SetParent triggers reassigning parents on
                ' child items; other link type changes get only the display item sync above.
                If zValidLink.Type = ValidLink.LinkType.SetParent AndAlso
                    zOldValidLink.Type = ValidLink.LinkType.Bidirectional Then
                    ' Work out which Link has a link to the parent and assign any items to this CIObject
                    ' to the parent of any standalone items associated with items of this type
                    nRC = CIControl.SetParentOnChildItems(mzCache, rzDataManager.DBAccessor, zValidLink.ObjectID, rzErr)
                    If nRC > RC.OKWarn Then Return nRC
                End If
            End If

            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK

        Catch ex As RAMIntegrityException
            ' Integrity exceptions are rethrown so the public ProcessRequests can reload RAM or
            ' the cache; the last Catch would otherwise turn them into CIS001.
            Throw
        Catch ex2 As CacheIntegrityException
            Throw
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Administrator-only deletion of a cached object: existence check, validation, removal of
    ''' references for item types, the delete itself, a display item sync for valid links, then the
    ''' log write. Integrity exceptions are rethrown as in UpdateCacheObject.
    ''' </summary>
    Private Function DeleteCacheObject(ByVal rzUserCreds As UserCredentials, ByVal rstrSessionID As String, _
                                       ByVal rzDataManager As CimeraDataManager, _
                                       ByVal rzRequest As ServerRequest_DeleteCacheObject, _
                                       ByRef rzErr As ErrorInfo) As Integer
        ' Delete an existing cache object in the Cimera database
        ' Caveats:
        ' -Must be an administrator

        Try
            ' Check that the requesting User is an Admin User
            If Not mzRAM.GetUser(rzUserCreds.UserObjectID).IsAdministrator Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If

            ' Check that the object being deleted still exists.
            If Not mzCache.Exists(rzRequest.CacheObjectID) Then
                rzErr.AddError(CimeraServerError.CIS003(rzRequest.CacheObjectID, rzDataManager.DBAccessor.DbInfo))
                Return rzErr.RC
            End If

            ' First check that all the relevant properties are set on the object to be deleted
            Dim zCacheObjectToDelete As CacheObject = Nothing
            If GetCimeraObjectTypeFromObjectId(rzRequest.CacheObjectID) = CimeraObjectType.ItemType Then
                ' ItemTypes need special handling - 
                zCacheObjectToDelete = mzCache.CITypes.GetTypeDef(rzRequest.CacheObjectID)
            Else
                zCacheObjectToDelete = mzCache.GetCachedObject(rzRequest.CacheObjectID)
            End If

            ' Check whether there are any other issues with this delete
            Dim nRC = ValidateCacheObjectDelete(zCacheObjectToDelete, mzRAM.GetUser(rzUserCreds.UserObjectID), rzDataManager, rzErr)
            ' Any code above RC.OK, warnings included, blocks the delete.
            If nRC > RC.OK Then
                Return nRC
            End If

            ' Create the Activity object for the requested Cache Object Deletion. We will access this 
            ' later when we write out Activity information
            Dim zActivity As Activity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, _
                                                     Activity.GetActivityType(Activity.ActivityMode.Delete, _
                                                                                zCacheObjectToDelete),
                                                                                New ReasonInfo)
            zActivity.SetPrimaryObject(zCacheObjectToDelete.ObjectID, zCacheObjectToDelete.ToString)

            ' References to an item type in buckets, reason types and valid links are removed
            ' before the type itself is deleted, all under the same activity.
            If TypeOf zCacheObjectToDelete Is ItemType Then
                nRC = RemoveItemTypeReferences(rzDataManager, DirectCast(zCacheObjectToDelete, ItemType), zActivity, rzErr)
                If nRC > RC.OKWarn Then Return nRC
            End If

            ' Delete the Cache Object
            nRC = rzDataManager.DeleteCacheObject(zCacheObjectToDelete, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' An empty requirement list makes the display item sync remove every form display item
            ' that refers to the deleted valid link, on all item types.
            If TypeOf zCacheObjectToDelete Is ValidLink Then
                ' We need to check that all ItemType Form Display Items have the 
                ' correct ValidLink Display Items (including Section
                ' This should not need to occur if the field definitions are correct 
                nRC = EnsureValidLinkDisplayItemsAreCorrect(rzDataManager, DirectCast(zCacheObjectToDelete, ValidLink),
                                                                New RequiredValidLinkDisplayItems, zActivity, rzErr)
                If nRC > RC.OKWarn Then Return nRC
            End If

            nRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, zActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC

            Return RC.OK

        Catch ex As RAMIntegrityException
            Throw
        Catch ex2 As CacheIntegrityException
            Throw
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Combines the request flags into a CIObjectType mask. Example: UpdateCIorStem and UpdateCIV
    ''' both True give CI Or CIVersion; both False give 0 and the method returns RC.OK without
    ''' calling CIControl. The work runs on mzDBAccessor.
    ''' </summary>
    Private Function UpdateObjectSpecForItemsOfItemType(ByVal rzUserCreds As UserCredentials, _
                                                        ByVal rzRequest As ServerRequest_UpdateObjectSpecForItemsOfItemType, _
                                                        ByVal rzErr As ErrorInfo) As Integer

        ' Determine what CI types we are interested in
        Dim eCIObjectTypes As CIObject.CIObjectType = Nothing
        If rzRequest.UpdateCIorStem Then eCIObjectTypes = CIObject.CIObjectType.CI
        If rzRequest.UpdateCIV Then eCIObjectTypes = eCIObjectTypes Or CIObject.CIObjectType.CIVersion
        If eCIObjectTypes = 0 Then Return RC.OK

        Return CIControl.UpdateObjectSpecsForItemType(rzUserCreds, mzCache, mzDBAccessor, rzRequest.ItemTypeObjId,
                                                     eCIObjectTypes, rzErr)
    End Function

    ''' <summary>
    ''' Map from an ItemTypeKey string to the ValidLinkKey strings whose display items that form
    ''' must have. The two-string Add appends to the key's list, creating it on first use. Example:
    ''' Add(k, a) then Add(k, b) gives k -&gt; [a, b]; duplicates are not filtered.
    ''' </summary>
    Private Class RequiredValidLinkDisplayItems
        Inherits Dictionary(Of String, List(Of String))
        ' Relates an ItemTypeKey (ItemtypeId and CI/Stem/Version) to a list of ValidLinkKeys
        Public Sub Add(ByVal rstrItemTypeKey As String, ByVal rstrValidLinkKey As String)
            Dim zList As List(Of String)
            If ContainsKey(rstrItemTypeKey) Then
                zList = Me.Item(rstrItemTypeKey)
            Else
                zList = New List(Of String)
                ' MyBase is needed because this class's Add, declared without Overloads, hides the
                ' dictionary's Add by name.
                MyBase.Add(rstrItemTypeKey, zList)
            End If
            zList.Add(rstrValidLinkKey)
        End Sub
    End Class


#Region "Bucket Validators"

    ''' <summary>
    ''' A bucket needs no create-time rule here beyond the generic CacheValidation that
    ''' ValidateCacheObjectCreate has already run; the update validator below is the same.
    ''' </summary>
    Private Function ValidateBucketCreate(ByVal rzBucket As Bucket, ByVal rzErr As ErrorInfo) As Integer
        Return RC.OK
    End Function

    Private Function ValidateBucketUpdate(ByVal rzBucket As Bucket, ByVal rzErr As ErrorInfo) As Integer
        Return RC.OK
    End Function

    ''' <summary>
    ''' Queries the item view for items whose FLD:O$CIBUCKET is this bucket, asking only for
    ''' ObjectIDs; any hit adds an error quoting the count. The result is the messages' MaxRC, so a
    ''' clean bucket returns whatever MaxRC gives with no messages.
    ''' </summary>
    Private Function ValidateBucketDelete(ByVal rzBucket As Bucket, ByVal rzDataManager As CimeraDataManager, _
                                          ByVal rzCacheMsgs As CacheValidationMessages, ByVal rzErr As ErrorInfo) As Integer
        ' Check whether there are any CIs assigned to this Bucket
        Dim zqc As New QueryCondition("FLD:O$CIBUCKET", QueryCondition.QueryOperator.In, rzBucket.ObjectID)
        Dim zCIQuery As New CIQuery(CIObject.CIObjectType.CIView, ge_CIDetail.NoDetail, ge_CIDetail.NoDetail, _
                                    ge_CIDetail.ObjectID, zqc, False, False, Nothing, False)
        Dim zCIs As LiveObjects = Nothing
        Dim nRC As Integer = CIControl.Query(rzDataManager.DBAccessor, zCIQuery, zCIs, Nothing, Nothing, Nothing, rzErr)
        If nRC > RC.OKWarn Then Return nRC

        If zCIs.Count > 0 Then
            rzCacheMsgs.AddError("Bucket '" & rzBucket.Name & "' cannot be deleted as it has " & zCIs.Count & _
                                 " item(s) assigned to it. You must reassign the items to another bucket (or delete them) " & _
                                  "before you can remove the bucket")
        End If

        Return rzCacheMsgs.MaxRC
    End Function
#End Region

#Region "Status Validators"

    ''' <summary>
    ''' Statuses have no create or update rules here beyond the generic CacheValidation.
    ''' </summary>
    Private Function ValidateStatusCreate(ByVal rzStatus As Status, ByVal rzErr As ErrorInfo) As Integer
        Return RC.OK
    End Function

    Private Function ValidateStatusUpdate(ByVal rzStatus As Status, ByVal rzErr As ErrorInfo) As Integer
        Return RC.OK
    End Function

    ''' <summary>
    ''' Collects every reason not to delete: lifecycles using the status, valid links using it, and
    ''' items currently in it. Each adds a message and sets nRC to the Error severity value, and all
    ''' three checks run so every conflict is reported together. A failed item query returns
    ''' rzErr.RC, and there any code above OK counts as failure.
    ''' </summary>
    Private Function ValidateStatusDelete(ByVal rzStatus As Status, ByVal rzDataManager As CimeraDataManager, _
                                          ByVal rzCacheMsgs As CacheValidationMessages, ByVal rzErr As ErrorInfo) As Integer
        Dim nRC As Integer

        Dim zLifeCycles As LifeCycleCollection = mzCache.LifeCycles.GetAllLifeCyclesUsingStatus(rzStatus.ObjectID)
        If zLifeCycles.Count > 0 Then
            rzCacheMsgs.AddError("Status '" & rzStatus.Name & "' is in use by the following lifecycles." & _
                                 zLifeCycles.GetLifeCycleNames.ToString)
            nRC = CacheValidationMessages.HighestMessageSeverity.Error
        End If

        Dim zValidLinks As ValidLinkCollection = mzCache.ValidLinks.GetAllValidLinksUsingStatus(rzStatus.ObjectID)
        If zValidLinks.Count > 0 Then
            rzCacheMsgs.AddError("Status '" & rzStatus.Name & "' is in use by the following valid links." & _
                                 zValidLinks.GetValidLinkNames.ToString)
            nRC = CacheValidationMessages.HighestMessageSeverity.Error
        End If

        ' Has it been used at all
        Dim zqc As New QueryCondition("FLD:O$CISTATUS", QueryCondition.QueryOperator.In, rzStatus.ObjectID)
        Dim zCIQuery As New CIQuery(CIObject.CIObjectType.CIView, ge_CIDetail.NoDetail, ge_CIDetail.NoDetail, _
                                    ge_CIDetail.ObjectID, zqc, False, False, Nothing, False)
        Dim zCIs As LiveObjects = Nothing
        If CIControl.Query(rzDataManager.DBAccessor, zCIQuery, zCIs, Nothing, Nothing, Nothing, rzErr) > RC.OK Then
            Return rzErr.RC
        End If
        If 0 < zCIs.Count Then
            rzCacheMsgs.AddError("There are " & zCIs.Count & " items with a status of '" & rzStatus.Name & "'")
            nRC = CacheValidationMessages.HighestMessageSeverity.Error
        End If
        Return nRC
    End Function

#End Region

#Region "LifeCycle Validators"

    ''' <summary>
    ''' Lifecycles have no create or update rules here beyond the generic CacheValidation.
    ''' </summary>
    Private Function ValidateLifeCycleCreate(ByVal rzLifeCycle As LifeCycle, ByVal rzErr As ErrorInfo) As Integer
        Return RC.OK
    End Function

    Private Function ValidateLifeCycleUpdate(ByVal rzLifeCycle As LifeCycle, ByVal rzErr As ErrorInfo) As Integer
        Return RC.OK
    End Function

    ''' <summary>
    ''' Refuses deletion while any item type uses the lifecycle, listing those types by name; the
    ''' result is the Error severity value or the default.
    ''' </summary>
    Private Function ValidateLifeCycleDelete(ByVal rzLifeCycle As LifeCycle, _
                                             ByVal rzDataManager As CimeraDataManager, _
                                             ByVal rzCacheMsgs As CacheValidationMessages) As Integer
        Dim nRC As Integer
        Dim zItemTypes As ItemTypeCollection = mzCache.CITypes.GetItemTypesUsingLifeCycle(rzLifeCycle.ObjectID)
        If zItemTypes.Count > 0 Then
            rzCacheMsgs.AddError("Lifecycle '" & rzLifeCycle.Name & "' is in use by the following item types: " _
                                 & zItemTypes.GetNames.ToString)
            nRC = CacheValidationMessages.HighestMessageSeverity.Error
        End If
        Return nRC
    End Function

#End Region


#Region "Link Validators"

    ''' <summary>
    ''' Links have no create or update rules here beyond the generic CacheValidation.
    ''' </summary>
    Private Function ValidateLinkCreate(ByVal rzLink As Link, ByVal rzErr As ErrorInfo) As Integer
        Return RC.OK
    End Function

    Private Function ValidateLinkUpdate(ByVal rzLink As Link, ByVal rzErr As ErrorInfo) As Integer
        Return RC.OK
    End Function

    ''' <summary>
    ''' Refuses deletion while any valid link is defined on the link, listing those valid links;
    ''' item links themselves are not counted.
    ''' </summary>
    Private Function ValidateLinkDelete(ByVal rzLink As Link, ByVal rzDataManager As CimeraDataManager, _
                                        ByVal rzCacheMsgs As CacheValidationMessages) As Integer
        Dim nRC As Integer

        ' Has it been used in the definition of a valid link?
        Dim zValidLinks As ValidLinkCollection = mzCache.ValidLinks.GetAllValidLinksUsingLink(rzLink.ObjectID)
        If zValidLinks.Count > 0 Then
            rzCacheMsgs.AddError("Link '" & rzLink.Name & "' is referenced by the following valid links: " & _
                                 zValidLinks.GetValidLinkNames.ToString)
            nRC = CacheValidationMessages.HighestMessageSeverity.Error
        End If

        ' We do not check if the link is actually linking anything as the ValidLink 
        'should be in place by now to stop this
        Return nRC
    End Function

#End Region

#Region "ValidLink Validators"

    ''' <summary>
    ''' A new valid link has nothing to conflict with yet, so creation adds no rule beyond the
    ''' generic CacheValidation.
    ''' </summary>
    Private Function ValidateValidLinkCreate(ByVal rzValidLink As ValidLink, ByVal rzErr As ErrorInfo) As Integer
        Return RC.OK
    End Function

    ''' <summary>
    ''' Checks only the parts whose ValidLinkTypes differ from the cached link. Both parts feed one
    ''' list, and any entry there fails the update with CIS034, listing item types already linked
    ''' through this valid link that the new definition would exclude.
    ''' </summary>
    Private Function ValidateValidLinkUpdate(ByVal rzValidLink As ValidLink, ByVal rzDataManager As CimeraDataManager, _
                                             ByVal rzErr As ErrorInfo) As Integer
        ' What we want to do here is to ensure that there are no links between
        ' items that are valid according to the previous ValidLink properties
        ' and those resulting from the new ValidLink properties
        Dim zPreviousValidLink As ValidLink = mzCache.ValidLinks(rzValidLink.ObjectID)

        ' Place a list in place containing the item types that would be incompatible with the
        ' new valid links
        Dim nRC As Integer
        Dim zExistingLinkedTypes As New List(Of ItemTypeKey)

        ' Part1
        If Not rzValidLink.Part1.ValidLinkTypes.Equals(zPreviousValidLink.Part1.ValidLinkTypes) Then
            nRC = CheckValidLinkPartChange(rzValidLink, rzValidLink.Part1, rzDataManager, zExistingLinkedTypes, rzErr)
            If nRC > RC.OKWarn Then Return nRC
        End If

        ' Part2
        If rzValidLink.Part2 IsNot Nothing AndAlso
            Not rzValidLink.Part2.ValidLinkTypes.Equals(zPreviousValidLink.Part2.ValidLinkTypes) Then
            nRC = CheckValidLinkPartChange(rzValidLink, rzValidLink.Part2, rzDataManager, zExistingLinkedTypes, rzErr)
            If nRC > RC.OKWarn Then Return nRC
        End If

        If zExistingLinkedTypes.Count > 0 Then
            Return rzErr.AddError(CimeraServerError.CIS034(mzCache, rzValidLink, zExistingLinkedTypes))
        Else
            Return RC.OK
        End If

    End Function

    ''' <summary>
    ''' Builds the allowed keys from each criterion's type and its descendants, paired with the
    ''' criterion's object type, then reads the distinct type and object type of objects joined as
    ''' Obj1 on OLK rows for this valid link in the part's direction. Read keys that are not allowed
    ''' go into rzExistingLinkedTypes. Example: allowed {(A,CI)} and rows {(A,CI),(B,CI)} add
    ''' (B,CI).
    ''' </summary>
    Private Function CheckValidLinkPartChange(ByVal rzValidLink As ValidLink, ByVal rzPart As ValidLinkPart, _
                                              ByVal rzDataManager As CimeraDataManager, _
                                              ByVal rzExistingLinkedTypes As List(Of ItemTypeKey),
                                              ByVal rzErr As ErrorInfo) As Integer
        ' Places any existing linked types into rzExistingLinkedTypes
        ' Work out the descendent CI Types for this Part
        Dim zTypeKeys As New List(Of ItemTypeKey)
        For Each zVTC As ValidTypeCriteria In rzPart.ValidLinkTypes
            For Each strTypeID As String In mzCache.CITypes.GetDescendents(zVTC.CITypeID)
                Dim zItemTypeKey = New ItemTypeKey(strTypeID, zVTC.CIObjType)
                If Not zTypeKeys.Contains(zItemTypeKey) Then
                    zTypeKeys.Add(zItemTypeKey)
                End If
            Next
        Next

        ' Grab all the CI Types from OLK for the direction associated with rePart 
        ' that are in ValidLinks for the Relationship and direction (or vice versa)
        Dim strSQL As String = "SELECT DISTINCT objcitype,objtype FROM " & rzDataManager.DBAccessor.GetTableRef("OLK") & _
                               " LEFT JOIN " & rzDataManager.DBAccessor.GetTableRef("OBJVIEW") & _
                               " ON OLKObj1Id=Objid WHERE OLKVlkId='" & rzValidLink.ObjectID.Replace("'", "''") & "' AND "
        ' Part1 matches direction F or N, any other part R; the valid link ID above is embedded
        ' with single quotes doubled, as SQL string literals require.
        If rzPart Is rzValidLink.Part1 Then
            strSQL &= "(OLKDIR='F' OR OLKDir='N')"
        Else
            strSQL &= "OLKDIR='R'"
        End If
        Dim zDataReader As IDataReader = Nothing
        Dim nRC As Integer
        Try
            nRC = rzDataManager.DBAccessor.ExecuteQuery(strSQL, zDataReader, False, "CimeraDatabaseManager::ValidateValidLinkUpdate", rzErr)
            If nRC > RC.OKWarn Then Return nRC

            While zDataReader.Read
                ' Column 1 is read as a byte and cast to CIObject.CIObjectType, so the stored
                ' object type must be held as a byte value.
                Dim zItemTypeKey = New ItemTypeKey(zDataReader.GetString(0), CType(zDataReader.GetByte(1), CIObject.CIObjectType))
                If Not zTypeKeys.Contains(zItemTypeKey) Then
                    rzExistingLinkedTypes.Add(zItemTypeKey)
                End If
            End While
        Finally
            ' The reader is closed and disposed on every exit, including an exception from
            ' ExecuteQuery or Read.
            If zDataReader IsNot Nothing Then
                If Not zDataReader.IsClosed Then zDataReader.Close()
                zDataReader.Dispose()
            End If
        End Try
        Return RC.OK
    End Function

    ''' <summary>
    ''' Refused with CIS021, quoting the count, while any item link records this valid link in
    ''' OLKVLKID; only ObjectIDs are requested.
    ''' </summary>
    Private Function ValidateValidLinkDelete(ByVal rzValidLink As ValidLink, ByVal rzDataManager As CimeraDataManager, _
                                             ByVal rzErr As ErrorInfo) As Integer

        ' Check whether any CILinks have been made using this ValidLink
        Dim zQc As New QueryCondition("FLD:A$OLKVLKID", QueryCondition.QueryOperator.Equal, rzValidLink.ObjectID)
        Dim zLinkQuery As New CILinkQuery(ge_CILinkDetail.ObjectID, zQc, False, False)
        Dim zOLKs As LiveObjects = Nothing
        Dim nRC As Integer = CILinkControl.Query(rzDataManager.DBAccessor, zLinkQuery, zOLKs, Nothing, rzErr)
        If nRC > RC.OKWarn Then Return nRC

        If zOLKs.Count > 0 Then
            Return rzErr.AddError(CimeraServerError.CIS021(rzValidLink, zOLKs.Count))
        Else
            Return RC.OK
        End If
    End Function

#End Region

#Region "ItemType Validators"

    ''' <summary>
    ''' Create and update of an item type share one validation, so the rules below are identical for
    ''' both.
    ''' </summary>
    Private Function ValidateItemTypeCreate(ByVal rzItemType As ItemType, ByVal rzUser As User, _
                                            ByVal rzErr As ErrorInfo) As Integer
        Return ValidateItemTypeCreateUpdate(rzItemType, rzUser, rzErr)
    End Function

    Private Function ValidateItemTypeUpdate(ByVal rzItemType As ItemType, ByVal rzUser As User, _
                                            ByVal rzErr As ErrorInfo) As Integer
        Return ValidateItemTypeCreateUpdate(rzItemType, rzUser, rzErr)
    End Function

    ''' <summary>
    ''' Adds or replaces the candidate in a clone of the item type definitions rather than in
    ''' mzCache.CITypes. BuildAll must succeed (else CIS170); the candidate is validated against the
    ''' proposed set; then each existing descendant is revalidated in that set, adding CIS219 on
    ''' error or CIS218 on warning plus its messages, before returning rzErr.RC.
    ''' </summary>
    Private Function ValidateItemTypeCreateUpdate(ByVal rzItemType As ItemType, ByVal rzUser As User, _
                                                  ByVal rzErr As ErrorInfo) As Integer
        ' Validate that the new/updated item class definition is acceptable
        Dim zProposedItemTypesDefs As ItemTypes = mzCache.CITypes.Clone

        ' Does this create or replace an existing ItemType define?
        zProposedItemTypesDefs.AddReplace(rzItemType)

        ' Check the integrity of the new/updated cache
        Try
            zProposedItemTypesDefs.BuildAll()
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS170(rzItemType.Name, ex))
        End Try

        ' We need to validate the new or updated itemtype to check that it does not
        ' conflict with the parent type
        Dim zCacheMgs = New CacheValidationMessages(rzUser)
        ItemTypes.CacheValidation(mzCache, zProposedItemTypesDefs, rzItemType.ObjectID, zCacheMgs)
        If zCacheMgs.HighestSeverity <> CacheValidationMessages.HighestMessageSeverity.None Then
            zCacheMgs.WriteToErrorInfo(rzItemType, rzErr)
            If zCacheMgs.HighestSeverity = CacheValidationMessages.HighestMessageSeverity.Error Then
                Return rzErr.RC
            End If
        End If

        ' Recursively Decend every child from here and ensure that it is OK. 
        ' For every child we work through build the tree from the parent (but the parent
        ' is the proposed parent)
        For Each strItemTypeID As String In mzCache.CITypes.GetDescendentsExclusive(rzItemType.ObjectID)
            zCacheMgs = New CacheValidationMessages(rzUser)
            ItemTypes.CacheValidation(mzCache, zProposedItemTypesDefs, strItemTypeID, zCacheMgs)
            If zCacheMgs.HighestSeverity > CacheValidationMessages.HighestMessageSeverity.None Then
                If zCacheMgs.HighestSeverity = CacheValidationMessages.HighestMessageSeverity.Error Then
                    rzErr.AddError(CimeraServerError.CIS219(rzItemType, zProposedItemTypesDefs(strItemTypeID)))
                Else
                    rzErr.AddError(CimeraServerError.CIS218(rzItemType, zProposedItemTypesDefs(strItemTypeID)))
                End If
                zCacheMgs.WriteToErrorInfo(zProposedItemTypesDefs(strItemTypeID), rzErr)
            End If
        Next

        Return rzErr.RC
    End Function

    ''' <summary>
    ''' Collects conflicts in rzCacheMsgs and returns the highest severity set: child item types,
    ''' valid links that would be left with an empty part, and items or versions of the type counted
    ''' in CISVIEW. Example: a valid link whose Part1 lists only this type blocks the delete; one
    ''' whose parts keep other types after removal does not.
    ''' </summary>
    Private Function ValidateItemTypeDelete(ByRef rzItemType As ItemType, ByRef rzDataManager As CimeraDataManager, _
                                            ByRef rzCacheMsgs As CacheValidationMessages, ByRef rzErr As ErrorInfo) As Integer
        Dim nRC As Integer
        Dim nHighestSeverity As Integer

        ' Check that this type is not being used as the parent in any ItemType definitions
        ' Get the descendent's names for this item only
        Dim zDecendentTypeIds As KeyList = mzCache.CITypes.GetDescendentsExclusive(rzItemType.ObjectID)
        If zDecendentTypeIds.Count > 0 Then
            Dim zDecendentTypes As ItemTypeCollection = mzCache.CITypes.GetItemTypesFromItemTypeIDs(zDecendentTypeIds)
            rzCacheMsgs.AddError("Item Type '" & rzItemType.Name & "' is inherited by " & zDecendentTypeIds.Count & _
                                  " child Item Types.", vbCrLf & zDecendentTypes.GetNames.ToStringCRLFTAB)
            nHighestSeverity = CacheValidationMessages.HighestMessageSeverity.Error
        End If

        ' Check any valid links that reference this type
        Dim zValidLinks As ValidLinkCollection = mzCache.ValidLinks.GetAllValidLinksReferencingItemType(rzItemType.ObjectID)
        For Each zValidLink As ValidLink In zValidLinks
            Dim bItWouldBeLeftEmpty As Boolean = False
            Dim ztids1 As KeyList = zValidLink.Part1.ValidLinkTypes.GetAllItemTypeIDs
            ztids1.RemoveIfPresent(rzItemType.ObjectID)
            If ztids1.Count = 0 Then
                bItWouldBeLeftEmpty = True
            End If

            If Not bItWouldBeLeftEmpty AndAlso zValidLink.Part2 IsNot Nothing Then
                Dim ztids2 As KeyList = zValidLink.Part2.ValidLinkTypes.GetAllItemTypeIDs
                ztids2.RemoveIfPresent(rzItemType.ObjectID)
                If ztids2.Count = 0 Then
                    bItWouldBeLeftEmpty = True
                End If
            End If

            If bItWouldBeLeftEmpty Then
                rzCacheMsgs.AddError("Deleting Item Type would leave Valid Link '" & zValidLink.Name & " (" & _
                                     zValidLink.ObjectID & ") with an empty Part. Delete the Valid Link first if " & _
                                     "this is what is intended")
                nHighestSeverity = CacheValidationMessages.HighestMessageSeverity.Error
            End If
        Next

        ' Has it been used at all
        Dim strSQL As String = "SELECT COUNT(*) FROM " & rzDataManager.DBAccessor.GetTableRef("CISVIEW") & _
                               " WHERE CIType='" & rzItemType.ObjectID.Replace("'", "''") & "'"
        Dim zDataReader As IDataReader = Nothing
        Try
            nRC = rzDataManager.DBAccessor.ExecuteQuery(strSQL, zDataReader, False, "CimeraDatabaseManager::ValidateItemTypeDelete", rzErr)
            If nRC > RC.OKWarn Then Return nRC

            ' COUNT(*) returns exactly one row, so Read is called once and column 0 read without
            ' checking the result.
            zDataReader.Read()
            Dim nInUse As Integer = zDataReader.GetInt32(0)
            If nInUse > 0 Then
                rzCacheMsgs.AddError("There are " & nInUse & " Items/Versions with an Item Type of '" & rzItemType.Name & _
                                     "'. To find all Items of this Type run a query.")
                nHighestSeverity = CacheValidationMessages.HighestMessageSeverity.Error
            End If
        Finally
            If zDataReader IsNot Nothing Then
                If Not zDataReader.IsClosed Then
                    zDataReader.Close()
                End If
                zDataReader.Dispose()
            End If
        End Try
        Return nHighestSeverity

    End Function

#End Region

    ''' <summary>
    ''' Interface implementation that forwards to RAM with a new empty StringCollection as the
    ''' second argument; callers reach it through IProcessUpdateServerRequests.
    ''' </summary>
    Private Function CheckAccess(rzUserCreds As UserCredentials,
                                 rstrClass As String, rstrResource As String,
                                 ByRef reDesiredAccess As Common.ge_AccessLevel,
                                 ByRef reUserAccessGranted As Common.ge_AccessLevel,
                                 ByRef rzMatchingProfile As ResourceAccessProfile,
                                 ByRef rstrAccessMsg As String,
                                 rzErr As Common.ErrorInfo) As Integer _
                                 Implements IProcessUpdateServerRequests.CheckAccess
        Return mzRAM.CheckAccess(rzUserCreds, New StringCollection, rstrClass, rstrResource, reDesiredAccess, reUserAccessGranted,
                                     rzMatchingProfile, rstrAccessMsg, rzErr)
    End Function

    ''' <summary>
    ''' Called before an item type is deleted; buckets, reason types and valid links are handled in
    ''' that order, and the first failure stops the rest with earlier updates already made through
    ''' the data manager.
    ''' </summary>
    Private Function RemoveItemTypeReferences(ByVal rzDataManager As CimeraDataManager,
                                              ByVal rzItemType As ItemType,
                                              ByVal rzActivity As Activity,
                                              ByVal rzErr As Common.ErrorInfo) As Integer
        Dim nRC As Integer

        ' Remove any references to this item type. Bucket-Item Assignments are updated.
        ' Update Reason types. Delete Valid Links that reference the item type.
        nRC = RemoveItemTypeReferences_Buckets(rzDataManager, rzItemType, rzActivity, rzErr)
        If nRC > RC.OKWarn Then Return nRC

        nRC = RemoveItemTypeReferences_Reason(rzDataManager, rzItemType, rzActivity, rzErr)
        If nRC > RC.OKWarn Then Return nRC

        nRC = RemoveItemTypeReferences_ValidLink(rzDataManager, rzItemType, rzActivity, rzErr)
        If nRC > RC.OKWarn Then Return nRC

        Return RC.OK
    End Function

    ''' <summary>
    ''' Each bucket that allows the type has it removed from ValidItemTypes and is saved through the
    ''' data manager under the delete's activity.
    ''' </summary>
    Private Function RemoveItemTypeReferences_Buckets(ByVal rzDataManager As CimeraDataManager,
                                                      ByVal rzItemType As ItemType,
                                                      ByVal rzActivity As Activity,
                                                      ByVal rzErr As Common.ErrorInfo) As Integer
        ' Remove any bucket assignment references to this item type. 
        Dim nRC As Integer
        Dim zBuckets As BucketCollection = mzCache.Buckets.GetAllBucketsForType(rzItemType.ObjectID)
        For Each zBucket As Bucket In zBuckets
            zBucket.ValidItemTypes.Remove(rzItemType.ObjectID)
            nRC = rzDataManager.UpdateCacheObject(zBucket, rzActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC
        Next
        Return RC.OK
    End Function

    ''' <summary>
    ''' Each item type that accepts this type as a reason has it removed from ReasonTypeObjectIDs
    ''' and is saved under the same activity.
    ''' </summary>
    Private Function RemoveItemTypeReferences_Reason(ByVal rzDataManager As CimeraDataManager,
                                                     ByVal rzItemType As ItemType,
                                                     ByVal rzActivity As Activity,
                                                     ByVal rzErr As Common.ErrorInfo) As Integer
        ' Remove any reason ItemType references 
        Dim nRC As Integer
        Dim zItemTypes As ItemTypeCollection = mzCache.CITypes.GetItemTypesUsingItemTypeAsReason(rzItemType.ObjectID)
        For Each zItemType As ItemType In zItemTypes
            zItemType.ReasonTypeObjectIDs.Remove(rzItemType.ObjectID)
            nRC = rzDataManager.UpdateCacheObject(zItemType, rzActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC
        Next
        Return RC.OK
    End Function

    ''' <summary>
    ''' Removes criteria referencing the type from both parts of each valid link and saves it;
    ''' ValidateItemTypeDelete has already refused the delete if this would empty a part.
    ''' </summary>
    Private Function RemoveItemTypeReferences_ValidLink(ByVal rzDataManager As CimeraDataManager,
                                                        ByVal rzItemType As ItemType,
                                                        ByVal rzActivity As Activity,
                                                        ByVal rzErr As Common.ErrorInfo) As Integer
        ' Remove any valid link references
        Dim nRC As Integer
        Dim zValidLinks As ValidLinkCollection = mzCache.ValidLinks.GetAllValidLinksReferencingItemType(rzItemType.ObjectID)
        For Each zValidLink As ValidLink In zValidLinks
            zValidLink.Part1.ValidLinkTypes.RemoveValidTypeCriteriaReferencingItemType(rzItemType.ObjectID)
            If zValidLink.Part2 IsNot Nothing Then
                zValidLink.Part2.ValidLinkTypes.RemoveValidTypeCriteriaReferencingItemType(rzItemType.ObjectID)
            End If

            nRC = rzDataManager.UpdateCacheObject(zValidLink, rzActivity, rzErr)
            If nRC > RC.OKWarn Then Return nRC
        Next
        Return RC.OK
    End Function

    ''' <summary>
    ''' Visits every raw item type and works on a copy rebuilt from its serialised form. It checks
    ''' the CI form display items under the non-version key and, for versionable types, the version
    ''' display items under the version key, and saves the copy only when something changed.
    ''' </summary>
    Private Function EnsureValidLinkDisplayItemsAreCorrect(ByVal rzDataManager As CimeraDataManager,
                                                           ByVal rzValidLink As ValidLink,
                                                           ByVal rzRequiredDisplayItems As RequiredValidLinkDisplayItems,
                                                           ByVal rzActivity As Activity,
                                                           ByVal rzErr As Common.ErrorInfo) As Integer
        ' We need to check that all ItemType Form Display Items have the 
        ' correct ValidLink Display Items (including Section)
        ' This should not need to occur if the field definitions are correct 
        Dim nRC As Integer
        For Each zItemType As ItemType In mzCache.CITypes.RawItemTypes
            Dim zClonedItemType As New ItemType(zItemType.SerializeObject)
            Dim bHasBeenChanged = CheckAndUpdateItemTypeForValidLinkFdis(rzValidLink, New ItemTypeKey(zClonedItemType.ObjectID, False).ToString,
                                    zClonedItemType.CIDisplayItems, rzRequiredDisplayItems)
            If zClonedItemType.IsVersionable Then
                ' Or, not OrElse, so the version check runs even when the CI check has already
                ' reported a change.
                bHasBeenChanged = bHasBeenChanged Or
                    CheckAndUpdateItemTypeForValidLinkFdis(rzValidLink, New ItemTypeKey(zClonedItemType.ObjectID, True).ToString,
                                    zClonedItemType.CIVDisplayItems, rzRequiredDisplayItems)
            End If
            If bHasBeenChanged Then
                nRC = rzDataManager.UpdateCacheObject(zClonedItemType, rzActivity, rzErr)
                If nRC > RC.OKWarn Then Return nRC
            End If
        Next

        Return RC.OK
    End Function

    ''' <summary>
    ''' For Bidirectional and SetParent links, each Part1 type requires a Forward display item and
    ''' each Part2 type a Reverse one; any other link type gives only Part1 types a Within display
    ''' item. Example: a Bidirectional link with Part1 {A} and Part2 {B} yields A -&gt; [Forward
    ''' key] and B -&gt; [Reverse key].
    ''' </summary>
    Private Function BuildListOfValidLinkDisplayItemRequirements(ByVal rzValidLink As ValidLink) _
                                                                 As RequiredValidLinkDisplayItems
        Dim zReqDisplayItems As New RequiredValidLinkDisplayItems
        Select Case rzValidLink.Type
            Case ValidLink.LinkType.Bidirectional, ValidLink.LinkType.SetParent
                ' Carry out normal determination of the required display items
                For Each zValidTypeCriteria As ValidTypeCriteria In rzValidLink.Part1.ValidLinkTypes
                    zReqDisplayItems.Add(New ItemTypeKey(zValidTypeCriteria.CITypeID, zValidTypeCriteria.CIObjType).ToString,
                                         New ValidLinkKey(rzValidLink.ObjectID, ValidLink.Direction.Forward).ToString)

                Next
                For Each zValidTypeCriteria As ValidTypeCriteria In rzValidLink.Part2.ValidLinkTypes
                    zReqDisplayItems.Add(New ItemTypeKey(zValidTypeCriteria.CITypeID, zValidTypeCriteria.CIObjType).ToString,
                                         New ValidLinkKey(rzValidLink.ObjectID, ValidLink.Direction.Reverse).ToString)
                Next
            Case Else
                ' This is a Setting Parent Link Only. So only specify (and display) the parent relationship (Within)
                ' The child relationship is specified automatically when the Parent is created/updated
                For Each zValidTypeCriteria As ValidTypeCriteria In rzValidLink.Part1.ValidLinkTypes
                    zReqDisplayItems.Add(New ItemTypeKey(zValidTypeCriteria.CITypeID, zValidTypeCriteria.CIObjType).ToString,
                                         New ValidLinkKey(rzValidLink.ObjectID, ValidLink.Direction.Within).ToString)
                Next
        End Select
        Return zReqDisplayItems
    End Function

    ''' <summary>
    ''' Makes the collection hold exactly the required display items for this valid link: missing
    ''' ones are added, and present ones of this link that are no longer required are removed.
    ''' Display items for other valid links are left alone. Returns True when the collection
    ''' changed.
    ''' </summary>
    Private Function CheckAndUpdateItemTypeForValidLinkFdis(ByVal rzValidLink As ValidLink,
                                                            ByVal rstrItemTypeKey As String,
                                                            ByVal rzFdis As FormDisplayItemCollection,
                                                            ByVal rzRequiredDisplayItems As RequiredValidLinkDisplayItems) As Boolean
        ' Determine if the current Item Classes ValidLink (and Section) Form Display Items (Fdis) requires updating. 
        ' This means correctly labelling all ValidLink (and Section Fdis)
        Dim bHasBeenChanged As Boolean = False
        ' With no entry for the key, the required list is empty, so every display item of this
        ' valid link on that form is removed below.
        Dim ValidLinkFdisRequired As List(Of String) = Nothing
        If rzRequiredDisplayItems.ContainsKey(rstrItemTypeKey) Then
            ValidLinkFdisRequired = rzRequiredDisplayItems(rstrItemTypeKey)

        Else
            ' There is no requirement for a display item for this current item type/validlink combination. 
            ValidLinkFdisRequired = New List(Of String)
        End If

        ' Check that we have the correct Form Display Items in place for this ItemType/CIType/Stage combination
        ' If not, add them or delete them
        ' Grab the valid linkId's that are in the database already
        Dim ValidLinkFdisArePresent As New List(Of String)
        For Each zField As FormDisplayItem In rzFdis
            If zField.DisplaysAValidLink Then
                ValidLinkFdisArePresent.Add(zField.ObjectID)
            End If
        Next

        ' See if those in the database are required
        ' Add any missing in the database
        For Each strLinkdisplayItemObjID As String In ValidLinkFdisRequired
            If Not ValidLinkFdisArePresent.Contains(strLinkdisplayItemObjID) Then
                ' We need to add to DB
                Dim zFormDisplayItem As FormDisplayItem = FormDisplayItem.NewSkeleton(strLinkdisplayItemObjID)
                ' New display items go on the "TAB:$GENERAL" section, labelled with the link's
                ' text for the key's direction.
                zFormDisplayItem.SectionID = "TAB:$GENERAL"

                ' Determine the Label Text for this Link field
                Dim zValidLinkKey As New ValidLinkKey(strLinkdisplayItemObjID)
                zFormDisplayItem.LabelText = mzCache.Links(rzValidLink.LinkObjectID).GetLinkText(zValidLinkKey.Direction)

                ' Determine the height and min/max link counts for this Fdi from the part
                ' it represents
                Dim zPart As ValidLinkPart = rzValidLink.SourcePart(zValidLinkKey.Direction)
                ' Height is MaxLinks capped at 5, or 5 when MaxLinks is 0 or less, then raised to
                ' MinLinks. Examples: max 3, min 0 gives 3; max 10, min 2 gives 5; max 0, min 7
                ' gives 7.
                If zPart.MaxLinks > 0 Then
                    zFormDisplayItem.ControlHeight = Math.Min(zPart.MaxLinks, 5)
                Else
                    zFormDisplayItem.ControlHeight = 5
                End If
                zFormDisplayItem.ControlHeight = Math.Max(zFormDisplayItem.ControlHeight, zPart.MinLinks)

                rzFdis.Add(zFormDisplayItem)
                bHasBeenChanged = True
            End If
        Next

        ' If any display items need to be removed take this opportunity to remove them
        For Each strFdiObjID As String In ValidLinkFdisArePresent
            ' Only display items whose ValidLinkKey Id is this valid link are candidates for
            ' removal.
            If New ValidLinkKey(strFdiObjID).Id = rzValidLink.ObjectID Then
                ' Is this field still required?
                If Not ValidLinkFdisRequired.Contains(strFdiObjID) Then
                    rzFdis.Remove(strFdiObjID)
                    bHasBeenChanged = True
                End If
            End If
        Next

        Return bHasBeenChanged
    End Function

#End Region
#End Region

End Class
