' Scheduled task whose DoWork does nothing and returns 0, so its log is always renamed with rc=0.
Imports ZalvaRen.Cimera.Common

Public Class SchedulerTask_RunScript
    Inherits SchedulerTask

    Public Sub New(rJob As ScheduledJob,
                   rDbManager As CimeraDatabaseManager,
                   rUserCreds As UserCredentials)

        MyBase.New(rJob, rDbManager, rUserCreds)

    End Sub

    Protected Overrides Function DoWork() As Integer

        Return 0

    End Function

End Class
