' Runs a background loop for one database that reads the job table, starts jobs that are due or
' were requested on demand, and finishes each one by sending notifications and then rescheduling
' or disabling the job. Start launches Run on a new thread and polls the shared status until Run
' reports Running. Stop sets Stopping, interrupts the thread's sleep and waits for Run to exit.
' Each cycle of Run advances finished tasks, drops completed ones, then starts pending jobs up to
' MaxConcurrentJobs. Other threads queue on-demand jobs and read task state through methods that
' take mSchedulerLock; the class also lists and reads per-job log files inside the scheduler log
' folder.
Imports System.Configuration

Public Class Scheduler
    Private mzCimeraDBManager As CimeraDatabaseManager
    Private mzDbAccessor As Cimera.Common.DBAccessor
    ''' <summary>
    ''' Written by Run and Stop, which run on different threads, and polled by Start while it waits
    ''' for Run to reach Running.
    ''' </summary>
    Private meStatus As Cimera.Common.CimeraServiceStatus
    Private mzConfig As Cimera.Common.SchedulerConfiguration
    ''' <summary>
    ''' Set by Start and again by Run to its own thread, so that Stop interrupts, joins or aborts
    ''' the thread that is running the loop.
    ''' </summary>
    Private mzThread As System.Threading.Thread
    Private mzTasks As List(Of SchedulerTask)
    Private mzLog As Common.DatabaseLog
    ''' <summary>
    ''' Count of consecutive job-table calls that ProcessCallError treated as busy. It is reset only
    ''' when GetPendingJobs next reads the table successfully.
    ''' </summary>
    Private mintJobTableFailures As Integer
    ''' <summary>
    ''' IDs of jobs requested through RunAdhocScheduledJob. GetAdhocJobQueue swaps the list out once
    ''' per cycle, so each request is taken by a single cycle.
    ''' </summary>
    Private mAdhocJobsRequired As Cimera.Common.KeyList
    ''' <summary>
    ''' Guards mzTasks and mAdhocJobsRequired whenever code on another thread may reach them.
    ''' </summary>
    Private mSchedulerLock As New Object

    ''' <summary>
    ''' Each setting is read first from a key with the database ID appended and then from the plain
    ''' key. A blank or non-numeric value keeps the default. Example:
    ''' SchedulerSleepSeconds_&lt;DBID&gt; = "30" gives a SleepPeriodMs of 30000, while "abc" leaves
    ''' it at 10000.
    ''' </summary>
    Public Sub New(ByRef rzCimeraDBManager As CimeraDatabaseManager)
        mzCimeraDBManager = rzCimeraDBManager

        mzConfig = New Common.SchedulerConfiguration
        mzConfig.SleepPeriodMs = 10000

        Dim lstrSchedSleepSeconds = ConfigurationManager.AppSettings("SchedulerSleepSeconds_" & rzCimeraDBManager.CimeraDb.DBID)
        ' AppSettings returns Nothing for a missing key, and the VB string comparison treats
        ' Nothing as equal to "", so a missing key falls through to the global setting.
        If lstrSchedSleepSeconds = "" Then
            lstrSchedSleepSeconds = ConfigurationManager.AppSettings("SchedulerSleepSeconds")
        End If
        If lstrSchedSleepSeconds <> "" AndAlso IsNumeric(lstrSchedSleepSeconds) Then
            mzConfig.SleepPeriodMs = CInt(lstrSchedSleepSeconds) * 1000
        End If

        mzConfig.DBBusyRetryCount = 5

        Dim lstrSchedDBBusyRetryCount = ConfigurationManager.AppSettings("SchedulerDBBusyRetryCount_" & rzCimeraDBManager.CimeraDb.DBID)
        If lstrSchedDBBusyRetryCount = "" Then
            lstrSchedDBBusyRetryCount = ConfigurationManager.AppSettings("SchedulerDBBusyRetryCount")
        End If
        If lstrSchedDBBusyRetryCount <> "" AndAlso IsNumeric(lstrSchedDBBusyRetryCount) Then
            mzConfig.DBBusyRetryCount = CInt(lstrSchedDBBusyRetryCount)
        End If

        mzConfig.EmailAddressNotifyOnError = ConfigurationManager.AppSettings("SchedulerEmailAddressNotifyOnError_" & rzCimeraDBManager.CimeraDb.DBID)
        If mzConfig.EmailAddressNotifyOnError = "" Then
            mzConfig.EmailAddressNotifyOnError = ConfigurationManager.AppSettings("SchedulerEmailAddressNotifyOnError")
        End If

        mzConfig.MaxConcurrentJobs = 3
        Dim lstrMaxConcurrentJobs = ConfigurationManager.AppSettings("SchedulerMaxConcurrentJobs_" & rzCimeraDBManager.CimeraDb.DBID)
        If lstrMaxConcurrentJobs = "" Then
            lstrMaxConcurrentJobs = ConfigurationManager.AppSettings("SchedulerMaxConcurrentJobs")
        End If
        If lstrMaxConcurrentJobs <> "" AndAlso IsNumeric(lstrMaxConcurrentJobs) Then
            mzConfig.MaxConcurrentJobs = CInt(lstrMaxConcurrentJobs)
        End If

        ' The logon identity Run uses for InternalLogon and whose credentials it hands to every
        ' task it starts.
        mzConfig.Userid = mzCimeraDBManager.CimeraDb.SchedulerUserID

        ' Starts with an empty task list and an empty on-demand queue, so callers of the other
        ' members never meet a null list.
        ClearTasks()
        ClearQueuedJobs()

        meStatus = Cimera.Common.CimeraServiceStatus.Stopped
    End Sub

    ''' <summary>
    ''' The Finally block copies the current status into reStatus on every path, including the early
    ''' error returns.
    ''' </summary>
    Public Function Start(ByRef reStatus As Cimera.Common.CimeraServiceStatus, ByVal rzErr As Cimera.Common.ErrorInfo) As Integer

        Try
            ' The log is created once and survives until Stop or the end of Run closes it. If the
            ' file is in use, the call returns an error before any thread is started.
            If mzLog Is Nothing Then
                Try
                    mzLog = New Common.DatabaseLog(mzCimeraDBManager.CimeraDb.DBID, "Scheduler", False)
                Catch ex As Cimera.Common.FileInUseException
                    mzConfig.LogFilePath = "<Error: File In Use, cannot update> " & ex.FilePath
                    rzErr.AddError(CimeraServerError.CIS174(ex))
                    Return rzErr.AddError(CimeraServerError.CIS175())
                End Try

                mzConfig.LogFilePath = mzLog.LogFile
            End If

            If Status = Cimera.Common.CimeraServiceStatus.Stopped Then
                Dim lzThread = New System.Threading.Thread(AddressOf Run)
                ' Because Run runs on this new thread, Start returns to its caller without waiting
                ' for the scheduling loop itself.
                lzThread.SetApartmentState(Threading.ApartmentState.MTA)
                mzThread = lzThread
                lzThread.Start()
                System.Threading.Thread.Sleep(100)
                Dim lintSafety As Integer = 0
                ' The wait is about 100 ms plus 20 checks of 100 ms each, roughly 2.1 s. If Run
                ' has not set Running by then, for example because the logon failed, the call
                ' returns an error naming the status it last saw.
                Do While meStatus <> Cimera.Common.CimeraServiceStatus.Running
                    If lintSafety = 20 Then
                        Return rzErr.AddError(CimeraServerError.CIS306(meStatus))
                    End If
                    lintSafety += 1
                    System.Threading.Thread.Sleep(100)
                Loop

                Return rzErr.AddError(CimeraServerError.CIS307)
            End If

            ' Reached when the status is Preparing, Running or Stopping, so a second Start does
            ' not launch a second loop.
            mzLog.Write("Scheduler cannot be started as its current status is not 'Stopped'. Current Status:   " & meStatus.ToString)
            Return rzErr.AddError(CimeraServerError.CIS305(meStatus))

        Finally
            reStatus = Status
        End Try
    End Function

    ''' <summary>
    ''' Stop waits up to 60 s for Run to exit by itself. If rblnKill is True it then aborts the
    ''' thread; otherwise it returns an error and leaves the thread running with status Stopping.
    ''' </summary>
    Public Function [Stop](ByVal rblnKill As Boolean, ByRef reStatus As Cimera.Common.CimeraServiceStatus, ByVal rzErr As Cimera.Common.ErrorInfo) As Integer
        Try
            If meStatus = Cimera.Common.CimeraServiceStatus.Stopped Then
                Return rzErr.AddError(CimeraServerError.CIS304(meStatus))
            End If

            ' Run's loop tests for Running, so this change makes it leave the loop after its
            ' current cycle.
            meStatus = Cimera.Common.CimeraServiceStatus.Stopping
            mzLog.Write("Stopping Scheduler")
            ' Wakes the thread if it is in Thread.Sleep. Run catches the
            ' ThreadInterruptedException and then sees the Stopping status.
            mzThread.Interrupt()
            mzThread.Join(60000)

            ' Run sets Stopped in its Finally block, so this test tells whether Run finished
            ' within the Join timeout.
            If meStatus <> Cimera.Common.CimeraServiceStatus.Stopped Then
                If rblnKill Then
                    mzLog.Write("Killing Scheduler")
                    mzThread.Abort()
                    mzThread.Join()
                    meStatus = Cimera.Common.CimeraServiceStatus.Stopped
                Else
                    Return rzErr.AddError(CimeraServerError.CIS309(meStatus))
                End If
            End If

            ' Resets the list and the queue so that a later Start begins with nothing left over
            ' from this run.
            ClearTasks()
            ClearQueuedJobs()

            If mzLog IsNot Nothing Then
                mzLog.Close()
                mzLog = Nothing
            End If

            Return rzErr.AddError(CimeraServerError.CIS308)

        Finally
            reStatus = Status
        End Try
    End Function

    ''' <summary>
    ''' Order of work: log settings, open the database accessor, log on, then loop until the status
    ''' is no longer Running. Any exception ends up in the Catch, which logs it and emails the
    ''' notify address. The Finally always disconnects, kills running tasks, sets Stopped and closes
    ''' the log.
    ''' </summary>
    Public Sub Run()
        Dim lintRc As Integer
        Dim lzCreds As Common.UserCredentials
        Dim lstrSessionID As String
        Dim lzErr As Common.ErrorInfo

        Try
            meStatus = Cimera.Common.CimeraServiceStatus.Preparing

            mzLog.Write("Starting Scheduler (v " & Common.GeneralCimeraFunctions.ApplicationVersion() & ")")
            mzLog.Write("On machine : " & Environment.MachineName)
            mzLog.Write("Log file : " & mzLog.LogFile)
            mzLog.Write("Sleep period: " & CStr(mzConfig.SleepPeriodMs / 1000) & " seconds")
            mzLog.Write("Maximum consecutive number of DB access failures before stopping: " & CStr(mzConfig.DBBusyRetryCount))
            mzLog.Write("Email Errors to: " & mzConfig.EmailAddressNotifyOnError)

            ' This accessor is shared by GetPendingJobs, SetJobDates and DisableJob for the whole
            ' run, and the Finally block rolls it back and disconnects it.
            mzDbAccessor = New Cimera.Common.DBAccessor(mzCimeraDBManager.CimeraDb.MainDb, Common.DBAccessor.ConnectionMode.ReadOnly)

            lzCreds = Nothing
            lstrSessionID = ""
            lzErr = New Common.ErrorInfo
            lintRc = mzCimeraDBManager.InternalLogon(mzConfig.Userid, lstrSessionID, lzCreds, lzErr)
            ' A return code of 4 or less counts as a warning and the loop still starts. Anything
            ' higher throws, which ends Run before the status ever reaches Running.
            If lintRc > 4 Then
                Throw New UnrecoverableErrorException("The Scheduler is unable to log on with the specified Scheduler Userid of '" & mzCimeraDBManager.CimeraDb.SchedulerUserID & "'. Cannot continue. (Note: Specify the Scheduler Userid using the Cimera Server Utilities) " & vbNewLine & lzErr.ToString)
            End If

            mzThread = Threading.Thread.CurrentThread
            ' Requests queued before this point are dropped. RunAdhocScheduledJob refuses requests
            ' until the status is Running, so none should be waiting.
            ClearTasks()
            ClearQueuedJobs()

            mzLog.Write("Scheduler started")

            meStatus = Cimera.Common.CimeraServiceStatus.Running

            mintJobTableFailures = 0
            Do While meStatus = Cimera.Common.CimeraServiceStatus.Running
                ' A task moves Finished to NotificationsSent to Complete. Notifications go out
                ' once, at the first step. If the database update in the second step returns 8 or
                ' more, the task stays in NotificationsSent, so only the update is retried next
                ' cycle.
                For Each lzTask In mzTasks
                    If lzTask.Status = SchedulerTaskStatus.Finished Then
                        mzLog.Write(String.Format("{0} ({1}) finished at {2}. RC={3}",
                                                  lzTask.Job.Name, lzTask.Job.ObjectID, lzTask.Finished.ToString("g"),
                                                  lzTask.TaskRc))
                        SendTaskNotifications(lzTask)
                        lzTask.Status = SchedulerTaskStatus.NotificationsSent
                    End If

                    If lzTask.Status = SchedulerTaskStatus.NotificationsSent Then
                        ' Example: with a HighestRC of 4, a TaskRc of 8 disables the job instead
                        ' of rescheduling it, while a TaskRc of 4 reschedules it.
                        If lzTask.TaskRc > lzTask.Job.HighestRC Then
                            lintRc = DisableJob(lzTask)
                        Else
                            lintRc = SetJobDates(lzTask)
                        End If

                        If lintRc < 8 Then
                            lzTask.Status = SchedulerTaskStatus.Complete
                        End If
                    End If
                Next

                ' Walks backwards so that removing an item does not shift the items not yet
                ' visited.
                For lintCount As Integer = mzTasks.Count - 1 To 0 Step -1
                    If mzTasks(lintCount).Status = SchedulerTaskStatus.Complete Then
                        RemoveTask(mzTasks(lintCount))
                    End If
                Next

                Dim lzJobs = GetPendingJobs()
                ' GetPendingJobs returns Nothing when the job table could not be read, so no jobs
                ' start this cycle.
                If lzJobs IsNot Nothing Then
                    For Each lzJob As Common.ScheduledJob In lzJobs
                        Dim lblnJobAlreadyInProgress = False
                        Dim lintNbrRunningJobs = 0
                        ' Only tasks in Preparing or Running count toward the limit; finished
                        ' tasks still waiting for notifications or date updates do not. Once a
                        ' match is found the count is not needed, because that job will not be
                        ' started anyway.
                        For Each lzTask In mzTasks
                            If lzTask.Job.ObjectID = lzJob.ObjectID Then
                                lblnJobAlreadyInProgress = True
                                Exit For
                            Else
                                If lzTask.Status = SchedulerTaskStatus.Preparing OrElse
                                   lzTask.Status = SchedulerTaskStatus.Running Then
                                    lintNbrRunningJobs += 1
                                End If
                            End If
                        Next

                        ' Example: with MaxConcurrentJobs = 3 and three tasks Running, no new job
                        ' starts this cycle. A job that already has a task in any state is also
                        ' skipped.
                        If Not lblnJobAlreadyInProgress AndAlso
                           lintNbrRunningJobs < mzConfig.MaxConcurrentJobs Then
                            ' Only items whose ItemToRun starts with "EXT:" get a task here.
                            If lzJob.ItemToRun.StartsWith("EXT:") Then
                                mzLog.Write(lzJob.Name & " (" & lzJob.ObjectID & ") starting")
                                AddTask(New SchedulerTask_ReconcileEds(lzJob, mzCimeraDBManager, lzCreds))
                            End If
                        ElseIf Not lblnJobAlreadyInProgress AndAlso
                           Not (lzJob.Status = Common.ScheduledJob.JobStatus.Active AndAlso lzJob.NextRunDue.ToDateAndTime(Common.CimeraDateTime.TimeZoneMode.Local) <= Now) Then
                            ' An ad hoc job held back by MaxConcurrentJobs goes back on the queue
                            ' for the next cycle.
                            SyncLock mSchedulerLock
                                If Not mAdhocJobsRequired.Contains(lzJob.ObjectID) Then
                                    mAdhocJobsRequired.Add(lzJob.ObjectID)
                                End If
                            End SyncLock
                        End If
                    Next
                End If

                Try
                    ' Stop's Interrupt ends this sleep early, so shutdown does not wait out a full
                    ' SleepPeriodMs.
                    System.Threading.Thread.Sleep(mzConfig.SleepPeriodMs)
                Catch ex As System.Threading.ThreadInterruptedException
                    ' Ignore; this'll get triggered when we aborting, so we'll basically just push on
                Catch ex As System.Threading.ThreadAbortException
                    ' Ignore; this'll get triggered when we aborting, so we'll basically just push on
                End Try
            Loop

            'We've been asked to stop - stop and kill all tasks

            For Each lzTask In mzTasks
                ' Asks every task to stop. The poll below then gives them time to finish before
                ' they are forced.
                lzTask.Stop()
            Next

            ' Up to 100 checks of 500 ms, about 50 s. That fits inside the 60 s Stop waits in Join
            ' before it considers Abort.
            For lintSafety As Integer = 0 To 99
                ' An interrupt from Stop that arrived after the last Sleep lands here.
                Try
                    System.Threading.Thread.Sleep(500)
                Catch ex As System.Threading.ThreadInterruptedException
                End Try
                Dim lblnStillRunning = False
                For Each lzTask In mzTasks
                    If lzTask.Status = SchedulerTaskStatus.Running Then
                        lblnStillRunning = True
                    End If
                Next

                If Not lblnStillRunning Then
                    ' Returning from inside the Try still runs the Finally block, which sets
                    ' Stopped and closes the log.
                    Return
                End If
            Next

            KillAllTasks()

        Catch ex As Exception
            ' Also reached by UnrecoverableErrorException from a failed logon or from
            ' ProcessCallError once the retry count is exceeded.
            mzLog.Write("Unrecoverable exception: " & ex.ToString)
            SendEmailNotificationOfFailure(ex.ToString)
            'Push on
        Finally
            ' Each cleanup step has its own empty Catch, so a failure in one does not stop the
            ' later ones or the setting of Stopped.
            Try
                If mzDbAccessor IsNot Nothing Then
                    If mzDbAccessor.IsConnected Then
                        If mzDbAccessor.InTransaction Then
                            mzDbAccessor.RollbackTransaction(New Cimera.Common.ErrorInfo)
                        End If
                        mzDbAccessor.Disconnect(New Cimera.Common.ErrorInfo)
                    End If
                    mzDbAccessor = Nothing
                End If
            Catch exa As Exception
            End Try

            Try
                KillAllTasks()
            Catch exb As Exception
            End Try

            meStatus = Cimera.Common.CimeraServiceStatus.Stopped
            mzLog.Write("Scheduler stopped (v " & Common.GeneralCimeraFunctions.ApplicationVersion() & ")" & vbNewLine & vbNewLine)
            mzLog.Close()
            mzLog = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Forces only tasks still in Running; tasks in other states are left as they are.
    ''' </summary>
    Private Sub KillAllTasks()
        For Each lzTask In mzTasks
            If lzTask.Status = SchedulerTaskStatus.Running Then
                lzTask.Stop(True)
            End If
        Next
    End Sub

    Private Sub SendEmailNotificationOfFailure(ByVal rstrErrorMsg As String)
        ' With no notify address configured, failures are only written to the log.
        If mzConfig.EmailAddressNotifyOnError <> "" Then
            mzCimeraDBManager.SendNotification(New Cimera.Common.EmailNotificationSchedulerStoppedDueToError(mzCimeraDBManager.CimeraDb, mzConfig.EmailAddressNotifyOnError, "Job Scheduler", rstrErrorMsg))
        End If
    End Sub

    Private Function GetPendingJobs() As Common.ScheduledJobCollection
        Dim lzErr As New Cimera.Common.ErrorInfo
        Dim lzJobs As Common.ScheduledJobCollection = Nothing

        ' Return codes: above 0 the errors are logged; above 4 the read counts as failed.
        Dim lintRc = ScheduleControl.GetAllJobs(mzDbAccessor, lzJobs, False, lzErr)
        If lintRc > 0 Then
            mzLog.Write(lzErr)
        End If

        ' The on-demand queue is taken only after a successful read, so requests made before a
        ' failed read wait for the next cycle.
        If lintRc > 4 Then
            ProcessCallError(lzErr)
            Return Nothing
        Else
            If mintJobTableFailures > 0 Then
                mzLog.Write("Scheduler has successfully read JOB table after previous failure")
                mintJobTableFailures = 0
            End If

            Dim lzPendingTasks = New Cimera.Common.ScheduledJobCollection
            ' Swaps the queue out under the lock. A request arriving after this goes into the new
            ' list for the next cycle. A requested ID that matches no job in the table is dropped.
            Dim lzAdhocJobsRequired As Common.KeyList = GetAdhocJobQueue()

            For Each lzJob As Common.ScheduledJob In lzJobs
                ' A job is pending if it was requested on demand, whatever its status, or if it is
                ' Active and its NextRunDue in local time is now or earlier.
                If lzAdhocJobsRequired.Contains(lzJob.ObjectID) OrElse
                    (lzJob.Status = Common.ScheduledJob.JobStatus.Active AndAlso lzJob.NextRunDue.ToDateAndTime(Common.CimeraDateTime.TimeZoneMode.Local) <= Now) Then

                    lzPendingTasks.Add(lzJob)
                End If
            Next

            Return lzPendingTasks
        End If
    End Function

    Private Sub SendTaskNotifications(ByVal rTask As SchedulerTask)
        Dim lstrNotifyees As New Cimera.Common.Strings

        ' Example: a TaskRc of 4 notifies SuccessNotifyees and a TaskRc of 8 notifies
        ' FailureNotifyees.
        If rTask.TaskRc > 4 Then
            lstrNotifyees = rTask.Job.FailureNotifyees
        Else
            lstrNotifyees = rTask.Job.SuccessNotifyees
        End If

        If lstrNotifyees.Count > 0 Then
            For Each lstrNotifyee As String In lstrNotifyees
                ' Each address gets its own notification. A failure to queue one is logged and the
                ' loop goes on to the remaining addresses.
                Dim lintRc = mzCimeraDBManager.SendNotification(New Cimera.Common.EmailNotificationScheduledJob(mzCimeraDBManager.CimeraDb, lstrNotifyee, "Job Scheduler", rTask.Job.ObjectID, rTask.Job.Name, rTask.TaskRc, rTask.GetLogText))
                If lintRc > 4 Then
                    mzLog.Write("Unable to queue email notifications for job " & rTask.Job.Name & " (" & rTask.Job.ObjectID & ")")
                End If
            Next
        End If
    End Sub

    Private Function SetJobDates(ByVal rTask As SchedulerTask) As Integer
        ' NextRunDue moves forward only if it is already past. An on-demand run of a job whose
        ' next date is still in the future keeps that date.
        If rTask.Job.NextRunDue.ToDateAndTime(Common.CimeraDateTime.TimeZoneMode.Local) < Now Then
            rTask.Job.SetNextRunDate()

            mzLog.Write(String.Format("Rescheduling {0} ({1}) for {2}", rTask.Job.Name, rTask.Job.ObjectID, rTask.Job.NextRunDue.ToString))
        End If

        Dim lzErr As New Cimera.Common.ErrorInfo
        ' Stores the task's local start time, converted to the database's date type, together with
        ' the new or unchanged NextRunDue. The return code decides whether Run marks the task
        ' Complete.
        Dim lintRc = ScheduleControl.SetRunDates(mzDbAccessor, rTask.Job.ObjectID, Common.DateTimeExtensions.LocalTimeToCimeraDateTime(rTask.Started), rTask.Job.NextRunDue, lzErr)
        If lintRc > 0 Then
            mzLog.Write(lzErr)
        End If

        If lintRc > 4 Then
            ProcessCallError(lzErr)
        End If

        Return lintRc
    End Function

    Private Function DisableJob(ByVal rTask As SchedulerTask) As Integer
        mzLog.Write(String.Format("Disabling {0} ({1} as RC ({2}) exceeded maximum permissable ({3})", rTask.Job.Name, rTask.Job.ObjectID, rTask.TaskRc, rTask.Job.HighestRC))

        Dim lzErr As New Cimera.Common.ErrorInfo
        ' A disabled job is not rescheduled; SetJobDates is not called for this task.
        Dim lintRc = ScheduleControl.DisableJob(mzDbAccessor, rTask.Job.ObjectID, lzErr)

        If lintRc > 0 Then
            mzLog.Write(lzErr)
        End If

        If lintRc > 4 Then
            ProcessCallError(lzErr)
        End If

        Return lintRc
    End Function

    Private Sub ProcessCallError(ByVal rzErr As Cimera.Common.ErrorInfo)
        ' Only the last error in the list decides the outcome. Callers reach this only after a
        ' return code above 4, so at least one error is expected.
        Dim lzError = rzErr.Errors(rzErr.Errors.Count - 1)
        ' Message CIM009S with a Reason above 0 counts as a retryable busy failure. Every other
        ' error throws and ends Run.
        If lzError.MessageID = "CIM009S" AndAlso lzError.Reason > 0 Then
            ' Its probably just busy, but it could be offline.
            mintJobTableFailures += 1
            ' Example: with a DBBusyRetryCount of 5, failures 1 to 5 are logged and retried, and
            ' the sixth in a row throws.
            If mintJobTableFailures > mzConfig.DBBusyRetryCount Then
                Throw New UnrecoverableErrorException(String.Format("Database or JOB table may be busy/locked/offline. Maximum number of retries ({0}) exceeded", mzConfig.DBBusyRetryCount))
            End If

            mzLog.Write(String.Format("Database or JOB table may be busy/locked/offline. Scheduler will retry (retry number {0} of {1})", mintJobTableFailures, mzConfig.DBBusyRetryCount))
        Else
            Throw New UnrecoverableErrorException(rzErr.ToString)
        End If
    End Sub

    ''' <summary>
    ''' The colon in the job ID becomes a hyphen to form the folder name. IDs that resolve outside
    ''' the scheduler log folder, or a folder that does not exist, give an empty list. Splitting on
    ''' separator keeps only the file name.
    ''' </summary>
    Public Function GetJobLogsList(ByVal rstrJobID As String) As Common.Strings
        Dim lzReturn As New Common.Strings

        Dim lstrLogDir = GetJobLogDir(rstrJobID)

        ' A job ID containing ".." segments can resolve outside the scheduler folder. It gets an
        ' empty list rather than an error, the same as a job that has no log folder.
        If IsWithinDir(lstrLogDir, GetSchedulerLogDir()) AndAlso IO.Directory.Exists(lstrLogDir) Then
            Dim lstrLogFiles = IO.Directory.GetFiles(lstrLogDir)
            For Each lstrLogFileName In lstrLogFiles

                Dim lstrNameParts = lstrLogFileName.Split(IO.Path.DirectorySeparatorChar)
                lzReturn.Add(lstrNameParts(lstrNameParts.Length - 1))
            Next
        End If

        Return lzReturn
    End Function

    ''' <summary>
    ''' Returns 0 and fills rstrLogFileData on success. On failure it returns the result of adding
    ''' the error to rzErr. Exceptions from opening or reading the file are not caught here.
    ''' </summary>
    Public Function GetJobLogData(ByVal rstrJobID As String, ByVal rstrLogFileName As String, ByRef rstrLogFileData As String, ByRef rzErr As Common.ErrorInfo) As Integer
        Dim lstrJobLogDir As String = GetJobLogDir(rstrJobID)
        Dim lstrLogFilePath As String = lstrJobLogDir & IO.Path.DirectorySeparatorChar & rstrLogFileName

        ' The job folder must sit under the scheduler folder and the file must sit under the job
        ' folder. Example: a file name of "..\other\x.log" resolves outside the job folder and
        ' gives the not-found error.
        If Not IsWithinDir(lstrJobLogDir, GetSchedulerLogDir()) OrElse
           Not IsWithinDir(lstrLogFilePath, lstrJobLogDir) OrElse
           Not IO.File.Exists(lstrLogFilePath) Then
            Return rzErr.AddError(CimeraServerError.CIS165(lstrLogFilePath, rstrLogFileName))
        End If

        Using lzReader As IO.StreamReader = IO.File.OpenText(lstrLogFilePath)
            rstrLogFileData = lzReader.ReadToEnd
        End Using
        Return 0
    End Function

    Private Function GetJobLogDir(ByVal rstrJobID As String) As String
        ' Example: job ID "A:B" maps to the folder A-B under the scheduler log folder.
        Return GetSchedulerLogDir() & IO.Path.DirectorySeparatorChar & rstrJobID.Replace(":"c, "-"c)
    End Function

    Private Function GetSchedulerLogDir() As String
        Return Common.DatabaseLog.GetLogDir(mzCimeraDBManager.CimeraDb.DBID) & IO.Path.DirectorySeparatorChar & "Scheduler"
    End Function

    ''' <summary>
    ''' The trailing separator stops a sibling folder from matching by prefix. For example,
    ''' "C:\Logs\SchedulerX\a" does not start with "C:\Logs\Scheduler\". Paths that GetFullPath
    ''' rejects, such as ones with invalid characters, return False.
    ''' </summary>
    Private Function IsWithinDir(ByVal rstrPath As String, ByVal rstrDir As String) As Boolean
        Try
            ' Trimming and then adding one separator gives the same prefix whether or not rstrDir
            ' ends in a separator. The folder itself does not count as inside, because its full
            ' path lacks the trailing separator.
            Dim lstrDir = IO.Path.GetFullPath(rstrDir).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            ' Case is ignored when comparing paths.
            Return IO.Path.GetFullPath(rstrPath).StartsWith(lstrDir, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public ReadOnly Property Config As Common.SchedulerConfiguration
        Get
            Return mzConfig
        End Get
    End Property

    Public ReadOnly Property Status As Cimera.Common.CimeraServiceStatus
        Get
            Return meStatus
        End Get
    End Property

    Public ReadOnly Property Log As Common.DatabaseLog
        Get
            Return mzLog
        End Get
    End Property

    ''' <summary>
    ''' Only queues the job ID. Run starts it on a later cycle once the limit allows, and the call's
    ''' result comes from adding the queued message to rErr.
    ''' </summary>
    Public Function RunAdhocScheduledJob(ByVal rJob As Common.ScheduledJob, ByVal rErr As Cimera.Common.ErrorInfo) As Integer
        If meStatus <> Common.CimeraServiceStatus.Running Then
            Return rErr.AddError(CimeraServerError.CIS178)
        End If

        ' Doing the check and the Add under one lock stops two callers, or the swap in
        ' GetAdhocJobQueue, from slipping in between and queueing the same job twice.
        SyncLock mSchedulerLock
            'If this job is already running, we've got a problem...
            For Each lTask In mzTasks
                ' Any task in a state other than Complete blocks a new request, including tasks
                ' that are Finished and still waiting for notifications.
                If lTask.Job.ObjectID = rJob.ObjectID AndAlso lTask.Status <> SchedulerTaskStatus.Complete Then
                    Return rErr.AddError(CimeraServerError.CIS181(rJob))
                End If
            Next

            If mAdhocJobsRequired.Contains(rJob.ObjectID) Then
                Return rErr.AddError(CimeraServerError.CIS181(rJob))
            End If

            mAdhocJobsRequired.Add(rJob.ObjectID)
        End SyncLock

        Return rErr.AddError(CimeraServerError.CIS194(rJob))
    End Function

    Private Function GetAdhocJobQueue() As Common.KeyList
        SyncLock mSchedulerLock
            Dim lzAdhocJobsRequired = mAdhocJobsRequired
            mAdhocJobsRequired = New Cimera.Common.KeyList
            Return lzAdhocJobsRequired
        End SyncLock
    End Function

    Public Function GetQueuedJobs() As Common.KeyList
        SyncLock mSchedulerLock
            ' Clone is taken under the lock, so the caller can enumerate the result without
            ' holding mSchedulerLock.
            Return mAdhocJobsRequired.Clone
        End SyncLock
    End Function

    Public Sub ClearQueuedJobs()
        SyncLock mSchedulerLock
            mAdhocJobsRequired = New Cimera.Common.KeyList
        End SyncLock
    End Sub

    Private Sub ClearTasks()
        SyncLock mSchedulerLock
            ' Replaces the list rather than emptying it, so readers that obtained the old list
            ' under the lock keep an unchanged one.
            mzTasks = New List(Of SchedulerTask)
        End SyncLock
    End Sub

    Private Sub AddTask(ByVal rTask As SchedulerTask)
        SyncLock mSchedulerLock
            ' Run adds and removes tasks only through AddTask and RemoveTask, which take the lock
            ' so that readers on other threads, such as RunAdhocScheduledJob and GetCurrentTasks,
            ' do not see the list mid-change.
            mzTasks.Add(rTask)
        End SyncLock
    End Sub

    Private Sub RemoveTask(ByVal rTask As SchedulerTask)
        SyncLock mSchedulerLock
            mzTasks.Remove(rTask)
        End SyncLock
    End Sub

    Public Function GetCurrentTasks() As Cimera.Common.KeyList
        Dim lzReturn As New Cimera.Common.KeyList

        SyncLock mSchedulerLock
            For Each lzTask In mzTasks
                ' Reports only tasks in Preparing or Running, the same states Run counts toward
                ' MaxConcurrentJobs.
                If lzTask.Status = SchedulerTaskStatus.Running Or lzTask.Status = SchedulerTaskStatus.Preparing Then
                    lzReturn.Add(lzTask.Job.ObjectID)
                End If
            Next
        End SyncLock

        Return lzReturn
    End Function

    ''' <summary>
    ''' Thrown for failures that should end the scheduler: a failed logon, or too many busy retries
    ''' or any other job-table error in ProcessCallError. Run's general Catch handles it by logging
    ''' and emailing, and then its Finally stops the scheduler.
    ''' </summary>
    Private Class UnrecoverableErrorException
        Inherits System.Exception

        Public Sub New(ByVal rMsg As String)
            MyBase.New(rMsg)
        End Sub
    End Class

End Class
