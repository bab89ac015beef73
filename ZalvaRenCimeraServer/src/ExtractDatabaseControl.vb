' Builds and refreshes a prefixed set of extract tables in the target database from the source's
' item, version and link tables, and tracks progress in a one-row status table.
' ExtractDatabaseMaintenance opens an update-mode accessor and dispatches the requested action. In
' its Finally it copies the log text onto the request and, for create or update, into the status
' row. Create drops and rebuilds every extract table and copies all items and links in batches.
' Update resumes from the status row's time, adds tables for new item types, deletes and re-adds
' changed items, re-copies added links and removes deleted ones.
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera
Imports ZalvaRen.Utilities

''' <summary>
''' Holds no shared fields of its own. Each call works only through the accessors, cache, request
''' and log passed in, plus the two nested classes for the status row.
''' </summary>
Public Class ExtractDatabaseControl

    ''' <summary>
    ''' In-memory copy of the single status row. Its fields match the status table columns built in
    ''' CreateDBSchemaForExtractDatabase one to one.
    ''' </summary>
    Public Class ExtractDatabaseStatus
        ''' <summary>
        ''' Both times start as a CimeraDateTime built from an empty string. They are replaced when
        ''' GetExtractDBStatus loads the row or a Set method stamps them. UpdateExtractDatabase
        ''' tests LastSuccessfulUpdateUTC.IsNull to decide where to resume.
        ''' </summary>
        Public CreatedUTC As New CimeraDateTime("")
        Public LastSuccessfulUpdateUTC As New CimeraDateTime("")
        Public Status As String
        Public VerboseLogging As Boolean
        Public Comments As String
        ''' <summary>
        ''' Holds the log file path while a create or update runs. ExtractDatabaseMaintenance
        ''' overwrites it with the log file's text when the request ends.
        ''' </summary>
        Public LogData As String

        ''' <summary>
        ''' Wraps a local DateTime with TimeZoneMode.Local. The row later stores
        ''' CimeraDateTime.ToString of it, and GetExtractDBStatus parses that text back through the
        ''' string constructor, so the text form must survive the round trip.
        ''' </summary>
        Public Sub SetCreatedUTC(ByVal rdtDateLocal As DateTime)
            Me.CreatedUTC = New CimeraDateTime(rdtDateLocal, CimeraDateTime.TimeZoneMode.Local)
        End Sub
        Public Sub SetLastSuccessfulUpdateUTC(ByVal rdtDateLocal As DateTime)
            Me.LastSuccessfulUpdateUTC = New CimeraDateTime(rdtDateLocal, CimeraDateTime.TimeZoneMode.Local)
        End Sub
        ''' <summary>
        ''' Encodes the flag as "1" or "0". GetExtractDBStatus decodes it by comparing the column
        ''' text with "1", so any other stored value reads back as False.
        ''' </summary>
        Public ReadOnly Property VerboseLoggingToString() As String
            Get
                If Me.VerboseLogging Then
                    Return "1"
                Else
                    Return "0"
                End If
            End Get
        End Property
        ''' <summary>
        ''' One-line summary with three-space separators between created time, last update, status,
        ''' flag and comments. LogData is not part of it.
        ''' </summary>
        Public ReadOnly Property ToString() As String
            Get
                Return Me.CreatedUTC.ToString & "   " & Me.LastSuccessfulUpdateUTC.ToString & "   " & Me.Status & "   " & Me.VerboseLoggingToString & "   " & Me.Comments
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Reads and writes the status row through one accessor and one table definition. The table
    ''' name comes from the definition, so the same code serves any table prefix.
    ''' </summary>
    Public Class ExtractDatabaseStatusControl
        Public ExtractDatabaseStatus As New ExtractDatabaseControl.ExtractDatabaseStatus
        Private mzDBAccessor As DBAccessor
        Private mzDBTable_Status As DBTable
        ''' <summary>
        ''' The DBTable must be the template's "StatusTable" entry, because SetExtractDBStatus looks
        ''' its column definitions up by name when building parameters.
        ''' </summary>
        Public Sub New(ByVal rzDBAccessor As DBAccessor, ByVal rzDBTable_Status As DBTable)
            Me.mzDBAccessor = rzDBAccessor
            Me.mzDBTable_Status = rzDBTable_Status
        End Sub
        ''' <summary>
        ''' Loads the first row of the status table into the ByRef object. Returns 0 on success, the
        ''' query's code when it exceeds the warning level, CIM288 when the table is empty, or
        ''' CIM001 on an exception. The reader is closed in Finally on every path.
        ''' </summary>
        Public Function GetExtractDBStatus(ByRef rzExtractDatabaseStatus As ExtractDatabaseControl.ExtractDatabaseStatus, _
                                           ByRef rzErr As ErrorInfo) As Integer
            Dim rdrReader As IDataReader = Nothing
            Dim lngRC As Integer
            Dim strQuery As String
            Try
                strQuery = "SELECT CreatedUTC , LastSuccessfulUpdateUTC , Status , VerboseLogging , Comments , LogData" & _
                            " FROM " & Me.mzDBAccessor.GetTableRef(Me.mzDBTable_Status.Name)

                ' Codes at or below ErrorLevel_Warning are let through, and the reader is then
                ' used as returned.
                lngRC = Me.mzDBAccessor.ExecuteQuery(strQuery, rdrReader, False, "ExtractDatabaseStatusControl::GetExtractDBStatus", rzErr)
                If lngRC > CimeraError.ErrorLevel_Warning Then Return lngRC

                ' Only the first row is read. The table receives a single INSERT in
                ' CreateExtractDatabase, and every later write is an UPDATE with no WHERE clause
                ' that applies to all rows.
                If rdrReader.Read Then
                    ' Column positions follow the SELECT list order. Times come back as text and
                    ' are reparsed; a NULL column becomes an empty string through ToString before
                    ' parsing.
                    rzExtractDatabaseStatus.CreatedUTC = New CimeraDateTime(rdrReader.GetValue(0).ToString)
                    rzExtractDatabaseStatus.LastSuccessfulUpdateUTC = New CimeraDateTime(rdrReader.GetValue(1).ToString)
                    ' Status is read with GetString, unlike the neighbouring columns read through
                    ' GetValue(...).ToString. A NULL Status therefore raises an exception, which
                    ' the Catch turns into CIM001.
                    rzExtractDatabaseStatus.Status = rdrReader.GetString(2)
                    rzExtractDatabaseStatus.VerboseLogging = (CStr(rdrReader.GetValue(3)) = "1")
                    rzExtractDatabaseStatus.Comments = rdrReader.GetValue(4).ToString
                    rzExtractDatabaseStatus.LogData = rdrReader.GetValue(5).ToString
                Else
                    ' An empty status table is reported as CIM288 with the database ID and table
                    ' name. The ByRef object keeps whatever values it already had.
                    Return rzErr.Errors.Add(CimeraError.CIM288(Me.mzDBAccessor.DBInfo.DBID, Me.mzDBTable_Status.Name))
                End If

                Return 0

            Catch e As Exception
                Return rzErr.AddError(CimeraError.CIM001(e))
            Finally
                ' Closing in Finally releases the reader after an early return as well as after
                ' success or an exception.
                If Not rdrReader Is Nothing Then
                    If Not rdrReader.IsClosed Then
                        rdrReader.Close()
                    End If
                End If
            End Try
        End Function
        ''' <summary>
        ''' Overload that defaults to UPDATE. Within this class the INSERT path is used once, in
        ''' CreateExtractDatabase, right after the tables are created.
        ''' </summary>
        Public Function SetExtractDBStatus(ByVal rzExtractDatabaseStatus As ExtractDatabaseControl.ExtractDatabaseStatus, _
                                           ByRef rzErr As ErrorInfo) As Integer
            Return Me.SetExtractDBStatus(rzExtractDatabaseStatus, True, rzErr)
        End Function
        ''' <summary>
        ''' Builds one parameter per status column from the object, then either updates or inserts.
        ''' With rblnUpdate True, the UPDATE passes an empty WHERE string, so it applies to every
        ''' row. A code above the warning level is returned after CIM289 is added. Exceptions are
        ''' rethrown with the row's values in the message rather than converted to a code.
        ''' </summary>
        Public Function SetExtractDBStatus(ByVal rzExtractDatabaseStatus As ExtractDatabaseControl.ExtractDatabaseStatus, _
                                           ByVal rblnUpdate As Boolean, _
                                           ByRef rzErr As ErrorInfo) As Integer
            Dim lngRC As Integer
            Dim lpRequestParm As DBRequestParm
            Dim lpDBRequestParmList As DBRequestParmList
            Try
                lpDBRequestParmList = New DBRequestParmList
                ' Column definitions are fetched by column name. Renaming a status column in
                ' CreateDBSchemaForExtractDatabase needs matching changes here and in the SELECT
                ' of GetExtractDBStatus.
                lpRequestParm = DBAdministrator.CreateDBRequestParmForColumn(Me.mzDBTable_Status.Columns.Item("CreatedUTC"), rzExtractDatabaseStatus.CreatedUTC.ToString, Me.mzDBAccessor.DBInfo)
                lpDBRequestParmList.Add(lpRequestParm)
                lpRequestParm = DBAdministrator.CreateDBRequestParmForColumn(Me.mzDBTable_Status.Columns.Item("LastSuccessfulUpdateUTC"), rzExtractDatabaseStatus.LastSuccessfulUpdateUTC.ToString, Me.mzDBAccessor.DBInfo)
                lpDBRequestParmList.Add(lpRequestParm)
                lpRequestParm = DBAdministrator.CreateDBRequestParmForColumn(Me.mzDBTable_Status.Columns.Item("Status"), rzExtractDatabaseStatus.Status, Me.mzDBAccessor.DBInfo)
                lpDBRequestParmList.Add(lpRequestParm)
                ' VerboseLogging is passed as the "1"/"0" string from VerboseLoggingToString,
                ' together with the column definition that declares it Boolean.
                lpRequestParm = DBAdministrator.CreateDBRequestParmForColumn(Me.mzDBTable_Status.Columns.Item("VerboseLogging"), rzExtractDatabaseStatus.VerboseLoggingToString, Me.mzDBAccessor.DBInfo)
                lpDBRequestParmList.Add(lpRequestParm)
                lpRequestParm = DBAdministrator.CreateDBRequestParmForColumn(Me.mzDBTable_Status.Columns.Item("Comments"), rzExtractDatabaseStatus.Comments, Me.mzDBAccessor.DBInfo)
                lpDBRequestParmList.Add(lpRequestParm)
                lpRequestParm = DBAdministrator.CreateDBRequestParmForColumn(Me.mzDBTable_Status.Columns.Item("LogData"), rzExtractDatabaseStatus.LogData, Me.mzDBAccessor.DBInfo)
                lpDBRequestParmList.Add(lpRequestParm)

                If rblnUpdate Then
                    lngRC = Me.mzDBAccessor.ExecuteUPDATE(Me.mzDBTable_Status.Name, lpDBRequestParmList, "", False, "ExtractDatabaseStatusControl::SetExtractDBStatus", rzErr)
                Else
                    lngRC = Me.mzDBAccessor.ExecuteINSERT(Me.mzDBTable_Status.Name, lpDBRequestParmList, False, "ExtractDatabaseStatusControl::SetExtractDBStatus", rzErr)
                End If
                ' Codes at or below the warning level fall through to the end of the function,
                ' which then returns Integer's default of 0.
                If lngRC > CimeraError.ErrorLevel_Warning Then
                    rzErr.AddError(CimeraError.CIM289(Me.mzDBTable_Status.Name, Me.mzDBTable_Status.Name & " / " & _
                                                                            rzExtractDatabaseStatus.CreatedUTC.ToString & " / " & _
                                                                            rzExtractDatabaseStatus.LastSuccessfulUpdateUTC.ToString & " / " & _
                                                                            rzExtractDatabaseStatus.Status & " / " & _
                                                                            True.ToString & " / " & _
                                                                            rzExtractDatabaseStatus.Comments))

                    Return lngRC
                End If

            Catch e As Exception
                ' The original exception text is kept inside the new message. Callers whose Try
                ' encloses this call, such as CreateExtractDatabase and UpdateExtractDatabase,
                ' catch it and record CIM001.
                Throw New Exception("Exception writing Extract Database Status record." & _
                                    vbCrLf & "Table : " & Me.mzDBTable_Status.Name & _
                                    vbCrLf & "Created (UTC) : " & rzExtractDatabaseStatus.CreatedUTC.ToString & _
                                    vbCrLf & "LastSuccessfulUpdate : " & rzExtractDatabaseStatus.LastSuccessfulUpdateUTC.ToString & _
                                    vbCrLf & "Status : " & rzExtractDatabaseStatus.Status & _
                                    vbCrLf & "Verbose Logging : " & True.ToString & _
                                    vbCrLf & "Comments : " & rzExtractDatabaseStatus.Comments & _
                                    vbCrLf & vbCrLf & "Exception : " & vbCrLf & e.ToString)
            End Try
        End Function

    End Class


    ''' <summary>
    ''' Public entry point for one request. It opens a second, update-mode accessor on the source's
    ''' own DBInfo, so the extract tables are written to the same database the source is read from.
    ''' After running the chosen action, its Finally closes the log, copies the log text into
    ''' rzRequest.LogData and disconnects. The return code is the RC on early exits, CIM001's code
    ''' on an exception, and otherwise Integer's default of 0. Action outcomes are read from rzErr
    ''' and rzRequest.
    ''' </summary>
    Public Shared Function ExtractDatabaseMaintenance(ByRef rzUserCreds As UserCredentials, _
                                                      ByVal rstrSessionID As String, _
                                                      ByRef rzDBAccessor_Source As DBAccessor, _
                                                      ByVal rzCache As Cache, _
                                                      ByVal rzRequest As ServerRequest_ExtractDatabaseMaintenance, _
                                                      ByRef rzErr As ErrorInfo) As Integer

        Dim rzDBA_Target As DBAccessor = Nothing
        ' One log per call, tied to the source's database ID and named with the current year and
        ' month.
        Dim rzLog As New DatabaseLog(rzDBAccessor_Source.DBInfo.DBID, "ExtractDataBase", Format(Now, "yyyy-MM") & " ExtractDB Log", False)
        Try
            ' Fixed at False here. StartTransaction and CommitTransaction are therefore skipped,
            ' and the create and update helpers receive True as their outside-transaction flag,
            ' which they pass on to each INSERT and DELETE.
            Dim rblnInsideTransaction As Boolean = False
            rzLog.Write("_______________________________________________________________________________________")
            rzLog.Write(rzRequest.TextDescription & " performed by : " & rzUserCreds.Userid & " (" & rzUserCreds.UserObjectID & ")")
            rzLog.Write("Log File : " & rzLog.LogFile)

            ' All writes go through this accessor. Reads of items, links and logged actions still
            ' go through rzDBAccessor_Source.
            rzDBA_Target = New DBAccessor(rzDBAccessor_Source.DBInfo, DBAccessor.ConnectionMode.Update)
            rzDBA_Target.Connect(rzErr)
            ' A connection failure returns at once. The Finally still runs, including the
            ' status-row refresh for create or update and Disconnect.
            If rzErr.RC > 0 Then Return rzErr.RC

            If rblnInsideTransaction Then
                rzDBA_Target.StartTransaction(rzErr)
            End If
            If rzErr.RC > 0 Then Return rzErr.RC

            ' Only the two schema actions put a result on rzRequest, as XML in ExtractDBSchema.
            ' Drop, create and update report only through rzErr and the log, because their return
            ' values are not kept here.
            Select Case rzRequest.eExtractDBAction
                Case ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.DropAllTables
                    ' The helper's return value is discarded. A failure still shows in rzErr.RC,
                    ' which the Finally writes to the log.
                    DropAllExtractTables(rzDBA_Target, rzRequest.TablePrefix, rzLog, rzErr)
                Case ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.CreateExtractDataBase
                    CreateExtractDatabase(rzUserCreds, rstrSessionID, Not rblnInsideTransaction, rzDBAccessor_Source, rzDBA_Target, rzCache, rzRequest, rzLog, rzErr)
                Case ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.UpdateExtractDataBase
                    UpdateExtractDatabase(rzUserCreds, rstrSessionID, rzDBAccessor_Source, rzDBA_Target, Not rblnInsideTransaction, rzCache, rzRequest, rzLog, rzErr)
                Case ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.GetActualExtractDatabase
                    Dim lpSchema As SchemaLevel = Nothing
                    Dim lpDBSchema_Actual As DBSchema = Nothing
                    ' Reads the layout of the tables actually present whose names start with
                    ' "XTR_" plus the prefix. This can be compared with the template that
                    ' GetMasterTemplateDatabase returns.
                    DBAdministrator.GetSchemaFromDatabase(rzDBA_Target, _
                                                          DBAdministrator.TableSchemaSubset.WithPrefix, "XTR_" & rzRequest.TablePrefix, _
                                                          lpSchema, lpDBSchema_Actual, rzErr)
                    If Not lpDBSchema_Actual Is Nothing Then rzRequest.ExtractDBSchema = lpDBSchema_Actual.ToXML.OuterXml
                Case ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.GetMasterTemplateDatabase
                    ' Built only from the cache's item types and the DBInfo. Nothing is read from
                    ' or written to the target for this action.
                    Dim lpDBSchema_MTD As DBSchema = CreateDBSchemaForExtractDatabase(rzCache, rzDBAccessor_Source.DBInfo, "XTR_" & rzRequest.TablePrefix)
                    rzRequest.ExtractDBSchema = lpDBSchema_MTD.ToXML.OuterXml
            End Select


            If rblnInsideTransaction Then
                rzDBA_Target.CommitTransaction(rzErr)
            End If


        Catch e As Exception
            Return rzErr.AddError(CimeraError.CIM001(e))
        Finally
            ' The error text is written before Close so that it is part of the file text copied
            ' into LogData.
            If rzErr.RC > 0 Then rzLog.Write(rzErr.ToString)
            rzLog.Close()
            Dim strExtractDBLog As String = ""
            ' LogData receives the full text of the log file as read back after Close.
            FileOperations.File_To_String(rzLog.LogFile, strExtractDBLog)
            rzRequest.LogData = strExtractDBLog
            ' Runs for create and update even after a failure, so the status row's LogData shows
            ' the failed run. If the row cannot be read, GetExtractDBStatus adds to rzErr and the
            ' UPDATE still runs with the default-valued object. Errors added here arrive after the
            ' log was closed, so they are not in LogData.
            If rzRequest.eExtractDBAction = ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.CreateExtractDataBase OrElse _
               rzRequest.eExtractDBAction = ServerRequest_ExtractDatabaseMaintenance.eExtractDataBaseAction.UpdateExtractDataBase Then
                Dim lpDBSchema_MTD As DBSchema = CreateDBSchemaForExtractDatabase(rzCache, rzDBA_Target.DBInfo, "XTR_" & rzRequest.TablePrefix)
                Dim lpExtractDBStatusControl As New ExtractDatabaseStatusControl(rzDBA_Target, lpDBSchema_MTD.Tables.Item("StatusTable"))
                Dim lpExtractDBStatus As New ExtractDatabaseStatus
                lpExtractDBStatusControl.GetExtractDBStatus(lpExtractDBStatus, rzErr)
                lpExtractDBStatus.LogData = strExtractDBLog
                lpExtractDBStatusControl.SetExtractDBStatus(lpExtractDBStatus, rzErr)
            End If
            ' A fresh ErrorInfo receives any disconnect error, so rzErr and the code already
            ' chosen are left unchanged.
            rzDBA_Target.Disconnect(New ErrorInfo)
        End Try

    End Function

    ''' <summary>
    ''' Full rebuild, in this order. It drops the prefix's extract tables, creates every template
    ''' table, then inserts and marks the status row. Next it copies all items in batches of 900 IDs
    ''' and every OLK link, writes the activity, and finally stamps CreatedUTC and "Create
    ''' Complete". An early return leaves the status at "Create started" with CreatedUTC unset,
    ''' since both are only written at the end.
    ''' </summary>
    Private Shared Function CreateExtractDatabase(ByRef rzUserCreds As UserCredentials, _
                                                ByVal rstrSessionID As String, _
                                                ByVal rblnOutsideTransaction As Boolean, _
                                                ByRef rzDBAccessor_Source As DBAccessor, _
                                                ByRef rzDBAccessor_Target As DBAccessor, _
                                                ByVal rzCache As Cache, _
                                                ByVal rzRequest As ServerRequest_ExtractDatabaseMaintenance, _
                                                ByVal rzLog As DatabaseLog, _
                                                ByRef rzErr As ErrorInfo) As Integer

        Try
            Dim lngRC As Integer
            ' The activity is built first but written only after every item and link has been
            ' copied.
            Dim lpActivity As New Activity(rstrSessionID, rzUserCreds.UserObjectID, Activity.ActivityType.eActivity_CreateExtractDatabase, Nothing)
            lpActivity.SetPrimaryObject(rzUserCreds.UserObjectID, rzUserCreds.Userid)

            ' Dropping first lets a create run against a database that already holds extract
            ' tables for the same prefix.
            DropAllExtractTables(rzDBAccessor_Target, rzRequest.TablePrefix, rzLog, rzErr)
            If rzErr.RC > 0 Then Return rzErr.RC

            ' Built from the target's DBInfo, so text column types follow its Unicode setting.
            ' This one schema is passed as both the template and the actual schema when writing
            ' items.
            Dim lpExtractDBSchema_MTD As DBSchema = CreateDBSchemaForExtractDatabase(rzCache, rzDBAccessor_Target.DBInfo, "XTR_" & rzRequest.TablePrefix)
            rzLog.Write("Creating " & lpExtractDBSchema_MTD.Tables.Count & " tables : " & vbCrLf & lpExtractDBSchema_MTD.Tables.TableNamesToStrings.ToStringDelim(vbTab))

            Dim lpDBA_Target As New DBAdministrator(rzDBAccessor_Target)
            lpDBA_Target.CreateAllTablesInSchema(lpExtractDBSchema_MTD, rzErr)
            If rzErr.RC > 0 Then Return rzErr.RC
            rzLog.Write(lpExtractDBSchema_MTD.Tables.Count & " Tables Created successfully")

            ' Captured before any item is copied and stored as CreatedUTC at the end. The first
            ' update resumes from CreatedUTC minus two minutes, so it also revisits items changed
            ' while this copy ran.
            Dim dtCreated As DateTime = Now
            Dim lpExtractDBStatusControl As New ExtractDatabaseStatusControl(rzDBAccessor_Target, lpExtractDBSchema_MTD.Tables.Item("StatusTable"))
            Dim lpExtractDBStatus As New ExtractDatabaseStatus
            ' Holds the log file path for now. ExtractDatabaseMaintenance replaces it with the log
            ' text when the request ends.
            lpExtractDBStatus.LogData = rzLog.LogFile
            ' The INSERT creates the status row. Every later status write in this class is an
            ' UPDATE of it.
            lngRC = lpExtractDBStatusControl.SetExtractDBStatus(lpExtractDBStatus, False, rzErr)
            If lngRC > 0 Then Return lngRC

            lpExtractDBStatus.Status = "Create started"
            lngRC = lpExtractDBStatusControl.SetExtractDBStatus(lpExtractDBStatus, rzErr)
            If lngRC > 0 Then Return lngRC

            Dim lpItemIDs As New KeyList
            ' Loads every CIObjID of the source's CIV table into a KeyList. The return code is not
            ' checked; rzErr.RC decides instead.
            lngRC = SelectAllItemIDsInSourceDB(rzDBAccessor_Source, lpItemIDs, rzErr)
            If rzErr.RC > 0 Then Return rzErr.RC

            rzLog.Write(lpItemIDs.Count & " Items will be extracted")

            Dim lpColumnsMissing As New Strings

            Dim lpBatch As Strings = Nothing
            ' Batch_GetNext hands out up to 900 IDs per call and advances the KeyList's batch
            ' pointer. For example, 2,000 IDs come as batches of 900, 900 and 200.
            While lpItemIDs.Batch_GetNext(900, lpBatch)
                Dim lpCIList As New LiveObjects
                Dim lpCIStemList As New LiveObjects
                Dim lpObjectBucket As New LiveObjects
                ' Fresh lists for each batch hold only that batch's items, stems and related
                ' objects.
                SelectItems(rzUserCreds, rzDBAccessor_Source, rzCache, lpBatch, lpCIList, lpCIStemList, lpObjectBucket, rzErr)
                If rzErr.RC > 0 Then Return rzErr.RC

                For Each lpItem As LiveObject In lpCIList
                    ' The template is passed as both schemas, so every template column counts as
                    ' present and lpColumnsMissing gathers nothing on this path.
                    lngRC = WriteItemToExtractDB(lpItem, lpExtractDBSchema_MTD, lpExtractDBSchema_MTD, rblnOutsideTransaction, rzDBAccessor_Target, lpCIStemList, lpObjectBucket, rzCache, lpColumnsMissing, rzErr)
                    If lngRC > 0 Then Return lngRC
                Next
                rzLog.Write("Added " & lpItemIDs.BatchPointer & " Items ")
            End While
            rzLog.Write("There were " & lpColumnsMissing.Count & " columns that have data in the Source Database but do not have columns defined in the Extract DB : " & lpColumnsMissing.ToStringCRLF)

            ' Empty criteria tell SelectOLKRows_WriteLinkRows to copy every OLK row, skip the
            ' link-table delete, and log progress every 1,000 rows.
            Dim strOLKWhere As String = ""
            SelectOLKRows_WriteLinkRows(rzDBAccessor_Source, rzDBAccessor_Target, rblnOutsideTransaction, rzCache, lpExtractDBSchema_MTD.Tables.Item("LinkTable"), _
                                        strOLKWhere, rzLog, rzErr)
            If rzErr.RC > 0 Then Return rzErr.RC
            ' The activity is written to the source database. Return codes up to 4 are tolerated.
            ' SQLite locks the whole database for the request's transaction once it writes, so there
            ' the activity goes through the target's connection, which writes the status row next.
            lngRC = TransactionLogControl.WriteActivity(If(rzDBAccessor_Source.DBInfo.DBType = DBInfo.DBSystemType.SQLITE, rzDBAccessor_Target, rzDBAccessor_Source), lpActivity, rzErr)
            ' A warning-level result from the activity write does not stop the create.
            If lngRC > CimeraError.ErrorLevel_Warning Then Return lngRC


            lpExtractDBStatus.Status = "Create Complete"
            ' CreatedUTC is set only on this success path, from the time captured before the copy
            ' began.
            lpExtractDBStatus.SetCreatedUTC(dtCreated)
            lngRC = lpExtractDBStatusControl.SetExtractDBStatus(lpExtractDBStatus, rzErr)
            If lngRC > 0 Then Return lngRC

            rzLog.Write("Create Completed successfully")
            Return 0

        Catch e As Exception
            Return rzErr.AddError(CimeraError.CIM001(e))
        End Try

    End Function
    ''' <summary>
    ''' Incremental refresh from the status row's resume time. The status row must already exist,
    ''' and new tables are created before items are written into them. Items and then versions are
    ''' deleted and re-added batch by batch. Added links are re-copied, and deleted items and links
    ''' are removed last. LastSuccessfulUpdateUTC moves to this call's start time only when every
    ''' step succeeds, so a failed run is redone from the old time next time.
    ''' </summary>
    Private Shared Function UpdateExtractDatabase(ByRef rzUserCreds As UserCredentials, _
                                                ByVal rstrSessionID As String, _
                                                ByRef rzDBAccessor_Source As DBAccessor, _
                                                ByRef rzDBAccessor_Target As DBAccessor, _
                                                ByVal rblnOutsideTransaction As Boolean, _
                                                ByVal rzCache As Cache, _
                                                ByVal rzRequest As ServerRequest_ExtractDatabaseMaintenance, _
                                                ByVal rzLog As DatabaseLog, _
                                                ByRef rzErr As ErrorInfo) As Integer

        Dim rzUpdatedCIsReader As CIReader = Nothing
        Dim rzUpdatedCIVsReader As CIReader = Nothing
        ' The entry time becomes LastSuccessfulUpdateUTC on success. Changes made while this run
        ' is going fall after that time and are picked up by the next update.
        Dim dtStartTime As DateTime = Now
        Dim strDeletedCIStemQueries As String = ""
        Try
            Dim lngRC As Integer
            Dim lpExtractDBSchema_MTD As DBSchema = CreateDBSchemaForExtractDatabase(rzCache, rzDBAccessor_Target.DBInfo, "XTR_" & rzRequest.TablePrefix)
            Dim lpExtractDBSchema_Actual As DBSchema = Nothing
            Dim lpExtractDBSchema_Target As DBSchema = Nothing
            ' For an Unconnected DBInfo, the live table layout is read from the target and used as
            ' the actual schema. Template columns the target lacks are then recorded as missing
            ' instead of being written. In every other case the template is used for both schemas.
            If rzDBAccessor_Target.DBInfo.ConnectionType = DBInfo.DBConnectionType.Unconnected Then
                lngRC = DBAdministrator.GetSchemaFromDatabase(rzDBAccessor_Target, DBAdministrator.TableSchemaSubset.WithPrefix, "XTR_" & rzRequest.TablePrefix, Nothing, lpExtractDBSchema_Actual, rzErr)
                If lngRC > 0 Then
                    Return lngRC
                Else
                    lpExtractDBSchema_Target = lpExtractDBSchema_Actual
                End If
            Else
                lpExtractDBSchema_Target = lpExtractDBSchema_MTD
            End If
            Dim lpTableNames_Target As Strings = Nothing
            ' Names of every table in the target, upper-cased below for comparison with the
            ' template.
            lngRC = DBAdministrator.GetAllTableNamesInDatabase(rzDBAccessor_Target, lpTableNames_Target, rzErr)
            If lngRC > CimeraError.ErrorLevel_Warning Then
                Return lngRC
            End If


            Dim lpExtractDBStatusControl As New ExtractDatabaseStatusControl(rzDBAccessor_Target, lpExtractDBSchema_MTD.Tables.Item("StatusTable"))
            Dim lpExtractDBStatus As New ExtractDatabaseStatus
            ' Fails with CIM288 when the status row is missing, so an update needs a completed
            ' table creation first.
            lngRC = lpExtractDBStatusControl.GetExtractDBStatus(lpExtractDBStatus, rzErr)
            If lngRC > 0 Then Return lngRC

            ' Putting the start time in the status text leaves it visible in the row if the run
            ' stops before completing.
            lpExtractDBStatus.Status = "Update started " & Now.ToString
            lpExtractDBStatus.LogData = rzLog.LogFile
            lngRC = lpExtractDBStatusControl.SetExtractDBStatus(lpExtractDBStatus, rzErr)
            If lngRC > 0 Then Return lngRC

            Dim lpSince As CimeraDateTime
            ' Before the first successful update, the resume point is CreatedUTC. For example, a
            ' row created at 10:00 and never updated resumes from 10:00, which the adjustment
            ' below turns into 09:58.
            If lpExtractDBStatus.LastSuccessfulUpdateUTC.IsNull Then
                lpSince = lpExtractDBStatus.CreatedUTC
            Else
                lpSince = lpExtractDBStatus.LastSuccessfulUpdateUTC
            End If
            ' Logs the unadjusted time in local form, before the two minutes are taken off.
            rzLog.Write("Processing actions since : " & lpSince.ToDateAndTime(CimeraDateTime.TimeZoneMode.Local).ToString)
            lpSince = CimeraDateTime.Subtract(lpSince, New TimeSpan(0, 2, 0))    ' Subtract 2 minutes as a fudge factor in case a server clock is a little slower.
            ' Create any tables based on any new Item Types since the last update.
            Dim lpTableNames_ToCreate As Strings = Nothing
            ' Both name lists are upper-cased, so a table whose name differs only in case is not
            ' created again.
            Dim lpTableNames_MTD As Strings = lpExtractDBSchema_MTD.Tables.TableNamesToStrings.ToUpper
            Dim lpTableNames_TargetUC As Strings = lpTableNames_Target.ToUpper
            lpTableNames_MTD.Compare(lpTableNames_TargetUC, Nothing, lpTableNames_ToCreate, Nothing)
            ' Only tables missing from the target are created. Existing tables are not altered
            ' here.
            If lpTableNames_ToCreate.Count > 0 Then
                Dim lpTablesToCreate As DBTableList = lpExtractDBSchema_MTD.Tables.GetTablesWithTableNames(lpTableNames_ToCreate)
                Dim lpDBAdministrator_Target As New DBAdministrator(rzDBAccessor_Target)
                For Each lpTable As DBTable In lpTablesToCreate
                    lpDBAdministrator_Target.CreateTable(lpTable, rzErr)
                    ' Stops at the first failure. Tables created earlier in this loop remain.
                    If rzErr.RC > 0 Then Return rzErr.RC
                Next
                rzLog.Write("Created " & lpTablesToCreate.TableNamesToStrings.Count & " new Table(s) : " & lpTablesToCreate.TableNamesToStrings.ToStringDelim(",   "))
            End If

            ' Add/Update Item to extract database
            Dim lpColumnsMissing As New Strings
            Try
                ' Reader over source items changed since lpSince. It is closed in the Finally
                ' whether or not the batch update succeeds.
                lngRC = CIControl.GetUpdatedCIsReader(rzDBAccessor_Source, lpSince, rzUpdatedCIsReader, rzErr)
                If lngRC > CimeraError.ErrorLevel_Warning Then
                    Return lngRC
                End If

                ' Passes the actual or template schema chosen above, so columns absent from a live
                ' target are skipped and listed in lpColumnsMissing.
                lngRC = UpdateCIReaderInBatches(rzDBAccessor_Target, rzCache, rzUpdatedCIsReader, lpExtractDBSchema_MTD, lpExtractDBSchema_Target, rblnOutsideTransaction, rzRequest.TablePrefix, lpColumnsMissing, rzLog, rzErr)
                If lngRC > CimeraError.ErrorLevel_Warning Then
                    Return lngRC
                End If
                rzLog.Write("Updated " & rzUpdatedCIsReader.BatchProcessedCount & " CI Items ")

            Finally
                If Not rzUpdatedCIsReader Is Nothing Then
                    rzUpdatedCIsReader.Close()
                    rzUpdatedCIsReader = Nothing
                End If
            End Try

            Try
                ' Versions are handled in a second pass with their own reader, after all changed
                ' items have been rewritten.
                lngRC = CIControl.GetUpdatedCIVsReader(rzDBAccessor_Source, lpSince, rzUpdatedCIVsReader, rzErr)
                If lngRC > CimeraError.ErrorLevel_Warning Then
                    Return lngRC
                End If

                lngRC = UpdateCIReaderInBatches(rzDBAccessor_Target, rzCache, rzUpdatedCIVsReader, lpExtractDBSchema_MTD, lpExtractDBSchema_Target, rblnOutsideTransaction, rzRequest.TablePrefix, lpColumnsMissing, rzLog, rzErr)
                If lngRC > CimeraError.ErrorLevel_Warning Then
                    Return lngRC
                End If
                rzLog.Write("Updated " & rzUpdatedCIVsReader.BatchProcessedCount & " CIV Items ")

            Finally
                If Not rzUpdatedCIVsReader Is Nothing Then
                    rzUpdatedCIVsReader.Close()
                    rzUpdatedCIVsReader = Nothing
                End If
            End Try


            ' Both passes share lpColumnsMissing, and AddIfNotPresent keeps each table and column
            ' entry only once.
            rzLog.Write("There were " & lpColumnsMissing.Count & " columns that have data in the Source (Standard Cimera) Database but do not have columns defined in the Extract DB " & lpColumnsMissing.ToStringCRLF)

            ' Only links recorded with the AddLink action since lpSince are collected into
            ' lpAddedOLKs. Those links are then re-copied from OLK.
            Dim lpActions As New Strings
            With lpActions
                .Add(CType(TransactionLogControl.ActionType.AddLink, String))
            End With

            Dim lpAddedOLKs As KeyList = Nothing
            ' lpAddedOLKs receives the IDs of links logged with AddLink since lpSince.
            lngRC = TransactionLogControl.GetIDsOfCIsAndLinksFromActions(rzDBAccessor_Source, lpSince, lpActions, 0, Nothing, lpAddedOLKs, rzErr)
            If lngRC > CimeraError.ErrorLevel_Warning Then
                Return lngRC
            End If

            Dim lpBatch As Strings = Nothing
            ' Each batch of up to 900 link IDs builds an OLKID IN list. The list selects those
            ' rows from OLK and first deletes the matching rows from the extract link table, so a
            ' link copied again replaces its rows instead of duplicating them.
            While lpAddedOLKs.Batch_GetNext(900, lpBatch)
                ' For example, IDs a and b give " OLKID IN ('a','b') ". The same text is later
                ' applied to both OLK and the extract link table, which share the OLKID column
                ' name.
                Dim strOLKWhere As String = " OLKID IN ('" & lpBatch.ToStringDelim("','") & "') "

                SelectOLKRows_WriteLinkRows(rzDBAccessor_Source, rzDBAccessor_Target, rblnOutsideTransaction, rzCache, lpExtractDBSchema_MTD.Tables.Item("LinkTable"), _
                                            strOLKWhere, rzLog, rzErr)
                If rzErr.RC > 0 Then Return rzErr.RC
                rzLog.Write("Added " & lpAddedOLKs.BatchPointer & " new link records")
            End While

            Dim lpDeletedItemIDs As KeyList = Nothing
            ' Returns the IDs of items and links deleted since lpSince.
            lngRC = TransactionLogControl.GetDeletedCIsAndLinks(rzDBAccessor_Source, lpSince, 0, strDeletedCIStemQueries, lpDeletedItemIDs, rzErr)
            If lngRC > CimeraError.ErrorLevel_Warning Then
                Return lngRC
            End If
            ' Removes those IDs from every item table and, by matching OLKID, Obj1ID and Obj2ID,
            ' from the link table.
            lngRC = DeleteObjectIDsFromExtractTables(rzDBAccessor_Target, lpExtractDBSchema_MTD, rblnOutsideTransaction, rzRequest.TablePrefix, lpDeletedItemIDs, rzErr)
            ' Logged before the return code is checked, so the count appears even when the delete
            ' failed.
            rzLog.Write(lpDeletedItemIDs.Count & " deleted Items and Links have been removed from the Extract tables")
            If lngRC > CimeraError.ErrorLevel_Warning Then
                Return lngRC
            End If

            lpExtractDBStatus.Status = "Update Complete"
            ' Stamped with the time this call began, not the time it finished.
            lpExtractDBStatus.SetLastSuccessfulUpdateUTC(dtStartTime)
            lngRC = lpExtractDBStatusControl.SetExtractDBStatus(lpExtractDBStatus, rzErr)
            If lngRC > 0 Then Return lngRC

            rzLog.Write("Update Completed successfully")

            Return 0

        Catch e As Exception
            Return rzErr.AddError(CimeraError.CIM001(e))
        End Try

    End Function
    ''' <summary>
    ''' Reads up to 500 changed objects per batch, deletes their existing rows, then inserts them
    ''' again from the fresh data. An update is therefore a delete plus an insert, never an UPDATE
    ''' statement. It stops at the first failing delete or insert, and rows handled in earlier
    ''' batches stay written.
    ''' </summary>
    Private Shared Function UpdateCIReaderInBatches(ByRef rzDBAccessor_Target As DBAccessor, _
                                                    ByVal rzCache As Cache, _
                                                    ByVal rzUpdatedItemsReader As CIReader, _
                                                    ByVal rzExtractDBSchema_MTD As DBSchema, _
                                                    ByVal rzExtractDBSchema_Actual As DBSchema, _
                                                    ByVal rblnOutsideTransaction As Boolean, _
                                                    ByVal rstrTablePrefix As String, _
                                                    ByRef rzColumnsMissing As Strings, _
                                                    ByVal rzLog As DatabaseLog, _
                                                    ByVal rzErr As ErrorInfo) As Integer

        Dim lngRC As Integer
        Dim lpCIs As LiveObjects = Nothing
        Dim lpCIStemStructureList As LiveObjects = Nothing
        ' The stem structure list filled here is passed as both the stem list and the object
        ' bucket to WriteItemToExtractDB.
        While rzUpdatedItemsReader.ReadBatch(500, lpCIs, lpCIStemStructureList)

            ' The whole batch is deleted before any insert. An item whose insert then fails stays
            ' absent from the extract until a later run rewrites it.
            DeleteItemsFromExtractTablesForReAdding(rzDBAccessor_Target, rzExtractDBSchema_MTD, rblnOutsideTransaction, rstrTablePrefix, lpCIs, rzErr)
            If rzErr.RC > CimeraError.ErrorLevel_Warning Then
                Return rzErr.RC
            End If

            For Each lpItem As LiveObject In lpCIs
                lngRC = WriteItemToExtractDB(lpItem, rzExtractDBSchema_MTD, rzExtractDBSchema_Actual, rblnOutsideTransaction, rzDBAccessor_Target, lpCIStemStructureList, lpCIStemStructureList, rzCache, rzColumnsMissing, rzErr)
                If lngRC > 0 Then Return lngRC
            Next
            rzLog.Write("Updated (Deleted & re-Added) " & rzUpdatedItemsReader.BatchProcessedCount & " Items ")
        End While
        Return 0
    End Function
    ''' <summary>
    ''' Groups the batch's object IDs by target table and issues one DELETE per table with a CIOBJID
    ''' IN list. The table key is the CIType plus "_" plus the ID prefix before the first colon, the
    ''' same rule WriteItemToExtractDB uses. On success it falls off the end and returns 0.
    ''' </summary>
    Private Shared Function DeleteItemsFromExtractTablesForReAdding(ByRef rzDBAccessor_Target As DBAccessor, _
                                                                    ByVal rzExtractDBSchema_MTD As DBSchema, _
                                                                    ByVal rblnOutsideTransaction As Boolean, _
                                                                    ByVal rstrTablePrefix As String, _
                                                                    ByVal rzCIs As LiveObjects, _
                                                                    ByVal rzErr As ErrorInfo) As Integer
        Try
            Dim lpTableNames As New Strings
            Dim lpTablePlusIDs As New Strings
            For Each lpItem As LiveObject In rzCIs
                ' Each object is cast to CIObject. One that is not a CIObject raises an exception,
                ' which becomes CIM001.
                Dim strType As String = CType(lpItem, CIObject).CIType
                Dim strTypeID As String = lpItem.ObjectID.Split(CChar(":"))(0)
                Dim lpDBTable As DBTable = rzExtractDBSchema_MTD.Tables.Item(strType & "_" & strTypeID)
                lpTableNames.AddIfNotPresent(lpDBTable.Name)
                ' Chr(3) joins the table name and the ID so that the pair can be split apart again
                ' below.
                lpTablePlusIDs.Add(lpDBTable.Name & Chr(3) & lpItem.ObjectID)
            Next

            For Each strTableName As String In lpTableNames
                ' Matching on the name plus Chr(3) keeps a table named X_CI from picking up pairs
                ' that belong to X_CIV.
                Dim lpIDsForTable As Strings = lpTablePlusIDs.GetSubset_StartsWith(strTableName & Chr(3))
                Dim lpIDsOnly As New Strings
                For Each strTablePlusID As String In lpIDsForTable
                    lpIDsOnly.Add(strTablePlusID.Split(CChar(Chr(3)))(1))
                Next
                ' Holds at most 500 IDs per statement, the ReadBatch size used by the caller.
                Dim strWhere As String = "CIOBJID IN ('" & lpIDsOnly.ToStringDelim("','") & "')"
                rzDBAccessor_Target.ExecuteDELETE(strTableName, strWhere, rblnOutsideTransaction, "ExtractDatabaseControl::DeleteItemsFromExtractTables", rzErr)
                If rzErr.RC > 0 Then
                    Return rzErr.RC
                End If
            Next

        Catch e As Exception
            Return rzErr.AddError(CimeraError.CIM001(e))
        End Try
    End Function
    Private Shared Function DeleteObjectIDsFromExtractTables(ByRef rzDBAccessor_Target As DBAccessor, _
                                                            ByVal rzExtractDBSchema As DBSchema, _
                                                            ByVal rblnOutsideTransaction As Boolean, _
                                                            ByVal rstrTablePrefix As String, _
                                                            ByVal rzIDs As KeyList, _
                                                            ByVal rzErr As ErrorInfo) As Integer

        Try
            ' An empty list returns at once, so the link-table delete is skipped as well.
            If rzIDs.Count = 0 Then Return 0
            Dim lpBatch As New Strings
            While rzIDs.Batch_GetNext(900, lpBatch)
                ' The IDs are not grouped by type here, so each batch is run against every item
                ' table.
                For Each lpDBTable As DBTable In rzExtractDBSchema.Tables
                    If lpDBTable.Key <> "LinkTable" AndAlso _
                       lpDBTable.Key <> "StatusTable" Then

                        Dim strWhere As String = "CIOBJID IN ('" & lpBatch.ToStringDelim("','") & "')"
                        rzDBAccessor_Target.ExecuteDELETE(lpDBTable.Name, strWhere, rblnOutsideTransaction, "ExtractDatabaseControl::DeleteObjectIDsFromExtractTables", rzErr)
                        If rzErr.RC > 0 Then
                            Return rzErr.RC
                        End If
                    End If
                Next
            End While
            ' The loop above has moved the KeyList's batch pointer to its end.
            ' DeleteObjectIDsFromLinkTable resets the pointer before reading the IDs again.
            DeleteObjectIDsFromLinkTable(rzDBAccessor_Target, rzExtractDBSchema, rblnOutsideTransaction, rzIDs, rzErr)
            If rzErr.RC > 0 Then
                Return rzErr.RC
            End If
            Return 0

        Catch e As Exception
            Return rzErr.AddError(CimeraError.CIM001(e))
        End Try

    End Function
    ''' <summary>
    ''' Deletes link rows whose OLKID, Obj1ID or Obj2ID is one of the IDs. This removes deleted
    ''' links themselves and every link that touches a deleted item.
    ''' </summary>
    Private Shared Function DeleteObjectIDsFromLinkTable(ByRef rzDBAccessor_Target As DBAccessor, _
                                                        ByVal rzExtractDBSchema As DBSchema, _
                                                        ByVal rblnOutsideTransaction As Boolean, _
                                                        ByVal rzIDs As KeyList, _
                                                        ByVal rzErr As ErrorInfo) As Integer

        Try
            Dim lpDBTable As DBTable = rzExtractDBSchema.Tables.Item("LinkTable")
            Dim lpBatch As New Strings
            ' Without the reset, the loop would continue from wherever the caller's batching of
            ' the same KeyList stopped.
            rzIDs.Batch_ResetPointer()
            ' Each batch of 320 IDs appears in three IN lists, so one DELETE carries 960 literals.
            ' For example, 1,000 IDs take four statements, of 320, 320, 320 and 40.
            While rzIDs.Batch_GetNext(320, lpBatch)

                Dim strWhere As String = "OLKID  IN ('" & lpBatch.ToStringDelim("','") & "') " & _
                                         "OR Obj1ID IN ('" & lpBatch.ToStringDelim("','") & "') " & _
                                         "OR Obj2ID IN ('" & lpBatch.ToStringDelim("','") & "') "

                rzDBAccessor_Target.ExecuteDELETE(lpDBTable.Name, strWhere, rblnOutsideTransaction, "ExtractDatabaseControl::DeleteObjectIDsFromLinkTable", rzErr)
                If rzErr.RC > 0 Then
                    Return rzErr.RC
                End If

            End While
            Return 0

        Catch e As Exception
            Return rzErr.AddError(CimeraError.CIM001(e))
        End Try

    End Function
    ''' <summary>
    ''' Runs one DELETE on the link table with the caller's WHERE text. On success it falls off the
    ''' end and returns Integer's default of 0.
    ''' </summary>
    Private Shared Function DeleteLinksFromLinkTable(ByRef rzDBAccessor_Target As DBAccessor, _
                                                     ByVal rzDBLinkTable As DBTable, _
                                                     ByVal rblnOutsideTransaction As Boolean, _
                                                     ByVal rstrWhere As String, _
                                                     ByVal rzErr As ErrorInfo) As Integer

        Try
            rzDBAccessor_Target.ExecuteDELETE(rzDBLinkTable.Name, rstrWhere, rblnOutsideTransaction, "ExtractDatabaseControl::DeleteLinksFromLinkTable", rzErr)
            If rzErr.RC > 0 Then
                Return rzErr.RC
            End If
        Catch e As Exception
            Return rzErr.AddError(CimeraError.CIM001(e))
        End Try

    End Function
    ''' <summary>
    ''' Template schema for a prefix. The item-type tables come from the cache, and two fixed tables
    ''' are appended under the keys "LinkTable" and "StatusTable", which the rest of the class uses
    ''' to find them. Callers pass "XTR_" plus the request prefix, giving XTR_&lt;prefix&gt;Links
    ''' and XTR_&lt;prefix&gt;Status, the names DropAllExtractTables recognizes.
    ''' </summary>
    Public Shared Function CreateDBSchemaForExtractDatabase(ByVal rzCache As Cache, _
                                                            ByVal rzDBInfo_Target As DBInfo, _
                                                            ByVal rstrTablePrefix As String) As DBSchema
        ' For each Ci & CV in each ItemType
        ' Include Field Columns and any Link columns for Single=1 or many To One relationships.
        ' Many To Many links will be put in a Links Table (or similar).
        Dim lpDBSchema As DBSchema = rzCache.CITypes.GetDBSchemaForExtractedDB(rzDBInfo_Target, rstrTablePrefix)
        Dim lpDBColumn As DBColumn
        Dim lpDBTable_Link As DBTable
        Dim lpDBTable_Status As DBTable
        Dim lpColumnType As DBDataType


        ' Create Link Table
        lpDBTable_Link = New DBTable(rstrTablePrefix & "Links")
        lpDBTable_Link.Key = "LinkTable"
        ' Text columns follow the target's Unicode setting. All six link columns share this type
        ' and a length of 255.
        If rzDBInfo_Target.Unicode Then
            lpColumnType = DBDataType.UnicodeString255
        Else
            lpColumnType = DBDataType.String
        End If
        lpDBColumn = New DBColumn("OLKID", lpColumnType, False)
        lpDBColumn.TextLength = 255
        lpDBTable_Link.Columns.Add(lpDBColumn, lpDBColumn.Name)
        lpDBColumn = New DBColumn("Obj1ID", lpColumnType, False)
        lpDBColumn.TextLength = 255
        lpDBTable_Link.Columns.Add(lpDBColumn, lpDBColumn.Name)
        lpDBColumn = New DBColumn("Obj2ID", lpColumnType, False)
        lpDBColumn.TextLength = 255
        lpDBTable_Link.Columns.Add(lpDBColumn, lpDBColumn.Name)
        lpDBColumn = New DBColumn("Direction", lpColumnType, False)
        lpDBColumn.TextLength = 255
        lpDBTable_Link.Columns.Add(lpDBColumn, lpDBColumn.Name)
        lpDBColumn = New DBColumn("VLKID", lpColumnType, False)
        lpDBColumn.TextLength = 255
        lpDBTable_Link.Columns.Add(lpDBColumn, lpDBColumn.Name)
        lpDBColumn = New DBColumn("VLKName", lpColumnType, False)
        lpDBColumn.TextLength = 255
        lpDBTable_Link.Columns.Add(lpDBColumn, lpDBColumn.Name)

        ' The composite index LinksPK covers OLKID, Obj1ID and Direction. Each link column also
        ' gets its own index below.
        Dim lpPrimaryKeys As New Strings
        With lpPrimaryKeys
            .Add("OLKID")
            .Add("Obj1ID")
            .Add("Direction")
        End With

        lpDBTable_Link.AddIndexForColumns("LinksPK", lpPrimaryKeys, False, True, True)
        lpDBTable_Link.AddIndexForColumn("OLKID", False, False, False)
        lpDBTable_Link.AddIndexForColumn("Obj1ID", False, False, False)
        lpDBTable_Link.AddIndexForColumn("Obj2ID", False, False, False)
        lpDBTable_Link.AddIndexForColumn("Direction", False, False, False)
        lpDBTable_Link.AddIndexForColumn("VLKID", False, False, False)
        lpDBTable_Link.AddIndexForColumn("VLKName", False, False, False)
        ' Added under its Key, so lookups use Tables.Item("LinkTable") rather than the prefixed
        ' table name.
        lpDBSchema.Tables.Add(lpDBTable_Link, lpDBTable_Link.Key)

        ' Create Status Table
        lpDBTable_Status = New DBTable(rstrTablePrefix & "Status")
        lpDBTable_Status.Key = "StatusTable"
        ' The status table keeps its times in text columns, matching how CimeraDateTime values are
        ' written with ToString and parsed back from strings.
        If rzDBInfo_Target.Unicode Then
            lpColumnType = DBDataType.UnicodeString255
        Else
            lpColumnType = DBDataType.String
        End If
        lpDBColumn = New DBColumn("CreatedUTC", lpColumnType, True)
        lpDBColumn.TextLength = 255
        lpDBTable_Status.Columns.Add(lpDBColumn, lpDBColumn.Name)

        lpDBColumn = New DBColumn("LastSuccessfulUpdateUTC", lpColumnType, True)
        lpDBColumn.TextLength = 255
        lpDBTable_Status.Columns.Add(lpDBColumn, lpDBColumn.Name)

        lpDBColumn = New DBColumn("Status", lpColumnType, True)
        lpDBColumn.TextLength = 255
        lpDBTable_Status.Columns.Add(lpDBColumn, lpDBColumn.Name)

        ' VerboseLogging is the only Boolean column. ExtractDatabaseStatus writes it as "1" or
        ' "0".
        lpDBColumn = New DBColumn("VerboseLogging", DBDataType.Boolean, False)
        lpDBTable_Status.Columns.Add(lpDBColumn, lpDBColumn.Name)

        lpDBColumn = New DBColumn("Comments", lpColumnType, True)
        lpDBColumn.TextLength = 255
        lpDBTable_Status.Columns.Add(lpDBColumn, lpDBColumn.Name)

        ' LogData uses the Text type so that the whole log file can be stored, unlike the
        ' 255-length text columns.
        lpDBColumn = New DBColumn("LogData", DBDataType.Text, True)
        lpDBTable_Status.Columns.Add(lpDBColumn, lpDBColumn.Name)

        lpDBSchema.Tables.Add(lpDBTable_Status, lpDBTable_Status.Key)

        Return lpDBSchema
    End Function


    ''' <summary>
    ''' Drops every table whose name is "XTR_" and the prefix followed by "Links", "Status" or an
    ''' item type's "TYP_" name, so tables of another prefix that the prefix begins (for example
    ''' "XTR_ABLinks" of prefix "AB" for prefix "A") are left.
    ''' </summary>
    Private Shared Function DropAllExtractTables(ByVal rzDBAccessor_Target As DBAccessor, _
                                                 ByVal rstrTablePrefix As String, _
                                                 ByVal rzLog As Log, _
                                                 ByVal rzErr As ErrorInfo) As Integer
        ' Returns the listing's RC when the listing fails. Otherwise it returns Integer's default
        ' of 0, including when a drop ends with only a warning.
        Dim lngRC As Integer
        Dim lpDBA_Target As New DBAdministrator(rzDBAccessor_Target)
        Dim lpTableNames As Strings = Nothing
        lngRC = lpDBA_Target.GetAllTableNamesInDatabase(lpTableNames, rzErr)
        If rzErr.RC > 0 Then Return rzErr.RC

        ' Prefix match first, then the suffix test below. For prefix "A", XTR_ATYP_Foo leaves
        ' "TYP_Foo" and is kept.
        Dim lpPrefixTableNames As Strings = lpTableNames.GetSubset_StartsWith("XTR_" & rstrTablePrefix)
        lpTableNames = New Strings
        For Each lstrTableName As String In lpPrefixTableNames
            Dim lstrRest As String = lstrTableName.Substring(("XTR_" & rstrTablePrefix).Length)
            If lstrRest = "Links" OrElse lstrRest = "Status" OrElse lstrRest.StartsWith("TYP_") Then lpTableNames.Add(lstrTableName)
        Next
        ' The list is logged even when it is empty.
        rzLog.Write("Dropping " & lpTableNames.Count & " tables : " & vbCrLf & lpTableNames.ToStringDelim(vbTab))
        If lpTableNames.Count > 0 Then
            lpDBA_Target.DropAllTablesInList(lpTableNames, rzErr)
            ' Warnings from DropAllTablesInList do not stop the caller.
            If rzErr.RC > CimeraError.ErrorLevel_Warning Then Return rzErr.RC
            rzLog.Write(lpTableNames.Count & " Tables dropped successfully")
        End If
    End Function

    ''' <summary>
    ''' Inserts one item, stem or version as a row of its type's table. The table comes from the
    ''' template by key, and the actual schema decides which template columns exist. Only fields
    ''' defined for the type, present in the actual table and non-empty are written, formatted for
    ''' the target database type. Versions also get the stem's object ID, name, bucket and type.
    ''' Exceptions are rethrown with the table, ID and last field reached.
    ''' </summary>
    Private Shared Function WriteItemToExtractDB(ByVal rzItem As LiveObject, _
                                                 ByVal rzExtractDBSchema_MTD As DBSchema, _
                                                 ByVal rzExtractDBSchema_Actual As DBSchema, _
                                                 ByVal rblnOutsideTransaction As Boolean, _
                                                 ByRef rzDBAccessor As DBAccessor, _
                                                 ByVal rzCIStems As LiveObjects, _
                                                 ByVal rzObjectBucket As LiveObjects, _
                                                 ByVal rzCache As Cache, _
                                                 ByVal rzColumnsMissing As Strings, _
                                                 ByVal rzErr As ErrorInfo) As Integer
        ' Declared outside the Try so the Catch can report the last table, ID, field and value
        ' reached.
        Dim strTable As String = ""
        Dim strObjectID As String = ""
        Dim strKey As String = ""
        Dim strItem As String = ""
        Dim strValue As String = ""
        Try

            ' The ID prefix before the first colon picks the branch and the table key. An object
            ' of CIType X whose ID starts with "CIV:" goes to the table keyed X_CIV.
            Dim strTypeID As String = rzItem.ObjectID.Split(CChar(":"))(0)
            Dim lpDBTable As DBTable = Nothing
            Dim lpFieldDataList As FieldDataCollection = Nothing
            Dim lpFieldDefList As FieldDefCollection = Nothing
            Dim lpItemType As ItemType
            strObjectID = rzItem.ObjectID
            Select Case strTypeID
                Case "CI"
                    Dim lpCI As NonVersionableCI = CType(rzItem, NonVersionableCI)
                    lpDBTable = rzExtractDBSchema_MTD.Tables.Item(lpCI.CIType & "_" & strTypeID)
                    strItem = lpCI.ToString
                    lpFieldDataList = lpCI.Fields
                    lpItemType = rzCache.CITypes.Item(lpCI.CIType)
                    lpFieldDefList = lpItemType.CIFields
                Case "CIS"
                    Dim lpCIS As CIStem = CType(rzItem, CIStem)
                    lpDBTable = rzExtractDBSchema_MTD.Tables.Item(lpCIS.CIType & "_" & strTypeID)
                    strItem = lpCIS.ToString
                    lpFieldDataList = lpCIS.Fields
                    lpItemType = rzCache.CITypes.Item(lpCIS.CIType)
                    lpFieldDefList = lpItemType.CIFields
                Case "CIV"
                    Dim lpCIV As CIVersion = CType(rzItem, CIVersion)
                    lpDBTable = rzExtractDBSchema_MTD.Tables.Item(lpCIV.CIType & "_" & strTypeID)
                    strItem = lpCIV.ToString
                    lpFieldDataList = lpCIV.Fields
                    lpItemType = rzCache.CITypes.Item(lpCIV.CIType)
                    ' Versions use the type's CIV field definitions; items and stems use its CI
                    ' field definitions.
                    lpFieldDefList = lpItemType.CIVFields
            End Select


            Dim lpTable_Actual As DBTable
            ' When the first table of the actual schema has no Key, tables are matched by the
            ' template table's name; otherwise by its key. Item(1) requires that schema to hold at
            ' least one table.
            If rzExtractDBSchema_Actual.Tables.Item(1).Key Is Nothing Then
                lpTable_Actual = rzExtractDBSchema_Actual.Tables.Item(lpDBTable.Name)
            Else
                lpTable_Actual = rzExtractDBSchema_Actual.Tables.Item(lpDBTable.Key)
            End If

            strTable = lpDBTable.Name

            Dim lpDBRequestParList As New DBRequestParmList

            For Each lpFieldData As FieldData In lpFieldDataList
                strKey = lpFieldData.FieldObjectID
                strValue = lpFieldData.Value
                ' Fields with no definition for the type are skipped without a note. Defined
                ' fields whose column the actual table lacks are recorded once in
                ' rzColumnsMissing.
                If lpFieldDefList.Exists(lpFieldData.FieldObjectID) Then
                    Dim lpDBColumn_Mtd As DBColumn = lpDBTable.Columns.Item(lpFieldData.FieldObjectID)
                    If Not lpTable_Actual.Columns.ColumnNameExists(lpDBColumn_Mtd.Name) Then
                        rzColumnsMissing.AddIfNotPresent("Table : " & strTable & ".  Column Name : " & lpDBColumn_Mtd.Name & ".  Column Id : " & strKey & ".")
                    Else
                        ' An empty value adds no parameter, so that column is left out of the
                        ' INSERT.
                        If lpFieldData.Value <> "" Then
                            Dim lpFieldDef As FieldDef = lpFieldDefList.Item(lpFieldData.FieldObjectID)
                            Dim strFormat As String = ""
                            ' The format string depends on the field type and the target's
                            ' database system. GetValueFormattedFromLiveObject then renders the
                            ' value with it, with the object bucket passed along.
                            FieldDef.GetDBStringFormatFromFieldType(lpFieldDef.Type, rzDBAccessor.DBInfo.DBType, strFormat)

                            Dim strValueFormatted As String = GeneralCimeraFunctions.GetValueFormattedFromLiveObject(rzItem, rzCache, rzObjectBucket, lpFieldData.FieldObjectID, strFormat, 0, False, Nothing)

                            Dim lpDBColumn As DBColumn = lpDBTable.Columns.Item(lpFieldData.FieldObjectID)
                            Dim lpDBRequestParm As DBRequestParm = DBAdministrator.CreateDBRequestParmForColumn(lpDBColumn, strValueFormatted, rzDBAccessor.DBInfo)
                            ' The CIVCIID field is held back for every type. Only versions receive
                            ' it, taken from the stem below, so it is written at most once.
                            If lpFieldData.FieldObjectID <> "FLD:A$CIVCIID" Then
                                lpDBRequestParList.Add(lpDBRequestParm)
                            End If
                        End If
                    End If
                End If
            Next

            If strTypeID = "CIV" Then
                Dim lpCIV As CIVersion = CType(rzItem, CIVersion)
                ' The version's stem is looked up in rzCIStems, which the item query or the CI
                ' reader fills alongside the versions.
                Dim lpCIStem As CIStem = CType(rzCIStems.GetLiveObject(lpCIV.CIStem), CIStem)

                Dim lpColumn As DBColumn = lpDBTable.Columns.Item("FLD:A$CIVCIID")
                Dim lpParam As DBRequestParm = DBAdministrator.CreateDBRequestParmForColumn(lpColumn, lpCIStem.CIObjID, rzDBAccessor.DBInfo)
                lpDBRequestParList.Add(lpParam)

                lpColumn = lpDBTable.Columns.Item("Stem_Name")
                lpParam = DBAdministrator.CreateDBRequestParmForColumn(lpColumn, lpCIStem.CIName, rzDBAccessor.DBInfo)
                lpDBRequestParList.Add(lpParam)

                lpColumn = lpDBTable.Columns.Item("Stem_Bucket")
                ' Bucket and type are stored as the cache's text for those values, not as the raw
                ' IDs.
                lpParam = DBAdministrator.CreateDBRequestParmForColumn(lpColumn, rzCache.ToString(lpCIStem.CIBucket), rzDBAccessor.DBInfo)
                lpDBRequestParList.Add(lpParam)

                lpColumn = lpDBTable.Columns.Item("Stem_ItemType")
                lpParam = DBAdministrator.CreateDBRequestParmForColumn(lpColumn, rzCache.ToString(lpCIStem.CIType), rzDBAccessor.DBInfo)
                lpDBRequestParList.Add(lpParam)

            End If

            ' Above the warning level, the INSERT code is returned after CIM287 is added with the
            ' serialized item. Otherwise the function falls through and returns 0.
            Dim lngRC As Integer = rzDBAccessor.ExecuteINSERT(lpDBTable.Name, lpDBRequestParList, rblnOutsideTransaction, "ExtractDatabaseControl::WriteItemToExtractDB", rzErr)
            If lngRC > CimeraError.ErrorLevel_Warning Then
                rzErr.AddError(CimeraError.CIM287(lpDBTable.Name, rzItem.SerializeObject().ToString))
                Return lngRC
            End If

        Catch e As Exception
            Throw New Exception("Exception writing Record to Extract Database." & _
                                vbCrLf & "Table : " & strTable & _
                                vbCrLf & "ID : " & strObjectID & _
                                vbCrLf & "Item : " & strItem & _
                                vbCrLf & "Field : " & strKey & _
                                vbCrLf & "Value : " & strValue & _
                                vbCrLf & vbCrLf & "Exception : " & vbCrLf & e.ToString)
        End Try

    End Function
    Private Shared Function SelectItems(ByVal rzUserCreds As UserCredentials, _
                                        ByVal rzDBAccessor As DBAccessor, _
                                        ByVal rzCache As Cache, _
                                        ByVal rzObjectIDs As Strings, _
                                        ByRef rzQueryResults As LiveObjects, _
                                        ByRef rzCIStems As LiveObjects, _
                                        ByVal rzObjectBucket As LiveObjects, _
                                        ByVal rzErr As ErrorInfo) As Integer

        ' Queries the CIV level (items, stems and versions, as the IDs are) with full detail for the IDs in one batch. Stems are returned in
        ' rzCIStems and related objects in rzObjectBucket.
        Dim lpCondition As New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator._In, rzObjectIDs)
        ' Item and version object types are requested with full detail at all three levels. The IN
        ' condition carries the whole batch of IDs.
        Dim lpCIQuery As New CIQuery(CIObject.CIObjectType.CI Or CIObject.CIObjectType.CIVersion, ge_CIDetail.Full, ge_CIDetail.Full, ge_CIDetail.Full, lpCondition)
        ' Returns the query's code only when it is above the warning level. Otherwise the function
        ' ends with 0, and the results are left in the lists passed in.
        Dim lngRC As Integer = CIControl.Query(rzDBAccessor, lpCIQuery, rzQueryResults, rzObjectBucket, rzCIStems, Nothing, rzErr)
        If lngRC > CimeraError.ErrorLevel_Warning Then Return lngRC

    End Function

    ''' <summary>
    ''' Collects every CIObjID of the source's CIV table into a new KeyList. rzItemIDs is replaced
    ''' only after the query succeeds.
    ''' </summary>
    Private Shared Function SelectAllItemIDsInSourceDB(ByRef rzDBAccessor As DBAccessor, _
                                                       ByRef rzItemIDs As KeyList, _
                                                       ByRef rzErr As ErrorInfo) As Integer

        Dim rdrReader As IDataReader = Nothing
        ' The inner Catch turns an exception into CIM001, and the outer Finally closes the reader
        ' after either outcome.
        Try
            Dim lngRC As Integer
            Dim strQuery As String
            Try
                strQuery = "SELECT CIObjID FROM " & rzDBAccessor.GetTableRef("CIV")
                lngRC = rzDBAccessor.ExecuteQuery(strQuery, rdrReader, False, "ExtractDatabaseControl::SelectAllItemIDsInSourceDB", rzErr)
                If lngRC > CimeraError.ErrorLevel_Warning Then Return lngRC
                rzItemIDs = New KeyList
                While rdrReader.Read
                    rzItemIDs.Add(rdrReader.GetString(0))
                End While
                Return 0
            Catch e As Exception
                Return rzErr.AddError(CimeraError.CIM001(e))
            End Try
        Finally
            If Not rdrReader Is Nothing Then
                If Not rdrReader.IsClosed Then
                    rdrReader.Close()
                End If
            End If
        End Try
    End Function
    ''' <summary>
    ''' Copies OLK rows to the extract link table. With empty criteria, every row is copied into the
    ''' freshly created table. With criteria, matching link-table rows are deleted first and only
    ''' the matching OLK rows are copied, so re-adding a link replaces its rows.
    ''' </summary>
    Private Shared Function SelectOLKRows_WriteLinkRows(ByVal rzDBAccessor_Source As DBAccessor, _
                                                        ByVal rzDBAccessor_Target As DBAccessor, _
                                                        ByVal rblnOutsideTransaction As Boolean, _
                                                        ByVal rzCache As Cache, _
                                                        ByVal rzLinkDBTable As DBTable, _
                                                        ByVal rstrOLKWhereCriteria As String, _
                                                        ByVal rzLog As DatabaseLog, _
                                                        ByRef rzErr As ErrorInfo) As Integer
        Dim rdrReader As IDataReader = Nothing
        Try
            Dim lngRC As Integer
            Dim strQuery As String
            strQuery = "SELECT OLKID, OLKObj1ID, OLKObj2ID, OLKDir, OLKVLKID FROM " & rzDBAccessor_Source.GetTableRef("OLK")

            If rstrOLKWhereCriteria <> "" Then
                ' The criteria are upper-cased and any WHERE text is removed, so callers may pass
                ' them with or without the keyword. Quoted values inside are upper-cased too.
                rstrOLKWhereCriteria = rstrOLKWhereCriteria.ToUpper.Replace("WHERE", "")
                strQuery = strQuery & " WHERE " & rstrOLKWhereCriteria
            End If

            lngRC = rzDBAccessor_Source.ExecuteQuery(strQuery, rdrReader, False, "ExtractDatabaseControl::SelectOLKRows_WriteLinkRows", rzErr)
            If lngRC > CimeraError.ErrorLevel_Warning Then Return lngRC

            If rstrOLKWhereCriteria <> "" Then
                ' The same criteria text drives this delete. It can therefore only name OLKID, the
                ' one column that both OLK and the link table share.
                lngRC = DeleteLinksFromLinkTable(rzDBAccessor_Target, rzLinkDBTable, rblnOutsideTransaction, rstrOLKWhereCriteria, rzErr)
                If lngRC > CimeraError.ErrorLevel_Warning Then Return lngRC
            End If

            Dim lngCount As Integer
            While rdrReader.Read
                lngCount += 1
                ' Values are passed in SELECT order: ID, both object IDs, direction and VLK ID.
                ' GetString requires each of them to be non-null.
                lngRC = WriteLinkRow(rzDBAccessor_Target, rblnOutsideTransaction, rzCache, rzLinkDBTable, rdrReader.GetString(0), rdrReader.GetString(1), rdrReader.GetString(2), rdrReader.GetString(3), rdrReader.GetString(4), rzErr)
                If lngRC > CimeraError.ErrorLevel_Warning Then Return lngRC
                ' Progress lines appear only for a full copy. For example, 2,500 rows log at 1,000
                ' and 2,000, then 2,500 after the loop.
                If rstrOLKWhereCriteria = "" Then
                    If lngCount Mod 1000 = 0 Then
                        rzLog.Write("Added " & lngCount & " link records")
                    End If
                End If
            End While
            If rstrOLKWhereCriteria = "" Then
                rzLog.Write("Added " & lngCount & " link records")
            End If

            Return 0

        Catch e As Exception
            Return rzErr.AddError(CimeraError.CIM001(e))
        Finally
            If Not rdrReader Is Nothing Then
                If Not rdrReader.IsClosed Then
                    rdrReader.Close()
                End If
            End If
        End Try

    End Function
    ''' <summary>
    ''' Inserts one link row with six parameters; VLKName is the cache's text for the VLK ID. Above
    ''' the warning level, the INSERT's code is returned with CIM287, and otherwise the function
    ''' returns 0. Exceptions are rethrown with all of the link's values.
    ''' </summary>
    Private Shared Function WriteLinkRow(ByRef rzDBAccessor_Target As DBAccessor, _
                                         ByVal rblnOutsideTransaction As Boolean, _
                                         ByVal rzCache As Cache, _
                                         ByVal rzLinkDBTable As DBTable, _
                                         ByVal rstrOLKID As String, _
                                         ByVal rstrOLKObj1 As String, _
                                         ByVal rstrOLKObj2 As String, _
                                         ByVal rstrOLKDir As String, _
                                         ByVal rstrOLKVLKID As String, _
                                         ByVal rzErr As ErrorInfo) As Integer

        Try
            Dim lngRC As Integer
            Dim lpRequestParm As DBRequestParm
            Dim lpDBRequestParList As New DBRequestParmList
            lpRequestParm = DBAdministrator.CreateDBRequestParmForColumn(rzLinkDBTable.Columns.Item("OLKID"), rstrOLKID, rzDBAccessor_Target.DBInfo)
            lpDBRequestParList.Add(lpRequestParm)
            lpRequestParm = DBAdministrator.CreateDBRequestParmForColumn(rzLinkDBTable.Columns.Item("Obj1ID"), rstrOLKObj1, rzDBAccessor_Target.DBInfo)
            lpDBRequestParList.Add(lpRequestParm)
            lpRequestParm = DBAdministrator.CreateDBRequestParmForColumn(rzLinkDBTable.Columns.Item("Obj2ID"), rstrOLKObj2, rzDBAccessor_Target.DBInfo)
            lpDBRequestParList.Add(lpRequestParm)
            lpRequestParm = DBAdministrator.CreateDBRequestParmForColumn(rzLinkDBTable.Columns.Item("Direction"), rstrOLKDir, rzDBAccessor_Target.DBInfo)
            lpDBRequestParList.Add(lpRequestParm)
            lpRequestParm = DBAdministrator.CreateDBRequestParmForColumn(rzLinkDBTable.Columns.Item("VLKID"), rstrOLKVLKID, rzDBAccessor_Target.DBInfo)
            lpDBRequestParList.Add(lpRequestParm)
            lpRequestParm = DBAdministrator.CreateDBRequestParmForColumn(rzLinkDBTable.Columns.Item("VLKName"), rzCache.ToString(rstrOLKVLKID), rzDBAccessor_Target.DBInfo)
            lpDBRequestParList.Add(lpRequestParm)

            lngRC = rzDBAccessor_Target.ExecuteINSERT(rzLinkDBTable.Name, lpDBRequestParList, rblnOutsideTransaction, "ExtractDatabaseControl::WriteLinkRow", rzErr)
            If lngRC > CimeraError.ErrorLevel_Warning Then
                rzErr.AddError(CimeraError.CIM287(rzLinkDBTable.Name, rstrOLKID & " / " & rstrOLKObj1 & " / " & rstrOLKObj2 & " / " & rstrOLKDir & " / " & rstrOLKVLKID))
                Return lngRC
            End If

        Catch e As Exception
            Throw New Exception("Exception writing Record to Extract Database Link Table." & _
                                vbCrLf & "Table : " & rzLinkDBTable.Name & _
                                vbCrLf & "ID : " & rstrOLKID & _
                                vbCrLf & "Obj1 : " & rstrOLKObj1 & _
                                vbCrLf & "Obj2 : " & rstrOLKObj2 & _
                                vbCrLf & "Dir : " & rstrOLKDir & _
                                vbCrLf & "VLK : " & rstrOLKVLKID & _
                                vbCrLf & vbCrLf & "Exception : " & vbCrLf & e.ToString)
        End Try

    End Function

End Class
