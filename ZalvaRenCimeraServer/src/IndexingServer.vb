' A WCF service that starts one indexing manager for each indexed database listed by a local
' update server, and reports status for each database. Start builds the manager collection that
' Stop walks and GetSystemInfo looks up by database id. The shared status field moves to Started
' only when Start's errors stay at return code 4 or below, and goes back to Stopped in Stop.
' Errors build up in ErrorInfo objects whose return codes the methods pass back.
Option Explicit On

Imports System.ServiceModel
Imports ZalvaRen.Cimera.Common

''' <summary>
''' Single instance mode means one object serves every call, so the status and manager fields are
''' shared by all clients.
''' </summary>
<ServiceBehaviorAttribute(InstanceContextMode:=InstanceContextMode.Single)> _
Public Class IndexingServer
    Implements IIndexingServer

#Region "Attributes"

    Private mzLocalUpdateServer As IUpdateServer
    Private mblnUseWindowsAuthentication As Boolean
    Private mzIndexingServerConfig As IndexingServerConfiguration
    Private mzIndexingManagers As CimeraIndexingManagerCollection
    Private meStatus As CimeraServiceStatus
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Stores only the authentication flag; the service begins in the Stopped state.
    ''' </summary>
    Public Sub New(ByVal rblnUseWindowsAuthentication As Boolean)
        mblnUseWindowsAuthentication = rblnUseWindowsAuthentication
        meStatus = CimeraServiceStatus.Stopped
    End Sub
    ''' <summary>
    ''' Chains to the Boolean constructor so the status is also set to Stopped, with Windows
    ''' authentication off.
    ''' </summary>
    Public Sub New(ByVal rzLocalUpdateServer As IUpdateServer)
        Me.New(False)
        mzLocalUpdateServer = rzLocalUpdateServer
    End Sub
#End Region
#Region "Public Methods"
    ''' <summary>
    ''' Starts an Indexing Manager for each indexed database that the Update Server runs, and keeps
    ''' it for Stop. The managers' errors go into rzErr; if one fails, the Indexing Server fails.
    ''' </summary>
    Public Function Start(ByRef rzErr As ErrorInfo) As Integer
        ' A local ErrorInfo keeps this call's errors apart, so the RC test below sees only
        ' start-up errors before they are merged into rzErr.
        Dim lzStartErr As New ErrorInfo
        Try
            ' A new collection is made on each Start, replacing any managers from an earlier call.
            mzIndexingManagers = New CimeraIndexingManagerCollection
            Dim lzCimeraDbs As CimeraDbCollection = Nothing
            mzLocalUpdateServer.GetDBList(lzCimeraDbs, "", lzStartErr)
            For Each lzCimeraDb As CimeraDb In lzCimeraDbs
                If lzCimeraDb.IsIndexed Then
                    Dim lzIndexingManager As New CimeraIndexingManager(lzCimeraDb)
                    ' The manager is added before it starts, so Stop still reaches it if its own
                    ' start reports an error.
                    mzIndexingManagers.Add(lzIndexingManager)
                    lzIndexingManager.Start(lzStartErr)
                End If
            Next
            ' A return code above 4, such as 8, ends with CIS192 and leaves the status unchanged;
            ' 4 or less counts as started.
            If lzStartErr.RC > 4 Then Return lzStartErr.AddError(CimeraServerError.CIS192())
            meStatus = CimeraServiceStatus.Started
            Return lzStartErr.AddError(CimeraServerError.CIS191())
        Catch lzEx As Exception
            lzStartErr.AddError(CimeraServerError.CIS001(lzEx))
            Return lzStartErr.AddError(CimeraServerError.CIS192())
        Finally
            ' Runs on every path, including both returns and the exception branch, so the caller
            ' always gets the start-up errors.
            rzErr.AddError(lzStartErr)
        End Try
    End Function
    Public Function [Stop](ByRef rzErr As ErrorInfo) As Integer
        Try
            '   Stop all the Indexing Managers
            For Each lzIndexingManager As CimeraIndexingManager In mzIndexingManagers
                ' Every manager adds its errors to the same rzErr, so the final return code
                ' reflects all of them.
                lzIndexingManager.Stop(rzErr)
            Next
            meStatus = CimeraServiceStatus.Stopped
            Return rzErr.AddError(CimeraServerError.CIS193())
        Catch lzEx As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(lzEx))
        End Try
    End Function
    Private Function GetStatus() As CimeraServiceStatus Implements IIndexingServer.GetStatus
        Return meStatus
    End Function
#End Region
#Region "Public Properties"
    Private ReadOnly Property IndexingServerConfig As IndexingServerConfiguration
        Get
            Return mzIndexingServerConfig
        End Get
    End Property
#End Region
#Region " IIndexingServer Implementations "
    ''' <summary>
    ''' rzSystemInfo must already exist because only its members are set. The function returns 0
    ''' unless there is no Indexing Manager for rstrDBID.
    ''' </summary>
    Private Function GetSystemInfo(ByVal rstrDBID As String, ByRef rzSystemInfo As CimeraSystemInfo, ByRef rzErr As ErrorInfo) As Integer Implements IIndexingServer.GetSystemInfo
        '   Start by assigning the common data
        ' The collection's Item throws for an unknown key, so the key is checked first.
        If Not mzIndexingManagers.Exists(rstrDBID) Then
            Return rzErr.AddError(CimeraServerError.CIS001(New System.ArgumentException("There is no Indexing Manager for database id " & rstrDBID)))
        End If
        ' Safe to index here because Exists has just confirmed the key.
        Dim lzIndexingManager As CimeraIndexingManager = mzIndexingManagers.Item(rstrDBID)
        rzSystemInfo.IndexingManagerConfig = lzIndexingManager.IndexingManagerConfig
        rzSystemInfo.IndexingManagerStatus = lzIndexingManager.Status
        If lzIndexingManager.Log Is Nothing Then
            rzSystemInfo.IndexingManagerLogRecentHistory = "There is no Indexing Manager Log"
        Else
            rzSystemInfo.IndexingManagerLogRecentHistory = lzIndexingManager.Log.GetRecentHistory()
        End If
        If lzIndexingManager.EmailLog Is Nothing Then
            rzSystemInfo.IndexingManagerEmailLogRecentHistory = "There is no Indexing Manager Email Log"
        Else
            rzSystemInfo.IndexingManagerEmailLogRecentHistory = lzIndexingManager.EmailLog.GetRecentHistory()
        End If
        rzSystemInfo.IndexingServerConfig = IndexingServerConfig
        ' The server-wide fields are the same for every database id, unlike the manager fields
        ' above.
        rzSystemInfo.IndexingServerStatus = GetStatus()
        Return 0
    End Function
#End Region
End Class
