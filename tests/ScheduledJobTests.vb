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

    ''' <summary>Makes a source of no rows (or one that cannot be reached) and a job that reconciles it hourly, due at rdteDue.</summary>
    Private Function NewJob(ByVal rzSession As ZalvaRen.Cimera.UI.Session, ByVal rstrName As String, ByVal reStatus As ScheduledJob.JobStatus, ByVal rdteDue As Date, Optional ByVal rblnReachable As Boolean = True) As ScheduledJob
        Dim strConn As String = If(rblnReachable, MakeSource(mzServer, rstrName, "CREATE TABLE SRC (UID TEXT, BKT TEXT)"), "Driver=NoSuchDriver")
        Dim strEds = Update(mzServer, rzSession, New ServerRequest_CreateExternalDataSource(New ExternalDataSource("", rstrName, "", ExternalDataSource.DataSourceType.ODBC, strConn, "SELECT UID AS ""FLD:A$CIUID"", BKT AS ""FLD:O$CIBUCKET"" FROM SRC", "TYP:$NONVER", ExternalDataSource.ReconcileOptions.eAddIfNotPresent, New CimeraDateTime(""), 87, 0))).ExternalDataSource.ObjectID
        Dim zHourly As New CalendarEntry_Daily With {.StartTime = New CimeraTime("00:00"), .EndTime = New CimeraTime("23:59"), .Minutes = 60, .RunOnDay = {True, True, True, True, True, True, True}}
        Dim zCalendar As New Calendar
        zCalendar.Add(zHourly)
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

    ''' <summary>The scheduler runs active jobs that are due by itself: one that ends well is due again at its next hour, one that fails is disabled.</summary>
    <Fact>
    Public Sub DueJobsRunByThemselves()
        Dim zSession = mzServer.Logon()
        Dim zGood = NewJob(zSession, "Due", ScheduledJob.JobStatus.Active, Now.AddMinutes(-1))
        Dim zBad = NewJob(zSession, "Failing", ScheduledJob.JobStatus.Active, Now.AddMinutes(-1), False)

        Assert.True(WaitFor(Function() GetJob(zSession, zGood.ObjectID).LastRun.IsNotNull AndAlso GetJob(zSession, zBad.ObjectID).Status <> ScheduledJob.JobStatus.Active, 60))
        zGood = GetJob(zSession, zGood.ObjectID)
        Assert.Equal(ScheduledJob.JobStatus.Active, zGood.Status)
        Assert.InRange(zGood.NextRunDue.ToDateAndTime(CimeraDateTime.TimeZoneMode.Local), Now, Now.AddMinutes(60))
        Assert.Equal(ScheduledJob.JobStatus.DisabledAfterFailure, GetJob(zSession, zBad.ObjectID).Status)
    End Sub

End Class
