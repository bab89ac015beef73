''' <summary>
''' Holds a full-text search result reference together with its hit and page counts. For remote
''' results, a background thread calls KeepAlive on the reference every 30 seconds so its remoting
''' lease keeps being renewed. Dispose clears the shared flag and interrupts the thread's sleep so
''' the loop ends. A failed KeepAlive call also ends the loop.
''' </summary>
Public Class FullTextSearchResults
  Implements IDisposable

#Region " Member Variables "

  Private mzResults As FullTextSearchResultsRef
  Private mintHitCount As Integer
  Private mintPageCount As Integer

  Private mblnKeepResultsAlive As Boolean
  Private mzKeepAliveThread As System.Threading.Thread

#End Region

#Region " Constructor "

  Public Sub New(ByVal rzResults As FullTextSearchResultsRef, ByVal rintHitCount As Integer, _
    ByVal rintPageCount As Integer, ByVal rblnIsRemote As Boolean)

    mzResults = rzResults
    mintHitCount = rintHitCount
    mintPageCount = rintPageCount

    ' Local results get no thread, so Dispose returns early for them.
    If rblnIsRemote = True Then

      mzKeepAliveThread = New System.Threading.Thread( _
        New System.Threading.ThreadStart(AddressOf KeepResultsAlive))
      mzKeepAliveThread.IsBackground = True

      ' Set before Start so the loop's first check already sees True.
      mblnKeepResultsAlive = True

      mzKeepAliveThread.Start()
    End If

  End Sub

#End Region

#Region " Properties "

  Public ReadOnly Property ResultsRef() As FullTextSearchResultsRef
    Get
      Return mzResults
    End Get
  End Property

  Public ReadOnly Property HitCount() As Integer
    Get
      Return mintHitCount
    End Get
  End Property

  Public ReadOnly Property PageCount() As Integer
    Get
      Return mintPageCount
    End Get
  End Property

#End Region

#Region " IDisposable "

  Public Sub Dispose() Implements IDisposable.Dispose

    If mzKeepAliveThread Is Nothing Then Exit Sub

    mblnKeepResultsAlive = False
    ' Wakes the thread from its 30-second sleep, so it rechecks the flag and exits at once.
    mzKeepAliveThread.Interrupt()

  End Sub

  Public Sub KeepResultsAlive()

    While mblnKeepResultsAlive
      Try
        mzResults.KeepAlive()
      Catch ex As Exception
        ' Any failure, such as an expired or unreachable object, stops pinging for good.
        Exit While
      End Try

      Try
        ' Thirty seconds is half the 60-second lease, so each call renews the lease before it
        ' lapses.
        System.Threading.Thread.Sleep(30000)
      Catch ex As System.Threading.ThreadInterruptedException
        ' NOTHING
      End Try

    End While

  End Sub

#End Region

End Class

Public MustInherit Class FullTextSearchResultsRef
  Inherits MarshalByRefObject

#Region " Other "

  ''' <summary>
  ''' The body is empty because the remote call itself renews the lease.
  ''' </summary>
  Public Sub KeepAlive()
    ' IF CALLING REMOTELY THEN THE TIME ON THE CLIENT IS RENEWED HERE
  End Sub

  Public Overrides Function InitializeLifetimeService() As Object
    Dim lease As System.Runtime.Remoting.Lifetime.ILease = CType(MyBase.InitializeLifetimeService(), System.Runtime.Remoting.Lifetime.ILease)

    ' Lease times can only be changed while the lease is still in its initial state.
    If lease.CurrentState = System.Runtime.Remoting.Lifetime.LeaseState.Initial Then
      lease.InitialLeaseTime = TimeSpan.FromSeconds(60)
      lease.RenewOnCallTime = TimeSpan.FromSeconds(60)
    End If

    Return lease
  End Function

#End Region

End Class
