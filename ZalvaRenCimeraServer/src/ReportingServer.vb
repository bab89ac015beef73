' Runs as one shared WCF service instance that starts a reporting manager for each database with
' reporting enabled, using the database list from the local update server. It then answers status
' and system-info queries against those managers. Start builds the manager collection that Stop,
' GetReportingManagerStatus and GetSystemInfo read later, so Start must run first. The server
' status becomes Started only when the errors collected while starting all managers stay at code 4
' or below, and Stop sets it back to Stopped. The file also holds the queue entry type that pairs
' a reporting queue action with an object.
Imports System.ServiceModel
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.ServerInterface

''' <summary>
''' Single instance mode means one object serves every call, so the manager collection and status
''' persist between calls.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)> _
Public Class ReportingServer
    Implements IReportingServer

    ''' <summary>
    ''' Set only by the update-server constructor; Start calls GetDBList on it.
    ''' </summary>
    Private mzLocalUpdateServer As IUpdateServer
    Private mblnUseWindowsAuthentication As Boolean
    Private mzReportingServerConfig As ReportingServerConfiguration

    Private mzReportingManagers As CimeraReportingManagerCollection
    Private meStatus As CimeraServiceStatus


    Public Sub New(ByVal rblnUseWindowsAuthentication As Boolean)
        mblnUseWindowsAuthentication = rblnUseWindowsAuthentication
        meStatus = CimeraServiceStatus.Stopped
    End Sub

    Public Sub New(ByVal rzLocalUpdateServer As IUpdateServer)
        ' Chains to the Boolean constructor with False, so the status starts as Stopped.
        MyClass.New(False)
        mzLocalUpdateServer = rzLocalUpdateServer
    End Sub

    Private Function Test() As String Implements IReportingServer.Test
        Return "TEST OK"
    End Function


    ''' <summary>
    ''' Starts a Reporting Manager for each database with a reporting database that the Update
    ''' Server runs, and keeps it for Stop. The managers' errors go into rzErr; if one fails, the
    ''' Reporting Server fails.
    ''' </summary>
    Public Function Start(ByRef rzErr As ZalvaRen.Cimera.Common.ErrorInfo) As Integer
        ' A separate ErrorInfo gathers only this run's errors, so the code check below is not
        ' affected by errors already in the caller's rzErr.
        Dim zStartErr As New ZalvaRen.Cimera.Common.ErrorInfo
        Try
            ' A new collection replaces any collection from an earlier Start.
            mzReportingManagers = New CimeraReportingManagerCollection
            Dim zCimeraDbs As CimeraDbCollection = Nothing
            mzLocalUpdateServer.GetDBList(zCimeraDbs, "", zStartErr)
            For Each zCimeraDb As CimeraDb In zCimeraDbs
                If zCimeraDb.IsReportingDbEnabled Then
                    Dim zMgr As New CimeraReportingManager(zCimeraDb)
                    mzReportingManagers.Add(zMgr)
                    ' The manager is added before it starts, so Stop still reaches it if its start
                    ' reports an error.
                    zMgr.Start(zStartErr)
                End If
            Next
            ' A code above 4 counts as failure: CIS032 is returned and the status keeps its old
            ' value.
            If zStartErr.RC > 4 Then Return zStartErr.AddError(CimeraServerError.CIS032())
            meStatus = CimeraServiceStatus.Started
            Return zStartErr.AddError(CimeraServerError.CIS031())
        Catch ex As Exception
            zStartErr.AddError(CimeraServerError.CIS001(ex))
            Return zStartErr.AddError(CimeraServerError.CIS032())
        Finally
            ' The Finally block runs after the return value is computed, so the caller gets every
            ' collected error on success, failure or exception.
            rzErr.AddError(zStartErr)
        End Try
    End Function

    ''' <summary>
    ''' Stops each manager in turn with the caller's ErrorInfo, then marks the server Stopped. An
    ''' exception skips the remaining managers, leaves the status unchanged and returns the CIS001
    ''' code.
    ''' </summary>
    Public Function [Stop](ByRef rzErr As ZalvaRen.Cimera.Common.ErrorInfo) As Integer
        Try

            For Each zMgr As CimeraReportingManager In mzReportingManagers
                zMgr.Stop(rzErr)
            Next

            meStatus = CimeraServiceStatus.Stopped
            Return rzErr.AddError(CimeraServerError.CIS033())
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    Private Function GetStatus() As CimeraServiceStatus Implements IReportingServer.GetStatus
        Return meStatus
    End Function

    Private Function GetReportingManagerStatus(ByVal rstrDBID As String, ByRef reStatus As CimeraServiceStatus, ByRef rzErr As ZalvaRen.Cimera.Common.ErrorInfo) As Integer Implements IReportingServer.GetReportingManagerStatus
        Try
            ' When the server is not Started, the answer is Stopped and the collection is not
            ' read, because it may not exist before the first Start.
            If MyClass.GetStatus <> CimeraServiceStatus.Started Then
                reStatus = CimeraServiceStatus.Stopped
            Else
                reStatus = mzReportingManagers.Item(rstrDBID).Status
            End If

            Return 0
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    Private ReadOnly Property ReportingServerConfig As ReportingServerConfiguration
        Get
            Return mzReportingServerConfig
        End Get
    End Property

    Private Function GetSystemInfo(ByVal rstrDBID As String, ByRef rzSystemInfo As CimeraSystemInfo, ByRef rzErr As ZalvaRen.Cimera.Common.ErrorInfo) As Integer Implements IReportingServer.GetSystemInfo
        Dim rzMgr As CimeraReportingManager

        ' An unknown id is reported as a CIS001 error instead of being thrown, and rzSystemInfo is
        ' left untouched.
        If Not mzReportingManagers.Exists(rstrDBID) Then
            Return rzErr.AddError(CimeraServerError.CIS001(New System.ArgumentException("There is no Reporting Manager for database id " & rstrDBID)))
        End If
        rzMgr = mzReportingManagers.Item(rstrDBID)

        ' The existing rzSystemInfo object is filled field by field, so it must be non-Nothing on
        ' entry. There is no Try here, so exceptions reach the caller.
        rzSystemInfo.ReportingManagerConfig = rzMgr.ReportingManagerConfig
        rzSystemInfo.ReportingManagerStatus = rzMgr.Status

        ' A missing log is shown as placeholder text instead of leaving the field empty.
        If rzMgr.Log Is Nothing Then
            rzSystemInfo.ReportingManagerLogRecentHistory = "There is no Reporting Manager Log"
        Else
            rzSystemInfo.ReportingManagerLogRecentHistory = rzMgr.Log.GetRecentHistory
        End If

        If rzMgr.EmailLog Is Nothing Then
            rzSystemInfo.ReportingManagerEmailLogRecentHistory = "There is no Reporting Manager Email Log"
        Else
            rzSystemInfo.ReportingManagerEmailLogRecentHistory = rzMgr.EmailLog.GetRecentHistory
        End If

        rzSystemInfo.ReportingServerConfig = ReportingServerConfig
        rzSystemInfo.ReportingServerStatus = Me.GetStatus

        Return 0
    End Function

End Class


Public Class ReportingQueueEntry
    Private mintQueueId As Integer
    Private meAction As ReportingQueueAction
    Private mzObject As CimeraObject

    Public Sub New(ByVal rintQueueId As Integer, ByVal reAction As ReportingQueueAction, ByVal rzObject As CimeraObject)
        mintQueueId = rintQueueId
        meAction = reAction
        mzObject = rzObject
    End Sub

    ''' <summary>
    ''' Without an id argument, QueueId keeps the Integer default of 0.
    ''' </summary>
    Public Sub New(ByVal reAction As ReportingQueueAction, ByVal rzObject As CimeraObject)
        meAction = reAction
        mzObject = rzObject
    End Sub

    Public ReadOnly Property QueueId As Integer
        Get
            Return mintQueueId
        End Get
    End Property

    Public ReadOnly Property Action As ReportingQueueAction
        Get
            Return meAction
        End Get
    End Property

    Public ReadOnly Property [Object] As CimeraObject
        Get
            Return mzObject
        End Get
    End Property
End Class

Public Class RAMIntegrityException
    Inherits Exception

    Public Sub New()

    End Sub
End Class
