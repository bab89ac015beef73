Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server

''' <summary>A server whose scheduler looks for due jobs every second.</summary>
Public Class SchedulerServerFixture
    Inherits ServerFixture

    Public Sub New()
        MyBase.New(Nothing, New Dictionary(Of String, String) From {{"SchedulerSleepSeconds", "1"}})
    End Sub

End Class

''' <summary>Scheduled jobs that reconcile an external data source, and the scheduler that runs them.</summary>
Public Class ScheduledJobTests
    Implements IClassFixture(Of SchedulerServerFixture)

    Private ReadOnly mzServer As SchedulerServerFixture

    Public Sub New(ByVal rzServer As SchedulerServerFixture)
        mzServer = rzServer
    End Sub

    ''' <summary>Makes a source of no rows (or one that cannot be reached) and a job that reconciles it hourly (or by rzEntry), due at rdteDue.</summary>
    Private Function NewJob(ByVal rzSession As ZalvaRen.Cimera.UI.Session, ByVal rstrName As String, ByVal reStatus As ScheduledJob.JobStatus, ByVal rdteDue As Date, Optional ByVal rblnReachable As Boolean = True, Optional ByVal rzEntry As CalendarEntry_Daily = Nothing) As ScheduledJob
        Dim strConn As String = If(rblnReachable, MakeSource(mzServer, rstrName, "CREATE TABLE SRC (UID TEXT, BKT TEXT)"), "Driver=NoSuchDriver")
        Dim strEds = Update(mzServer, rzSession, New ServerRequest_CreateExternalDataSource(New ExternalDataSource("", rstrName, "", ExternalDataSource.DataSourceType.ODBC, strConn, "SELECT UID AS ""FLD:A$CIUID"", BKT AS ""FLD:O$CIBUCKET"" FROM SRC", "TYP:$NONVER", ExternalDataSource.ReconcileOptions.eAddIfNotPresent, New CimeraDateTime(""), 87, 0))).ExternalDataSource.ObjectID
        Dim zHourly As New CalendarEntry_Daily With {.StartTime = New CimeraTime("00:00"), .EndTime = New CimeraTime("23:59"), .Minutes = 60, .RunOnDay = {True, True, True, True, True, True, True}}
        Dim zCalendar As New Calendar
        zCalendar.Add(If(rzEntry, zHourly))
        Dim zJob As New ScheduledJob("", rstrName, "", reStatus, New CimeraDateTime(""), New CimeraDateTime(rdteDue, CimeraDateTime.TimeZoneMode.Local), strEds, 4, New Strings(), New Strings(), zCalendar, 0)
        Return Update(mzServer, rzSession, New ServerRequest_CreateScheduledJob(zJob)).ScheduledJob
    End Function

    Private Function GetJob(ByVal rzSession As ZalvaRen.Cimera.UI.Session, ByVal rstrID As String) As ScheduledJob
        Return Query(mzServer, rzSession, New ServerRequest_GetScheduledJob(rstrID)).ScheduledJob
    End Function

    <Fact>
    Public Sub ScheduledJobLifecycle()
        Dim zSession = mzServer.Logon()
        Dim zErr As ErrorInfo = Nothing
        Dim zJob = NewJob(zSession, "Lifecycle", ScheduledJob.JobStatus.Disabled, Now.AddDays(1))
        Assert.Equal("Lifecycle", GetJob(zSession, zJob.ObjectID).Name)

        Dim zChanged As New ScheduledJob(zJob.ObjectID, "Lifecycle 2", "changed", zJob.Status, zJob.LastRun, zJob.NextRunDue, zJob.ItemToRun, zJob.HighestRC, zJob.SuccessNotifyees, zJob.FailureNotifyees, zJob.Calendar, zJob.UpdateLevel)
        Update(mzServer, zSession, New ServerRequest_UpdateScheduledJob(zChanged), zErr)
        Assert.True(zErr.RC = 0, zErr.ToString())
        Dim zJobs = Update(mzServer, zSession, New ServerRequest_GetScheduledJobs())
        Assert.Equal(CimeraServiceStatus.Running, zJobs.SchedulerStatus)
        Assert.Equal("Lifecycle 2", zJobs.ScheduledJobs(zJob.ObjectID).Name)

        ' Run now: the scheduler picks it up, records the run and keeps its log.
        Update(mzServer, zSession, New ServerRequest_RunScheduledJob(zJob.ObjectID), zErr)
        Assert.True(zErr.RC <= 4, zErr.ToString())
        Dim zLogs As Strings = Nothing
        Assert.True(WaitFor(Function()
                                zLogs = Update(mzServer, zSession, New ServerRequest_GetScheduledJobLogsList(zJob.ObjectID)).LogFiles
                                Return zLogs.Count = 1 AndAlso zLogs(0).EndsWith("completed rc=0.txt")
                            End Function, 60), zLogs.ToString())
        Assert.True(WaitFor(Function() GetJob(zSession, zJob.ObjectID).LastRun.IsNotNull, 30))
        Dim strLog = Update(mzServer, zSession, New ServerRequest_GetScheduledJobLogData(zJob.ObjectID, zLogs(0))).LogFileData
        Assert.Contains("Reconcile complete", strLog)

        ' A stopped scheduler runs nothing until it is started again.
        Assert.Equal(CimeraServiceStatus.Stopped, Update(mzServer, zSession, New ServerRequest_ControlScheduler(ServerRequest_ControlScheduler.Action.Stop)).Status)
        Update(mzServer, zSession, New ServerRequest_RunScheduledJob(zJob.ObjectID), zErr)
        Assert.Contains("CIS178E", zErr.ToString())
        Assert.Equal(CimeraServiceStatus.Running, Update(mzServer, zSession, New ServerRequest_ControlScheduler(ServerRequest_ControlScheduler.Action.Start)).Status)

        Update(mzServer, zSession, New ServerRequest_DeleteScheduledJob(zJob.ObjectID), zErr)
        Assert.True(zErr.RC = 0, zErr.ToString())
        Assert.False(Update(mzServer, zSession, New ServerRequest_GetScheduledJobs()).ScheduledJobs.Exists(zJob.ObjectID))
    End Sub

    ''' <summary>Jobs asked to run at once beyond SchedulerMaxConcurrentJobs (3) wait for a free place and then run.</summary>
    <Fact>
    Public Sub RunRequestsBeyondTheLimitRunLater()
        Dim zSession = mzServer.Logon()
        Dim zJobs As New List(Of ScheduledJob)
        Dim zRequests As New List(Of ServerRequest)
        For intIndex As Integer = 1 To 4
            Dim zJob = NewJob(zSession, "Asked" & intIndex, ScheduledJob.JobStatus.Disabled, Now.AddDays(1))
            zJobs.Add(zJob)
            zRequests.Add(New ServerRequest_RunScheduledJob(zJob.ObjectID))
        Next
        ' One call asks for all four, so the scheduler finds them in the same pass.
        Dim zErr As ErrorInfo = Nothing
        Send(mzServer, zSession, zErr, zRequests.ToArray())
        Assert.True(zErr.RC <= 4, zErr.ToString())
        For Each zJob As ScheduledJob In zJobs
            Dim strID As String = zJob.ObjectID
            Assert.True(WaitFor(Function() GetJob(zSession, strID).LastRun.IsNotNull, 60), zJob.Name & " did not run")
        Next
    End Sub

    ''' <summary>The scheduler runs active jobs that are due by itself: one that ends well is due again at its next hour, one that fails is disabled;
    ''' a once-a-day job is next due on a day it may run on, and one with no day to run on is never due again.</summary>
    <Fact>
    Public Sub DueJobsRunByThemselves()
        Dim zSession = mzServer.Logon()
        Dim zGood = NewJob(zSession, "Due", ScheduledJob.JobStatus.Active, Now.AddMinutes(-1))
        Dim zBad = NewJob(zSession, "Failing", ScheduledJob.JobStatus.Active, Now.AddMinutes(-1), False)
        Dim eDay As DayOfWeek = Now.AddDays(3).DayOfWeek
        Dim zOneDay As New CalendarEntry_Daily With {.StartTime = New CimeraTime("00:00"), .EndTime = New CimeraTime("23:59"), .Minutes = 0}
        zOneDay.RunOnDay(eDay) = True
        Dim zDaily = NewJob(zSession, "OneDay", ScheduledJob.JobStatus.Active, Now.AddMinutes(-1), True, zOneDay)
        Dim zNever = NewJob(zSession, "NoDay", ScheduledJob.JobStatus.Active, Now.AddMinutes(-1), True, New CalendarEntry_Daily With {.StartTime = New CimeraTime("00:00"), .EndTime = New CimeraTime("23:59"), .Minutes = 0})

        Assert.True(WaitFor(Function() GetJob(zSession, zGood.ObjectID).LastRun.IsNotNull AndAlso GetJob(zSession, zBad.ObjectID).Status <> ScheduledJob.JobStatus.Active, 60))
        zGood = GetJob(zSession, zGood.ObjectID)
        Assert.Equal(ScheduledJob.JobStatus.Active, zGood.Status)
        Assert.InRange(zGood.NextRunDue.ToDateAndTime(CimeraDateTime.TimeZoneMode.Local), Now, Now.AddMinutes(60))
        Assert.Equal(ScheduledJob.JobStatus.DisabledAfterFailure, GetJob(zSession, zBad.ObjectID).Status)

        Assert.True(WaitFor(Function() GetJob(zSession, zDaily.ObjectID).LastRun.IsNotNull AndAlso GetJob(zSession, zNever.ObjectID).LastRun.IsNotNull, 60))
        Assert.Equal(eDay, GetJob(zSession, zDaily.ObjectID).NextRunDue.ToDateAndTime(CimeraDateTime.TimeZoneMode.Local).DayOfWeek)
        Assert.True(GetJob(zSession, zNever.ObjectID).NextRunDue.ToDateAndTime(CimeraDateTime.TimeZoneMode.UTC) > Now.AddYears(1))
    End Sub

End Class
