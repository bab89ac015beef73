' Scheduled task that reconciles the External Data Source named by the job's ItemToRun. DoWork
' opens an update-mode accessor on the main database, loads the source and takes a cache clone
' from the database manager. It then runs a Reconciler tagged with a new upper-case GUID. An rc
' above 4 at any step ends the work, and that rc becomes the task's rc. An rc of 1 to 4 is logged
' and the work carries on.
Imports ZalvaRen.Cimera.Common

Public Class SchedulerTask_ReconcileEds
    Inherits SchedulerTask

    Public Sub New(rJob As ScheduledJob,
                   rDbManager As CimeraDatabaseManager,
                   rUserCreds As UserCredentials)

        MyBase.New(rJob, rDbManager, rUserCreds)

    End Sub

    Protected Overrides Function DoWork() As Integer

        Dim zDbA As New DBAccessor(mDbManager.CimeraDb.MainDb, DBAccessor.ConnectionMode.Update)
        Dim zEDS As ExternalDataSource = Nothing
        Dim zErr As New ErrorInfo
        Dim intRc As Integer

        ' get the EDS
        intRc = ExternalDataSourceControl.GetExternalDataSource(zDbA, Job.ItemToRun, zEDS, zErr)
        ' An rc of 1 to 4 only logs the error details. Anything above 4 stops the task with that
        ' rc.
        If intRc > 0 Then
            WriteToLog(zErr.ToString(True))
            If intRc > 4 Then
                WriteToLog($"Error retrieving External Data Source '{Job.ItemToRun }'")
                Return intRc
            End If
        End If
        If zEDS Is Nothing Then
            WriteToLog($"External Data Source '{Job.ItemToRun }' not found")
            ' A missing source gives rc 20 even when the lookup itself returned 4 or less.
            Return 20
        End If
        WriteToLog("Reconciling...")

        ' get a dedicated cache clone - reconciling sets the instanced status of CIs and calls the BW via AssignDbId() which doesnt like foreign objects 
        Dim zCache As Cache = Nothing
        zErr = New ErrorInfo
        intRc = Me.mDbManager.GetCacheClone(zCache, zErr)
        If intRc > 0 Then
            WriteToLog(zErr.ToString(True))
            If intRc > 4 Then
                Return intRc
            End If
        End If

        ' reconcile the EDS
        Dim zRecoErr As New ErrorInfo
        Dim zReconciler As New Reconciler(Me.mDbManager, zCache, zDbA, Me.mUserCreds, zEDS, Guid.NewGuid.ToString.ToUpper)
        intRc = zReconciler.Reconcile(zRecoErr)
        WriteToLog(zRecoErr.ToString(True))
        ' Errors from Reconcile are logged whatever the rc.
        If intRc > 4 Then
            WriteToLog("Reconcile failed")
            Return intRc
        Else
            WriteToLog("Reconcile complete")
            ' An rc of 1 to 4 from Reconcile is reported as 0, so warnings never reach TaskRc.
            Return 0
        End If

    End Function

End Class
