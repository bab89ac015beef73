Imports System.IO
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server

''' <summary>The SMTP receiver of stubs/smtp_receiver.py on 127.0.0.1 and a port; Output holds what it has received.</summary>
Public Class SmtpReceiver
    Implements IDisposable

    Private ReadOnly mzProcess As Process
    Private ReadOnly mzOutput As New Text.StringBuilder

    Public Sub New(ByVal rintPort As Integer)
        Dim strScript As String = Path.Combine(New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Parent.Parent.Parent.FullName, "stubs", "smtp_receiver.py")
        mzProcess = New Process With {.StartInfo = New ProcessStartInfo("python3", "-W ignore -u """ & strScript & """ 127.0.0.1 " & rintPort) With {.UseShellExecute = False, .RedirectStandardOutput = True}}
        AddHandler mzProcess.OutputDataReceived, Sub(s, e)
                                                      SyncLock mzOutput
                                                          mzOutput.AppendLine(e.Data)
                                                      End SyncLock
                                                  End Sub
        mzProcess.Start()
        mzProcess.BeginOutputReadLine()
        Assert.True(WaitFor(Function() Output.Contains("SMTP receiver ready"), 30), "The SMTP receiver did not start")
    End Sub

    Public ReadOnly Property Output As String
        Get
            SyncLock mzOutput
                Return mzOutput.ToString()
            End SyncLock
        End Get
    End Property

    Public Shared Function FreePort() As Integer
        Dim zListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        zListener.Start()
        FreePort = CType(zListener.LocalEndpoint, Net.IPEndPoint).Port
        zListener.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mzProcess.HasExited Then mzProcess.Kill()
        mzProcess.WaitForExit()
    End Sub

End Class

''' <summary>A server that mails to its own port, looks at its queues every second and retries after one second.</summary>
Public Class MailServerFixture
    Inherits ServerFixture

    Public ReadOnly SmtpPort As Integer

    Public Sub New()
        Me.New(SmtpReceiver.FreePort())
    End Sub

    Private Sub New(ByVal rintSmtpPort As Integer)
        MyBase.New(Nothing, New Dictionary(Of String, String) From {{"MessagingSleepSeconds", "1"}, {"MessagingRetrySeconds", "1"}, {"MessagingMaxFailures", "2"}, {"SchedulerSleepSeconds", "1"}}, rintSmtpPort)
        SmtpPort = rintSmtpPort
    End Sub

    ''' <summary>The messaging manager's log.</summary>
    Public Function MessagingLog() As String
        Using zReader As New StreamReader(New FileStream(Path.Combine(Folder, "Logs", "Messaging Manager", "Messaging Log.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return zReader.ReadToEnd()
        End Using
    End Function

End Class

''' <summary>E-mail from the running server to the SMTP receiver: a custom mail, a scheduler mail built from its template.</summary>
Public Class MailTests
    Implements IClassFixture(Of MailServerFixture)

    Private ReadOnly mzServer As MailServerFixture

    Public Sub New(ByVal rzServer As MailServerFixture)
        mzServer = rzServer
    End Sub

    Private Shared Function NewMail(ByVal rstrTo As String, ByVal rstrSubject As String) As CimeraMailMessage
        Return New CimeraMailMessage With {.From = "sender@example.com", .To = rstrTo, .Cc = "copy@example.com", .Bcc = "blind@example.com", .Subject = rstrSubject, .Body = "Body of " & rstrSubject, .IsBodyHTML = False}
    End Function

    <Fact>
    Public Sub CustomMailReachesTheReceiver()
        Using zReceiver As New SmtpReceiver(mzServer.SmtpPort)
            Dim zErr As ErrorInfo = Nothing
            Dim zSession = mzServer.Logon()
            ' A mail without Cc and Bcc goes out, and the manager goes on to the next.
            Update(mzServer, zSession, New ServerRequest_EmailCustomRequest(New CimeraMailMessage With {.From = "sender@example.com", .To = "plain@example.com", .Subject = "Plain mail", .Body = "Plain"}), zErr)
            Assert.True(zErr.RC = 0, zErr.ToString())
            Update(mzServer, zSession, New ServerRequest_EmailCustomRequest(NewMail("someone@example.com", "Custom mail")), zErr)
            Assert.True(zErr.RC = 0, zErr.ToString())
            Assert.True(WaitFor(Function() zReceiver.Output.Contains("Body of Custom mail" & vbLf), 60), mzServer.MessagingLog())
            Assert.Contains("TO: plain@example.com" & vbLf & "SUBJECT: Plain mail" & vbLf, zReceiver.Output)
            Assert.Contains("TO: someone@example.com, copy@example.com, blind@example.com" & vbLf & "SUBJECT: Custom mail" & vbLf & "Body of Custom mail" & vbLf, zReceiver.Output)
        End Using

        ' A server that never answers holds a mail past Stop's 10 s wait: the worker is killed and
        ' writes its last line before the log is closed, and the program ends without a fault.
        Dim zSilent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, mzServer.SmtpPort)
        zSilent.Start()
        Update(mzServer, mzServer.Logon(), New ServerRequest_EmailCustomRequest(NewMail("held@example.com", "Held mail")))
        Assert.True(WaitFor(Function() mzServer.MessagingLog().Contains("Sending mail to: held@example.com"), 60), mzServer.MessagingLog())
        Dim intExitCode As Integer = mzServer.StopServer()
        zSilent.Stop()
        Dim strLog As String = mzServer.MessagingLog()
        mzServer.Start()
        Assert.Equal(0, intExitCode)
        Assert.Contains("Messaging Manager stopped", strLog.Substring(strLog.LastIndexOf("Killing Messaging Manager")))
    End Sub

    ''' <summary>A scheduled job's success mail goes to its notifyee, with the body made from Templates/EmailNotificationScheduledJob.txt.</summary>
    <Fact>
    Public Sub JobMailIsMadeFromItsTemplate()
        Using zReceiver As New SmtpReceiver(mzServer.SmtpPort)
            Dim zSession = mzServer.Logon()
            Dim strConn As String = MakeSource(mzServer, "MailJob", "CREATE TABLE SRC (UID TEXT, BKT TEXT)")
            Dim strEds = Update(mzServer, zSession, New ServerRequest_CreateExternalDataSource(New ExternalDataSource("", "MailJob", "", ExternalDataSource.DataSourceType.ODBC, strConn, "SELECT UID AS ""FLD:A$CIUID"", BKT AS ""FLD:O$CIBUCKET"" FROM SRC", "TYP:$NONVER", ExternalDataSource.ReconcileOptions.eAddIfNotPresent, New CimeraDateTime(""), 87, 0))).ExternalDataSource.ObjectID
            Dim zJob As New ScheduledJob("", "Mailing job", "", ScheduledJob.JobStatus.Disabled, New CimeraDateTime(""), New CimeraDateTime(Now.AddDays(1), CimeraDateTime.TimeZoneMode.Local), strEds, 4, New Strings("ops@example.com"), New Strings(), New Calendar, 0)
            Dim strJob = Update(mzServer, zSession, New ServerRequest_CreateScheduledJob(zJob)).ScheduledJob.ObjectID

            Update(mzServer, zSession, New ServerRequest_RunScheduledJob(strJob))
            Dim strMail As String = "TO: ops@example.com" & vbLf & "SUBJECT: Scheduled Job 'Mailing job' (" & strJob & ") completed RC=0" & vbLf &
                                    "The scheduled job Mailing job (" & strJob & ") has finished with return code 0."
            ' The receiver writes the mail line by line, so the wait is for all of it.
            Assert.True(WaitFor(Function() zReceiver.Output.Contains(strMail), 60), zReceiver.Output & mzServer.MessagingLog())
        End Using
    End Sub

End Class

''' <summary>With no SMTP server listening, a mail is retried, a server that comes up gets it, and too many failures in a row stop the messaging manager.</summary>
Public Class MailServerDownTests
    Implements IClassFixture(Of MailServerFixture)

    Private ReadOnly mzServer As MailServerFixture

    Public Sub New(ByVal rzServer As MailServerFixture)
        mzServer = rzServer
    End Sub

    Private Function Requeued() As Integer
        Return (mzServer.MessagingLog().Length - mzServer.MessagingLog().Replace("- Will requeue for retry", "").Length) \ "- Will requeue for retry".Length
    End Function

    <Fact>
    Public Sub MailIsRetriedUntilTooManyFailures()
        Dim zSession = mzServer.Logon()
        Dim zMail As New CimeraMailMessage With {.From = "sender@example.com", .To = "late@example.com", .Cc = "copy@example.com", .Bcc = "blind@example.com", .Subject = "Late mail", .Body = "Late"}
        Update(mzServer, zSession, New ServerRequest_EmailCustomRequest(zMail))
        Assert.True(WaitFor(Function() Requeued() >= 1, 60), mzServer.MessagingLog())
        Using zReceiver As New SmtpReceiver(mzServer.SmtpPort)
            Assert.True(WaitFor(Function() zReceiver.Output.Contains("SUBJECT: Late mail"), 60), mzServer.MessagingLog())
        End Using

        ' MessagingMaxFailures is 2: the third failed pass in a row stops the manager, and mail is refused.
        Dim intBefore As Integer = Requeued()
        zMail.Subject = "Lost mail"
        Update(mzServer, zSession, New ServerRequest_EmailCustomRequest(zMail))
        Assert.True(WaitFor(Function() mzServer.MessagingLog().Contains("Maximum number of failures (2) exceeded"), 60), mzServer.MessagingLog())
        Assert.Equal(intBefore + 3, Requeued())
        Dim zErr As ErrorInfo = Nothing
        Update(mzServer, zSession, New ServerRequest_EmailCustomRequest(zMail), zErr)
        Assert.Contains("CIS241E", zErr.ToString())
    End Sub

End Class
