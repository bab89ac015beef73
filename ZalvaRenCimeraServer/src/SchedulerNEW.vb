Imports ZalvaRen.Cimera.Common

''' <summary>
''' Runs on its own thread. It polls the job table, starts script tasks, emails the job's
''' notifyees and then reschedules or disables each job. Stop signals it through meStatus.
''' </summary>
Public Class SchedulerNEW

	Private mzCimeraDBManager As CimeraDatabaseManager

	Private mzDbAccessor As DBAccessor

	Private meStatus As CimeraServiceStatus
	Private mzConfig As SchedulerConfiguration
	Private mzThread As Threading.Thread

	Private mzTasks As List(Of SchedulerTask)

	Private mzLog As DatabaseLog

	Private mintJobTableFailures As Int32

	Private Class UnrecoverableErrorException
		Inherits Exception

		Public Sub New(rMsg As String)
			MyBase.New(rMsg)
		End Sub
	End Class

	Public Sub New(ByRef rzCimeraDBManager As CimeraDatabaseManager)
		Dim lstrSleepSeconds As String
		Dim lstrDBBusyRetryCount As String

		mzCimeraDBManager = rzCimeraDBManager

		'Initialise config
		mzConfig = New SchedulerConfiguration

		mzConfig.SleepPeriodMs = 10000

		' A per-database key overrides the general key. A missing key gives Nothing, which VB
		' compares equal to "". A non-numeric value keeps the 10000 ms default, and "30" gives
		' 30000 ms.
		lstrSleepSeconds = System.Configuration.ConfigurationManager.AppSettings("SchedulerSleepSeconds_" + rzCimeraDBManager.CimeraDb.DBID)      'empty if not specified
		If lstrSleepSeconds = "" Then lstrSleepSeconds = System.Configuration.ConfigurationManager.AppSettings("SchedulerSleepSeconds")
		If lstrSleepSeconds <> "" AndAlso IsNumeric(lstrSleepSeconds) Then
			mzConfig.SleepPeriodMs = CInt(lstrSleepSeconds) * 1000
		End If

		' With the default of 5, the sixth consecutive busy-database failure stops the
		' scheduler.
		mzConfig.DBBusyRetryCount = 5
		lstrDBBusyRetryCount = System.Configuration.ConfigurationManager.AppSettings("SchedulerDBBusyRetryCount_" + rzCimeraDBManager.CimeraDb.DBID)      'empty if not specified
		If lstrDBBusyRetryCount = "" Then lstrDBBusyRetryCount = System.Configuration.ConfigurationManager.AppSettings("SchedulerDBBusyRetryCount")
		If lstrDBBusyRetryCount <> "" AndAlso IsNumeric(lstrDBBusyRetryCount) Then
			mzConfig.DBBusyRetryCount = CInt(lstrDBBusyRetryCount)
		End If

		mzConfig.EmailAddressNotifyOnError = System.Configuration.ConfigurationManager.AppSettings("SchedulerEmailAddressNotifyOnError_" + rzCimeraDBManager.CimeraDb.DBID)		 'empty if not specified
		If mzConfig.EmailAddressNotifyOnError = "" Then mzConfig.EmailAddressNotifyOnError = System.Configuration.ConfigurationManager.AppSettings("SchedulerEmailAddressNotifyOnError")

		mzConfig.Userid = mzCimeraDBManager.CimeraDb.SchedulerUserID

		meStatus = CimeraServiceStatus.Stopped
	End Sub


	'**********************************************************
	' Name : Start
	' Date : 9/26/2013
	' Args : reStatus	'o	- Cimera Status
	' Note :  Called by Scheduler Manager on an existing thread
	'**********************************************************
	Public Function Start(ByRef reStatus As CimeraServiceStatus,
											rzErr As ErrorInfo) As Int32

		'make sure we do not try and start it if already started
		Try

			' mzLog is set back to Nothing when Run or Stop ends, so each Start after a stop
			' opens a new log.
			If mzLog Is Nothing Then

				'Initialise log
				Try
					mzLog = New DatabaseLog(mzCimeraDBManager.CimeraDb.DBID, "Scheduler", False)
				Catch ex As FileInUseException
					mzConfig.LogFilePath = "<Error: File In Use, cannot update> " & ex.FilePath
					rzErr.AddError(CimeraServerError.CIS174(ex))
					Return rzErr.AddError(CimeraServerError.CIS175())
				End Try

				mzConfig.LogFilePath = mzLog.LogFile
			End If

			If Status <> CimeraServiceStatus.Stopped Then
				'Can't start scheduler if it is already started or is 'in transition'
				mzLog.Write("Scheduler cannot be started as its current status is not 'Stopped'. Current Status:   " & meStatus.ToString)
				Return rzErr.AddError(CimeraServerError.CIS305(meStatus))
			End If

			'Scheduler does not run on the Scheduler thread - it runs parallel to it
			Dim lthread As New Threading.Thread(AddressOf Run)

			'set the apartment state of the scheduler thread
			lthread.SetApartmentState(Threading.ApartmentState.MTA)
			mzThread = lthread
			lthread.Start()

			'wait for the thread to start
			System.Threading.Thread.Sleep(100)
			' After the first 100 ms, this polls up to 20 more times at 100 ms, about 2.1 s in
			' all. Run sets Running only after a successful logon, so a failed logon ends here
			' with CIS306.
			Dim lintTimeOut As Int32 = 0

			Do Until meStatus = CimeraServiceStatus.Running
				If lintTimeOut = 20 Then
					'timed out so set the current state and exit
					Return rzErr.AddError(CimeraServerError.CIS306(meStatus))
				Else
					lintTimeOut += 1
					System.Threading.Thread.Sleep(100)
				End If
			Loop

			'the scheduler is running for the moment
			Return rzErr.AddError(CimeraServerError.CIS307())
		Finally
			' Runs on every return path, including the early error returns.
			reStatus = Status
		End Try
	End Function


	'**********************************************************
	' Name : Stop
	' Date : 9/26/2013
	' Args : reStatus	'o	- Cimera Status
	'**********************************************************
	Public Function [Stop](rblnKill As Boolean,
												 ByRef reStatus As CimeraServiceStatus,
												 rzErr As ErrorInfo) As Int32


		Try

			If meStatus = CimeraServiceStatus.Stopped Then
				'Scheduler already stopped
				Return rzErr.AddError(CimeraServerError.CIS304(meStatus))
			End If

			'signal the scheduler thread to stop
			meStatus = CimeraServiceStatus.Stopping    'lets thread know to exit

			'Interrupt the scheduler thread so that it exits sleep
			mzLog.Write("Stopping Scheduler")
			' mzThread is assigned in Start before the thread starts. The interrupt ends the Sleep
			' between polls so the loop re-checks meStatus straight away.
			mzThread.Interrupt()

			mzThread.Join(60000)			'wait for 60s for the thread to stop

			'if the thread has not exited then kill it or report the error
			If meStatus <> CimeraServiceStatus.Stopped Then
				' Join returns after 60 s even if Run's cleanup, which can itself wait 50 s
				' for tasks, has not finished.
				If rblnKill Then
					mzLog.Write("Killing Scheduler")
					mzThread.Abort()
					mzThread.Join()
					meStatus = CimeraServiceStatus.Stopped
				Else


					Return rzErr.AddError(CimeraServerError.CIS309(meStatus))
				End If

			End If

			If mzLog IsNot Nothing Then
				'close the log which is owned by this class
				mzLog.Close()
				mzLog = Nothing
			End If
			Return rzErr.AddError(CimeraServerError.CIS308())
		Finally
			reStatus = Status
		End Try
	End Function


	'**********************************************************
	' Name : Run
	' Date : 9/26/2013
	'**********************************************************
	Public Sub Run()
		Dim lintRC As Int32
		Dim lstrSessionID As String
		Dim lzErr As ErrorInfo
		Dim lzCredentials As UserCredentials

		Dim lintCount As Int32
		Try

			'Log all config info
			meStatus = CimeraServiceStatus.Starting

			mzLog.Write("Starting Scheduler (v " & GeneralCimeraFunctions.ApplicationVersion() & ")")

			mzLog.Write("On machine : " & System.Environment.MachineName)

			mzLog.Write("Log file : " & mzLog.LogFile)

			mzLog.Write("Sleep period: " & mzConfig.SleepPeriodMs / 1000 & " seconds")

			mzLog.Write("Maximum consecutive number of DB access failures before stopping: " & mzConfig.DBBusyRetryCount)

			mzLog.Write("Email Errors to: " & mzConfig.EmailAddressNotifyOnError)

			mzDbAccessor = New DBAccessor(mzCimeraDBManager.CimeraDb.MainDb, DBAccessor.ConnectionMode.Query)

			lzCredentials = Nothing
			lstrSessionID = ""
			lzErr = New ErrorInfo
			lintRC = mzCimeraDBManager.InternalLogon(mzConfig.Userid, lstrSessionID, lzCredentials, lzErr)

			' Return codes up to 4 are treated as success with warnings. Anything higher means
			' the logon failed.
			If lintRC > 4 Then
				Throw New UnrecoverableErrorException("The Scheduler is unable to log on with the specified Scheduler Userid of '" & mzCimeraDBManager.CimeraDb.SchedulerUserID & "'. Cannot continue. (Note: Specify the Scheduler Userid using the Cimera Server Utilities) " & vbNewLine & lzErr.ToString)
			End If

			' Stored for Stop, which interrupts, joins or aborts this thread.
			mzThread = Threading.Thread.CurrentThread

			meStatus = CimeraServiceStatus.Running

			mzTasks = New List(Of SchedulerTask)

			mzLog.Write("Scheduler started")

			mintJobTableFailures = 0

			Do While meStatus = CimeraServiceStatus.Running							 'Stopping will be signalled by this status via Scheduler class which is run on separate thread

				For Each lzTask As SchedulerTask In mzTasks
					If lzTask.Status = SchedulerTaskStatus.Finished Then
						mzLog.Write(lzTask.Job.Name & " (" & lzTask.Job.ObjectID & ") finished at " & lzTask.Finished.ToString("g") & ". RC=" & lzTask.TaskRc)
						SendTaskNotifications(lzTask)
						lzTask.Status = SchedulerTaskStatus.NotificationsSent
					End If

					If lzTask.Status = SchedulerTaskStatus.NotificationsSent Then
						' For example, with HighestRC 4 a task RC of 8 disables the job, while
						' an RC of 4 reschedules it.
						If lzTask.TaskRc > lzTask.Job.HighestRC Then
							lintRC = DisableJob(lzTask)
						Else
							lintRC = RescheduleJob(lzTask)
						End If
						' On RC 8 or above the task stays NotificationsSent. The DB update is
						' retried next cycle without re-sending the emails.
						If lintRC < 8 Then
							lzTask.Status = SchedulerTaskStatus.Complete
						End If
					End If
				Next

				'remove all completed tasks
				For lintCount = mzTasks.Count - 1 To 0 Step -1					'Remove in reverse order so collecion is not being reorganised while iterating
					If mzTasks(lintCount).Status = SchedulerTaskStatus.Complete Then
						mzTasks.RemoveAt(lintCount)
					End If
				Next

				'get pending jobs
				Dim lzPendingJobs = GetPendingJobs()

				If lzPendingJobs IsNot Nothing Then

					For Each lzJob As ScheduledJob In lzPendingJobs
						' Only jobs whose ItemToRun starts with "EXT:" are run. Other pending
						' jobs are skipped on every cycle.
						If lzJob.ItemToRun.StartsWith("EXT:") Then
							mzLog.Write(lzJob.Name & " (" & lzJob.ObjectID & ") starting")

							Dim lzTask As SchedulerTask = New SchedulerTask_RunScript(lzJob, mzCimeraDBManager, lzCredentials)
							mzTasks.Add(lzTask)
						End If
					Next

				End If

				Try
					' An interrupt from Stop lands here and the loop condition then sees
					' Stopping. A ThreadAbortException is raised again by .NET at the end of
					' its catch block.
					Threading.Thread.Sleep(mzConfig.SleepPeriodMs)
				Catch ex As Threading.ThreadInterruptedException

				Catch ex As Threading.ThreadAbortException

				End Try
			Loop

			'Scheduler has been stopped so tidy up

			'	stop all the running scripts
			For Each lzTask As SchedulerTask In mzTasks
				lzTask.Stop()
			Next

			' 100 checks at 500 ms each gives 50 s at most before the remaining tasks are
			' killed.
			For lintCount = 0 To 99       'wait max 50 seconds for them to finish
				Try
					System.Threading.Thread.Sleep(500)
				Catch ex As Threading.ThreadInterruptedException
				End Try

				Dim lblnAnyTaskRunning As Boolean = False
				For Each lzTask As SchedulerTask In mzTasks
					If lzTask.Status = SchedulerTaskStatus.Running Then
						lblnAnyTaskRunning = True
					End If
				Next

				If Not lblnAnyTaskRunning Then
					'All tasks have stopped so can return
					Return
				End If
				'else wait 

			Next

			KillAllTasks()

		Catch ex As Exception
			mzLog.Write("Unrecoverable exception: " & ex.ToString)
			SendEmailNotificationOfFailure(ex.ToString)
		Finally
			' Errors during cleanup are swallowed so that meStatus always reaches Stopped.
			' Stop depends on this.
			Try
				If mzDbAccessor IsNot Nothing Then
					If mzDbAccessor.IsConnected Then
						If mzDbAccessor.InTransaction Then
							mzDbAccessor.RollbackTransaction(New ErrorInfo)
						End If
						mzDbAccessor.Disconnect(New ErrorInfo)
					End If
					mzDbAccessor = Nothing
				End If
			Catch ex As Exception
			End Try
			Try
				KillAllTasks()
			Catch ex As Exception
			End Try

			' Set before the log is closed, so a Stop waiting in Join sees Stopped once the
			' thread exits.
			meStatus = CimeraServiceStatus.Stopped
			mzLog.Write("Scheduler stopped (v " & GeneralCimeraFunctions.ApplicationVersion() & ")" & vbNewLine & vbNewLine)		'Add some white space
			mzLog.Close()
			mzLog = Nothing
		End Try
	End Sub

	Private Sub KillAllTasks()
		For Each lzTask As SchedulerTask In mzTasks
			If lzTask.Status = SchedulerTaskStatus.Running Then
				lzTask.Stop(True)
			End If
		Next
	End Sub

	Private Sub SendEmailNotificationOfFailure(rstrErrorMsg As String)

		If mzConfig.EmailAddressNotifyOnError = "" Then Return

		mzCimeraDBManager.SendNotification(New EmailNotificationSchedulerStoppedDueToError(mzCimeraDBManager.CimeraDb, mzConfig.EmailAddressNotifyOnError, "Job Scheduler", rstrErrorMsg))
	End Sub

	Private Function GetPendingJobs() As ScheduledJobCollection
		Dim lintRC As Int32
		Dim lzJobs As ScheduledJobCollection
		Dim lzErr As ErrorInfo

		lzJobs = Nothing
		lzErr = New ErrorInfo
		lintRC = ScheduleControl.GetAllJobs(mzDbAccessor, lzJobs, True, lzErr)

		' An RC of 1 to 4 is only logged, and the jobs read are still used.
		If lintRC > 0 Then
			mzLog.Write(lzErr)
		End If

		If lintRC > 4 Then
			ProcessCallError(lzErr)
			Return Nothing
		End If

		'Successfully read Job table
		If mintJobTableFailures > 0 Then
			mzLog.Write("Scheduler has successfully read JOB table after previous failure")
			mintJobTableFailures = 0
		End If

		Return lzJobs
	End Function

	Private Sub SendTaskNotifications(rTask As SchedulerTask)
		Dim lstrNotifyees As New Strings
		Dim lintRC As Int32
		' An RC above 4 goes to the failure notifyees, otherwise to the success notifyees.
		' Queueing failures are logged but not retried.
		If rTask.TaskRc > 4 Then
			lstrNotifyees = rTask.Job.FailureNotifyees
		Else
			lstrNotifyees = rTask.Job.SuccessNotifyees
		End If
		If lstrNotifyees.Count > 0 Then
			For Each Notifyee As String In lstrNotifyees
				lintRC = mzCimeraDBManager.SendNotification(New EmailNotificationScheduledJob(mzCimeraDBManager.CimeraDb, Notifyee, "Job Scheduler", rTask.Job.ObjectID, rTask.Job.Name, rTask.TaskRc, rTask.Msgs.ToString()))
				If lintRC > 4 Then
					mzLog.Write("Unable to queue email notifications for job " & rTask.Job.Name & " (" & rTask.Job.ObjectID & ")")
				End If
			Next
		End If

	End Sub

	Private Function RescheduleJob(rTask As SchedulerTask) As Int32
		'Job has finished 
		Dim ldtNewRunDate As Date = rTask.Job.Calendar.GetNextRunDate(rTask.Finished)
		Dim lintRC As Int32
		mzLog.Write("Rescheduling " & rTask.Job.Name & " (" & rTask.Job.ObjectID & ") for " & ldtNewRunDate.ToString)
		Dim lzErr As ErrorInfo
		lzErr = New ErrorInfo
		lintRC = ScheduleControl.ReScheduleJob(mzDbAccessor, rTask.Job.ObjectID, rTask.Started.LocalTimeToCimeraDateTime(), ldtNewRunDate.LocalTimeToCimeraDateTime(), lzErr)

		If lintRC > 0 Then
			mzLog.Write(lzErr)
		End If

		If lintRC > 4 Then
			ProcessCallError(lzErr)
		End If

		Return lintRC

	End Function

	Private Function DisableJob(rTask As SchedulerTask) As Int32
		Dim lintRC As Int32
		Dim lzErr As ErrorInfo
		mzLog.Write("Disabling " & rTask.Job.Name & " (" & rTask.Job.ObjectID & " as RC (" & rTask.TaskRc & ") exceeded maximum permissable (" & rTask.Job.HighestRC & ")")
		lzErr = New ErrorInfo
		lintRC = ScheduleControl.DisableJob(mzDbAccessor, rTask.Job.ObjectID, lzErr)
		If lintRC > 0 Then
			mzLog.Write(lzErr)
		End If

		If lintRC > 4 Then
			ProcessCallError(lzErr)
		End If

		Return lintRC

	End Function

	Private Sub ProcessCallError(rzErr As ErrorInfo)

		' ProcessCallError is called where the last message returned from CimeraServer is not 0.
		' The last entry on the array MessageIDs (the last message generated by SchedNew) 
		' is checked for a locked DB err which is regarded as recoverable
		' Any other error is regarded as unrecoverable and results in the Scheduler being stopped
		Dim lzError As CimeraError
		' Only the most recent error entry decides whether the failure is retryable.
		lzError = rzErr.Errors(rzErr.Errors.Count - 1)

		If lzError.MessageID = "CIM009S" AndAlso lzError.Reason > 0 Then				  'Limited number of successive fails otherwise we bail
			mintJobTableFailures += 1
			' The exception propagates to Run's catch, which logs it, emails
			' EmailAddressNotifyOnError if one is set, and stops the scheduler.
			If mintJobTableFailures > mzConfig.DBBusyRetryCount Then				'Unrecoverable - bail
				Throw New UnrecoverableErrorException("Database or JOB table may be busy/locked/offline. Maximum number of retries (" & mzConfig.DBBusyRetryCount & ") exceeded")
			End If
			mzLog.Write("Database or JOB table may be busy/locked/offline. Scheduler will retry (retry number " & mintJobTableFailures & " of " & mzConfig.DBBusyRetryCount & ")")
		Else
			'We do not retry any other database/logon errors
			Throw New UnrecoverableErrorException(rzErr.ToString)
		End If
	End Sub

	Public Function GetJobLogsList(rstrJobID As String) As Strings

		Dim lstrLogDir As String
		Dim lstrFiles As String()
		Dim lstrFileTokens As String()
		Dim lstrFile As String
		Dim lzJobLogList As New Strings

		lstrLogDir = GetJobLogDir(rstrJobID)

		' Returns an empty list if the job's directory resolves outside the Scheduler log
		' directory or does not exist. The list holds file names only, without paths.
		If IsPathWithin(DatabaseLog.GetLogDir(mzCimeraDBManager.CimeraDb.DBID) & "\Scheduler", lstrLogDir) AndAlso IO.Directory.Exists(lstrLogDir) Then
			lstrFiles = IO.Directory.GetFiles(lstrLogDir)

			For Each lstrFile In lstrFiles
				lstrFileTokens = lstrFile.Split("\"c)
				lzJobLogList.Add(lstrFileTokens(lstrFileTokens.Length - 1))
			Next
		End If

		Return lzJobLogList
	End Function

	Public Function GetJobLogData(rstrJobID As String, rstrLogFileName As String, ByRef rstrLogFileData As String, ByRef rzErr As ErrorInfo) As Int32
		Dim lzJobLogReader As IO.StreamReader
		Dim lstrJobLogFile As String

		lstrJobLogFile = GetJobLogDir(rstrJobID) & "\" & rstrLogFileName

		' Both the job directory and the requested file must resolve inside their parents.
		' Otherwise a job ID or file name containing ".." or a rooted path could read other
		' files.
		If Not IsPathWithin(DatabaseLog.GetLogDir(mzCimeraDBManager.CimeraDb.DBID) & "\Scheduler", GetJobLogDir(rstrJobID)) _
			OrElse Not IsPathWithin(GetJobLogDir(rstrJobID), lstrJobLogFile) _
			OrElse Not IO.File.Exists(lstrJobLogFile) Then Return rzErr.AddError(CimeraServerError.CIS165(lstrJobLogFile, rstrLogFileName))

		lzJobLogReader = IO.File.OpenText(lstrJobLogFile)
		Try
			rstrLogFileData = lzJobLogReader.ReadToEnd()
		Finally
			lzJobLogReader.Close()
		End Try

		Return 0
	End Function

	Private Function GetJobLogDir(rstrJobID As String) As String
		' ':' is not allowed in Windows file names, so a job ID like "A:B" maps to the folder
		' "A-B".
		Return DatabaseLog.GetLogDir(mzCimeraDBManager.CimeraDb.DBID) & "\Scheduler\" & rstrJobID.Replace(":"c, "-"c)
	End Function

	Private Shared Function IsPathWithin(rstrBaseDir As String, rstrPath As String) As Boolean
		Try
			' The trailing separator stops "...\Scheduler2" from matching the base
			' "...\Scheduler". GetFullPath resolves "..", so "Scheduler\..\x" falls outside.
			Dim lstrBase As String = IO.Path.GetFullPath(rstrBaseDir).TrimEnd("\"c, "/"c) & IO.Path.DirectorySeparatorChar
			Dim lstrFull As String = IO.Path.GetFullPath(rstrPath)
			Return lstrFull.StartsWith(lstrBase, StringComparison.OrdinalIgnoreCase)
		Catch ex As Exception
			' A path that GetFullPath rejects, for example one with invalid characters, is
			' treated as outside the base.
			Return False
		End Try
	End Function

	Public ReadOnly Property Config() As SchedulerConfiguration
		Get
			Return mzConfig
		End Get
	End Property

	Public ReadOnly Property Status() As CimeraServiceStatus
		Get
			Return meStatus
		End Get
	End Property

	Public ReadOnly Property Log() As DatabaseLog
		Get
			Return mzLog
		End Get
	End Property

End Class
