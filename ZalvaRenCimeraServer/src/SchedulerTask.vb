' Runs one scheduled job on its own background thread, and subclasses supply the actual work
' through DoWork. The constructor records the start time and opens a database log named from that
' time, then starts the thread. Run sets Status, stores DoWork's return code (or 20 if it throws),
' closes the log and renames the log file to show that code. WriteToLog feeds both the database
' log and an in-memory buffer, which GetLogText reads under the same lock. Stop either interrupts
' the thread or aborts it.
Imports System.Threading
Imports ZalvaRen.Cimera.Common

Public MustInherit Class SchedulerTask

    Protected mDbManager As CimeraDatabaseManager
    Protected mUserCreds As UserCredentials

    Private mLog As DatabaseLog
    Private mTextLog As New Text.StringBuilder
    Private mThread As Thread
    Private mLogFilePfx As String

    Public ReadOnly Property Job As ScheduledJob
    Public Property Status As SchedulerTaskStatus = SchedulerTaskStatus.Preparing
    Public ReadOnly Property Started As DateTime
    Public ReadOnly Property Finished As DateTime
    Public ReadOnly Property TaskRc As Integer = 0

    Protected MustOverride Function DoWork() As Integer

    Public Sub New(rJob As ScheduledJob,
                   rDbManager As CimeraDatabaseManager,
                   rUserCreds As UserCredentials)

        _Job = rJob
        mDbManager = rDbManager
        mUserCreds = rUserCreds
        _Started = Now
        ' Colons are removed so the prefix can be used in a Windows file name. The same prefix
        ' names the finished log file, so it must stay filename-safe.
        mLogFilePfx = Started.LocalTimeToCimeraDateTime.ToString(CimeraDateTime.TimeZoneMode.eLocal).Replace(":", "")    ' trim illegal chars for windows filename
        Me.mLog = New DatabaseLog(Me.mDbManager.CimeraDb.DBID, $"Scheduler\{Job.ObjectID.Replace(":"c, "-"c)}", $"{mLogFilePfx} running", True)

        mThread = New Thread(AddressOf Run)
        mThread.SetApartmentState(ApartmentState.MTA)
        mThread.Start()

    End Sub

    Public Overloads Sub [Stop]()
        [Stop](False)
    End Sub
    Public Overloads Sub [Stop](rKill As Boolean)

        If rKill Then
            Status = SchedulerTaskStatus.Complete
            ' Status is set to Complete before the abort. Run's Finally block later moves it to
            ' Finished.
            mThread.Abort()
        Else
            ' we will leave it to the task to complete in a timely manner
            mThread.Interrupt()
        End If

    End Sub

    Protected Sub Run()

        Try
            Status = SchedulerTaskStatus.Running
            ' TaskRc is the task's outcome. It is shown in the renamed log file, for example
            ' "<prefix> completed rc=0.txt".
            _TaskRc = DoWork()

        Catch ex As Exception
            WriteToLog(CimeraServerError.CIS002(ex).ToString(True))
            ' Any exception from DoWork is logged and reported as rc 20.
            _TaskRc = 20

        Finally
            _Finished = Now
            ' The inner Try ensures Status becomes Finished even if closing or renaming the log
            ' throws.
            Try
                mLog.Close()
                FileIO.FileSystem.RenameFile(mLog.LogFile, $"{mLogFilePfx} completed rc={TaskRc}.txt")
            Finally
                Status = SchedulerTaskStatus.Finished
            End Try
        End Try
    End Sub

    Protected Sub WriteToLog(rText As String)
        ' The lock is needed because the task thread writes here while other threads read through
        ' GetLogText.
        SyncLock mTextLog
            mTextLog.AppendLine(rText)
        End SyncLock
        mLog.Write(rText)
    End Sub
    Public Function GetLogText() As String
        SyncLock mTextLog
            Return mTextLog.ToString
        End SyncLock
    End Function

    ''' <summary>
    ''' The log text written so far (SchedulerNEW's name for it).
    ''' </summary>
    Public ReadOnly Property Msgs As Text.StringBuilder
        Get
            ' This returns the same builder that WriteToLog locks on. GetLogText is the way to
            ' read it under that lock.
            Return mTextLog
        End Get
    End Property

End Class
