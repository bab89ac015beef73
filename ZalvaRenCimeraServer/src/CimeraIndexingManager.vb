Imports ZalvaRen.Cimera.Common
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Net.Mail

Imports Lucene.Net
Imports Lucene.Net.Index
Imports Lucene.Net.Analysis
Imports Lucene.Net.Analysis.Standard
Imports Lucene.Net.Documents
Imports Lucene.Net.QueryParsers
Imports Lucene.Net.Search
Imports Lucene.Net.Util
Imports Lucene.Net.Store
Imports ThreadInterruptedException = System.Threading.ThreadInterruptedException
Imports System.Configuration.ConfigurationManager

''' <summary>
''' Runs one polling thread per database. The thread deletes and re-adds Lucene documents keyed on
''' _ID and saves its change cursors to #status.xml, so a restart carries on from where the last
''' committed batch ended.
''' </summary>
Public Class CimeraIndexingManager

    'Core config data that is given to the class when it is constructed
    '---------------------------------------------------------------------
    Private mzCimeraDb As CimeraDb
    Private mzIndexingManagerConfig As IndexingManagerConfiguration
    Private meStatus As CimeraServiceStatus

    Private mstrIndexPath As String
    Private mzIndexFsDirectory As SimpleFSDirectory
    Private mstrTextFilesPath As String

    Private mzLog As DatabaseLog                            'The log file for the system
    Private mzEmailLog As DatabaseLog                       'A super special log that captures only the email messages.

    Private mzThread As Thread					'The thread that runs the Indexing Manager code

    'Variables to record status & data for the class
    'During startup the StatusFile is read and these are set appropriately. From then on these are updated as the indexing is performed.
    '-----------------------------------------------------------------------------------------------------------------------------
    Private mzLastSuccessfulIndex As CimeraDateTime
    Private mzLastOptimized As CimeraDateTime

    ''' <summary>
    ''' These cursors are saved after each committed batch and read back only when the thread
    ''' starts.
    ''' </summary>
    Private mzLastActionDateTime As CimeraDateTime
    Private mzLastItemDateTime As CimeraDateTime
    Private mzLastVersionDateTime As CimeraDateTime
    Private mzLastLinkDateTime As CimeraDateTime

    Private mstrStatusFilepath As String

    Private mblnVerboseLogging As Boolean = False           'Verbose Logging, the status of which is stored in the status.xml file.


    Public Sub New(ByVal rzCimeraDb As CimeraDb)

        mzCimeraDb = rzCimeraDb

        mstrIndexPath = mzCimeraDb.GetIndexDir
        mzIndexFsDirectory = New SimpleFSDirectory(New DirectoryInfo(mstrIndexPath))

        mstrTextFilesPath = mzCimeraDb.GetIndexTextDir

        ' The status file is kept in the index folder. Without it, the next start sets every
        ' cursor back to 2000-01-01.
        mstrStatusFilepath = Path.Combine(mstrIndexPath, "#status.xml")

        'Read the settings from the Config file, apply some defaults if they are not present
        mzIndexingManagerConfig = New IndexingManagerConfiguration
        Dim strIndexingSleepPeriodMinutes As String
        ' 5 minutes is 300000 ms.
        mzIndexingManagerConfig.SleepPeriodMs = 5 * 60000

        ' The per-database key wins, and the shared key is the fallback; every setting below
        ' follows this pattern. The value is in minutes: 15 gives 900000 ms. CInt rounds fractions
        ' to the nearest even number, and anything above 35791 minutes overflows Integer in the
        ' multiplication.
        strIndexingSleepPeriodMinutes = AppSettings("IndexingSleepPeriodMinutes_" & mzCimeraDb.DBID)
        If strIndexingSleepPeriodMinutes = "" Then strIndexingSleepPeriodMinutes = AppSettings("IndexingSleepPeriodMinutes")
        If strIndexingSleepPeriodMinutes <> "" Then
            If IsNumeric(strIndexingSleepPeriodMinutes) Then
                mzIndexingManagerConfig.SleepPeriodMs = CInt(strIndexingSleepPeriodMinutes) * 60000
            End If
        End If

        '' Default is 6 hours (360 minutes)
        mzIndexingManagerConfig.OptimizePeriodMins = 360

        Dim strIndexingOptimizePeriodMinutes As String
        strIndexingOptimizePeriodMinutes = AppSettings("IndexingOptimizePeriodMinutes_" & mzCimeraDb.DBID)
        If strIndexingOptimizePeriodMinutes = "" Then strIndexingOptimizePeriodMinutes = AppSettings("IndexingOptimizePeriodMinutes")
        If strIndexingOptimizePeriodMinutes <> "" Then
            If IsNumeric(strIndexingOptimizePeriodMinutes) Then
                mzIndexingManagerConfig.OptimizePeriodMins = CInt(strIndexingOptimizePeriodMinutes)
            End If
        End If


        'Maximum file chars to index to keep indexer memory requirements reasonable, there have been problems indexing files up to 500MB or more.
        mzIndexingManagerConfig.MaximumFileChars = 1024 * 1024 * 5
        Dim strIndexingMaximumFileCharsMB As String
        strIndexingMaximumFileCharsMB = AppSettings("IndexingMaximumFileCharsMB_" & mzCimeraDb.DBID)
        If strIndexingMaximumFileCharsMB = "" Then strIndexingMaximumFileCharsMB = AppSettings("IndexingMaximumFileCharsMB")
        If strIndexingMaximumFileCharsMB <> "" Then
            If IsNumeric(strIndexingMaximumFileCharsMB) Then
                '' Limit files to maximum size of 100 meg of chars
                If CInt(strIndexingMaximumFileCharsMB) > 100 Then strIndexingMaximumFileCharsMB = "100"
                mzIndexingManagerConfig.MaximumFileChars = CInt(strIndexingMaximumFileCharsMB) * 1024 * 1024
            End If
        End If


        'The Number of Items (both CIs and links) that will be processed in each batch. Defaults to 100
        mzIndexingManagerConfig.ItemBatchCount = 100
        Dim strItemBatchCount As String
        strItemBatchCount = AppSettings("IndexingItemBatchCount_" & mzCimeraDb.DBID)
        If strItemBatchCount = "" Then strItemBatchCount = AppSettings("IndexingItemBatchCount")
        If strItemBatchCount <> "" Then
            If IsNumeric(strItemBatchCount) Then mzIndexingManagerConfig.ItemBatchCount = CInt(strItemBatchCount)
        End If

        Dim strTextExtensions As String
        strTextExtensions = AppSettings("IndexingTextFileExtensions_" & mzCimeraDb.DBID)
        If strTextExtensions = "" Then strTextExtensions = AppSettings("IndexingTextFileExtensions")
        If strTextExtensions = "" Then
            mzIndexingManagerConfig.TextExtensions = New Strings
            mzIndexingManagerConfig.TextExtensions.Add("TXT")
        Else
            ' Upper case here matches the upper-cased extension tested in GetAttachmentText.
            mzIndexingManagerConfig.TextExtensions = New Strings(strTextExtensions.ToUpper)
        End If
        mzIndexingManagerConfig.TextExtensionToString = mzIndexingManagerConfig.TextExtensions.ToString


        'These are the words that are ignored when searching. Note some short US spellings are included since these are special Lucene tokens.
        mzIndexingManagerConfig.StopWordList = AppSettings("IndexingStopWords_" & mzCimeraDb.DBID)
        If mzIndexingManagerConfig.StopWordList = "" Then mzIndexingManagerConfig.StopWordList = AppSettings("IndexingStopWords")

        'Default to logging actions
        mzIndexingManagerConfig.LogActions = True
        Dim strLogActions As String
        strLogActions = AppSettings("IndexingLogActions_" & mzCimeraDb.DBID)
        If strLogActions = "" Then strLogActions = AppSettings("IndexingLogActions")
        If strLogActions <> "" Then
            Try
                ' A value CBool cannot convert, such as "maybe", leaves the default of True.
                mzIndexingManagerConfig.LogActions = CBool(strLogActions)
            Catch
            End Try
        End If


        'Email related config settings
        mzIndexingManagerConfig.SMTPServer = AppSettings("MessagingSMTPServer_" & mzCimeraDb.DBID)
        If mzIndexingManagerConfig.SMTPServer = "" Then mzIndexingManagerConfig.SMTPServer = AppSettings("MessagingSMTPServer")
        mzIndexingManagerConfig.SMTPServerUser = AppSettings("MessagingSMTPServerUser_" & mzCimeraDb.DBID)
        If mzIndexingManagerConfig.SMTPServerUser = "" Then mzIndexingManagerConfig.SMTPServerUser = AppSettings("MessagingSMTPServerUser")
        mzIndexingManagerConfig.SMTPServerPassword = AppSettings("MessagingSMTPServerPassword_" & mzCimeraDb.DBID)
        If mzIndexingManagerConfig.SMTPServerPassword = "" Then mzIndexingManagerConfig.SMTPServerPassword = AppSettings("MessagingSMTPServerPassword")

        mzIndexingManagerConfig.EmailAddressFrom = AppSettings("MessagingEmailAddressFrom_" & mzCimeraDb.DBID)
        If mzIndexingManagerConfig.EmailAddressFrom = "" Then mzIndexingManagerConfig.EmailAddressFrom = AppSettings("MessagingEmailAddressFrom")

        mzIndexingManagerConfig.EmailAddressNotifyOnError = AppSettings("MessagingEmailAddressNotifyOnError_" & mzCimeraDb.DBID)
        If mzIndexingManagerConfig.EmailAddressNotifyOnError = "" Then mzIndexingManagerConfig.EmailAddressNotifyOnError = AppSettings("MessagingEmailAddressNotifyOnError")
        mzIndexingManagerConfig.EmailAddressNotifyOnWarning = AppSettings("MessagingEmailAddressNotifyOnWarning_" & mzCimeraDb.DBID)
        If mzIndexingManagerConfig.EmailAddressNotifyOnWarning = "" Then mzIndexingManagerConfig.EmailAddressNotifyOnWarning = AppSettings("MessagingEmailAddressNotifyOnWarning")
        mzIndexingManagerConfig.EmailAddressNotifyOnInformation = AppSettings("MessagingEmailAddressNotifyOnInformation_" & mzCimeraDb.DBID)
        If mzIndexingManagerConfig.EmailAddressNotifyOnInformation = "" Then mzIndexingManagerConfig.EmailAddressNotifyOnInformation = AppSettings("MessagingEmailAddressNotifyOnInformation")

        meStatus = CimeraServiceStatus.Stopped

    End Sub


    'Start the sub (and hence the Indexing Manager). Called from the Windows Service's Start event
    '--------------------------------------------------------------------------------------------
    Public Function Start(ByVal rzErr As ErrorInfo) As Integer

        Dim rc As Integer
        Dim rzStartupErr As New ErrorInfo

        Try

            'Only initially set up the Email... children when the service has been started
            If mzEmailLog Is Nothing Then

                Try
                    mzEmailLog = New DatabaseLog(mzCimeraDb.DBID, "IndexerEmails", False)
                Catch ex As FileInUseException
                    ' Returning here still runs the Finally block. Status is still Stopped, so
                    ' CIS197 is added, but no email can go out because the email log is Nothing.
                    ' The caller receives this rc rather than rzErr.RC.
                    mzIndexingManagerConfig.EmailLogFilePath = "<Error: Email Log File In Use, cannot update> " & ex.FilePath
                    rc = rzStartupErr.AddError(CimeraServerError.CIS189(ex, mzCimeraDb.DBID))
                    Return rc
                End Try
                mzIndexingManagerConfig.EmailLogFilePath = mzEmailLog.LogFile

            End If

            'Only initially set up the Log & Children when the service has been started
            If mzLog Is Nothing Then
                Try
                    mzLog = New DatabaseLog(mzCimeraDb.DBID, "Indexer", False)
                Catch ex As FileInUseException
                    mzIndexingManagerConfig.LogFilePath = "<Error: Log File In Use, cannot update> " & ex.FilePath
                    mzEmailLog.Write("Indexing Log file In Use: " & ex.ToString)
                    rc = rzStartupErr.AddError(CimeraServerError.CIS189(ex, mzCimeraDb.DBID))
                    Return rc
                End Try

                mzIndexingManagerConfig.LogFilePath = mzLog.LogFile
            End If

            'Only actually start the sub (and hence the Indexing Manager) if it is currently stopped
            If meStatus = CimeraServiceStatus.Stopped Then

                Dim lzThread As New Thread(New ThreadStart(AddressOf Run))
                lzThread.SetApartmentState(Threading.ApartmentState.MTA)
                lzThread.Priority = ThreadPriority.BelowNormal

                ' Status becomes Starting before the thread starts. If it were set after Start,
                ' Run could already have set Started and this line would overwrite it, leaving the
                ' wait loop below spinning forever.
                meStatus = CimeraServiceStatus.Starting

                lzThread.Start()

                'Wait for the thread to actually start by checking the status, it should be started as soon as it has started
                Thread.Sleep(100)
                ' This loop has no timeout. It ends only when Run moves the status away from
                ' Starting: to Started, or to Stopped through Run's Finally block after an early
                ' exception.
                While meStatus = CimeraServiceStatus.Starting
                    Thread.Sleep(200)
                End While
                ' The success notice is also an ErrorInfo entry. The Finally block emails it, and
                ' its RC decides which recipient list receives it.
                If meStatus = CimeraServiceStatus.Started Then
                    rc = rzStartupErr.AddError(CimeraServerError.CIS198(mzCimeraDb.DBID))
                    Return rc
                End If


            Else
                mzLog.Write("Indexing Manager cannot be started as its current status is not 'Stopped'")
                mzLog.Write("Current Status:   " & meStatus.ToString)
                rzStartupErr.AddError(CimeraServerError.CIS274(mzCimeraDb.DBID, meStatus.ToString))
            End If


        Catch ex As Exception
            rzStartupErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If meStatus <> CimeraServiceStatus.Started Then
                Dim strLogFileName As String = ""
                If mzLog Is Nothing = False Then strLogFileName = mzLog.LogFile
                rzStartupErr.AddError(CimeraServerError.CIS197(mzCimeraDb.DBID, strLogFileName))
            End If
            If mzEmailLog Is Nothing = False Then SendIndexingManagerEmail(rzStartupErr)

            rzErr.AddError(rzStartupErr)

        End Try

        Return rzErr.RC

    End Function

    'Stop the Indexing Manager. Called from the Windows Service's Stop event
    '--------------------------------------------------------------------------
    Public Function [Stop](ByVal rzErr As ErrorInfo) As Integer

        Try
            ' Returning here still runs the Finally block, so both logs are closed and cleared
            ' even when the manager was already stopped.
            If meStatus = CimeraServiceStatus.Stopped Then
                Return 0
            End If

            meStatus = CimeraServiceStatus.Stopping
            mzLog.Write("The Cimera Index Server service has been stopped. Stopping Indexing Manager")
            mzEmailLog.Write("The Cimera Index Server service has been stopped. Stopping Indexing Manager")

            'Wake the thread up and give it time to finish, kill it if it has not
            mzThread.Interrupt()
            mzThread.Join(35000)
            If meStatus <> CimeraServiceStatus.Stopped Then
                mzLog.Write("Killing Indexing Manager (v " & GeneralCimeraFunctions.ApplicationVersion() & ")")
                mzEmailLog.Write("Killing Indexing Manager (v " & GeneralCimeraFunctions.ApplicationVersion() & ")")
                ' Abort raises ThreadAbortException in Run. The catch blocks around the sleeps
                ' cannot stop it for good, because the runtime raises it again at the end of each
                ' catch. Run's Finally block still sets Stopped.
                mzThread.Abort()
            End If

            Dim lzStopErr As New ErrorInfo
            lzStopErr.AddError(CimeraServerError.CIS199(mzCimeraDb.DBID))
            SendIndexingManagerEmail(lzStopErr)
            ' The stop email is sent before the Finally block closes the email log it writes to.
            Return rzErr.AddError(lzStopErr)

        Finally
            ' Each Close has its own Try, so a failure or a Nothing on one log does not stop the
            ' other from closing.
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

    'This is running and may throw multiple exceptions all the way down. The exceptions are caught here and stack trace added to the log
    '---------------------------------------------------------------------------------------------------------------------------------
    Private Sub Run()


        Try

            mzLog.Write("_______________________________________________________________________________")
            mzLog.Write("Starting Indexing Manager (v " & GeneralCimeraFunctions.ApplicationVersion() & ")")

            mzEmailLog.Write("_______________________________________________________________________________")
            mzEmailLog.Write("_______________________________________________________________________________")

            mzLog.Write("On machine : " & System.Environment.MachineName)
            mzLog.Write("Log file : " & mzLog.LogFile)
            mzLog.Write("Sleep period: " & (mzIndexingManagerConfig.SleepPeriodMs / 60000) & " minutes")


            'Store the thread that we are running on so that it can be stopped and aborted from elsewhere
            mzThread = Thread.CurrentThread

            'Finished starting - Set status to 'Started'
            meStatus = CimeraServiceStatus.Started
            mzLog.Write("Indexing Manager started")
            mzEmailLog.Write("Indexing Manager started (v " & GeneralCimeraFunctions.ApplicationVersion() & ")")
            mzEmailLog.Write("On machine : " & System.Environment.MachineName)
            mzEmailLog.Write("Log file : " & mzEmailLog.LogFile)

            mzLog.Write("Database: " & mzCimeraDb.DBID)
            mzEmailLog.Write("Database: " & mzCimeraDb.DBID)

            mzLog.Write("Index location: " & mstrIndexPath)

            mzLog.Write("Email Log Location: " & mzEmailLog.LogFile)

            mzLog.Write("Email SMTP Server: " & mzIndexingManagerConfig.SMTPServer)

            mzLog.Write("Emails sent from: " & mzIndexingManagerConfig.EmailAddressFrom)
            mzLog.Write("Email Errors to: " & mzIndexingManagerConfig.EmailAddressNotifyOnError)
            mzLog.Write("Email Warnings to: " & mzIndexingManagerConfig.EmailAddressNotifyOnWarning)
            mzLog.Write("Email Information Messages to: " & mzIndexingManagerConfig.EmailAddressNotifyOnInformation)

            ' The text folder is created only together with a new index. If the index exists and
            ' the folder is missing, nothing here creates it.
            If Not Index.DirectoryReader.IndexExists(mzIndexFsDirectory) Then
                Dim lzFirstWriter As New IndexWriter(mzIndexFsDirectory, New IndexWriterConfig(LuceneVersion.LUCENE_48, New CimeraAnalyzer(LuceneVersion.LUCENE_30)) With {.OpenMode = OpenMode.CREATE})
                lzFirstWriter.Dispose()
                mzLog.Write("New Index Built: " & mstrIndexPath)
                If Not System.IO.Directory.Exists(mstrTextFilesPath) Then
                    System.IO.Directory.CreateDirectory(mstrTextFilesPath)
                    mzLog.Write("New Index Text File Directory Created: " & mstrTextFilesPath)
                End If
            End If


            'Read the status file if it exists
            If File.Exists(mstrStatusFilepath) Then
                ReadStatusFile()
            Else
                ' The optimize date is this old, so the first successful pass also optimizes the
                ' index.
                mzLastSuccessfulIndex = New CimeraDateTime("2000-01-01")
                mzLastOptimized = New CimeraDateTime("2000-01-01")
                mzLastActionDateTime = New CimeraDateTime("2000-01-01")
                mzLastItemDateTime = New CimeraDateTime("2000-01-01")
                mzLastVersionDateTime = New CimeraDateTime("2000-01-01")
                mzLastLinkDateTime = New CimeraDateTime("2000-01-01")
                WriteStatusFile()
                mzLog.Write("New Index Status File created: " & mstrStatusFilepath)
            End If


            'The Main loop - run until stopped
            '----------------------------------------------------------------------------------------------
            Dim rc As Integer           'The returncode that is returned from subscripts

            ' This counter is never reset, so the 11th failing pass over the whole life of the
            ' thread ends the thread, even if successful passes came in between.
            Dim lIterationsWhereErrors As Integer       'Keeps track of how many times some processing encounters an error
            '                                            Start off with no errors

            While meStatus = CimeraServiceStatus.Started


                'Connect to the database and tray to get any changed records.
                '--------------------------------------------------------------
                Dim lzDBAccessor As New DBAccessor(mzCimeraDb.MainDb, DBAccessor.ConnectionMode.READUNCOMMITTED)
                Dim lzErr As New ErrorInfo
                ' rc 1 to 4 is logged and emailed and the pass goes on. Above 4, Run exits and its
                ' Finally block sets Stopped.
                rc = lzDBAccessor.Connect_AllowRetry(lzErr, 5, 30000)
                If rc > 0 Then
                    mzLog.Write(lzErr.ToString)
                    SendIndexingManagerEmail(lzErr)
                    If rc > 4 Then
                        'If an error occurred with the connection then terminate the thread - the windows service will continue running and will restart the thread
                        Exit Sub
                    End If
                End If

                Dim lblnDbHasGoneAway As Boolean = False
                Dim lzTransErr As ErrorInfo
                lzErr = New ErrorInfo

                '-------------------------------------------------
                While True

                    lzTransErr = New ErrorInfo

                    rc = FindAndProcessChanges(lzDBAccessor, lzTransErr)

                    ' Only rc 8 and above is retried. An rc from 5 to 7 falls into the warnings
                    ' branch: it is emailed, the loop ends, and the pass is then recorded as
                    ' successful.
                    If rc >= 8 Then
                        lIterationsWhereErrors += 1                         'Increment the unsuccessful iterations
                        ' A stop request comes back as CIS205. It ends the thread at once, without
                        ' using up the retry count, and it is still logged and emailed.
                        If lIterationsWhereErrors > 10 OrElse lzTransErr.ToString.IndexOf("CIS205") >= 0 Then       'Have already tried 10 times, or some drastic error
                            'Fail - there have been too many errors, notify and exit
                            mzLog.Write(lzTransErr.ToString(True, True))
                            lzErr.AddError(lzTransErr)
                            SendIndexingManagerEmail(lzErr)
                            Exit Sub
                        Else        'Try again, transient error error - database lock does not need an email imediately, hopefully it will clear over the next minute or so
                            'Sleep for 30 seconds and try again
                            lzErr.AddError(CimeraServerError.CIS272(lzDBAccessor.DbInfo.Name, lIterationsWhereErrors, 30, lzTransErr.ToString(True, True)))
                            mzLog.Write(lzErr.Errors(lzErr.Errors.Count - 1).ToString(True, True))

                            ' A lost connection skips the retry sleep. It also skips the success
                            ' bookkeeping, the optimize step and the long sleep below, so the
                            ' outer loop reconnects straight away.
                            If lzDBAccessor.IsConnected = False Then
                                lblnDbHasGoneAway = True
                                Exit While
                            End If

                            Try
                                ' An interrupt from Stop only cuts this wait short. The next
                                ' FindAndProcessChanges call sees the status change and returns
                                ' CIS205.
                                Thread.Sleep(30000)
                            Catch ex As ThreadInterruptedException
                                'Continue as if nothing happened
                            Catch ex As ThreadAbortException
                                'Continue as if nothing happened
                            End Try
                        End If
                    ElseIf rc > 0 Then
                        'Success , just warnings - probably something that has previously been notified
                        mzLog.Write(lzTransErr.ToString)
                        SendIndexingManagerEmail(lzTransErr)
                        Exit While
                    Else
                        'Complete Success, it all worked!
                        Exit While
                    End If
                End While

                lzErr = New ErrorInfo
                ' Disconnect runs even when the connection has already been reported gone.
                rc = lzDBAccessor.Disconnect(lzErr)
                If rc > 0 Then
                    mzLog.Write(lzErr.ToString)
                    SendIndexingManagerEmail(lzErr)
                    If rc > 4 Then
                        'If an error occurred with the connection then terminate the thread - the windows service will start a new one
                        Exit Sub
                    End If
                End If

                If lblnDbHasGoneAway Then
                    mzLog.Write("Error has broken the Connection. Need to reconnect to database")
                Else

                    ' Recorded only after a pass that did not fail with rc 8 or more.
                    mzLastSuccessfulIndex = New CimeraDateTime(Now(), CimeraDateTime.TimeZoneMode.Local)
                    WriteStatusFile()

                    'If it is time to optimize the index, do so
                    If DateTime.UtcNow.Subtract(mzLastOptimized.ToDateAndTime(CimeraDateTime.TimeZoneMode.UTC)).TotalMinutes > mzIndexingManagerConfig.OptimizePeriodMins Then
                        Dim lzOptimizer As New IndexWriter(mzIndexFsDirectory, New IndexWriterConfig(LuceneVersion.LUCENE_48, CimeraAnalyzer.CreateAnalyzer(LuceneVersion.LUCENE_30, mzIndexingManagerConfig.StopWordList)) With {.OpenMode = OpenMode.APPEND})
                        lzOptimizer.ForceMerge(1)
                        lzOptimizer.Dispose()
                        mzLog.Write("Index Optimized")
                        mzLastOptimized = New CimeraDateTime(DateTime.UtcNow, CimeraDateTime.TimeZoneMode.UTC)
                        WriteStatusFile()
                    End If

                    'Sleep until it is time for the next batch to be processed
                    Try
                        Thread.Sleep(mzIndexingManagerConfig.SleepPeriodMs)
                    Catch ex As ThreadAbortException
                        'Continue as if nothing happened
                    Catch ex As ThreadInterruptedException
                        'Continue as if nothing happened
                    End Try

                End If

            End While

        Catch ex As Exception
            'Notify the user of the problem by email and exit the sub
            '-----------------------------------------------------------------------
            Dim lzErr As New ErrorInfo
            lzErr.AddError(CimeraServerError.CIS264(ex, mzCimeraDb.DBID))
            mzLog.Write(lzErr.ToString)
            SendIndexingManagerEmail(lzErr)

        Finally
            'Clean up, set status, etc.
            '---------------------------------------------------------
            meStatus = CimeraServiceStatus.Stopped

            mzLog.Write("Indexing Manager stopped (v " & GeneralCimeraFunctions.ApplicationVersion() & ")" & vbCrLf & vbCrLf)
            mzEmailLog.Write("Indexing Manager stopped (v " & GeneralCimeraFunctions.ApplicationVersion() & ")" & vbCrLf & vbCrLf)

        End Try

    End Sub


    'Finds all changes CIs, Links and Attachments since the last update and indexes
    '---------------------------------------------------------------------------------------
    Public Function FindAndProcessChanges(ByVal rzDBAccessor As DBAccessor, ByVal rzErr As ErrorInfo) As Integer

        Try

            Dim rc As Integer


            'If the Indexing Manager is no longer running then stop here
            If meStatus <> CimeraServiceStatus.Started Then
                Return rzErr.AddError(CimeraServerError.CIS205())
            End If


            'Find various changes
            '---------------------
            'First see if there are any CIs which have been deleted - quickest to simply delete them off the index and check if this works
            Dim lzDeletedCIs As KeyList = Nothing
            Dim lzUpdateDT As Integer
            Dim lstrSQL As String = ""
            rc = TransactionLogControl.GetDeletedCIsAndLinks(rzDBAccessor, mzLastActionDateTime, lzUpdateDT, lstrSQL, lzDeletedCIs, rzErr)
            If mblnVerboseLogging Then mzLog.Write("GetDeletedCIsAndLinks SQL: " & vbCrLf & lstrSQL)
            ' Returning here leaves mzLastActionDateTime unchanged, so the same deletions are read
            ' again on the next pass.
            If rc > 4 Then Return rc

            If lzDeletedCIs.Count > 0 Then
                ' This writer holds the index write lock, so it has to be
                ' disposed before any IndexWriter opens. Disposing it commits the deletions.
                Dim lzDeleteWriter As New IndexWriter(mzIndexFsDirectory, New IndexWriterConfig(LuceneVersion.LUCENE_48, Nothing) With {.OpenMode = OpenMode.APPEND})
                For Each lstrCIObjID As String In lzDeletedCIs
                    'If the item has been updated we will delete all the old records for it and re-add it.
                    'This saves complexity working out what changed, especially with links and CIs moving in/out of sub trees because of CI Fields updated
                    'This objects fields are inside the deleted (updated/replaced) object when it checked out
                    If meStatus <> CimeraServiceStatus.Started Then Return rzErr.AddError(CimeraServerError.CIS205)
                    If mblnVerboseLogging Then mzLog.Write("Deleting: " & lstrCIObjID)
                    ' _ID is NOT_ANALYZED, so this exact-match term removes every document with
                    ' that ID.
                    lzDeleteWriter.DeleteDocuments(New Term("_ID", lstrCIObjID))
                Next
                lzDeleteWriter.Dispose()
                lzDeleteWriter = Nothing
            End If

            ' The action cursor moves only after the deletions have been committed. It is saved
            ' before the item, version and link passes, so a document re-added in those passes is
            ' not removed again by a replay of this list.
            mzLastActionDateTime = New CimeraDateTime(lzUpdateDT)
            If mblnVerboseLogging Then mzLog.Write(" Update Status File - mzLastActionDateTime: " & mzLastActionDateTime.ToString)
            WriteStatusFile()


            'Then CIs add all those changed recently)
            Dim lzCIReader As CIReader = Nothing
            Try
                rc = CIControl.GetUpdatedCIsReader(rzDBAccessor, mzLastItemDateTime, 30, lzCIReader, rzErr)
                If mblnVerboseLogging Then mzLog.Write("        CI SQL=" & vbCrLf & lzCIReader.DiagnosticSQL)
                If rc > 4 Then Return rc
                rc = ProcessCIReader(lzCIReader, rzErr)
                If rc > 4 Then Return rc
            Finally
                If lzCIReader Is Nothing = False Then
                    lzCIReader.Close()
                    lzCIReader = Nothing
                End If
            End Try

            'Then CIVs add all those changed recently)
            Dim lzCIVReader As CIReader = Nothing
            Try
                rc = CIControl.GetUpdatedCIVsReader(rzDBAccessor, mzLastVersionDateTime, 30, lzCIVReader, rzErr)
                If mblnVerboseLogging Then mzLog.Write("        CIV SQL=" & vbCrLf & lzCIVReader.DiagnosticSQL)
                If rc > 4 Then Return rc
                rc = ProcessCIReader(lzCIVReader, rzErr)
                If rc > 4 Then Return rc
            Finally
                If lzCIVReader Is Nothing = False Then
                    lzCIVReader.Close()
                    lzCIVReader = Nothing
                End If
            End Try


            'Finally do the links (just add all those changed recently)
            Dim lzCILinkReader As CILinkReader = Nothing
            Try
                rc = CILinkControl.GetUpdatedCILinksReader(rzDBAccessor, mzLastLinkDateTime, 30, lzCILinkReader, rzErr)
                If mblnVerboseLogging Then mzLog.Write("        Link SQL=" & vbCrLf & lzCILinkReader.DiagnosticSQL)
                If rc > 4 Then Return rc
                rc = ProcessCILinkReader(lzCILinkReader, rzErr)
                If rc > 4 Then Return rc
            Finally
                If lzCILinkReader Is Nothing = False Then
                    lzCILinkReader.Close()
                    lzCILinkReader = Nothing
                End If
            End Try

            Return 0		    'Success

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function


    'Process the items returned by the CI Reader, in batches
    '---------------------------------------------------------
    Private Function ProcessCIReader(ByVal rzCIReader As CIReader, ByVal rzErr As ErrorInfo) As Integer

        Try
            Dim rc As Integer

            Dim lzCIBatch As New LiveObjects
            While rzCIReader.Read
                ' The flush happens before the add, so a batch never holds more than
                ' ItemBatchCount items. For example, 250 items with a batch size of 100 give
                ' batches of 100, 100 and 50. With 0 the first batch is empty and everything after
                ' it goes into one batch, and a negative value also puts everything into one
                ' batch.
                If lzCIBatch.Count = mzIndexingManagerConfig.ItemBatchCount Then
                    rc = ProcessCIBatch(lzCIBatch, rzErr)
                    If rc > 4 Then Return rc
                    lzCIBatch = New LiveObjects
                End If
                lzCIBatch.Add(rzCIReader.CI)
            End While
            If lzCIBatch.Count > 0 Then     'Last batch size will usually be less than the batch size.
                rc = ProcessCIBatch(lzCIBatch, rzErr)
                If rc > 4 Then Return rc
                lzCIBatch = Nothing
            End If
            Return 0            'Success

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    'Process a batch of CIs, updating the index
    '-------------------------------------------
    Private Function ProcessCIBatch(ByVal rzCIBatch As LiveObjects, ByVal rzErr As ErrorInfo) As Integer
        Try
            Dim rc As Integer

            'Open an index writer on the Object ID key field and delete any that are existing CI
            Dim lzDeletionWriter As New IndexWriter(mzIndexFsDirectory, New IndexWriterConfig(LuceneVersion.LUCENE_48, Nothing) With {.OpenMode = OpenMode.APPEND})
            If mblnVerboseLogging Then
                mzLog.Write("Process CI Batch - the list...")
                For Each lzCI As CIObject In rzCIBatch
                    mzLog.Write("       " & lzCI.ObjectID & "  " & lzCI.ToObjectSpec.ToString)
                Next
            End If
            For Each lzCI As CIObject In rzCIBatch
                If meStatus <> CimeraServiceStatus.Started Then
                    Return rzErr.AddError(CimeraServerError.CIS205)
                End If
                'Delete all the old records for it and re-add it, a new item too: the cursor reads the items of its last second again.
                'This saves complexity working out changes to links and CI's whose fields changed 
                'moving them in/out of sub trees.
                lzDeletionWriter.DeleteDocuments(New Term("_ID", lzCI.ObjectID))
                If mblnVerboseLogging Then mzLog.Write("Process CI Batch Deleting (updated ones) : " & lzCI.ObjectID & "  " & lzCI.ToObjectSpec.ToString)
            Next
            lzDeletionWriter.Dispose()
            lzDeletionWriter = Nothing


            Dim lzIndexWriter As New IndexWriter(mzIndexFsDirectory, New IndexWriterConfig(LuceneVersion.LUCENE_48, CimeraAnalyzer.CreateAnalyzer(LuceneVersion.LUCENE_30, mzIndexingManagerConfig.StopWordList)) With {.OpenMode = OpenMode.APPEND})
            For Each lzCI As CIObject In rzCIBatch
                If meStatus <> CimeraServiceStatus.Started Then
                    Return rzErr.AddError(CimeraServerError.CIS205)
                End If
                rc = IndexItem(lzIndexWriter, lzCI, rzErr)
                If mblnVerboseLogging Then mzLog.Write("Process CI Batch Adding : " & lzCI.ObjectID & "  " & lzCI.ToObjectSpec.ToString)
                If mzIndexingManagerConfig.LogActions Then mzLog.Write("Added item: " & lzCI.ObjectID & "  " & lzCI.ToObjectSpec.ToString)
                ' The writer is disposed first so that the items added before the failing one are
                ' kept. The saved cursor is that of the last item that succeeded, so the next pass
                ' starts again at the failing item.
                If rc > 4 Then
                    lzIndexWriter.Dispose()
                    WriteStatusFile()
                    Return rc
                End If

                If lzCI.ObjType = CIObject.CIObjectType.CIV Then
                    ' The cursor takes the Updated value of the last item indexed, not the largest
                    ' one seen. Items and versions come from separate readers, so they keep
                    ' separate cursors.
                    mzLastVersionDateTime = New CimeraDateTime(lzCI.Updated, CimeraDateTime.TimeZoneMode.Local)
                Else
                    mzLastItemDateTime = New CimeraDateTime(lzCI.Updated, CimeraDateTime.TimeZoneMode.Local)
                End If
            Next
            ' Disposing the writer commits the batch, and the status file is written only after
            ' that. The saved cursors therefore never point past documents that are on disk.
            lzIndexWriter.Dispose()
            WriteStatusFile()

            Return 0            'Success

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    'Process the items returned by the CILink Reader, in batches
    '--------------------------------------------------------------
    Private Function ProcessCILinkReader(ByVal rzCILinkReader As CILinkReader, ByVal rzErr As ErrorInfo) As Integer

        Try
            Dim rc As Integer

            Dim lzCILinkBatch As New LiveObjects
            Dim lstrLastID As String = ""       'Used to avoid duplicate Links (due to duplicate fields being returned on joining with the    _    table for sort order
            While rzCILinkReader.Read
                ' The flush happens before the duplicate and unchanged checks, so the batch size
                ' counts only the links that were added.
                If lzCILinkBatch.Count = mzIndexingManagerConfig.ItemBatchCount Then
                    rc = ProcessCILinkBatch(lzCILinkBatch, rzErr)
                    If rc > 4 Then Return rc
                    lzCILinkBatch = New LiveObjects
                End If
                ' Only consecutive rows with the same ObjectID are merged, so the reader has to
                ' return all the rows of a link together. lstrLastID is updated for skipped links
                ' as well.
                If rzCILinkReader.CILink.ObjectID <> lstrLastID Then
                    'Don't store links that are still in ther base form and haven't been moved
                    If rzCILinkReader.CILink.Updated = rzCILinkReader.CILink.Created AndAlso rzCILinkReader.CILink.Fields.Count = 7 Then
                        'This record is unchanged - it has been added to the transaction log as a consequence of other records being moved, no action is needed
                    Else
                        lzCILinkBatch.AddIfNotPresent(rzCILinkReader.CILink)        'AddIfNotPresent used in case the inner join brings back duplicates - not that this should ever happen.
                    End If
                    lstrLastID = rzCILinkReader.CILink.ObjectID
                End If
            End While
            If lzCILinkBatch.Count > 0 Then     'Last batch size will usually be less than the batch size.
                rc = ProcessCILinkBatch(lzCILinkBatch, rzErr)
                If rc > 4 Then Return rc
                lzCILinkBatch = Nothing
            End If

            Return 0            'Success

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function
    'Process a batch of CILinks, updating the index
    '-------------------------------------------------
    Private Function ProcessCILinkBatch(ByVal rzCILinkBatch As LiveObjects, ByVal rzErr As ErrorInfo) As Integer

        Try
            Dim rc As Integer

            'Open an index writer on the Object ID key field and delete any that are existing CI
            If mblnVerboseLogging Then
                mzLog.Write("CILinkBatch")
                For Each lzLink As CILink In rzCILinkBatch
                    mzLog.Write("Link: " & lzLink.ObjectID)
                Next
            End If
            Dim lzDeletionWriter As New IndexWriter(mzIndexFsDirectory, New IndexWriterConfig(LuceneVersion.LUCENE_48, Nothing) With {.OpenMode = OpenMode.APPEND})
            For Each lzLink As CILink In rzCILinkBatch
                If meStatus <> CimeraServiceStatus.Started Then
                    Return rzErr.AddError(CimeraServerError.CIS205)
                End If
                'Purge the index of the existing document (a new link too, read again with its last second)
                lzDeletionWriter.DeleteDocuments(New Term("_ID", lzLink.ObjectID))
            Next
            lzDeletionWriter.Dispose()
            lzDeletionWriter = Nothing


            Dim lzIndexWriter As New IndexWriter(mzIndexFsDirectory, New IndexWriterConfig(LuceneVersion.LUCENE_48, CimeraAnalyzer.CreateAnalyzer(LuceneVersion.LUCENE_30, mzIndexingManagerConfig.StopWordList)) With {.OpenMode = OpenMode.APPEND})
            For Each lzLink As CILink In rzCILinkBatch
                If meStatus <> CimeraServiceStatus.Started Then
                    Return rzErr.AddError(CimeraServerError.CIS205)
                End If
                rc = IndexItem(lzIndexWriter, lzLink, rzErr)
                If mzIndexingManagerConfig.LogActions Then mzLog.Write("Added link: " & lzLink.ObjectID)
                If rc > 4 Then
                    lzIndexWriter.Dispose()
                    WriteStatusFile()
                    Return rc
                End If
                mzLastLinkDateTime = New CimeraDateTime(lzLink.Updated, CimeraDateTime.TimeZoneMode.Local)
            Next
            lzIndexWriter.Dispose()
            WriteStatusFile()

            Return 0            'Success

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Builds one Lucene document per item. On an attachment error with rc above 4 it returns
    ''' before AddDocument, so the item is left out of the index and the caller ends the batch.
    ''' </summary>
    Private Function IndexItem(ByVal rzIndexWriter As IndexWriter, ByVal rzItem As LiveObject, ByVal rzErr As ErrorInfo) As Integer

        ' make a new, empty document
        Dim lzItemFields As FieldDataCollection = CType(rzItem, IAccessFields).Fields
        Dim lzDoc As New Document()

        'Add some standard fields to hold meta data
        '--------------------------------------------
        lzDoc.Add(New Field("_ID", rzItem.ObjectID, Field.Store.YES, Field.Index.NOT_ANALYZED))
        ' _TYPE is the part of the ObjectID before the first colon, so CIV:X gives CIV. An ID with
        ' no colon is used whole.
        lzDoc.Add(New Field("_TYPE", rzItem.ObjectID.Split(":"c)(0), Field.Store.YES, Field.Index.NOT_ANALYZED))

        If TypeOf rzItem Is CIVersion Then
            lzDoc.Add(New Field("O$CITYPE", CType(rzItem, CIVersion).CIType, Field.Store.YES, Field.Index.NOT_ANALYZED))
        ElseIf TypeOf rzItem Is CILink Then
            lzDoc.Add(New Field("_LKSOURCEOBJID", CType(rzItem, CILink).SourceObjectID, Field.Store.YES, Field.Index.NOT_ANALYZED))
            lzDoc.Add(New Field("_LKTARGETOBJID", CType(rzItem, CILink).TargetObjectID, Field.Store.YES, Field.Index.NOT_ANALYZED))
            lzDoc.Add(New Field("_LKDIR", CType(rzItem, CILink).Direction.ToString, Field.Store.YES, Field.Index.NOT_ANALYZED))
        End If

        'Create a list of the fields
        '-------------------------------
        Dim lzFields As New Strings
        Dim lzAllContents As New StringBuilder

        For Each lzFieldVal As FieldData In lzItemFields

            ' Empty values are skipped completely and are not listed in _FIELDS.
            If lzFieldVal.Value <> "" Then

                ' The first four characters of the field object ID are dropped, so FLD:A$CIOBJID
                ' becomes A$CIOBJID. An ID shorter than four characters throws.
                Dim lstrFieldId As String = lzFieldVal.FieldObjectID.Substring(4).ToUpper
                Dim lstrStringValue As String = ""

                If FieldDef.GetFieldFormat(lzFieldVal.FieldObjectID) = FieldDef.FieldFormat.Attachments Then
                    'Special processing for attachments - do this one first as it just needs a continue once completed

                    Dim lzAttachments As New FileAttachmentCollection(New SerializedData(lzFieldVal.Value))
                    StoreAttachmentsList(lzDoc, lstrFieldId, lzAttachments)

                    'Get all the text files
                    Dim lAttachmentsContent As New StringBuilder
                    Dim rc As Integer = GetAttachmentsContent(lzAttachments, rzItem.ObjectID, lAttachmentsContent, rzErr)
                    If rc > 4 Then Return rc

                    lzFields.Add(lstrFieldId)
                    ' The attachment text is searchable under its own field name but not stored.
                    ' It also goes into CONTENTS.
                    lzDoc.Add(New Field(lstrFieldId, lAttachmentsContent.ToString, Field.Store.NO, Field.Index.ANALYZED))                        'Store the field separately, as well as adding it to the 'Contents' field
                    lzAllContents.Append(lAttachmentsContent)

                ElseIf FieldDef.GetFieldFormat(lzFieldVal.FieldObjectID) = FieldDef.FieldFormat.History Then
                    'Special processing for history

                    Dim lzHistoryEntryList As New HistoryEntryList(lzFieldVal.Value)
                    Dim lstrTextContent As String = lzHistoryEntryList.ToFormattedString(HistoryEntry.FormatStyle.HTML)
                    ' lstrFieldId is already upper case, so this field is named _<ID>_TEXT.
                    lzDoc.Add(New Field(String.Format("_{0}_TEXT", lstrFieldId.ToUpper), lstrTextContent, Field.Store.YES, Field.Index.ANALYZED))      'Not shownto use, used for display only
                    Dim lAttachmentsContent As New StringBuilder
                    lAttachmentsContent.Append(lstrTextContent)  'Add the history

                    'Add the Attachments to the same fields in the index
                    Dim lzFileAttachments As New FileAttachmentCollection
                    For Each lzHistoryEntry As HistoryEntry In lzHistoryEntryList
                        For Each lzAttachment As FileAttachmentsEntry In lzHistoryEntry.Attachments
                            lzFileAttachments.Add(lzAttachment)
                        Next
                    Next
                    StoreAttachmentsList(lzDoc, lstrFieldId, lzFileAttachments)

                    'Get all the text files
                    Dim rc As Integer = GetAttachmentsContent(lzFileAttachments, rzItem.ObjectID, lAttachmentsContent, rzErr)
                    If rc > 4 Then Return rc

                    lzFields.Add(lstrFieldId)
                    lzDoc.Add(New Field(lstrFieldId, lAttachmentsContent.ToString, Field.Store.NO, Field.Index.ANALYZED))                        'Store the field separately, as well as adding it to the 'Contents' field
                    lzAllContents.Append(lAttachmentsContent)

                Else

                    'Convert fields to the appropriate type
                    '----------------------------------------------------------------------------------
                    Dim lstrFieldVal As String = ""

                    'Some field types need to be converted before adding
                    Select Case FieldDef.GetFieldFormat(lzFieldVal.FieldObjectID)
                        ' Reserved system fields leave lstrFieldVal empty, so they go into neither
                        ' their own field nor CONTENTS. Formats that are not listed here are
                        ' dropped in the same way.
                        Case FieldDef.FieldFormat.Text, FieldDef.FieldFormat.Alphanumeric, FieldDef.FieldFormat.Integer

                            'Special RESERVED System Fields
                            Select Case lzFieldVal.FieldObjectID
                                Case "FLD:A$CIOBJID" 	                'The name of the object as a string
                                Case "FLD:A$CICREATED"      'Created Date Time
                                Case "FLD:A$CIUPDATED"      'Updated Date Time
                                Case "FLD:A$CIVERSIONCREATED"   'Created Date Time
                                Case "FLD:A$CIVERSIONUPDATED"   'Updated Date Time
                                Case "FLD:A$LKOBJID" 	                'The name of the object as a string
                                Case "FLD:A$LKSOURCEOBJID" 	            'The name of the object as a string
                                Case "FLD:A$LKTARGETOBJID" 	            'The name of the object as a string
                                Case "FLD:A$LKDIR"      'Direction
                                Case "FLD:A$LKCREATED"      'Created Date Time
                                Case "FLD:A$LKUPDATED"      'Updated Date Time
                                Case Else
                                    lstrFieldVal = lzFieldVal.Value
                            End Select

                        Case FieldDef.FieldFormat.Boolean
                            ' A value CBool cannot convert throws here. The batch catch block then
                            ' reports it as CIS001.
                            lstrFieldVal = CBool(lzFieldVal.Value).ToString

                        Case FieldDef.FieldFormat.CimeraObject
                            lstrFieldVal = lzFieldVal.Value

                    End Select

                    'Add text field value to the list of fields and the document
                    '---------------------------------------------------------------
                    If lstrFieldVal <> "" Then

                        lzFields.Add(lstrFieldId)
                        ' An object (O) field still gets its own field and is listed in _FIELDS;
                        ' only CONTENTS leaves it out.
                        If FieldDef.GetFieldFormat(lzFieldVal.FieldObjectID) <> FieldDef.FieldFormat.CimeraObject Then
                            'Don't index object (O) fields into the document, it just gets messy results
                            lzAllContents.Append(lstrFieldVal)
                            lzAllContents.Append(" ")
                        End If
                        ' The trim happens after the value was added to CONTENTS, so CONTENTS
                        ' keeps the full value. The field itself keeps only the first 10
                        ' characters of a 19-character date, for example yyyy-MM-dd HH:mm:ss
                        ' becomes yyyy-MM-dd.
                        If lstrFieldVal.Length = 19 AndAlso IsDate(lstrFieldVal) Then    'Trim time from date fields to improve searching
                            lstrFieldVal = lstrFieldVal.Substring(0, 10)
                        End If
                        'Note that everything is added to a 'CONTENTS' field by default
                        lzDoc.Add(New Field(lstrFieldId.ToUpper, lstrFieldVal, Field.Store.YES, Field.Index.ANALYZED))           'Store the field separately, as well as adding it to the 'Contents' field

                    End If
                End If
            End If
        Next

        ' Add all the contents together into a single field
        lzDoc.Add(New Field("CONTENTS", lzAllContents.ToString, Field.Store.NO, Field.Index.ANALYZED))

        ' Store a list of field Ids that it has
        lzDoc.Add(New Field("_FIELDS", lzFields.ToString, Field.Store.YES, Field.Index.NO))

        ' Commit the new document
        ' -------------------------
        rzIndexWriter.AddDocument(lzDoc)

        Return 0        'Success
    End Function


    Private Sub StoreAttachmentsList(ByVal rDoc As Document, ByVal rFieldId As String, ByVal rAttachments As FileAttachmentCollection)

        If rAttachments.Count = 0 Then
            'Do Nothing - No point adding an empty list!
        Else
            Dim lAttachments As New Strings
            For Each lFileAttachment As FileAttachmentsEntry In rAttachments
                ' Each entry is stored as Name/ItemLibraryID, joined with "|". A name that
                ' contains "/" or "|" cannot be split back into one entry.
                lAttachments.Add(String.Format("{0}/{1}", lFileAttachment.Name, lFileAttachment.ItemLibraryID))
            Next
            rDoc.Add(New Field("_" & rFieldId, lAttachments.ToString("|"), Field.Store.YES, Field.Index.NO))
        End If

    End Sub

    Private Function GetAttachmentsContent(ByVal rAttachments As FileAttachmentCollection, ByVal rItemObjId As String, ByVal rAttachmentsContent As StringBuilder, ByVal rErr As ErrorInfo) As Integer

        ' Each attachment adds its name, its text and a space. The first rc above 4 stops the
        ' loop, and the text gathered so far is left in the builder.
        For Each lAttachment As FileAttachmentsEntry In rAttachments
            rAttachmentsContent.Append(lAttachment.Name)
            rAttachmentsContent.Append(" ")
            Dim rc As Integer = GetAttachmentText(lAttachment.ItemLibraryID, rAttachmentsContent, rItemObjId, rErr)
            If rc > 4 Then Return rc
            rAttachmentsContent.Append(" ")
        Next
        Return 0

    End Function


#Region "FileAttachments"

    Public Function GetAttachmentText(ByVal rstrItemLibraryID As String, ByVal rzText As StringBuilder, ByVal rstrItemObjectID As String, ByVal rzErr As ErrorInfo) As Integer

        Try
            Dim rc As Integer
            Dim lstrTextFilePath As String

            'First see if the text file has already been extracted - if so read it in
            lstrTextFilePath = Path.Combine(mstrTextFilesPath, rstrItemLibraryID.Substring(4) & ".txt")
            If Not File.Exists(lstrTextFilePath) Then


                'Build the full path to the actual FA in the Item Library
                Dim lstrFileAttachmentPath As String = Path.Combine(mzCimeraDb.GetItemLibrary(), rstrItemLibraryID.Substring(4))
                ' A missing source file writes no cache. The attachment is tried again each time
                ' its item is re-indexed, and the item is indexed without its text.
                If Not File.Exists(lstrFileAttachmentPath) Then
                    mzLog.Write(CimeraServerError.CIS073(rstrItemLibraryID, lstrFileAttachmentPath, rstrItemObjectID).ToString)
                    Return 0
                End If

                'Extract the text needs to be extracted from it (and written to a text file).
                Try
                    Dim lzText As StringBuilder = Nothing
                    'Note that the write text file has already been checked for so do not need to double check
                    Dim lstrExtension As String = Path.GetExtension(rstrItemLibraryID).TrimStart("."c).ToUpper
                    rc = TextFilter.ExtractText(lstrFileAttachmentPath, mzIndexingManagerConfig.TextExtensions.Contains(lstrExtension), lzText, rzErr)
                    If rc > 4 Then Return rc
                    ' ExtractText returns Nothing when no filter handles the type. An empty text
                    ' file is still written, so the type is not retried.
                    If lzText Is Nothing Then
                        mzLog.Write(String.Format("Filtering attachment: {0} - No iFilter installed to process this file type", rstrItemLibraryID))
                        lzText = New StringBuilder
                    ElseIf lzText.Length = 0 Then
                        mzLog.Write(String.Format("Filtering attachment: {0} - No text content found", rstrItemLibraryID))
                    ElseIf lzText.Length > mzIndexingManagerConfig.MaximumFileChars Then
                        mzLog.Write(String.Format("Filtering attachment: {0} - Larger than {1} character limit - will not be stored", rstrItemLibraryID, mzIndexingManagerConfig.MaximumFileChars))
                        lzText = New StringBuilder
                    Else
                        mzLog.Write(String.Format("Filtering attachment: {0} - {1} characters", rstrItemLibraryID, lzText.Length))
                    End If

                    'Finally write the text to a text file
                    Try
                        Using writer As StreamWriter = File.CreateText(lstrTextFilePath)
                            writer.Write(lzText)
                            writer.Flush()
                            writer.Close()
                        End Using
                    Catch ex As IOException
                        Return rzErr.AddError(CimeraServerError.CIS209(ex))
                    End Try

                Catch ex As OutOfMemoryException
                    'Log and continue
                    mzLog.Write(CimeraServerError.CIS079(rstrItemLibraryID, lstrFileAttachmentPath, rstrItemObjectID).ToString)
                    Return 0
                End Try

            End If

            'Add the attachment tect to the large cell of text that will be indexed against the CI
            Try
                Dim lReader As StreamReader = File.OpenText(lstrTextFilePath)
                rzText.Append(lReader.ReadToEnd)
                lReader.Close()
            Catch ex As IOException
                Return rzErr.AddError(CimeraServerError.CIS221(ex))
            End Try
            Return 0

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

#End Region


#Region "Maintain Status and Parameter file"

    Public Sub WriteStatusFile()

        Dim lzXml As New XmlDocument

        Dim lzStatusNode As XmlNode = lzXml.CreateElement("Status")

        lzXml.AppendChild(lzStatusNode)

        Dim lzAttrib As XmlAttribute
        lzAttrib = lzXml.CreateAttribute("LastSuccessfulIndex")
        lzAttrib.Value = mzLastSuccessfulIndex.ToString
        lzStatusNode.Attributes.Append(lzAttrib)
        lzAttrib = lzXml.CreateAttribute("LastOptimized")
        lzAttrib.Value = mzLastOptimized.ToString
        lzStatusNode.Attributes.Append(lzAttrib)

        lzAttrib = lzXml.CreateAttribute("LastActionDateTime")
        lzAttrib.Value = mzLastActionDateTime.ToString
        lzStatusNode.Attributes.Append(lzAttrib)
        lzAttrib = lzXml.CreateAttribute("LastItemDateTime")
        lzAttrib.Value = mzLastItemDateTime.ToString
        lzStatusNode.Attributes.Append(lzAttrib)
        lzAttrib = lzXml.CreateAttribute("LastVersionDateTime")
        lzAttrib.Value = mzLastVersionDateTime.ToString
        lzStatusNode.Attributes.Append(lzAttrib)
        lzAttrib = lzXml.CreateAttribute("LastLinkDateTime")
        lzAttrib.Value = mzLastLinkDateTime.ToString
        lzStatusNode.Attributes.Append(lzAttrib)

        lzAttrib = lzXml.CreateAttribute("Comment")
        lzAttrib.Value = "Note: All DateTimes are UTC"
        lzStatusNode.Attributes.Append(lzAttrib)

        lzAttrib = lzXml.CreateAttribute("VerboseLogging")
        ' VerboseLogging is written back from memory and read only when the thread starts. An edit
        ' made to the file while the thread runs is overwritten by the next save.
        lzAttrib.Value = mblnVerboseLogging.ToString
        lzStatusNode.Attributes.Append(lzAttrib)

        lzXml.PreserveWhitespace = False
        ' The save is retried every 30 seconds, with no limit, while the message contains "in use
        ' by another process". Any other IOException is thrown again. An interrupt from Stop only
        ' shortens one wait, so during a stop the thread can stay here until the 35 second join
        ' runs out.
        While True
            Try
                lzXml.Save(mstrStatusFilepath)
                Exit While
            Catch ex As IOException
                If ex.Message.IndexOf("IN USE BY ANOTHER PROCESS", StringComparison.OrdinalIgnoreCase) < 0 Then
                    'This file lock error may just be due to the cimera task itself accessing the file
                    Throw
                Else
                    mzLog.Write("Status file in use by another process. Retrying in 30 seconds")
                    Try
                        Thread.Sleep(30000)
                    Catch ex1 As ThreadInterruptedException
                        'Continue as if nothing happened
                    Catch ex1 As ThreadAbortException
                        'Continue as if nothing happened
                    End Try
                End If
            End Try
        End While

    End Sub

    Public Sub ReadStatusFile()

        Dim lzXml As New XmlDocument

        lzXml.Load(mstrStatusFilepath)

        ' FirstChild must be the Status element. WriteStatusFile writes no XML declaration before
        ' it. A missing attribute gives a NullReferenceException, which ends Run through its catch
        ' block.
        Dim lzStatusNode As XmlNode = lzXml.FirstChild

        mzLastSuccessfulIndex = New CimeraDateTime(lzStatusNode.Attributes("LastSuccessfulIndex").Value)
        mzLastOptimized = New CimeraDateTime(lzStatusNode.Attributes("LastOptimized").Value)

        mzLastActionDateTime = New CimeraDateTime(lzStatusNode.Attributes("LastActionDateTime").Value)
        mzLastItemDateTime = New CimeraDateTime(lzStatusNode.Attributes("LastItemDateTime").Value)
        mzLastVersionDateTime = New CimeraDateTime(lzStatusNode.Attributes("LastVersionDateTime").Value)
        mzLastLinkDateTime = New CimeraDateTime(lzStatusNode.Attributes("LastLinkDateTime").Value)

        ' Verbose logging turns on only if the file says True and LogActions is also True.
        mblnVerboseLogging = CBool(lzStatusNode.Attributes("VerboseLogging").Value) And mzIndexingManagerConfig.LogActions

    End Sub

    Private Sub SendIndexingManagerEmail(ByVal rzErr As ErrorInfo)

        Dim lzSmtpClient As New System.Net.Mail.SmtpClient(mzIndexingManagerConfig.SMTPServer)
        If mzIndexingManagerConfig.SMTPServerUser <> "" Then
            lzSmtpClient.Credentials = New System.Net.NetworkCredential(mzIndexingManagerConfig.SMTPServerUser, mzIndexingManagerConfig.SMTPServerPassword)
        End If

        Dim lstrRecipients As String
        Dim lstrSubject As String
        Dim lstrAlertType As String
        Dim lstrBody As String
        ' RC above 4 goes to the error list, 2 to 4 to the warning list, and 1 to the information
        ' list. At 0 or below nothing is sent or logged.
        Select Case rzErr.RC
            Case Is > 4
                lstrRecipients = mzIndexingManagerConfig.EmailAddressNotifyOnError
                lstrSubject = "*** Error ***"
                lstrAlertType = "The following Error has been generated by the Cimera Index Server."
            Case Is > 1
                lstrRecipients = mzIndexingManagerConfig.EmailAddressNotifyOnWarning
                lstrSubject = "Warning"
                lstrAlertType = "The following Warning has been generated by the Cimera Index Server. This is for information only, no action is required."
            Case Else
                If rzErr.RC <= 0 Then Exit Sub
                lstrRecipients = mzIndexingManagerConfig.EmailAddressNotifyOnInformation
                lstrSubject = "Information"
                lstrAlertType = "The following Information Message has been generated by the Cimera Index Server. This is for information only, no action is required."
        End Select

        lstrSubject = Environment.MachineName & " / " & mzCimeraDb.DBID & " / " & lstrSubject & " message from the Cimera Indexing Manager"
        lstrBody = lstrAlertType & vbCrLf &
        "Database: " & mzCimeraDb.DBID & vbCrLf &
        "Cimera Index Server Name: " & System.Environment.MachineName & vbCrLf &
        "Cimera Version: " & GeneralCimeraFunctions.ApplicationVersion() & vbCrLf &
        "Email created: " & New CimeraDateTime(Now(), CimeraDateTime.TimeZoneMode.UTC).ToString("dd MMM yyy HH:mm:ss") & vbCrLf &
        "Index Location: " & mzCimeraDb.GetIndexDir() & vbCrLf &
        "A history of all messages can be found in the log file: " & mzIndexingManagerConfig.LogFilePath & vbCrLf &
        vbCrLf &
        "Message details:" & vbCrLf & vbCrLf &
        rzErr.ToString(True, True)

        Try
            mzEmailLog.Write("_______________________________________________________________________________")
            mzEmailLog.Write("Sending mail to: " & lstrRecipients & ", Subject: " & lstrSubject)
            mzEmailLog.Write("Email Body: " & vbCrLf & lstrBody)
            ' With no recipients the message is still written to the email log.
            If lstrRecipients = "" Then
                mzEmailLog.Write("No recipient(s) - Mail not sent")
            Else
                Dim lzMail As New MailMessage(mzIndexingManagerConfig.EmailAddressFrom, lstrRecipients)
                lzMail.Subject = lstrSubject
                lzMail.Body = lstrBody
                lzMail.IsBodyHtml = False
                lzSmtpClient.Send(lzMail)
                mzEmailLog.Write("Mail sent successfully")
            End If
        Catch ex As Exception
            mzEmailLog.Write("Mail sending failed: " & vbCrLf & ex.ToString)
        End Try

    End Sub

#End Region


    Public ReadOnly Property CimeraDb() As CimeraDb
        Get
            CimeraDb = mzCimeraDb
        End Get
    End Property

    Public ReadOnly Property IndexingManagerConfig() As IndexingManagerConfiguration
        Get
            IndexingManagerConfig = mzIndexingManagerConfig
        End Get
    End Property


    Public ReadOnly Property Status() As CimeraServiceStatus
        Get
            Status = meStatus
        End Get
    End Property


    ''' <summary>
    ''' Nothing before Start and again after Stop.
    ''' </summary>
    Public ReadOnly Property Log() As DatabaseLog
        Get
            Log = mzLog
        End Get
    End Property

    Public ReadOnly Property EmailLog() As DatabaseLog
        Get
            EmailLog = mzEmailLog
        End Get
    End Property

End Class
