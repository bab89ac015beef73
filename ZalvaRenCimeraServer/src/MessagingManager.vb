' Runs a background worker that sends queued email requests over SMTP. The constructor reads
' settings from the application config over built-in defaults. Start opens the server log, checks
' that an SMTP server and a from address are set, and launches Run on its own thread; Run builds
' the SmtpClient, sets the status to Running, then repeats: drain the queue through
' ProcessMessageQueue, and wait on mzLock for the sleep or retry period. Producers add requests
' through the Queue property, which exists only while Running. SendEmail sorts each SMTP failure
' into requeue-and-retry, per-message retry, discard with a saved copy, or stopping the worker.
' Stop ends the worker by setting the status, pulsing the wait, polling, aborting and joining.
Imports ZalvaRen.Cimera.Common
Imports System.Net.Mail
Imports System.Text

Public Class MessagingManager
    ''' <summary>
    ''' Monitor object used only for the Wait in Run and the Pulse in Stop; the queue itself is
    ''' guarded by the synchronized wrapper the Queue property returns.
    ''' </summary>
    Private ReadOnly mzLock As Object
    Private mzQueue As Queue
    ''' <summary>
    ''' Written by both the caller's thread (Stop) and the worker (Run, SendEmail), and re-read by
    ''' the Run and ProcessMessageQueue loops on each pass, so a change from either side ends the
    ''' worker.
    ''' </summary>
    Private meStatus As CimeraServiceStatus
    Private mzMessagingConfig As MessagingConfiguration
    Private mzThread As Threading.Thread
    Private mzLog As ServerLog
    Private mzSmtpClient As SmtpClient
    ''' <summary>
    ''' Counts ProcessMessageQueue passes ended by a retriable error since the last successful send.
    ''' Run keeps going while it is at most MaxFailures, so with the default of 20 the 21st
    ''' consecutive failure ends the worker.
    ''' </summary>
    Private mintConsecutiveFailures As Integer

    ''' <summary>
    ''' Limit for the mailbox-busy and storage-allocation cases only. AttemptCount is raised before
    ''' the check, so the 11th such failure discards the message.
    ''' </summary>
    Public Const MAX_INDIVIDUAL_EMAIL_ATTEMPTS As Integer = 10

    ''' <summary>
    ''' Defaults are set first and then replaced by any numeric config value; the status starts as
    ''' Stopped, which Start requires.
    ''' </summary>
    Public Sub New()
        mzLock = New Object
        mzMessagingConfig = New MessagingConfiguration
        mzMessagingConfig.SleepPeriodMs = 10000
        mzMessagingConfig.RetryPeriodMs = 30000
        mzMessagingConfig.MaxFailures = 20

        mzMessagingConfig.SMTPServer = Configuration.ConfigurationManager.AppSettings("MessagingSMTPServer")
        mzMessagingConfig.SMTPServerUser = Configuration.ConfigurationManager.AppSettings("MessagingSMTPServerUser")
        mzMessagingConfig.SMTPServerPassword = Configuration.ConfigurationManager.AppSettings("MessagingSMTPServerPassword")
        mzMessagingConfig.EmailAddress = Configuration.ConfigurationManager.AppSettings("MessagingEmailAddressFrom")

        Dim strTemp As String = Configuration.ConfigurationManager.AppSettings("MessagingMaxFailures")
        ' A missing key reads as Nothing, which VB treats as equal to "", so the default stays. A
        ' non-numeric value also keeps the default without any log entry.
        If strTemp = "" Then
            ' Use default
        ElseIf IsNumeric(strTemp) = True Then
            mzMessagingConfig.MaxFailures = CInt(strTemp)
        End If

        strTemp = Configuration.ConfigurationManager.AppSettings("MessagingSleepSeconds")
        If strTemp = "" Then
            ' Use default
        ElseIf IsNumeric(strTemp) = True Then
            ' Seconds are converted to milliseconds, e.g. MessagingSleepSeconds "15" gives 15000.
            ' A decimal value passes IsNumeric and is rounded by CInt.
            mzMessagingConfig.SleepPeriodMs = CInt(strTemp) * 1000
        End If

        strTemp = Configuration.ConfigurationManager.AppSettings("MessagingRetrySeconds")
        If strTemp = "" Then
            ' Use default
        ElseIf IsNumeric(strTemp) = True Then
            mzMessagingConfig.RetryPeriodMs = CInt(strTemp) * 1000
        End If

        meStatus = CimeraServiceStatus.Stopped

        mzQueue = New Queue()
    End Sub

    ''' <summary>
    ''' Returns 0 both when the worker is launched and when it is refused because it is not
    ''' startable or not stopped; only the log says which. An error is returned only when the log
    ''' file is in use.
    ''' </summary>
    Public Function Start(ByVal rzErr As ErrorInfo) As Integer

        Try
            mzLog = New ServerLog("Messaging Manager", "Messaging Log", False)
            ' Config exposes this path; on failure it gets a marker prefix instead, so the problem
            ' shows there as well.
            mzMessagingConfig.LogFilePath = mzLog.LogFile
        Catch ex As FileInUseException
            mzMessagingConfig.LogFilePath = "<Error: File In Use, cannot update> " & ex.FilePath
            Return rzErr.AddError(CimeraServerError.CIS173(ex))
        End Try

        If IsStartable() = False Then
            mzLog.Write("Messaging Manager cannot be started as both an SMTP Server and a 'from' email address must be specified")
            mzLog.Write("SMTP Server:   " & mzMessagingConfig.SMTPServer)
            mzLog.Write("Email Address: " & mzMessagingConfig.EmailAddress)
        ElseIf meStatus <> CimeraServiceStatus.Stopped Then
            mzLog.Write("Messaging Manager cannot be started as its current status is not 'Stopped'")
            mzLog.Write("Current Status:   " & meStatus.ToString)
        Else
            ' Status stays Stopped until Run sets Running. Queue therefore returns Nothing until
            ' then, and the 100 ms pause gives Run time to get there but does not wait for it.
            mzThread = New Threading.Thread(AddressOf Run)

            ' If we are on Win7 (probably not in production) I believe we have to adjust the apartment state to enable access
            ' to Smtp
            mzThread.SetApartmentState(Threading.ApartmentState.MTA)

            mzThread.Start()

            'Yield to the messaging thread to start - 100 milliseconds should do it.
            System.Threading.Thread.Sleep(100)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Does nothing when already Stopped; otherwise it always closes and releases the log, so Start
    ''' can build a new one.
    ''' </summary>
    Public Sub [Stop]()
        If meStatus <> CimeraServiceStatus.Stopped Then
            meStatus = CimeraServiceStatus.Stopping
            mzLog.Write("Stopping Messaging Manager")

            ' Pulse needs the lock held. It wakes Run's Monitor.Wait so the loop re-checks the
            ' status at once instead of sleeping out the period. If the worker is mid-send, the
            ' Stopping status still ends ProcessMessageQueue's loop and Run's loop.
            SyncLock mzLock
                ' Pulse the sleeping thread.
                Threading.Monitor.Pulse(mzLock)
            End SyncLock

            ' Wait up to 10 seconds
            Dim intCount As Integer
            ' 20 checks 500 ms apart give the 10 seconds. Once the worker reports Stopped, the
            ' remaining passes skip the sleep.
            For intCount = 0 To 19
                If meStatus <> CimeraServiceStatus.Stopped Then
                    Threading.Thread.Sleep(500)
                End If
            Next

            ' Kill it if it failed to stop normally
            If meStatus <> CimeraServiceStatus.Stopped Then
                mzLog.Write("Killing Messaging Manager")
                mzThread.Abort()
            End If
            ' Run's Catch and Finally write to the log, so it is closed only once the worker has ended.
            mzThread.Join()

            mzLog.Close()
            mzLog = Nothing
            mzSmtpClient = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Each call wraps the same mzQueue in a synchronized wrapper, so producer threads and the
    ''' worker can enqueue and dequeue at once. Callers get Nothing unless the status is Running and
    ''' must check for it.
    ''' </summary>
    Public ReadOnly Property Queue As Queue
        Get
            If meStatus = CimeraServiceStatus.Running Then
                Return Queue.Synchronized(mzQueue)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' A missing config key reads as Nothing, which compares equal to "", so it counts as not set.
    ''' </summary>
    Public Function IsStartable() As Boolean
        If mzMessagingConfig.SMTPServer = "" OrElse mzMessagingConfig.EmailAddress = "" Then
            Return False
        End If
        Return True
    End Function

    Private Sub Run()
        Try
            mzLog.Write("Starting Messaging Manager (v " & GeneralCimeraFunctions.ApplicationVersion & ")")
            mzLog.Write("On machine : " & Environment.MachineName)
            mzLog.Write("Log file : " & mzLog.LogFile)

            ' Start launches Run only when IsStartable passed, so here the check only logs.
            If mzMessagingConfig.SMTPServer = "" OrElse mzMessagingConfig.EmailAddress = "" Then
                mzLog.Write("SMTP Server or Email address missing")
            End If
            mzLog.Write("SMTP Server: " & mzMessagingConfig.SMTPServer)
            mzLog.Write("Email Address: " & mzMessagingConfig.EmailAddress)

            mzLog.Write("Sleep period: " & mzMessagingConfig.SleepPeriodMs & " mS")
            mzLog.Write("Wait period after failure: " & mzMessagingConfig.RetryPeriodMs & " mS")
            mzLog.Write("Maximum consecutive number of failures before stopping: " & mzMessagingConfig.MaxFailures)

            mzSmtpClient = New SmtpClient(mzMessagingConfig.SMTPServer)
            ' Credentials are attached only when a user name is configured; otherwise the client
            ' sends with none.
            If mzMessagingConfig.SMTPServerUser <> "" Then mzSmtpClient.Credentials = New Net.NetworkCredential(mzMessagingConfig.SMTPServerUser, mzMessagingConfig.SMTPServerPassword)

            mzThread = Threading.Thread.CurrentThread

            meStatus = CimeraServiceStatus.Running

            mzLog.Write("Messaging Manager started")
            mintConsecutiveFailures = 0

            ' Stop or an unrecoverable send error sets a status other than Running, and too many
            ' retriable errors raise the failure count; either ends the loop.
            Do While meStatus = CimeraServiceStatus.Running AndAlso mintConsecutiveFailures <= mzMessagingConfig.MaxFailures
                ProcessMessageQueue()
                If meStatus = CimeraServiceStatus.Running Then
                    SyncLock mzLock
                        ' Monitor.Wait releases mzLock and returns early only on Stop's Pulse.
                        ' Newly queued requests do not wake it, so they wait up to the sleep
                        ' period (default 10 s), or the retry period (default 30 s) after a failed
                        ' pass.
                        If mintConsecutiveFailures > 0 Then
                            Threading.Monitor.Wait(mzLock, mzMessagingConfig.RetryPeriodMs)
                        Else
                            Threading.Monitor.Wait(mzLock, mzMessagingConfig.SleepPeriodMs)
                        End If
                    End SyncLock
                End If
            Loop
            If mintConsecutiveFailures > mzMessagingConfig.MaxFailures Then mzLog.Write("Maximum number of failures (" & mzMessagingConfig.MaxFailures & ") exceeded")
        Catch ex As Exception
            mzLog.Write("Unrecoverable exception: " & ex.ToString)
        Finally
            ' Runs on every exit path, including an abort, so Stop's polling sees Stopped.
            meStatus = CimeraServiceStatus.Stopped
            mzLog.Write("Messaging Manager stopped  (v " & GeneralCimeraFunctions.ApplicationVersion & ")" & vbCrLf & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the count once, so a message requeued during this pass is not retried until the next
    ''' pass. For example, with 3 queued and one requeued, 3 are handled and 1 is left. A retriable
    ''' error ends the pass with the rest still queued; any other exception reaches Run's Catch and
    ''' stops the worker.
    ''' </summary>
    Private Sub ProcessMessageQueue()
        Try
            Dim intCount As Integer = Me.Queue.Count
            Do While intCount > 0 AndAlso meStatus = CimeraServiceStatus.Running
                Dim rzMessageRequest As MessagingManagerRequest
                rzMessageRequest = CType(Me.Queue.Dequeue, MessagingManagerRequest)

                ' A request of any other type is dequeued and dropped without a log entry.
                Select Case True
                    Case TypeOf rzMessageRequest Is EmailNotification
                        SendEmailNotification(CType(rzMessageRequest, EmailNotification))
                    Case TypeOf rzMessageRequest Is EmailCustomRequest
                        SendEmailCustom(CType(rzMessageRequest, EmailCustomRequest))
                End Select
                intCount -= 1
            Loop
        Catch ex As RetriableServerException
            mintConsecutiveFailures += 1
        End Try
    End Sub

    ''' <summary>
    ''' The template text becomes a plain-text body, and the notification then adjusts the message
    ''' before it is sent.
    ''' </summary>
    Private Sub SendEmailNotification(ByRef rzEmailNotification As EmailNotification)
        ' Retrieve the email template and send an email based on it
        Dim strEmailTemplate As String = GetEmailTemplate(rzEmailNotification)

        Dim rzEmail As New MailMessage(mzMessagingConfig.EmailAddress, rzEmailNotification.EmailAddress)
        rzEmail.Body = strEmailTemplate
        rzEmail.IsBodyHtml = False
        rzEmailNotification.TailorEmailMessage(rzEmail)

        SendEmail(CType(rzEmailNotification, MessagingManagerRequest), rzEmail, "Email Notifications")
    End Sub

    ''' <summary>
    ''' Looks for "&lt;TypeName&gt;.txt" under the database's own Templates folder, then under
    ''' the shared Templates folder, both in the server's folder: the one CimeraDB.Config is read
    ''' from (UpdateServer.Start), the working folder or else
    ''' CommonApplicationData\ZalvaRen\Cimera\Server. Returns "" when neither exists, so the
    ''' message is sent with an empty body.
    ''' </summary>
    Private Function GetEmailTemplate(ByVal rzEmailNotification As EmailNotification) As String
        Dim strServerDir As String = If(System.IO.File.Exists("CimeraDB.Config"), "", System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ZalvaRen\Cimera\Server\")
        Dim rstrTemplatePath = IO.Path.Combine(strServerDir, rzEmailNotification.CimeraDb.DBID, "Templates", rzEmailNotification.GetType().Name & ".txt")

        If System.IO.File.Exists(rstrTemplatePath) = True Then
            Return ReadTemplate(rstrTemplatePath)
        Else
            rstrTemplatePath = IO.Path.Combine(strServerDir, "Templates", rzEmailNotification.GetType().Name & ".txt")
            If System.IO.File.Exists(rstrTemplatePath) = True Then
                Return ReadTemplate(rstrTemplatePath)
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Copies the request's own message fields into a new MailMessage. Cc and Bcc are added only
    ''' when non-empty, because MailAddressCollection.Add rejects an empty string.
    ''' </summary>
    Private Sub SendEmailCustom(ByRef rzEmailCustom As EmailCustomRequest)

        Dim rzEmail As New MailMessage(rzEmailCustom.MailMessage.From, rzEmailCustom.MailMessage.To)
        If rzEmailCustom.MailMessage.Bcc <> "" Then rzEmail.Bcc.Add(rzEmailCustom.MailMessage.Bcc)

        rzEmail.Body = rzEmailCustom.MailMessage.Body
        rzEmail.BodyEncoding = Encoding.UTF8
        rzEmail.IsBodyHtml = rzEmailCustom.MailMessage.IsBodyHTML
        If rzEmailCustom.MailMessage.Cc <> "" Then rzEmail.CC.Add(rzEmailCustom.MailMessage.Cc)

        ' Any priority other than Normal or High maps to Low.
        Select Case rzEmailCustom.MailMessage.Priority
            Case CimeraMailMessage.MailPriority.Normal
                rzEmail.Priority = MailPriority.Normal
            Case CimeraMailMessage.MailPriority.High
                rzEmail.Priority = MailPriority.High
            Case Else
                rzEmail.Priority = MailPriority.Low
        End Select

        rzEmail.Subject = rzEmailCustom.MailMessage.Subject

        SendEmail(CType(rzEmailCustom, MessagingManagerRequest), rzEmail, "Custom Emails")
    End Sub


    ''' <summary>
    ''' On success, saves a copy of the message under the log subfolder and resets the
    ''' consecutive-failure count. Every failure either discards the message (saving a copy under
    ''' "\Failed"), requeues it, or stops the worker.
    ''' </summary>
    Private Sub SendEmail(ByRef rzMessagingManagerRequest As MessagingManagerRequest, ByRef rzMailMessage As MailMessage, rstrLogSubDir As String)
        ' Record the email that we are about to send
        mzLog.Write("Sending mail to: " & rzMailMessage.To.ToString & ", Subject: " & rzMailMessage.Subject)
        Try
            mzSmtpClient.Send(rzMailMessage)
        Catch ex As SmtpFailedRecipientsException
            mzLog.Write("Mail sending failed:" & vbCrLf & "Exception: " & ex.ToString)
            mzLog.Write("- Email will be discarded")

            ' Save a copy of the failed message in Email Copies\Failed
            LogEmail(rzMessagingManagerRequest.CimeraDb.DBID, rzMailMessage, rstrLogSubDir & "\Failed")
            Exit Sub

        Catch ex As SmtpException
            mzLog.Write("Mail sending failed: Status Code=" & ex.StatusCode & vbCrLf & "Exception: " & ex.ToString)
            Select Case ex.StatusCode
                ' Requeues without touching AttemptCount, and the throw ends the current pass.
                ' ProcessMessageQueue then counts one consecutive failure and Run waits the retry
                ' period, so only MaxFailures bounds these retries.
                Case SmtpStatusCode.ServiceNotAvailable, SmtpStatusCode.GeneralFailure
                    mzLog.Write("- This may be a temporary service error")
                    mzLog.Write("- Will requeue for retry")
                    Queue.Enqueue(rzMessagingManagerRequest)
                    Throw New RetriableServerException
                Case SmtpStatusCode.LocalErrorInProcessing, SmtpStatusCode.InsufficientStorage, SmtpStatusCode.TransactionFailed
                    mzLog.Write("- This may be a temporary service error")
                    mzLog.Write("- Will requeue for retry")
                    Queue.Enqueue(rzMessagingManagerRequest)
                    Throw New RetriableServerException
                ' No exception is thrown here, so the pass continues with the next message and the
                ' consecutive-failure count is unchanged.
                Case SmtpStatusCode.ExceededStorageAllocation, SmtpStatusCode.MailboxBusy
                    rzMessagingManagerRequest.AttemptCount += 1
                    If rzMessagingManagerRequest.AttemptCount > MAX_INDIVIDUAL_EMAIL_ATTEMPTS Then
                        mzLog.Write("- Maximum attempts (" & MAX_INDIVIDUAL_EMAIL_ATTEMPTS & ") to send this email reached. Email will be discarded")

                        ' Save a copy of the failed message in Email Copies\Failed
                        LogEmail(rzMessagingManagerRequest.CimeraDb.DBID, rzMailMessage, rstrLogSubDir & "\Failed")
                    Else
                        mzLog.Write("- This is attempt " & rzMessagingManagerRequest.AttemptCount & ". Will requeue for retry")
                        Queue.Enqueue(rzMessagingManagerRequest)
                    End If
                    ' Just throw out this message and continue trying with the other messages
                Case SmtpStatusCode.MailboxUnavailable, SmtpStatusCode.UserNotLocalTryAlternatePath, SmtpStatusCode.MailboxNameNotAllowed
                    mzLog.Write("- Email will be discarded")

                    ' Save a copy of the failed message in Email Copies\Failed
                    LogEmail(rzMessagingManagerRequest.CimeraDb.DBID, rzMailMessage, rstrLogSubDir & "\Failed")
                    ' Just throw out this message and continue trying with the other messages - maybe the recipient email address will be fixed soon
                Case Else
                    mzLog.Write("- Unrecoverable error, Messaging Manager will not stop")
                    meStatus = CimeraServiceStatus.Stopped
            End Select
            Exit Sub

        Catch ex As Exception
            mzLog.Write("Mail sending failed:" & vbCrLf & "Exception: " & ex.ToString)
            mzLog.Write("- Email will be discarded")
            LogEmail(rzMessagingManagerRequest.CimeraDb.DBID, rzMailMessage, rstrLogSubDir & "\Failed")
            mzLog.Write("- Unrecoverable error, Messaging Manager will now stop")
            meStatus = CimeraServiceStatus.Stopped
            Exit Sub
        End Try

        mzLog.Write("Mail sent successfully")
        LogEmail(rzMessagingManagerRequest.CimeraDb.DBID, rzMailMessage, rstrLogSubDir)


        ' No exception
        mintConsecutiveFailures = 0
    End Sub

    ''' <summary>
    ''' Writes one log file per message, named from the time to the second, a dash, the
    ''' milliseconds, and then the recipients, e.g. under "Messaging Manager\Custom Emails\Failed".
    ''' </summary>
    Private Sub LogEmail(ByVal rstrDBID As String, ByVal rzMailMessage As MailMessage, ByVal rstrLogSubDir As String)
        Dim rzEmailLog As DatabaseLog = New DatabaseLog(rstrDBID, "Messaging Manager\" & rstrLogSubDir, Now.ToString("yyyy-MM-dd HH-mm-ss") & "-" & Now.Millisecond & " " & rzMailMessage.To.ToString(), False)

        Dim rzBuilder As StringBuilder = New StringBuilder()

        rzBuilder.Append("From: " & rzMailMessage.From.ToString() & vbCrLf)
        rzBuilder.Append("To: " & rzMailMessage.To.ToString & vbCrLf)
        rzBuilder.Append("CC: " & rzMailMessage.CC.ToString & vbCrLf)
        rzBuilder.Append("BCC: " & rzMailMessage.Bcc.ToString & vbCrLf)
        rzBuilder.Append("Attachments: " & vbCrLf)
        ' With no attachments the tab and "None" are written without a line break, so they run
        ' into the Priority line.
        If rzMailMessage.Attachments.Count = 0 Then
            rzBuilder.Append(vbTab & "None")
        Else
            For Each rzAttachment As Attachment In rzMailMessage.Attachments
                rzBuilder.Append(vbTab & rzAttachment.Name & vbCrLf)
            Next
        End If
        rzBuilder.Append("Priority: " & rzMailMessage.Priority & vbCrLf)
        rzBuilder.Append("Subject: " & rzMailMessage.Subject & vbCrLf)
        rzBuilder.Append("IsBodyHTML?: " & rzMailMessage.IsBodyHtml & vbCrLf)
        rzBuilder.Append("BODY START ------------------------------------------------------------------------------------" & vbCrLf)
        rzBuilder.Append(rzMailMessage.Body & vbCrLf & vbCrLf)
        rzBuilder.Append("BODY END --------------------------------------------------------------------------------------" & vbCrLf)
        rzBuilder.Append("Body Encoding: " & rzMailMessage.BodyEncoding.EncodingName & vbCrLf)
        rzBuilder.Append("Headers:" & vbCrLf)
        If rzMailMessage.Headers IsNot Nothing Then
            For intCount As Integer = 0 To rzMailMessage.Headers.Count() - 1
                rzBuilder.Append(vbTab & rzMailMessage.Headers.GetKey(intCount) & ": " & New Common.Strings(rzMailMessage.Headers.GetValues(intCount)).ToString & vbCrLf)
            Next
        End If
        rzBuilder.Append(vbCrLf)

        rzEmailLog.Write(vbCrLf & rzBuilder.ToString())
        rzEmailLog.Close()
        rzEmailLog = Nothing
    End Sub

    ''' <summary>
    ''' Reads the whole file as text; File.OpenText decodes it as UTF-8.
    ''' </summary>
    Public Function ReadTemplate(ByVal rstrPath As String) As String
        Dim rzStreamReader = System.IO.File.OpenText(rstrPath)

        Dim strTemplate As String = rzStreamReader.ReadToEnd()
        rzStreamReader.Close()

        Return strTemplate
    End Function

    ''' <summary>
    ''' Returns the same instance the worker reads, not a copy.
    ''' </summary>
    Public ReadOnly Property Config As MessagingConfiguration
        Get
            Return mzMessagingConfig
        End Get
    End Property

    Public ReadOnly Property Status As CimeraServiceStatus
        Get
            Return meStatus
        End Get
    End Property

    ''' <summary>
    ''' Nothing before Start and after Stop.
    ''' </summary>
    Public ReadOnly Property Log() As ServerLog
        Get
            Return mzLog
        End Get
    End Property

    ''' <summary>
    ''' Raised only by SendEmail after requeuing a message, to end ProcessMessageQueue's pass and
    ''' count a consecutive failure.
    ''' </summary>
    Private Class RetriableServerException
        Inherits Exception
    End Class

End Class
