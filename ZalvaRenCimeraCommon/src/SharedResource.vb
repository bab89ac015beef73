Imports System.Threading

Public Class SharedResourceException
  Inherits Exception

  Public Sub New(ByVal rstrMsg As String)
    MyBase.New(rstrMsg)
  End Sub

End Class


''' <summary>
''' Grants locks on one named resource: either many shared holders or one exclusive holder.
''' Requests that must wait are queued in arrival order.
''' </summary>
Public Class SharedResource
  Private mstrResourceName As String
  Private mintResourceAccessLock As Integer
  Private mzResourceQ As Queue
  Private meCurrentAccess As SharedResourceRequest.ResourceAccess
  Private mzActiveLocks As Hashtable

  Public Sub New(ByVal rstrResourceName As String)
    mstrResourceName = rstrResourceName
    mintResourceAccessLock = 0
    mzResourceQ = New Queue
    mzActiveLocks = New Hashtable
  End Sub

  Public Function Enqueue(ByVal rzResourceRequest As SharedResourceRequest) As SharedResourceLock
    Dim lbEnqueued As Boolean
    Dim lintLockThread As Integer

    lbEnqueued = False

    ' The spin lock holds the owner thread's hash code; 0 means free.
    lintLockThread = Thread.CurrentThread.GetHashCode

    ' The lock object is created up front and returned even for a queued request, once its
    ' thread has been woken.
    Enqueue = New SharedResourceLock(Me, rzResourceRequest)
    '
    ' Get resource access lock
    While mintResourceAccessLock <> lintLockThread
      ' Busy-waits until this thread swaps its id into the free (0) slot.
      Interlocked.CompareExchange(mintResourceAccessLock, lintLockThread, 0)
    End While
    Try
      '
      ' Get resource access lock for the exclusive use of this thread(SharedResourceRequest.Thread)
      If mzActiveLocks.Count = 0 OrElse _
         (rzResourceRequest.Access = SharedResourceRequest.ResourceAccess.eShared AndAlso _
          meCurrentAccess = SharedResourceRequest.ResourceAccess.eShared) Then
        '
        ' There is no currently active lock
        ' or both the new request and the currently active lock's access is shared
        ' Reaching this point gives mzRequest.Thread shared or exclusive access to the resource
        ' Add it to the resource's mzActiveLocks
        meCurrentAccess = rzResourceRequest.Access
        mzActiveLocks.Add(Enqueue.LockID, Enqueue)
      Else
        '
        ' The currently active lock's access is exclusive or the new request is exclusive
        ' Enqueue the request
        mzResourceQ.Enqueue(Enqueue)
        ' The flag is set under the spin lock, but the sleep happens after the spin lock is
        ' released, because Dequeue needs that lock to wake this thread.
        lbEnqueued = True
      End If
    Finally
      '
      ' Release the resource's mintResourceAccessLock
      mintResourceAccessLock = 0
    End Try

    If lbEnqueued Then
      ' The wake-up is Thread.Interrupt from Dequeue, so Request.Thread must be the calling
      ' thread. An interrupt that arrives before Sleep starts makes Sleep throw at once, so no
      ' wake-up is lost.
      Try
        'Go to sleep. I will be interrupted some time to wake me up (Dequeue)
        'Until that time, let's others run
        Thread.Sleep(System.Threading.Timeout.Infinite)
      Catch ex As System.Threading.ThreadInterruptedException
      End Try
    End If
  End Function

  Public Sub Dequeue(ByVal rstrLockID As String)
    Dim lintLockThread As Integer

    lintLockThread = Thread.CurrentThread.GetHashCode

    '
    ' Get resource access lock
    While mintResourceAccessLock <> lintLockThread
      Interlocked.CompareExchange(mintResourceAccessLock, lintLockThread, 0)
    End While

    Try
      If Not mzActiveLocks.ContainsKey(rstrLockID) Then
        ' An unknown or already released id throws. The Finally block still frees the spin lock.
        Throw New SharedResourceException("DeQueue of lock(" & rstrLockID & ") from resource(" & mstrResourceName & ") failed. No lock was found")

      Else
        mzActiveLocks.Remove(rstrLockID)
        ' Queued requests are granted only after the last active lock is gone.
        If mzActiveLocks.Count = 0 AndAlso _
           mzResourceQ.Count > 0 Then
          Dim lzSharedResourceLock As SharedResourceLock

          lzSharedResourceLock = CType(mzResourceQ.Dequeue, SharedResourceLock)
          meCurrentAccess = lzSharedResourceLock.Request.Access
          mzActiveLocks.Add(lzSharedResourceLock.LockID, lzSharedResourceLock)
          ' The lock is added to the active locks before its thread is interrupted, so it holds
          ' access as soon as it wakes.
          lzSharedResourceLock.Request.Thread.Interrupt()

          ' After granting a shared request, every shared request at the head of the queue is
          ' granted too, stopping at the first exclusive one. For a queue S,S,X,S, two shared
          ' locks are granted and X and the last S keep waiting.
          If meCurrentAccess = SharedResourceRequest.ResourceAccess.eShared Then
            While mzResourceQ.Count > 0 AndAlso _
              CType(mzResourceQ.Peek, SharedResourceLock).Request.Access = SharedResourceRequest.ResourceAccess.eShared
              lzSharedResourceLock = CType(mzResourceQ.Dequeue, SharedResourceLock)
              mzActiveLocks.Add(lzSharedResourceLock.LockID, lzSharedResourceLock)
              lzSharedResourceLock.Request.Thread.Interrupt()
            End While
          End If
        End If
      End If
    Finally
      '
      ' Release the resource's mintResourceAccessLock
      mintResourceAccessLock = 0
    End Try
  End Sub

End Class


Public Class SharedResourceLock
  Private mzSharedResource As SharedResource
  Private mzRequest As SharedResourceRequest
  Private mstrLockID As String

  Public Sub New(ByVal rzSharedResource As SharedResource, ByVal rzRequest As SharedResourceRequest)
    mzSharedResource = rzSharedResource
    mzRequest = rzRequest
    ' The upper-case GUID is the key in the resource's active-lock table.
    mstrLockID = Guid.NewGuid.ToString.ToUpper
  End Sub

  Public ReadOnly Property LockID() As String
    Get
      Return mstrLockID
    End Get
  End Property

  Public ReadOnly Property Request() As SharedResourceRequest
    Get
      Return mzRequest
    End Get
  End Property

  Public Sub Release()

    ' A second Release does nothing because the id has been cleared.
    If mstrLockID <> "" Then
      mzSharedResource.Dequeue(mstrLockID)
    End If

    mzSharedResource = Nothing
    mstrLockID = ""

  End Sub

End Class


Public Class SharedResourceRequest
  Private mstrResourceName As String
  Private mThread As Thread
  Private meAccess As ResourceAccess

  Public Enum ResourceAccess
    ' Aliases are ordered so that ToString still returns the original member names under Mono.
    [Shared] = eShared
    DBManagerReadLock = eShared
    eShared = 1
    eExclusive = 2
    Exclusive = eExclusive
  End Enum

  Public Sub New(ByVal rstrResourceName As String, ByVal rzThread As Thread, ByVal reAccess As ResourceAccess)
    mstrResourceName = rstrResourceName
    mThread = rzThread
    meAccess = reAccess
  End Sub

  Public ReadOnly Property ResourceName() As String
    Get
      Return mstrResourceName
    End Get
  End Property

  Public ReadOnly Property Thread() As Thread
    Get
      Return mThread
    End Get
  End Property

  Public ReadOnly Property Access() As ResourceAccess
    Get
      Return meAccess
    End Get
  End Property

End Class
