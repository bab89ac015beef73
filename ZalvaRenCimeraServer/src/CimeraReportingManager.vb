Imports System.Threading
Imports System.Net.Mail
Imports ZalvaRen.Cimera.Common
Imports System.Configuration

''' -----------------------------------------------------------------------------
''' Project	 : CimeraReportingManager
''' Class	 : CimeraReportingManager
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Service which keeps the Reporting Database up to date from the reporting queue.
''' </summary>
''' -----------------------------------------------------------------------------
''' <remarks>
''' </remarks>
Public Class CimeraReportingManager

  'DB that this Reporting Manager will work with
  Private mzCimeraDb As CimeraDb

  'Cache of CI Objects
  Private mzCache As ReportingCache


  'Configuration info
  Private mzReportingManagerConfig As ReportingManagerConfiguration

  'Current status
  Private meStatus As CimeraServiceStatus

  'Last Processed queue id
  Private mintLastQueueIdProcessed As Integer

  'Log
  Private mzLog As DatabaseLog

  'Email Log
  Private mzEmailLog As DatabaseLog

  'Thread it runs in
  Private mzThread As Thread


#Region " Construction and Initialisation "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Constructor
  ''' </summary>
  ''' <param name="rzCimeraDb"></param>
  ''' <remarks>
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Public Sub New(ByVal rzCimeraDb As CimeraDb)
    mzCimeraDb = rzCimeraDb

    mzReportingManagerConfig = New ReportingManagerConfiguration()
    mzReportingManagerConfig.SleepPeriodMs = 20000
    ' The per-database key (suffixed with the DBID) takes precedence over the shared key. An
    ' empty or non-numeric value leaves the default. Example: a value of 30 gives a
    ' SleepPeriodMs of 30000.
    Dim strSleepPeriod As String = ConfigurationManager.AppSettings("ReportingSleepPeriodSeconds_" & Me.mzCimeraDb.DBID)
    If strSleepPeriod = "" Then
      strSleepPeriod = ConfigurationManager.AppSettings("ReportingSleepPeriodSeconds")
    End If
    If strSleepPeriod <> "" AndAlso IsNumeric(strSleepPeriod) Then
      mzReportingManagerConfig.SleepPeriodMs = CInt(strSleepPeriod) * 1000
    End If

    ' Applied as CommandTimeoutSecs on the reporting connection when queue entries are applied.
    ' The default is 30 seconds.
    mzReportingManagerConfig.SqlTimeoutSecs = 30
    Dim strTimeout As String = ConfigurationManager.AppSettings("ReportingDbSqlTimeoutSeconds_" & Me.mzCimeraDb.DBID)
    If strTimeout = "" Then
      strTimeout = ConfigurationManager.AppSettings("ReportingDbSqlTimeoutSeconds")
    End If
    If strTimeout <> "" AndAlso IsNumeric(strTimeout) Then
      mzReportingManagerConfig.SqlTimeoutSecs = CInt(strTimeout)
    End If

    ' The number of consecutive database-unavailable passes tolerated before the main loop gives
    ' up. The default is 10.
    mzReportingManagerConfig.DbUnavailableRetryCount = 10
    Dim strRetries As String = ConfigurationManager.AppSettings("ReportingDbUnavailableRetryCount_" & Me.mzCimeraDb.DBID)
    If strRetries = "" Then
      strRetries = ConfigurationManager.AppSettings("ReportingDbUnavailableRetryCount")
    End If
    If strRetries <> "" AndAlso IsNumeric(strRetries) Then
      mzReportingManagerConfig.DbUnavailableRetryCount = CInt(strRetries)
    End If

    ' Each credential pair follows the same rule: the per-DBID setting is used, and the shared
    ' setting is used only when that result is empty.
    mzCimeraDb.MainDb.SetDBUpdateUseridAndSetting(ConfigurationManager.AppSettings("CimeraDbQueueUser_" & Me.mzCimeraDb.DBID), "CimeraDbQueueUser_" & Me.mzCimeraDb.DBID)
    If mzCimeraDb.MainDb.DBUpdateUserid = "" Then
      mzCimeraDb.MainDb.SetDBUpdateUseridAndSetting(ConfigurationManager.AppSettings("CimeraDbQueueUser"), "CimeraDbQueueUser")
    End If

    mzCimeraDb.MainDb.SetDBUpdatePassword(ConfigurationManager.AppSettings("CimeraDbQueuePassword_" & Me.mzCimeraDb.DBID))
    If mzCimeraDb.MainDb.DBUpdatePassword = "" Then
      mzCimeraDb.MainDb.SetDBUpdatePassword(ConfigurationManager.AppSettings("CimeraDbQueuePassword"))
    End If

    mzCimeraDb.ReportingDb.SetDBUpdateUseridAndSetting(ConfigurationManager.AppSettings("ReportingDbUpdateUser_" & Me.mzCimeraDb.DBID), "ReportingDbUpdateUser_" & Me.mzCimeraDb.DBID)
    If mzCimeraDb.ReportingDb.DBUpdateUserid = "" Then
      mzCimeraDb.ReportingDb.SetDBUpdateUseridAndSetting(ConfigurationManager.AppSettings("ReportingDbUpdateUser"), "ReportingDbUpdateUser")
    End If

    mzCimeraDb.ReportingDb.SetDBUpdatePassword(ConfigurationManager.AppSettings("ReportingDbUpdatePassword_" & Me.mzCimeraDb.DBID))
    If mzCimeraDb.ReportingDb.DBUpdatePassword = "" Then
      mzCimeraDb.ReportingDb.SetDBUpdatePassword(ConfigurationManager.AppSettings("ReportingDbUpdatePassword"))
    End If

    ' Missing per-DBID mail settings fall back to the shared ones. An empty recipient list for a
    ' severity means those messages are only written to the email log.
    mzReportingManagerConfig.SMTPServer = ConfigurationManager.AppSettings("MessagingSMTPServer_" & Me.mzCimeraDb.DBID)
    If mzReportingManagerConfig.SMTPServer = "" Then mzReportingManagerConfig.SMTPServer = ConfigurationManager.AppSettings("MessagingSMTPServer")

    mzReportingManagerConfig.SMTPServerUser = ConfigurationManager.AppSettings("MessagingSMTPServerUser_" & Me.mzCimeraDb.DBID)
    If mzReportingManagerConfig.SMTPServerUser = "" Then mzReportingManagerConfig.SMTPServerUser = ConfigurationManager.AppSettings("MessagingSMTPServerUser")

    mzReportingManagerConfig.SMTPServerPassword = ConfigurationManager.AppSettings("MessagingSMTPServerPassword_" & Me.mzCimeraDb.DBID)
    If mzReportingManagerConfig.SMTPServerPassword = "" Then mzReportingManagerConfig.SMTPServerPassword = ConfigurationManager.AppSettings("MessagingSMTPServerPassword")


    mzReportingManagerConfig.EmailAddressFrom = ConfigurationManager.AppSettings("MessagingEmailAddressFrom_" & Me.mzCimeraDb.DBID)
    If mzReportingManagerConfig.EmailAddressFrom = "" Then
      mzReportingManagerConfig.EmailAddressFrom = ConfigurationManager.AppSettings("MessagingEmailAddressFrom")
    End If

    mzReportingManagerConfig.EmailAddressNotifyOnError = ConfigurationManager.AppSettings("MessagingEmailAddressNotifyOnError_" & Me.mzCimeraDb.DBID)
    If mzReportingManagerConfig.EmailAddressNotifyOnError = "" Then
      mzReportingManagerConfig.EmailAddressNotifyOnError = ConfigurationManager.AppSettings("MessagingEmailAddressNotifyOnError")
    End If
    mzReportingManagerConfig.EmailAddressNotifyOnWarning = ConfigurationManager.AppSettings("MessagingEmailAddressNotifyOnWarning_" & Me.mzCimeraDb.DBID)
    If mzReportingManagerConfig.EmailAddressNotifyOnWarning = "" Then
      mzReportingManagerConfig.EmailAddressNotifyOnWarning = ConfigurationManager.AppSettings("MessagingEmailAddressNotifyOnWarning")
    End If
    mzReportingManagerConfig.EmailAddressNotifyOnInformation = ConfigurationManager.AppSettings("MessagingEmailAddressNotifyOnInformation_" & Me.mzCimeraDb.DBID)
    If mzReportingManagerConfig.EmailAddressNotifyOnInformation = "" Then
      mzReportingManagerConfig.EmailAddressNotifyOnInformation = ConfigurationManager.AppSettings("MessagingEmailAddressNotifyOnInformation")
    End If

    'Start in correct state - stopped
    meStatus = CimeraServiceStatus.stopped
  End Sub

#End Region

#Region " Service Control Methods "

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Starts the Reporting Manager
  ''' </summary>
  ''' <param name="rzErr">Object to receive any errors that occur</param>
  ''' <remarks>
  ''' Starts the Reporting Manager running. It runs in its own thread. This method
  ''' returns a Return Code.
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Public Function [Start](ByVal rzErr As ErrorInfo) As Integer
    Dim zStartErr As New ErrorInfo()
    Try
      'Set up email log if not done so already
      If mzEmailLog Is Nothing Then
        Try
          mzEmailLog = New DatabaseLog(Me.mzCimeraDb.DBID, "ReportingManagerEmails", False)
        Catch ex As FileInUseException
          mzReportingManagerConfig.EmailLogFilePath = "<Error: Email Log File In Use, cannot update> " & ex.FilePath
          ' mzEmailLog stays Nothing on this path, so the Finally block sends no email. The
          ' error only reaches the caller through rzErr.
          Return zStartErr.AddError(CimeraServerError.CIS188(ex, Me.mzCimeraDb.DBID))
        End Try
        mzReportingManagerConfig.EmailLogFilePath = mzEmailLog.LogFile
      End If

      'Set up log if not done so already
      If mzLog Is Nothing Then
        Try
          mzLog = New DatabaseLog(Me.mzCimeraDb.DBID, "ReportingManager", False)
        Catch ex As FileInUseException
          mzReportingManagerConfig.LogFilePath = "<Error: Log File In Use, cannot update> " & ex.FilePath
          ' mzEmailLog is always set by now, because the block above either created it or
          ' returned.
          mzEmailLog.Write("Reporting Log file In Use: " & ex.ToString)
          Return zStartErr.AddError(CimeraServerError.CIS188(ex, Me.mzCimeraDb.DBID))
        End Try
        mzReportingManagerConfig.LogFilePath = mzLog.LogFile
      End If

      'If not already started
      If meStatus = CimeraServiceStatus.stopped Then
        ' Run moves the status from starting to running, or to stopped through its Finally
        ' block. Either way the wait loop below ends. It spins for as long as Run has not
        ' reached either point.
        Dim zRunThread As New Thread(New ThreadStart(AddressOf Me.Run))
        zRunThread.SetApartmentState(ApartmentState.MTA)
        zRunThread.Priority = ThreadPriority.BelowNormal
        meStatus = CimeraServiceStatus.starting
        zRunThread.Start()
        'Ensure thread has actually started
        Thread.Sleep(100)
        While meStatus = CimeraServiceStatus.starting
          Thread.Sleep(200)
        End While
        ' A successful start still returns through Finally. CIS196 is not added because the
        ' status is running, but the CIS201 message is emailed.
        If meStatus = CimeraServiceStatus.running Then
          Return zStartErr.AddError(CimeraServerError.CIS201(Me.mzCimeraDb.DBID))
        End If
      Else
        mzLog.Write("Reporting Manager cannot be started as its current status is not 'Stopped'")
        mzLog.Write("Current Status:   " & meStatus.ToString)
        zStartErr.AddError(CimeraServerError.CIS275(Me.mzCimeraDb.DBID, meStatus.ToString))
      End If

    Catch ex As Exception
      zStartErr.AddError(CimeraServerError.CIS001(ex))
    Finally
      ' Any status other than running at this point adds CIS196 with the log path. That covers a
      ' failed thread start, an exception, and a call made while the manager was not stopped.
      If meStatus <> CimeraServiceStatus.running Then
        'Reset in case it fails
        Dim strLogFile As String = ""
        If mzLog IsNot Nothing Then strLogFile = mzLog.LogFile
        zStartErr.AddError(CimeraServerError.CIS196(Me.mzCimeraDb.DBID, strLogFile))
      End If

      ' Emails are only sent once the email log exists, since SendReportingManagerEmail writes
      ' to it.
      If mzEmailLog IsNot Nothing Then
        SendReportingManagerEmail(zStartErr)
      End If

      rzErr.AddError(zStartErr)
    End Try
    Return rzErr.RC
  End Function

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Stops the Reporting Manager
  ''' </summary>
  ''' <param name="rzErr">Object to receive any errors that occur.</param>
  ''' <remarks>
  ''' Stops the Reporting Manager. This method returns a Return Code.
  ''' </remarks>
  ''' -----------------------------------------------------------------------------
  Public Function [Stop](ByVal rzErr As ErrorInfo) As Integer
    Try

      'If already stopped, just return
      If meStatus = CimeraServiceStatus.stopped Then
        Return CimeraError.RC_SUCCESS
      End If

      ' The status is set before the interrupt so that the woken thread sees stopping and leaves
      ' its loop.
      meStatus = CimeraServiceStatus.stopping
      mzLog.Write("The Cimera Reporting Server service has been stopped. Stopping Reporting Manager")
      mzEmailLog.Write("The Cimera Reporting Server service has been stopped. Stopping Reporting Manager")
      'If we are sleeping then wake the thread up
      mzThread.Interrupt()
      'We give it 35 seconds to stop - if it doesn't then we kill the thing.
      mzThread.Join(35000)
      If meStatus <> CimeraServiceStatus.stopped Then
        mzLog.Write("Killing Reporting Manager (v " & GeneralCimeraFunctions.ApplicationVersion() & ")")
        mzEmailLog.Write("Killing Reporting Manager (v " & GeneralCimeraFunctions.ApplicationVersion() & ")")
        mzThread.Abort()
      End If
      Dim zStopError As New ErrorInfo()
      zStopError.AddError(CimeraServerError.CIS200(Me.mzCimeraDb.DBID))
      SendReportingManagerEmail(zStopError)
      Return rzErr.AddError(zStopError)
    Finally
      ' This also runs on the early Return for an already stopped manager. The logs are closed
      ' and cleared on every Stop, and Start recreates them. Exceptions are swallowed so one
      ' failed close does not skip the other.
      Try
        mzEmailLog.Close()
        mzEmailLog = Nothing
      Catch ex As Exception
      End Try

      Try
        mzLog.Close()
        mzLog = Nothing
      Catch ex As Exception
      End Try
    End Try
  End Function

#End Region

#Region " Reporting Manager operation - Core Code "

  'Main loop
  Private Sub Run()

    Dim zDbAccessor As DBAccessor = Nothing
    Dim zDbAdmin As DBAdministrator = Nothing
    Try
      'Initialise Log file
      mzLog.Write("_______________________________________________________________________________")
      mzLog.Write("Starting Reporting Manager (v " & GeneralCimeraFunctions.ApplicationVersion() & ")")
      mzEmailLog.Write("_______________________________________________________________________________")
      mzEmailLog.Write("_______________________________________________________________________________")
      mzLog.Write("On machine : " & System.Environment.MachineName)
      mzLog.Write("Log file : " & mzLog.LogFile)
      ' Logged in minutes. Example: the default 20000 ms is written as 0.333… minutes.
      mzLog.Write("Sleep period: " & CStr(mzReportingManagerConfig.SleepPeriodMs / 60000) & " minutes")
      mzLog.Write("DB unavailable retry limit: " & CStr(mzReportingManagerConfig.DbUnavailableRetryCount))
      mzLog.Write("Reporting DB timeout: " & CStr(mzReportingManagerConfig.SqlTimeoutSecs) & " seconds")

      'Get handle on my own thread
      mzThread = Thread.CurrentThread

      'Reporting Manager is now running
      meStatus = CimeraServiceStatus.running
      mzLog.Write("Reporting Manager started")
      mzEmailLog.Write("Reporting Manager started (v " & GeneralCimeraFunctions.ApplicationVersion() & ")")
      mzEmailLog.Write("On machine : " & System.Environment.MachineName)
      mzEmailLog.Write("Log file : " & mzEmailLog.LogFile)

      mzLog.Write("Database: " & mzCimeraDb.DBID)
      mzEmailLog.Write("Database: " & mzCimeraDb.DBID)
      mzLog.Write("Email Log Location: " & mzEmailLog.LogFile)
      mzLog.Write("Email SMTP Server: " & mzReportingManagerConfig.SMTPServer)
      mzLog.Write("Emails sent from: " & mzReportingManagerConfig.EmailAddressFrom)
      mzLog.Write("Email Errors to: " & mzReportingManagerConfig.EmailAddressNotifyOnError)
      mzLog.Write("Email Warnings to: " & mzReportingManagerConfig.EmailAddressNotifyOnWarning)
      mzLog.Write("Email Information Messages to: " & mzReportingManagerConfig.EmailAddressNotifyOnInformation)

      'Check that this release provides support for this DBs schema level
      Dim intRC As Integer
      Dim rzErr As New ErrorInfo()
      Dim zCIDbAccessor As New DBAccessor(Me.mzCimeraDb.ReportingDb, DBAccessor.ConnectionMode.readOnly)
      Dim zStatus As ReportingStatus = Nothing
      intRC = ReportingStatusControl.GetSystemStatus(zCIDbAccessor, zStatus, rzErr)
      ' Return codes above RC_HMSG are treated as failures and stop the manager. Codes above
      ' RC_SUCCESS but not above RC_HMSG are logged and emailed by ProcessRc, and the manager
      ' carries on.
      If ProcessRc(intRC, rzErr) > CimeraError.RC_HMSG Then Exit Sub
      ' Resume point for queue processing. Only entries with a greater id are applied.
      mintLastQueueIdProcessed = zStatus.LastQueueId

      mzLog.Write("Reporting DB schema level: " & zStatus.DBSchemaLevel.ToString())
      ' Only the DataLevel part of the schema level has to match. Any other difference is logged
      ' but not checked.
      If zStatus.DBSchemaLevel.DataLevel <> CimeraDb.GetSchemaLevel().DataLevel Then
        rzErr = New ErrorInfo()
        intRC = rzErr.AddError(CimeraServerError.CIS177(Me.mzCimeraDb.DBID, zStatus.DBSchemaLevel.ToString(), CimeraDb.GetSchemaLevel.DataLevel))
        ProcessRc(intRC, rzErr)
        Exit Sub
      End If
      ' A last queue id of 0 means every queued entry with a positive id will be applied.
      If zStatus.LastQueueId = 0 Then
        mzLog.Write("Reporting Database has been rebuilt")
      Else
        mzLog.Write("Last processed Queue Id: " & zStatus.LastQueueId)
      End If


      'Initialise cache of cimera objects from the Reporting DB
      mzCache = New ReportingCache(mzCimeraDb)
      ' The cache is loaded from the reporting DB before the read-only accessor is disconnected.
      ' From here on, the processing methods compare incoming objects against this cache.
      intRC = mzCache.Start(zCIDbAccessor, rzErr)
      If ProcessRc(intRC, rzErr) > CimeraError.RC_HMSG Then Exit Sub
      intRC = zCIDbAccessor.Disconnect(rzErr)
      If ProcessRc(intRC, rzErr) > CimeraError.RC_HMSG Then Exit Sub
      zCIDbAccessor = Nothing

      Dim intDBUnavailableCount As Integer = 0

      'Enter main loop
      Dim zErrorUpdate As ErrorInfo
      Dim lastError As CimeraError
      While meStatus = CimeraServiceStatus.running

        'Check Queue DB for update requests and apply them to the Reporting DB
        zErrorUpdate = New ErrorInfo()
        intRC = CheckAndProcessQueue(zErrorUpdate)
        If ProcessRc(intRC, zErrorUpdate) > CimeraError.RC_HMSG Then
          'Check was the failure due to DB unavailable? 
          lastError = zErrorUpdate.Errors(zErrorUpdate.Errors.Count - 1)
          If lastError.MessageID = "CIM009S" OrElse lastError.MessageID = "CIM031S" Then
            'Database server is unavailable - retry up to configured limit as DB may come back up
            intDBUnavailableCount += 1
            If intDBUnavailableCount > mzReportingManagerConfig.DbUnavailableRetryCount Then
              'Exit
              zErrorUpdate = New ErrorInfo()
              intRC = zErrorUpdate.AddError(CimeraServerError.CIS287(mzReportingManagerConfig.DbUnavailableRetryCount))
              ProcessRc(intRC, zErrorUpdate)
              Exit Sub
            Else
              'Log attempt and try again
              zErrorUpdate = New ErrorInfo()
              intRC = zErrorUpdate.AddError(CimeraServerError.CIS288(intDBUnavailableCount, mzReportingManagerConfig.DbUnavailableRetryCount))
              ProcessRc(intRC, zErrorUpdate)
            End If
          Else
            'Some error other than DB Unavailable - log and quit
            intRC = zErrorUpdate.AddError(CimeraServerError.CIS289())
            ProcessRc(intRC, zErrorUpdate)
            Exit Sub
          End If
        ElseIf intDBUnavailableCount > 0 Then
          intRC = zErrorUpdate.AddError(CimeraServerError.CIS292())
          ProcessRc(intRC, zErrorUpdate)
          intDBUnavailableCount = 0
        End If

        'Now sleep for a bit
        Try
          ' Stop sets the status to stopping and then interrupts this sleep. The exception is
          ' swallowed, and the While condition sees the new status and leaves the loop.
          Thread.Sleep(mzReportingManagerConfig.SleepPeriodMs)
        Catch ex As ThreadAbortException
        Catch ex As ThreadInterruptedException
        End Try
      End While
    Catch ex As Exception
      Dim zErr As New ErrorInfo
      zErr.AddError(CimeraServerError.CIS267(ex, Me.mzCimeraDb.DBID))
      mzLog.Write(zErr.ToString)
      SendReportingManagerEmail(zErr)
    Finally
      ' Runs on every exit from Run, including early Exit Sub on startup errors. Start's wait
      ' loop and Stop's Join both depend on the status reaching stopped here.
      meStatus = CimeraServiceStatus.stopped
      mzLog.Write("Reporting Manager stopped (v " & GeneralCimeraFunctions.ApplicationVersion() & ")" & vbCrLf & vbCrLf)
      mzEmailLog.Write("Reporting Manager stopped (v " & GeneralCimeraFunctions.ApplicationVersion() & ")" & vbCrLf & vbCrLf)
      If zDbAdmin IsNot Nothing AndAlso zDbAdmin.DBAccessor.IsConnected Then
        If zDbAdmin.DBAccessor.InTransaction Then zDbAdmin.DBAccessor.RollbackTransaction(New ErrorInfo())
        zDbAdmin.DBAccessor.Disconnect(New ErrorInfo)
      End If
      If zDbAccessor IsNot Nothing AndAlso zDbAccessor.IsConnected Then
        zDbAccessor.Disconnect(New ErrorInfo)
      End If
    End Try

  End Sub

  'Check the queue for new entries. Returns with no error if queue is empty.
  Private Function CheckAndProcessQueue(ByVal rzErr As ErrorInfo) As Integer
    Dim zRPQDbAccessor As DBAccessor = Nothing
    Dim zDbAdmin As DBAdministrator = Nothing

    Try
      Dim intRC As Integer

      'Keep reading entries and processing until the queue is emptied.
      'Connect to the RPQ DB to retrieve the entries
      zRPQDbAccessor = New DBAccessor(mzCimeraDb.MainDb, DBAccessor.ConnectionMode.readWrite)
      intRC = zRPQDbAccessor.Connect(rzErr)
      If intRC > CimeraError.RC_HMSG Then Return intRC

      Dim zQueueEntry As ReportingQueueEntry = Nothing
      intRC = RPQControl.GetNextQueueEntry(zRPQDbAccessor, zQueueEntry, rzErr)
      If intRC > CimeraError.RC_HMSG Then Return intRC

      Dim blnProcessedEntry As Boolean = False
      While zQueueEntry IsNot Nothing

        'Ignore the request if the queue Id is not greater than our current Id
        If zQueueEntry.QueueId > mintLastQueueIdProcessed Then

          'Connect to the Reporting DB if not connected already
          If zDbAdmin Is Nothing Then
            ' The reporting connection is opened only when the first entry needs applying. An
            ' empty queue, or a queue holding only already-processed ids, does not connect here.
            zDbAdmin = New DBAdministrator(New DBAccessor(mzCimeraDb.ReportingDb, DBAccessor.ConnectionMode.readWrite))
            intRC = zDbAdmin.DBAccessor.Connect(rzErr)
            If intRC > CimeraError.RC_HMSG Then Return intRC
            zDbAdmin.DBAccessor.CommandTimeoutSecs = mzReportingManagerConfig.SqlTimeoutSecs
          End If
          ' One transaction per queue entry, committed below before the next entry is read.
          intRC = zDbAdmin.DBAccessor.StartTransaction(rzErr)

          LogAction(zQueueEntry)

          'Process the entry according to the type of its object
          Select Case True
            Case TypeOf zQueueEntry.Object Is CIObject
              intRC = ProcessItemAction(zDbAdmin.DBAccessor, zQueueEntry, rzErr)
              If intRC > CimeraError.RC_HMSG Then Return intRC
            Case TypeOf zQueueEntry.Object Is CacheObject
              Select Case True
                Case TypeOf zQueueEntry.Object Is Bucket
                  intRC = ProcessBucketAction(zDbAdmin.DBAccessor, zQueueEntry, rzErr)
                  If intRC > CimeraError.RC_HMSG Then Return intRC
                Case TypeOf zQueueEntry.Object Is [Status]
                  intRC = ProcessStatusAction(zDbAdmin.DBAccessor, zQueueEntry, rzErr)
                  If intRC > CimeraError.RC_HMSG Then Return intRC
                Case TypeOf zQueueEntry.Object Is Group
                  intRC = ProcessGroupAction(zDbAdmin.DBAccessor, zQueueEntry, rzErr)
                  If intRC > CimeraError.RC_HMSG Then Return intRC
                Case TypeOf zQueueEntry.Object Is User
                  intRC = ProcessUserAction(zDbAdmin.DBAccessor, zQueueEntry, rzErr)
                  If intRC > CimeraError.RC_HMSG Then Return intRC
                Case TypeOf zQueueEntry.Object Is ValidLink
                  intRC = ProcessValidLinkAction(zDbAdmin, zQueueEntry, rzErr)
                  If intRC > CimeraError.RC_HMSG Then Return intRC
                Case TypeOf zQueueEntry.Object Is Link
                  intRC = ProcessLinkAction(zDbAdmin, zQueueEntry, rzErr)
                  If intRC > CimeraError.RC_HMSG Then Return intRC
                Case TypeOf zQueueEntry.Object Is ItemType
                  intRC = ProcessItemTypeAction(zDbAdmin, zQueueEntry, rzErr)
                  If intRC > CimeraError.RC_HMSG Then Return intRC
                Case Else
                  intRC = ProcessOtherCacheObject(zDbAdmin, zQueueEntry, rzErr)
                  If intRC > CimeraError.RC_HMSG Then Return intRC
              End Select
            Case Else
              'Unhandled type of queue action - log it
              mzLog.Write("IGNORING " & zQueueEntry.Action.ToString() & " " & zQueueEntry.Object.GetType().Name() & ": " & zQueueEntry.Object.ToString())
          End Select

          'Update status with how far we've got. This will not get committed if we crash out before committing the main action below
          intRC = ReportingStatusControl.SetSystemStatus(zDbAdmin.DBAccessor, zQueueEntry.QueueId, Now.ToUniversalTime(), mzCache.CacheLevel, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC

          'Commit the transaction
          intRC = zDbAdmin.DBAccessor.CommitTransaction(rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC

          ' The in-memory position only advances after the commit succeeds. If processing fails
          ' part way, the entry is rolled back and the position stays put. The value read back
          ' from the status row on the next start then matches what the reporting tables
          ' actually hold.
          mintLastQueueIdProcessed = zQueueEntry.QueueId
          blnProcessedEntry = True
        End If

        'Now delete the queue entry from the queue                                                 
        intRC = RPQControl.DeleteQueueEntry(zRPQDbAccessor, zQueueEntry.QueueId, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC

        'Get the next one    
        intRC = RPQControl.GetNextQueueEntry(zRPQDbAccessor, zQueueEntry, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC

      End While

      ' When nothing was applied on this pass, the status row is still rewritten with the
      ' unchanged last id and the current UTC time. The row therefore records when the queue was
      ' last checked, even if it was empty.
      If blnProcessedEntry = False Then
        If zDbAdmin Is Nothing Then
          zDbAdmin = New DBAdministrator(New DBAccessor(mzCimeraDb.ReportingDb, DBAccessor.ConnectionMode.readWrite))
          intRC = zDbAdmin.DBAccessor.Connect(rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC
        End If
        intRC = ReportingStatusControl.SetSystemStatus(zDbAdmin.DBAccessor, _
                                                       Me.mintLastQueueIdProcessed, _
                                                       Now.ToUniversalTime(), _
                                                       Me.mzCache.CacheLevel, _
                                                       rzErr)

        If intRC > CimeraError.RC_HMSG Then Return intRC
      End If


      'Finally disconnect from the Reporting and RPQ databases
      If zDbAdmin IsNot Nothing Then
        intRC = zDbAdmin.DBAccessor.Disconnect(rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
        zDbAdmin = Nothing
      End If
      intRC = zRPQDbAccessor.Disconnect(rzErr)
      If intRC > CimeraError.RC_HMSG Then Return intRC
      zRPQDbAccessor = Nothing

      Return intRC

    Finally
      ' Every early Return above leaves through here. An open transaction is rolled back so a
      ' half-applied entry never commits. Its status row update is rolled back with it.
      If zDbAdmin IsNot Nothing AndAlso zDbAdmin.DBAccessor.IsConnected Then
        If zDbAdmin.DBAccessor.InTransaction Then zDbAdmin.DBAccessor.RollbackTransaction(rzErr)
        zDbAdmin.DBAccessor.Disconnect(rzErr)
      End If
      If zRPQDbAccessor IsNot Nothing AndAlso zRPQDbAccessor.IsConnected Then
        zRPQDbAccessor.Disconnect(rzErr)
      End If
    End Try

  End Function


#End Region

#Region " Reporting Manager operation - Processing actions "

  'NOTE: NOTHING MUST TRY TO CATCH ANY EXCEPTIONS. IF SOMETHING GOES WRONG, WE MUST STOP AND DO NO MORE UPDATES.
  'This ensures we do not leave the Reporting DB in an inconsistent state.

  'Processes a general notification
  Private Function ProcessRc(ByVal rintRc As Integer, ByVal rzErr As ErrorInfo) As Integer
    ' Anything above RC_SUCCESS is logged and emailed, including information and warning codes.
    ' The code is returned unchanged so callers can apply their own RC_HMSG test.
    If rintRc > CimeraError.RC_SUCCESS Then
      mzLog.Write(rzErr.ToString())
      SendReportingManagerEmail(rzErr)
    End If
    Return rintRc
  End Function

  'Logs the action to perform
  Private Sub LogAction(ByVal rzQueueEntry As ReportingQueueEntry)

    If TypeOf (rzQueueEntry.Object) Is CIObject Then
      mzLog.Write("Queue Entry(" & rzQueueEntry.QueueId & ") " & rzQueueEntry.Action.ToString() & " Item: " & mzCache.ResolveObjectReferences(CType(rzQueueEntry.Object, CIObject).ToObjectSpec.ToString))
    Else
      mzLog.Write("Queue Entry(" & rzQueueEntry.QueueId & ") " & rzQueueEntry.Action.ToString() & " " & rzQueueEntry.Object.GetType().Name() & ": " & CType(rzQueueEntry.Object, CacheObject).ToString())
    End If

  End Sub


#Region " Processing Cache Object Actions "

  'Processes a CI Object Action
  Public Function ProcessItemAction(ByVal rzReportingDbAccessor As DBAccessor, _
                                          ByVal rzQueueEntry As ReportingQueueEntry, _
                                          ByVal rzErr As ErrorInfo) As Integer

    Dim zItemTypeDef As ItemType = mzCache.CITypes.GetTypeDef(CType(rzQueueEntry.Object, CIObject).CIType)
    Dim zItem As CIObject = CType(rzQueueEntry.Object, CIObject)
    'First calculate whether this update changes any fields
    Dim blnFieldChanges As Boolean = False
    ' Only an Update with at least one changed field rewrites the item data. An Update that
    ' changes only links skips straight to the link handling below.
    If rzQueueEntry.Action = ReportingQueueAction.Update AndAlso zItem.Fields.ChangedFieldCount > 0 Then
      blnFieldChanges = True
    End If

    'If it is a delete or an update that changes fields, first delete the data in views / tables and max/min fields prior to adding new data
    'We need to do this first then reinsert the updated data because finding data to delete uses fields in the data table.
    If rzQueueEntry.Action = ReportingQueueAction.Delete OrElse (rzQueueEntry.Action = ReportingQueueAction.Update AndAlso blnFieldChanges = True) Then
      Dim intRC As Integer
      If TypeOf rzQueueEntry.Object Is CIVersion Then
        intRC = ReportingDbControl.DeleteVersion(mzCache, rzReportingDbAccessor, CType(zItem, CIVersion), zItemTypeDef, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
      Else
        intRC = ReportingDbControl.DeleteItem(mzCache, rzReportingDbAccessor, zItem, zItemTypeDef, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
      End If
    End If

    'Now, if it is an add, or an update that changes fields, store the updated data to the item
    If rzQueueEntry.Action = ReportingQueueAction.Add OrElse (rzQueueEntry.Action = ReportingQueueAction.Update AndAlso blnFieldChanges = True) Then
      Dim intRC As Integer
      If TypeOf rzQueueEntry.Object Is CIVersion Then
        intRC = ReportingDbControl.StoreVersion(mzCache, rzReportingDbAccessor, CType(rzQueueEntry.Object, CIVersion), zItemTypeDef, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
      Else
        intRC = ReportingDbControl.StoreItem(mzCache, rzReportingDbAccessor, zItem, zItemTypeDef, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
      End If
    End If

    'Now store the links if there are any
    If rzQueueEntry.Action = ReportingQueueAction.Delete Then
      'Delete all links of the item
      For Each zLinkSet As LinkSet In zItem.LinkSets
        For Each zCILinkData As CILinkData In zLinkSet.CILinks
          Dim intRC As Integer = ReportingDbControl.DeleteLink(mzCache, rzReportingDbAccessor, zCILinkData.CILink, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC
        Next
      Next
    ElseIf Not zItem.LinkSets Is Nothing Then

      'if the update shows changes then we want to delete that instance ONLY
      'we will then store the updated record if necessary.
      For Each zLinkSet As LinkSet In zItem.LinkSets

        'work out if it is a one-one relationship
        Dim zValidLink As ValidLink = mzCache.ValidLinks(zLinkSet.ValidLinkKey.Id)
        ' Only changed links are touched. An Add is stored without a delete, a Delete is removed
        ' without a store, and any other change is deleted then stored.
        For Each zCILinkData As CILinkData In zLinkSet.CILinks.GetChangedLinks()

          'Delete the changed instance first unless it is newly added
          If zCILinkData.ChangeType <> CILinkData.LinkChange.Added Then
            Dim intRC As Integer = ReportingDbControl.DeleteLink(mzCache, rzReportingDbAccessor, zCILinkData.CILink, rzErr)
            If intRC > CimeraError.RC_HMSG Then Return intRC
          End If

          If zCILinkData.ChangeType <> CILinkData.LinkChange.Deleted Then
            Dim intRC As Integer = ReportingDbControl.StoreLink(mzCache, rzReportingDbAccessor, zCILinkData.CILink, False, rzErr)
            ' OneToOne valid links get a second StoreLink call with the flag set to True, once the
            ' first has succeeded.
            If zValidLink.Type = ValidLink.LinkType.OneToOne AndAlso intRC <= CimeraError.RC_HMSG Then
              intRC = ReportingDbControl.StoreLink(mzCache, rzReportingDbAccessor, zCILinkData.CILink, True, rzErr)
            End If
            If intRC > CimeraError.RC_HMSG Then Return intRC
          End If
        Next
      Next
    End If
    Return CimeraError.RC_SUCCESS
  End Function

  'Processes a CI Bucket Action
  Public Function ProcessBucketAction(ByVal rzReportingDbAccessor As DBAccessor, _
                                          ByVal rzQueueEntry As ReportingQueueEntry, _
                                          ByVal rzErr As ErrorInfo) As Integer

    'For Buckets just store or delete
    Dim intRC As Integer
    Dim zBucket As Bucket = CType(rzQueueEntry.Object, Bucket)
    If rzQueueEntry.Action = ReportingQueueAction.Update Then
      ' The cached copy is read before StoreCacheObject below, so it still holds the name from
      ' before this entry. Renaming in the reporting DB must happen before the store.
      Dim zExistingBucket As Bucket = mzCache.Buckets(rzQueueEntry.Object.ObjectID)
      If zBucket.Name <> zExistingBucket.Name Then
        intRC = ReportingDbControl.UpdateBucketName(mzCache, rzReportingDbAccessor, zExistingBucket.Name, zBucket.Name, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
      End If
    End If
    Select Case rzQueueEntry.Action
      Case ReportingQueueAction.Add, ReportingQueueAction.Update
        intRC = mzCache.StoreCacheObject(rzReportingDbAccessor, zBucket, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
      ' Any action other than Add or Update is handled as a delete. The same rule applies in the
      ' other Process methods.
      Case Else
        intRC = mzCache.DeleteCacheObject(rzReportingDbAccessor, zBucket.ObjectID, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
    End Select
    Return CimeraError.RC_SUCCESS
  End Function

  'Processes a CI Status Action
  Public Function ProcessStatusAction(ByVal rzReportingDbAccessor As DBAccessor, _
                                          ByVal rzQueueEntry As ReportingQueueEntry, _
                                          ByVal rzErr As ErrorInfo) As Integer

    'For Status just store or delete
    Dim intRC As Integer
    Dim zStatus As [Status] = CType(rzQueueEntry.Object, [Status])
    If rzQueueEntry.Action = ReportingQueueAction.Update Then
      ' Read before StoreCacheObject below, so the cached status still carries the old name.
      Dim zExistingStatus As [Status] = mzCache.Statuses(rzQueueEntry.Object.ObjectID)
      'If name has changed then we must update the views immediately, before we update the status.
      If zStatus.Name <> zExistingStatus.Name Then

        'If name of a CIStatus has changed then drop and recreate all views affected by the 
        'status change. (any views that included the old status name may have but never
        'will again or vice versa).
        'Get all life cycles that include this status
        Dim zLifeCycles As LifeCycleCollection = mzCache.LifeCycles.GetAllLifeCyclesUsingStatus(zStatus.ObjectID)
        ' Only item types whose life cycles use this status are affected. If there are none, the
        ' rename step is skipped, but the status is still stored.
        Dim zAffectedItemTypes As ItemTypeCollection = mzCache.CITypes.GetItemTypesUsingLifeCycles(zLifeCycles.KeyList)

        'Create quoted Item Type name list for these ItemTypes
        If zAffectedItemTypes.Count > 0 Then
          ' The list holds item type names, each wrapped in single quotes.
          Dim zQuotedItemTypeNames As New KeyList()
          For Each zItemType As ItemType In zAffectedItemTypes
            zQuotedItemTypeNames.Add("'" & zItemType.Name & "'")
          Next
          intRC = ReportingDbControl.UpdateStatusName(mzCache, rzReportingDbAccessor, zExistingStatus.Name, zStatus.Name, zQuotedItemTypeNames, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC
        End If

      End If
    End If
    Select Case rzQueueEntry.Action
      Case ReportingQueueAction.Add, ReportingQueueAction.Update
        intRC = mzCache.StoreCacheObject(rzReportingDbAccessor, zStatus, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
      Case Else
        intRC = mzCache.DeleteCacheObject(rzReportingDbAccessor, zStatus.ObjectID, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
    End Select
    Return CimeraError.RC_SUCCESS
  End Function

  'Processes a leaf Group Action
  Public Function ProcessGroupAction(ByVal rzReportingDbAccessor As DBAccessor, _
                                          ByVal rzQueueEntry As ReportingQueueEntry, _
                                          ByVal rzErr As ErrorInfo) As Integer

    'For Groups just store or delete. For updates we must update the group name instantly.
    Dim intRC As Integer
    Dim zGroup As Group = CType(rzQueueEntry.Object, Group)
    If rzQueueEntry.Action = ReportingQueueAction.Update Then
      Dim zExistingGroup As Group = mzCache.Groups(rzQueueEntry.Object.ObjectID)
      'If the group name has changed then update it in the reporting DB
      If zGroup.Name <> zExistingGroup.Name Then
        intRC = ReportingDbControl.UpdateGroupName(mzCache, rzReportingDbAccessor, zExistingGroup.Name, zGroup.Name, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
      End If
    End If
    Select Case rzQueueEntry.Action
      Case ReportingQueueAction.Add, ReportingQueueAction.Update
        intRC = mzCache.StoreCacheObject(rzReportingDbAccessor, zGroup, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
      Case Else
        intRC = mzCache.DeleteCacheObject(rzReportingDbAccessor, zGroup.ObjectID, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
    End Select
    Return CimeraError.RC_SUCCESS
  End Function

  'Processes a CI User Action
  Public Function ProcessUserAction(ByVal rzReportingDbAccessor As DBAccessor, _
                                          ByVal rzQueueEntry As ReportingQueueEntry, _
                                          ByVal rzErr As ErrorInfo) As Integer

    'For Users just store or delete
    Dim intRC As Integer
    Dim zUser As User = CType(rzQueueEntry.Object, User)
    If rzQueueEntry.Action = ReportingQueueAction.Update Then
      ' Read before StoreCacheObject below, so both the old userid and the old full name are
      ' still available for the update.
      Dim zExistingUser As User = mzCache.Users.Item(rzQueueEntry.Object.ObjectID)
      'If the users userid or fullname has changed, then any data stored using
      'this information must be updated.
      If zUser.Userid <> zExistingUser.Userid OrElse zUser.FullName <> zExistingUser.FullName Then
        intRC = ReportingDbControl.UpdateUseridOrName(mzCache, rzReportingDbAccessor, zExistingUser.Userid, zExistingUser.FullName, zUser.Userid, zUser.FullName, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
      End If
    End If
    Select Case rzQueueEntry.Action
      Case ReportingQueueAction.Add, ReportingQueueAction.Update
        intRC = mzCache.StoreCacheObject(rzReportingDbAccessor, zUser, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
      Case Else
        intRC = mzCache.DeleteCacheObject(rzReportingDbAccessor, zUser.ObjectID, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
    End Select
    Return CimeraError.RC_SUCCESS
  End Function

  'Processes a Valid Link Action
  Public Function ProcessValidLinkAction(ByVal rzReportingDbAdmin As DBAdministrator, _
                                          ByVal rzQueueEntry As ReportingQueueEntry, _
                                          ByVal rzErr As ErrorInfo) As Integer

    'For Links just store or delete. For updates we must rename the views instantly.
    Dim intRC As Integer
    Dim zValidLink As ValidLink = CType(rzQueueEntry.Object, ValidLink)
    Select Case rzQueueEntry.Action
      Case ReportingQueueAction.Add
        'If it is an add then create all views
        intRC = ReportingDbControl.CreateValidLink(mzCache, rzReportingDbAdmin, zValidLink, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC

      Case ReportingQueueAction.Update

        Dim zExistingValidLink As ValidLink = mzCache.ValidLinks(zValidLink.ObjectID)
        'If it is an update then rename views
        If zExistingValidLink.Name <> zValidLink.Name Then
          intRC = ReportingDbControl.UpdateValidLinkName(mzCache, rzReportingDbAdmin, zExistingValidLink, zValidLink, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC
        End If

      Case ReportingQueueAction.Delete
        intRC = ReportingDbControl.DeleteValidLink(mzCache, rzReportingDbAdmin, zValidLink, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
    End Select
    Select Case rzQueueEntry.Action
      Case ReportingQueueAction.Add, ReportingQueueAction.Update
        intRC = mzCache.StoreCacheObject(rzReportingDbAdmin.DBAccessor, zValidLink, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
      Case Else
        intRC = mzCache.DeleteCacheObject(rzReportingDbAdmin.DBAccessor, zValidLink.ObjectID, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC
    End Select

    Return CimeraError.RC_SUCCESS
  End Function

  'Processes a Link Action
  Public Function ProcessLinkAction(ByVal rzReportingDbAdmin As DBAdministrator, _
                                          ByVal rzQueueEntry As ReportingQueueEntry, _
                                          ByVal rzErr As ErrorInfo) As Integer

    Dim intRC As Integer
    Dim zLink As Link = CType(rzQueueEntry.Object, Link)
    Select Case rzQueueEntry.Action
      Case ReportingQueueAction.Add

        'If it is an add then store it into the tables
        intRC = mzCache.StoreCacheObject(rzReportingDbAdmin.DBAccessor, zLink, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC

      Case ReportingQueueAction.Update

        Dim zExistingLink As Link = mzCache.Links(zLink.ObjectID)

        'Work out what fields have changed
        Dim blnNameChanged As Boolean = False
        Dim zAddedFields As FieldDefCollection = Nothing
        Dim zDeletedFields As FieldDefCollection = Nothing
        CompareFields(zExistingLink.Fields, zLink.Fields, zAddedFields, zDeletedFields, blnNameChanged)
        ' An Update with no added or deleted fields and no name change stores nothing, so the
        ' cached Link keeps its previous definition.
        If zAddedFields.Count > 0 OrElse zDeletedFields.Count > 0 OrElse blnNameChanged Then

          'Drop all views that reference this Link Type
          Dim zValidLinks As ValidLinkCollection = mzCache.ValidLinks.GetAllValidLinksUsingLink(zExistingLink.ObjectID)
          ' The order is drop the views, alter the fields, store the Link, then recreate the
          ' views. The views are dropped before the table fields change and rebuilt after the
          ' new definition is stored.
          intRC = ReportingDbControl.DropValidLinkViews(rzReportingDbAdmin, zValidLinks, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC

          'Change the table fields and update the view field names                                                                                                     
          If zAddedFields.Count > 0 OrElse zDeletedFields.Count > 0 Then
            intRC = ReportingDbControl.UpdateLinkFields(mzCache, rzReportingDbAdmin, zValidLinks, zAddedFields, zDeletedFields, rzErr)
            If intRC > CimeraError.RC_HMSG Then Return intRC
          End If

          'Store the updated Link
          intRC = mzCache.StoreCacheObject(rzReportingDbAdmin.DBAccessor, zLink, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC

          'Recreate all the views
          intRC = ReportingDbControl.CreateValidLinkViews(mzCache, rzReportingDbAdmin, zValidLinks, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC

        End If

      Case ReportingQueueAction.Delete

        'If it is a delete just delete from the cache
        intRC = mzCache.DeleteCacheObject(rzReportingDbAdmin.DBAccessor, zLink.ObjectID, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC

    End Select
    Return CimeraError.RC_SUCCESS
  End Function

  'Processes an Item Type Action
  Public Function ProcessItemTypeAction(ByVal rzReportingDbAdmin As DBAdministrator, _
                                          ByVal rzQueueEntry As ReportingQueueEntry, _
                                          ByVal rzErr As ErrorInfo) As Integer

    Dim intRC As Integer
    Dim zItemType As ItemType = CType(rzQueueEntry.Object, ItemType)
    Select Case rzQueueEntry.Action
      Case ReportingQueueAction.Add

        'If it is an add then store it into the tables
        intRC = mzCache.StoreCacheObject(rzReportingDbAdmin.DBAccessor, zItemType, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC

        'Now create its storage tables and views. Any fields included at this stage are PUBLIC only - no private or draft fields.
        intRC = ReportingDbControl.CreateItemType(mzCache, rzReportingDbAdmin, zItemType, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC

      Case ReportingQueueAction.Update

        ' Read before StoreCacheObject below, so it still holds the previous name and fields to
        ' compare against.
        Dim zExistingItemType As ItemType = mzCache.CITypes.GetTypeDef(zItemType.ObjectID)

        'Work out if the name has changed: tables and views in DB to be renamed
        Dim blnNameChanged As Boolean = (zItemType.Name <> zExistingItemType.Name)
        If blnNameChanged Then
          ' The rename runs before any views are dropped or fields changed.
          intRC = ReportingDbControl.UpdateItemTypeName(mzCache, rzReportingDbAdmin.DBAccessor, zExistingItemType.Name, zItemType.Name, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC
        End If

        'Work out what fields have changed
        Dim zKeyListItemType As KeyList = Nothing
        Dim blnFieldNamesChanged As Boolean = False
        Dim zAddedFields As FieldDefCollection = Nothing
        Dim zDeletedFields As FieldDefCollection = Nothing
        ' CompareFields only ever sets the flag to True and never clears it, so it must be
        ' passed in as False.
        CompareFields(zExistingItemType.CIFields, zItemType.CIFields, zAddedFields, zDeletedFields, blnFieldNamesChanged)

        'Calculate what views need to be dropped in the event of a field name change
        'If name has changed OR field names have changed THEN drop all views which will be affected.
        If blnNameChanged OrElse zAddedFields.Count > 0 OrElse zDeletedFields.Count > 0 OrElse blnFieldNamesChanged = True Then

          'Calculate the list of views which need to be dropped.
          If zAddedFields.Count > 0 OrElse zDeletedFields.Count > 0 OrElse blnFieldNamesChanged = True Then

            'Any CI fields modified - drop all views of the latest version. For drop/create all base views will also
            'be recreated at this time.
            zKeyListItemType = mzCache.CITypes.GetDescendents(zExistingItemType.ObjectID)
          Else
            zKeyListItemType = New KeyList(zExistingItemType.ObjectID)
          End If
        End If

        'Work out what version fields have changed
        Dim zKeyListVersionType As KeyList = Nothing
        Dim blnVersionFieldNamesChanged As Boolean = False
        Dim zVersionAddedFields As FieldDefCollection = Nothing
        Dim zVersionDeletedFields As FieldDefCollection = Nothing
        ' Version fields are compared only for versionable types. For other types the version
        ' lists stay Nothing and every version step below is skipped.
        If zExistingItemType.IsVersionable Then
          CompareFields(zExistingItemType.CIVFields, zItemType.CIVFields, zVersionAddedFields, zVersionDeletedFields, blnVersionFieldNamesChanged)

          'Calculate what views need to be dropped in the event of a field name change
          'If name has changed OR field names have changed THEN drop all views which will be affected.
          If blnNameChanged OrElse zVersionAddedFields.Count > 0 OrElse zVersionDeletedFields.Count > 0 OrElse blnVersionFieldNamesChanged = True Then

            'Calculate the list of views which need to be dropped.
            If zVersionAddedFields.Count > 0 OrElse zVersionDeletedFields.Count > 0 OrElse blnVersionFieldNamesChanged = True Then

              'Any CI fields modified - drop all views of the latest version. For drop/create all base views will also
              'be recreated at this time.
              zKeyListVersionType = mzCache.CITypes.GetDescendents(zExistingItemType.ObjectID)
            Else
              zKeyListVersionType = New KeyList(zExistingItemType.ObjectID)
            End If
          End If
        End If

        'Drop all views that reference this Type (or just the Type on its own).
        'We do this first in case any field names have changed.
        If zKeyListItemType IsNot Nothing Then
          intRC = ReportingDbControl.DropItemTypeViews(mzCache, rzReportingDbAdmin, zKeyListItemType, False, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC
        End If
        If zKeyListVersionType IsNot Nothing Then
          intRC = ReportingDbControl.DropItemTypeViews(mzCache, rzReportingDbAdmin, zKeyListVersionType, True, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC
        End If

        'Change the table fields and update the view field names                                                                                                     
        If zAddedFields.Count > 0 OrElse zDeletedFields.Count > 0 Then
          intRC = ReportingDbControl.UpdateItemTypeFields(mzCache, rzReportingDbAdmin, zExistingItemType, zAddedFields, zDeletedFields, False, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC
        End If
        If zExistingItemType.IsVersionable Then
          If zVersionAddedFields.Count > 0 OrElse zVersionDeletedFields.Count > 0 Then
            intRC = ReportingDbControl.UpdateItemTypeFields(mzCache, rzReportingDbAdmin, zExistingItemType, zVersionAddedFields, zVersionDeletedFields, True, rzErr)
            If intRC > CimeraError.RC_HMSG Then Return intRC
          End If
        End If

        'Store the updated Type
        intRC = mzCache.StoreCacheObject(rzReportingDbAdmin.DBAccessor, zItemType, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC

        'Recreate all the views
        If zKeyListItemType IsNot Nothing Then
          intRC = ReportingDbControl.CreateItemTypeViews(mzCache, rzReportingDbAdmin, zKeyListItemType, False, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC
        End If
        If zKeyListVersionType IsNot Nothing Then
          intRC = ReportingDbControl.CreateItemTypeViews(mzCache, rzReportingDbAdmin, zKeyListVersionType, True, rzErr)
          If intRC > CimeraError.RC_HMSG Then Return intRC
        End If

      Case ReportingQueueAction.Delete

        'If it is a delete then we need to drop any views, tables and the base table.
        intRC = ReportingDbControl.DeleteItemType(mzCache, rzReportingDbAdmin, zItemType, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC

        intRC = mzCache.DeleteCacheObject(rzReportingDbAdmin.DBAccessor, zItemType.ObjectID, rzErr)
        If intRC > CimeraError.RC_HMSG Then Return intRC

    End Select
    Return CimeraError.RC_SUCCESS
  End Function

  'Compares the 2 sets of Fields to determine fields that need to be deleted and those that need to be added
  Public Sub CompareFields(ByVal rzExistingFields As FieldDefCollection, _
                                ByVal rzUpdatedFields As FieldDefCollection, _
                                ByRef rzAddedFields As FieldDefCollection, _
                                ByRef rzDeletedFields As FieldDefCollection, _
                                ByRef rblnOneOrMoreFieldNamesChanged As Boolean)

    'Find all added fields
    rzAddedFields = New FieldDefCollection
    For Each zField As FieldDef In rzUpdatedFields

      'If field exists then check whether its name has changed. Else, its new
      If rzExistingFields.Exists(zField.ID) Then
        If rzExistingFields(zField.ID).Name <> zField.ID Then rblnOneOrMoreFieldNamesChanged = True
      Else
        rzAddedFields.Add(zField)
      End If

    Next

    'Find all fields to be deleted
    rzDeletedFields = New FieldDefCollection
    For Each zField As FieldDef In rzExistingFields

      'If field is not defined in new field set, then it must be deleted. Else check for name changes
      If rzUpdatedFields.Exists(zField.ID) Then
        If rzUpdatedFields(zField.ID).Name <> zField.ID Then rblnOneOrMoreFieldNamesChanged = True
      Else
        rzDeletedFields.Add(zField)
      End If

    Next

  End Sub

  'Processes any other cache object
  Public Function ProcessOtherCacheObject(ByVal rzReportingDbAdmin As DBAdministrator, _
                                          ByVal rzQueueEntry As ReportingQueueEntry, _
                                          ByVal rzErr As ErrorInfo) As Integer

    ' Add and Update both store, and anything else deletes. The return code is passed straight
    ' back to the caller.
    Select Case rzQueueEntry.Action
      Case ReportingQueueAction.Add, ReportingQueueAction.Update
        Return mzCache.StoreCacheObject(rzReportingDbAdmin.DBAccessor, CType(rzQueueEntry.Object, CacheObject), rzErr)
      Case Else
        Return mzCache.DeleteCacheObject(rzReportingDbAdmin.DBAccessor, rzQueueEntry.Object.ObjectID, rzErr)
    End Select
  End Function

#End Region

#End Region

#Region " Email functions "

  'Sends a notification email with the given ErrorInfo.
  Private Sub SendReportingManagerEmail(ByVal rzErr As ErrorInfo)

    ' Credentials are attached only when an SMTP user is configured.
    Dim zServer As New SmtpClient(mzReportingManagerConfig.SMTPServer)
    If Me.mzReportingManagerConfig.SMTPServerUser <> "" Then
      zServer.Credentials = New System.Net.NetworkCredential(Me.mzReportingManagerConfig.SMTPServerUser, Me.mzReportingManagerConfig.SMTPServerPassword)
    End If

    'Get recipients and subject line
    Dim strRecipients As String
    Dim strSeverity As String
    Dim strAlertType As String
    ' The first matching case wins, so the order fixes the bands. Above RC_HMSG is an error,
    ' above 1 is a warning, and above RC_SUCCESS is information. Anything else sends nothing.
    Select Case rzErr.RC
      Case Is > CimeraError.RC_HMSG
        strRecipients = mzReportingManagerConfig.EmailAddressNotifyOnError
        strSeverity = "*** Error ***"
        strAlertType = "The following Error has been generated by the Cimera Reporting Server."
      Case Is > 1
        strRecipients = mzReportingManagerConfig.EmailAddressNotifyOnWarning
        strSeverity = "Warning"
        strAlertType = "The following Warning has been generated by the Cimera Reporting Server. This is for information only, no action is required."
      Case Is > CimeraError.RC_SUCCESS
        strRecipients = mzReportingManagerConfig.EmailAddressNotifyOnInformation
        strSeverity = "Information"
        strAlertType = "The following Information Message has been generated by the Cimera Reporting Server. This is for information only, no action is required."
      Case Else
        Return
    End Select

    Dim strSubject As String = System.Environment.MachineName & " / " & Me.mzCimeraDb.DBID & " / " & strSeverity & " message from the Cimera Reporting Manager"
    Dim strBody As String = strAlertType & vbCrLf & _
                                         "Database: " & Me.mzCimeraDb.DBID & vbCrLf & _
                                         "Cimera Reporting Server Name: " & System.Environment.MachineName & vbCrLf & _
                                         "Cimera Version: " & GeneralCimeraFunctions.ApplicationVersion() & vbCrLf & _
                                         "Email created: " & New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.eLocal).ToString("dd MMM yyy HH:mm:ss") & vbCrLf & _
                                         "Reporting DB connection string: " & Me.mzCimeraDb.ReportingDb.ConnectionString & vbCrLf & _
                                         "A history of all messages can be found in the log file: " & mzReportingManagerConfig.LogFilePath & vbCrLf & vbCrLf & _
                                         "Message details:" & vbCrLf & vbCrLf & _
                                         rzErr.ToString(True, True)

    'Send the email
    Try
      mzEmailLog.Write("_______________________________________________________________________________")
      mzEmailLog.Write("Sending mail to: " & strRecipients & ", Subject: " & strSubject)
      mzEmailLog.Write("Email Body: " & vbCrLf & strBody)

      ' An empty recipient list for this severity logs the message without sending it.
      If strRecipients = "" Then
        mzEmailLog.Write("No recipient(s) - Mail not sent")
      Else
        Dim zMessage As New MailMessage(mzReportingManagerConfig.EmailAddressFrom, strRecipients)
        zMessage.Subject = strSubject
        zMessage.Body = strBody
        zMessage.IsBodyHtml = False
        zServer.Send(zMessage)
        mzEmailLog.Write("Mail sent successfully")
      End If
    Catch ex As Exception
      mzEmailLog.Write("Mail sending failed: " & vbCrLf & ex.ToString())
    End Try
  End Sub

#End Region

#Region " Properties "
  'The Cimera Database this Reporting Manager works with
  Public ReadOnly Property CimeraDb() As CimeraDb
    Get
      Return mzCimeraDb
    End Get
  End Property

  'The ReportingManagerConfiguration object
  Public ReadOnly Property ReportingManagerConfig() As ReportingManagerConfiguration
    Get
      Return mzReportingManagerConfig
    End Get
  End Property

  'The reporting Manager Status
  Public ReadOnly Property Status() As CimeraServiceStatus
    Get
      Return meStatus
    End Get
  End Property


  'The Log file
  Public ReadOnly Property Log() As DatabaseLog
    Get
      Return mzLog
    End Get
  End Property


  'The Email Log file
  Public ReadOnly Property EmailLog() As DatabaseLog
    Get
      Return mzEmailLog
    End Get
  End Property


#End Region

End Class
