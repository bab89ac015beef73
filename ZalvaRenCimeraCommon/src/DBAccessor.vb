' Wraps one ADO.NET connection described by a DbInfo and builds ODBC, OLE DB, Oracle or SQL Server
' connection and command objects from its connection type, with the user id and password chosen by
' the connection mode. The connection is opened by Connect, or on demand by StartTransaction and
' by each command that GetDBCommand builds while none is open. Transactions nest through a
' counter, and only the outermost commit or rollback reaches the database. On SQLite the database
' transaction starts at the first write made through GetDBCommand. Methods report failures by
' adding to an ErrorInfo and returning an integer code, and every caller here treats a code above
' 4 as failure.
Option Explicit On
Option Compare Binary
Option Strict On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Threading
Imports Oracle.ManagedDataAccess.Client


Public Class DBAccessor 'DO NOT MAKE INHERITABLE
    ''' <summary>
    ''' Supplies the connection string, provider and system types, credentials and the table and
    ''' parameter reference formats used by the helper methods.
    ''' </summary>
    Private mzDBInfo As DbInfo

    ''' <summary>
    ''' Nothing while not connected; IsConnected and the on-demand connect in StartTransaction and
    ''' GetDBCommand rely on this, so Connect's Finally and Disconnect reset it.
    ''' </summary>
    Private miDBConnection As System.Data.IDbConnection
    ''' <summary>
    ''' Holds only the outermost database transaction; inside a deferred SQLite transaction it stays
    ''' Nothing until the first write.
    ''' </summary>
    Private miDBTransaction As System.Data.IDbTransaction
    ''' <summary>
    ''' Nesting depth: 0 outside a transaction, 1 for the outermost, plus one for each nested
    ''' StartTransaction.
    ''' </summary>
    Private mintTransactionsInProgress As Integer
    ''' <summary>
    ''' On SQLite, True from StartTransaction until the first write begins the database transaction.
    ''' </summary>
    Private mblnTransactionDeferred As Boolean


    ''' <summary>
    ''' Selects which DbInfo credentials Connect(rzErr) uses.
    ''' </summary>
    Private meMode As ConnectionMode
    'mintCommandTimeout lets code change the command-timeout from the defaults specified
    'in the ODBC Datasound Manager. A value of 0 is interpreted as no time out. 
    'http://msdn.microsoft.com/en-us/library/system.data.oleDB.oledbcommand.commandtimeout.aspx
    Private mintCommandTimeout As Integer
    Public Const DEFAULT_COMMAND_TIMEOUT_SECS As Integer = 30


    ''' <summary>
    ''' Every name here is an alias of either Query (0) or Update (1), so Connect needs only those
    ''' two cases; any other value cast into this type reaches Connect with a blank user id.
    ''' </summary>
    Public Enum ConnectionMode
        [Query] = 0
        [Update] = 1
        [ReadOnly] = [Query]
        conReadOnly = [Query]
        READUNCOMMITTED = [Query]
        SqlServer = [Query]
        ReadWrite = [Update]
        conFullTransaction = [Update]
        Full = [Update]
        KeepOpen = [Update]
        NonTransactional = [Update]
        eMainConnection = [Update]
    End Enum

    ''' <summary>
    ''' Does not connect; the connection opens on Connect or on the first command or transaction.
    ''' </summary>
    Public Sub New(rzDbInfo As DbInfo, reMode As ConnectionMode)
        mzDBInfo = rzDbInfo
        meMode = reMode
        mintCommandTimeout = DEFAULT_COMMAND_TIMEOUT_SECS
    End Sub

    Public ReadOnly Property DbInfo As DbInfo
        Get
            Return mzDBInfo
        End Get
    End Property

    ''' <summary>
    ''' Read by GetDBCommand when it builds each command, so a change affects only commands built
    ''' afterward.
    ''' </summary>
    Public Property CommandTimeoutSecs() As Integer
        Get
            Return mintCommandTimeout
        End Get
        Set(ByVal value As Integer)
            mintCommandTimeout = value
        End Set
    End Property

    'WARNING! This is just a very basic wrapper for Connect(...) - see just below!

    'HOW CIMERA DATABASE RESOURCE MANAGEMENT is implemented, and the retry facility use it
    '(a) Instances of objects that use a database connection are usually permanent
    '(b) Conections are acquired and sessions are begun when these objects are instantited
    '(c) Most objects that reference a DB typically make a connection when they are instantiated
    '(d) This is a necesary step instantiating these objects and their 'Initialize(...) method should trap for
    '4 most common errors at startup: connection failures, record not found, transaction number allocation failures,
    Public Function Connect_AllowRetry(rzErr As ErrorInfo, rintTimesFailureAllowed As Integer, rintSleepBeforeRetryMilliSecs As Integer) As Integer
        ' Counts failed attempts; with rintTimesFailureAllowed = 2, attempts 1 and 2 fail, log
        ' CIM273 and sleep, and attempt 3 failing makes the count 3, which ends the loop, so at
        ' most allowed + 1 attempts are made.
        Dim lint_failures As Integer = 0
        Dim lz_special_err As ErrorInfo = Nothing

        While True

            ' A fresh ErrorInfo for each attempt keeps one attempt's errors apart from the next,
            ' so only the last attempt's errors are added in full when giving up.
            lz_special_err = New ErrorInfo

            ' Codes 4 and below count as success, so a warning from Connect does not trigger a
            ' retry.
            If Me.Connect(lz_special_err) <= 4 Then
                Exit While
            End If

            lint_failures += 1

            'IF TOO MANY CONNECTION FAILURES, EXIT
            If lint_failures > rintTimesFailureAllowed Then
                ' Gives up and returns the code of the last attempt's error added to the caller's
                ' ErrorInfo.
                Return rzErr.AddError(lz_special_err)
            End If

            'ELSE
            'ADD INFO TO THE MAIN ERROR OBJECT AND TRY AGAIN
            rzErr.AddError(CimeraError.CIM273(Me.mzDBInfo.CimeraDb.DBID, lint_failures, rintSleepBeforeRetryMilliSecs, _
                  lz_special_err.ToString(True, True)))

            'IGNORE THREAD INTERRUPT OR ABORT EXCEPTIONS
            Try
                ' Swallowing the interrupt means a woken thread simply retries sooner instead of
                ' leaving the loop.
                System.Threading.Thread.Sleep(rintSleepBeforeRetryMilliSecs) 'wait milliSecs before retry
            Catch ex As System.Threading.ThreadInterruptedException
                'do nothing
            Catch ex As System.Threading.ThreadAbortException
                'do nothing
            End Try

        End While

        ' Success after earlier failures still returns the caller's RC, which already holds the
        ' CIM273 retry entries.
        Return rzErr.RC

    End Function

    Public Function Connect(rzErr As ErrorInfo) As Integer
        Try
            Dim strUserId As String = "" 'While legitimate, these will cause errors at runtime
            Dim strPswd As String = ""  'ODBC is smart enough to fetch the default user/password
            Dim strConfigSetting As String = String.Empty

            ' Query aliases take the query credentials and config setting, Update aliases the
            ' update ones, so the same DbInfo can log in with different rights.
            Select Case meMode
                Case ConnectionMode.Query
                    strUserId = mzDBInfo.DBQueryUserid
                    strPswd = mzDBInfo.DBQueryPassword
                    strConfigSetting = mzDBInfo.DbQueryConfigSetting
                Case ConnectionMode.Update
                    strUserId = mzDBInfo.DBUpdateUserid
                    strPswd = mzDBInfo.DBUpdatePassword
                    strConfigSetting = mzDBInfo.DbUpdateConfigSetting
            End Select

            Return Connect(strUserId, strPswd, strConfigSetting, rzErr)

        Catch ex As Exception
            Return rzErr.AddError(CimeraError.CIM001(ex))
        End Try
    End Function

    Public Function Connect(rstrUserId As String, rstrPswd As String, rstrConfigSetting As String, rzErr As ErrorInfo) As Integer
        Try
            If mzDBInfo Is Nothing Then
                Return rzErr.AddError(CimeraError.CIM030())
            End If

            ' Outside SQL Server a blank or all-space user id is refused before any connection is
            ' built.
            If mzDBInfo.DBType <> ZalvaRen.Cimera.Common.DbInfo.DBConnectionType.SQLSERVER AndAlso rstrUserId.Trim = "" Then
                Return rzErr.AddError(CimeraError.CIM039(rstrConfigSetting))
            End If

            ' Normalises the stored string to end in exactly one semicolon, e.g. "Server=x;;"
            ' becomes "Server=x;", so the appended pairs stay well formed.
            Dim lstrReqConnStr As String = mzDBInfo.ConnectionString.Trim(";"c) & ";"

            ' Credentials are appended only when non-empty, leaving the stored connection string's
            ' own settings in force otherwise.
            If rstrUserId <> "" Then lstrReqConnStr &= "User Id=" & rstrUserId & ";"
            If rstrPswd <> "" Then lstrReqConnStr &= "Password=" & rstrPswd & ";"

            ' The provider class is picked by DbInfo.ConnectionType.
            Select Case mzDBInfo.ConnectionType
                Case ZalvaRen.Cimera.Common.DbInfo.DBConnectionType.ODBC
                    miDBConnection = New OdbcConnection(lstrReqConnStr)
                Case ZalvaRen.Cimera.Common.DbInfo.DBConnectionType.OLEDB
                    miDBConnection = New OleDbConnection(lstrReqConnStr)
                Case ZalvaRen.Cimera.Common.DbInfo.DBConnectionType.ORACLE
                    miDBConnection = New OracleConnection(lstrReqConnStr)
                Case ZalvaRen.Cimera.Common.DbInfo.DBConnectionType.SQLSERVER
                    miDBConnection = New SqlConnection(lstrReqConnStr)
            End Select

            'KLUDGE! HANDLES THE CASE WHEN THE CONNECTIONS POOL FILLS UP AND
            'THE DBX DRIVER REPORTS GENERAL CONNECTION ERRORS...
            miDBConnection.Open()
            ' A second Open after clearing the provider's pools is tried only for SQL Server and
            ' Oracle; other providers keep whatever state the first Open left.
            If miDBConnection.State <> ConnectionState.Open Then
                Select Case mzDBInfo.ConnectionType
                    Case ZalvaRen.Cimera.Common.DbInfo.DBConnectionType.SQLSERVER
                        SqlConnection.ClearAllPools()
                        miDBConnection.Open()
                    Case ZalvaRen.Cimera.Common.DbInfo.DBConnectionType.ORACLE
                        OracleConnection.ClearAllPools()
                        miDBConnection.Open()
                End Select
            End If
            'END KLUDGE

            Return 0
        Catch ex As OdbcException
            Return rzErr.AddError(CimeraError.CIM031(mzDBInfo, rstrUserId, rstrConfigSetting, ex))
        Catch ex As OleDbException
            Return rzErr.AddError(CimeraError.CIM031(mzDBInfo, rstrUserId, rstrConfigSetting, ex))
        Catch ex As SqlException
            Return rzErr.AddError(CimeraError.CIM031(mzDBInfo, rstrUserId, rstrConfigSetting, ex))
        Catch ex As OracleException
            Return rzErr.AddError(CimeraError.CIM031(mzDBInfo, rstrUserId, rstrConfigSetting, ex))
        Catch ex As Exception
            Return rzErr.AddError(CimeraError.CIM031(mzDBInfo, rstrUserId, rstrConfigSetting, ex))
        Finally
            ' A connection that did not open is dropped, so that the next command connects again.
            If miDBConnection IsNot Nothing AndAlso miDBConnection.State <> ConnectionState.Open Then
                miDBConnection.Dispose()
                miDBConnection = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Nothing when not connected; callers outside this class share the same connection and any
    ''' open transaction.
    ''' </summary>
    Public ReadOnly Property Connection As System.Data.IDbConnection
        Get
            Return miDBConnection
        End Get
    End Property

    ''' <summary>
    ''' True only while the connection object exists; Connect's Finally drops unopened connections,
    ''' so it normally means an open connection.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            If miDBConnection Is Nothing Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when no transaction is active, or RC_Warning with CIM032 when an active
    ''' transaction had to be rolled back first.
    ''' </summary>
    Public Function Disconnect(rzErr As ErrorInfo) As Integer
        Try
            Dim lintRC As Integer
            ' A deferred SQLite transaction counts here too; it has no database transaction to
            ' roll back, so only the deferral is cleared.
            If InTransaction Then
                If miDBTransaction IsNot Nothing Then miDBTransaction.Rollback()
                miDBTransaction = Nothing
                mblnTransactionDeferred = False
                rzErr.AddError(CimeraError.CIM032())
                lintRC = ErrorHandling.RC_Warning
            End If
            ' Closing and disposing then setting Nothing lets the next command or StartTransaction
            ' reconnect.
            If miDBConnection IsNot Nothing Then
                miDBConnection.Close()
                miDBConnection.Dispose() 'SQLCONNECTION IMPLEMENTS DISPOSE
                miDBConnection = Nothing
            End If
            Return lintRC
        Catch ex As OdbcException
            Return rzErr.AddError(CimeraError.CIM033(mzDBInfo, ex))
        Catch ex As OleDbException
            Return rzErr.AddError(CimeraError.CIM033(mzDBInfo, ex))
        Catch ex As SqlException
            Return rzErr.AddError(CimeraError.CIM033(mzDBInfo, ex))
        Catch ex As OracleException
            Return rzErr.AddError(CimeraError.CIM033(mzDBInfo, ex))
        Catch ex As Exception
            Return rzErr.AddError(CimeraError.CIM001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Nested calls only raise the level, e.g. Start, Start gives level 2, the first Commit lowers
    ''' it to 1 and the second performs the real commit.
    ''' </summary>
    Public Function StartTransaction(rzErr As ErrorInfo) As Integer
        Try
            If InTransaction Then
                mintTransactionsInProgress += 1
                Return 0
            End If

            ' Connects on demand so a transaction can be started on an accessor that has not
            ' connected yet.
            If miDBConnection Is Nothing Then
                Dim lint_rc As Integer = Connect(rzErr)
                If lint_rc > 4 Then
                    Return lint_rc
                End If
            End If

            ' SQLite fails a transaction's first write as "database is locked" when another
            ' connection has written since the transaction first read, where SQL Server waits for
            ' the lock. So on SQLite the transaction begins at its first write, and reads before
            ' it see what others have committed, as on SQL Server.
            If mzDBInfo.DBType = DbInfo.DBSystemType.SQLITE Then
                ' No database transaction yet; GetDBCommand begins it when the first
                ' in-transaction write is built.
                mblnTransactionDeferred = True
            Else
                miDBTransaction = miDBConnection.BeginTransaction
            End If
            ' Set rather than incremented because this path runs only when no transaction is
            ' active.
            mintTransactionsInProgress = 1

            Return 0
        Catch ex As OdbcException
            Return rzErr.AddError(CimeraError.CIM034(ex))
        Catch ex As OleDbException
            Return rzErr.AddError(CimeraError.CIM034(ex))
        Catch ex As SqlException
            Return rzErr.AddError(CimeraError.CIM034(ex))
        Catch ex As OracleException
            Return rzErr.AddError(CimeraError.CIM034(ex))
        Catch ex As Exception
            Return rzErr.AddError(CimeraError.CIM001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Fails with CIM037 when no transaction is active.
    ''' </summary>
    Public Function RollbackTransaction(rzErr As ErrorInfo) As Integer
        Try
            If Not InTransaction Then
                Return rzErr.AddError(CimeraError.CIM037())
            End If
            ' An inner rollback only lowers the level; the inner work stays in the outer
            ' transaction, and the outermost Commit or Rollback decides its fate.
            If mintTransactionsInProgress > 1 Then
                mintTransactionsInProgress -= 1
                Return 0
            End If

            mintTransactionsInProgress = 0
            mblnTransactionDeferred = False
            ' A deferred SQLite transaction with no writes never began, so clearing the counter
            ' and flag is enough.
            If miDBTransaction Is Nothing Then Return 0
            miDBTransaction.Rollback()
            miDBTransaction = Nothing

            Return 0
        Catch ex As OdbcException
            Return rzErr.AddError(CimeraError.CIM035(ex))
        Catch ex As OleDbException
            Return rzErr.AddError(CimeraError.CIM035(ex))
        Catch ex As SqlException
            Return rzErr.AddError(CimeraError.CIM035(ex))
        Catch ex As OracleException
            Return rzErr.AddError(CimeraError.CIM035(ex))
        Catch ex As Exception
            Return rzErr.AddError(CimeraError.CIM001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Mirrors RollbackTransaction: CIM038 with no transaction, inner calls lower the level, and
    ''' only the outermost call commits.
    ''' </summary>
    Public Function CommitTransaction(rzErr As ErrorInfo) As Integer
        Try
            If Not InTransaction Then
                Return rzErr.AddError(CimeraError.CIM038())
            End If
            If mintTransactionsInProgress > 1 Then
                mintTransactionsInProgress -= 1
                Return 0
            End If

            mintTransactionsInProgress = 0
            mblnTransactionDeferred = False
            ' Nothing to commit when a deferred SQLite transaction saw no writes.
            If miDBTransaction Is Nothing Then Return 0
            miDBTransaction.Commit()
            miDBTransaction = Nothing

            Return 0
        Catch ex As OdbcException
            Return rzErr.AddError(CimeraError.CIM036(ex))
        Catch ex As OleDbException
            Return rzErr.AddError(CimeraError.CIM036(ex))
        Catch ex As SqlException
            Return rzErr.AddError(CimeraError.CIM036(ex))
        Catch ex As OracleException
            Return rzErr.AddError(CimeraError.CIM036(ex))
        Catch ex As Exception
            Return rzErr.AddError(CimeraError.CIM001(ex))
        End Try
    End Function

    'EXECUTES AN SQL COMMAND
    Public Function ExecuteCommand(rstrSql As String, rblnOutsideTransaction As Boolean, rstrDiagnosticsInfo As String, rzErr As ErrorInfo) As Integer
        Dim licmd As IDbCommand = Nothing
        ' Passes rblnWrite = True, so on SQLite this statement begins a deferred transaction
        ' unless it runs outside it.
        Dim lintRC As Integer = GetDBCommand(licmd, rblnOutsideTransaction, rzErr, True)
        If lintRC > 4 Then Return lintRC

        licmd.CommandText = rstrSql
        Try
            licmd.ExecuteNonQuery()
        Catch ex As Exception
            Return rzErr.AddError(CimeraError.CIM009(licmd.CommandText, mzDBInfo.Name, rblnOutsideTransaction, licmd.CommandTimeout, rstrDiagnosticsInfo, ex))
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Runs a prepared DBRequest as a write and returns no rows.
    ''' </summary>
    Public Function ExecuteRequest(rzRequest As DBRequest, rblnOutsideTransaction As Boolean, rstrDiagnosticsInfo As String, rzErr As ErrorInfo) As Integer
        Dim licmd As IDbCommand = Nothing
        Dim lintRC As Integer = GetDBCommand(licmd, rblnOutsideTransaction, rzErr, True)
        If lintRC > 4 Then Return lintRC

        ' The request fills in the command text and parameters on the command built for this
        ' connection.
        rzRequest.PrepareCommand(licmd)

        Try
            licmd.ExecuteNonQuery()
        Catch ex As Exception
            'SqlException.Number == 2627 means "violation of primary key constraint. Cannot insert duplicate key in object" 
            Dim lstrSql As String = licmd.CommandText
            ' Builds the error text as the SQL followed by one line per parameter, e.g. "@id
            ' (Int32) = 5", so the failing values appear in the CIM009 error.
            For Each lzParm As IDataParameter In licmd.Parameters
                lstrSql &= vbCrLf & lzParm.ParameterName & " (" & lzParm.DbType.ToString & ") = " & lzParm.Value.ToString
            Next

            Return rzErr.AddError(CimeraError.CIM009(lstrSql, mzDBInfo.Name, rblnOutsideTransaction, licmd.CommandTimeout, rstrDiagnosticsInfo, ex))
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Reads do not pass rblnWrite, so on SQLite a deferred transaction stays unbegun and the query
    ''' runs without one, seeing what others have committed.
    ''' </summary>
    Public Function ExecuteQueryRequest(rzRequest As DBRequest, ByRef rirdr As IDataReader, rblnOutsideTransaction As Boolean, rstrDiagnosticsInfo As String, rzErr As ErrorInfo) As Integer
        Dim licmd As IDbCommand = Nothing
        Dim lintRC As Integer = GetDBCommand(licmd, rblnOutsideTransaction, rzErr)
        If lintRC > 4 Then Return lintRC

        rzRequest.PrepareCommand(licmd)

        Try
            ' The reader is returned open through rirdr; the caller reads and closes it.
            rirdr = licmd.ExecuteReader()
        Catch ex As Exception
            'SqlException.Number == 2627 means "violation of primary key constraint. Cannot insert duplicate key in object" 
            Dim lstrSql As String = licmd.CommandText
            For Each lzParm As IDataParameter In licmd.Parameters
                lstrSql &= vbCrLf & lzParm.ParameterName & " (" & lzParm.DbType.ToString & ") = " & lzParm.Value.ToString
            Next

            Return rzErr.AddError(CimeraError.CIM009(lstrSql, mzDBInfo.Name, rblnOutsideTransaction, licmd.CommandTimeout, rstrDiagnosticsInfo, ex))
        End Try

        Return 0
    End Function

    Public Function ExecuteINSERT(rstrTableName As String, rzParms As DBRequestParmList, rblnOutsideTransaction As Boolean, rstrDiagnosticsInfo As String, rzErr As ErrorInfo) As Integer
        ' INSERT, UPDATE and DELETE build their DBRequest from this accessor's DbInfo and go
        ' through ExecuteRequest, so each counts as a write for the SQLite deferral.
        Return ExecuteRequest(New DBRequest_INSERT(mzDBInfo, rstrTableName, rzParms), rblnOutsideTransaction, rstrDiagnosticsInfo, rzErr)
    End Function


    Public Function ExecuteUPDATE(rstrTableName As String, rzParms As DBRequestParmList, rstrWhere As String, rblnOutsideTransaction As Boolean, rstrDiagnosticsInfo As String, rzErr As ErrorInfo) As Integer
        Return ExecuteRequest(New DBRequest_UPDATE(mzDBInfo, rstrTableName, rzParms, rstrWhere), rblnOutsideTransaction, rstrDiagnosticsInfo, rzErr)
    End Function

    Public Function ExecuteDELETE(rstrTableName As String, rstrWhere As String, rblnOutsideTransaction As Boolean, rstrDiagnosticsInfo As String, rzErr As ErrorInfo) As Integer
        Return ExecuteRequest(New DBRequest_DELETE(mzDBInfo, rstrTableName, rstrWhere), rblnOutsideTransaction, rstrDiagnosticsInfo, rzErr)
    End Function

    'SENDS A QUERY AND RETURNS A DATAREADER
    Public Function ExecuteQuery(rstrSql As String, ByRef rirdr As IDataReader, rblnOutsideTransaction As Boolean, rstrDiagnosticsInfo As String, rzErr As ErrorInfo) As Integer
        Dim licmd As IDbCommand = Nothing
        Dim lintRC As Integer = GetDBCommand(licmd, rblnOutsideTransaction, rzErr)

        If lintRC > 4 Then Return lintRC

        licmd.CommandText = rstrSql
        Try
            rirdr = licmd.ExecuteReader
        Catch ex As Exception
            Return rzErr.AddError(CimeraError.CIM009(licmd.CommandText, mzDBInfo.Name, rblnOutsideTransaction, licmd.CommandTimeout, rstrDiagnosticsInfo, ex))
        End Try

        Return 0
    End Function

    'A HELPER METHOD FOR DBREQUEST AND SUBCLASSES
    Public Function GetTableRef(rstrTableName As String) As String
        Return mzDBInfo.GetTableRef(rstrTableName)
    End Function

    'A HELPER METHOD FOR DBREQUEST AND SUBCLASSES
    Public Function GetParmRef(rstrParmName As String) As String
        Return mzDBInfo.GetParmRef(rstrParmName)
    End Function

    'A HELPER METHOD FOR DBREQUEST
    Public Function GetUnicodeDelimeter() As String
        Return mzDBInfo.GetUnicodeDelimeter()
    End Function

    ''' <summary>
    ''' True while a real transaction is open or a SQLite one is deferred.
    ''' </summary>
    Public ReadOnly Property InTransaction As Boolean
        Get
            If miDBTransaction Is Nothing AndAlso Not mblnTransactionDeferred Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property TransactionNestingLevel As Integer
        Get
            Return mintTransactionsInProgress
        End Get
    End Property

    ''' <summary>
    ''' Shared by every execute method: connects if needed, builds the provider's command, applies
    ''' the timeout and attaches the transaction.
    ''' </summary>
    Private Function GetDBCommand(ByRef riCmd As System.Data.IDbCommand, rblnOutsideTransaction As Boolean, rzErr As ErrorInfo, Optional rblnWrite As Boolean = False) As Integer
        Try
            If miDBConnection Is Nothing Then
                Dim lint_rc As Integer = Connect(rzErr)
                If lint_rc > 4 Then Return lint_rc
            End If

            ' Select Case True runs the first branch whose test is True, matching the command
            ' class to the connection's runtime type; when none matches, riCmd stays Nothing and
            ' the next line's exception is reported as CIM001.
            Select Case True
                Case TypeOf (miDBConnection) Is OdbcConnection
                    riCmd = New OdbcCommand()
                Case TypeOf (miDBConnection) Is OleDbConnection
                    riCmd = New OleDbCommand()
                Case TypeOf (miDBConnection) Is SqlConnection
                    riCmd = New SqlCommand()
                Case TypeOf (miDBConnection) Is OracleConnection
                    riCmd = New OracleCommand()
            End Select

            riCmd.Connection = miDBConnection
            riCmd.CommandTimeout = mintCommandTimeout

            ' A write in the transaction begins the one that StartTransaction deferred on SQLite.
            If rblnWrite AndAlso mblnTransactionDeferred AndAlso Not rblnOutsideTransaction Then
                miDBTransaction = miDBConnection.BeginTransaction
                mblnTransactionDeferred = False
            End If

            ' Commands flagged outside the transaction are never enlisted, even when one is open.
            If Not rblnOutsideTransaction AndAlso miDBTransaction IsNot Nothing Then
                riCmd.Transaction = miDBTransaction
            End If

            Return 0
        Catch ex As Exception
            Return rzErr.AddError(CimeraError.CIM001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Builds an adapter around an in-transaction command without the write flag, so it does not
    ''' begin a deferred SQLite transaction.
    ''' </summary>
    Public Function GetDataAdapter(ByRef riDA As IDataAdapter, rstrSql As String, rzErr As ErrorInfo) As Integer
        Try
            Dim licmd As IDbCommand = Nothing
            Dim lintRC As Integer = GetDBCommand(licmd, False, rzErr)
            If lintRC > 4 Then Return lintRC

            licmd.CommandText = rstrSql

            lintRC = GetDataAdapter(licmd, riDA, rzErr)
            If lintRC > 4 Then Return lintRC

            Return 0
        Catch ex As Exception
            Return rzErr.AddError(CimeraError.CIM001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Picks the adapter class from the command's runtime type; when no type matches, riDA is left
    ''' unchanged and 0 is still returned.
    ''' </summary>
    Public Shared Function GetDataAdapter(ricmd As System.Data.IDbCommand, ByRef riDA As IDataAdapter, rzErr As ErrorInfo) As Integer
        Try
            'WE PREFFER TO USE A DATABASE CONNECTION THAT ALLOWS SQL STRING PARAMETERIZATION
            Dim lblnPrefCnxnRcvd As Boolean = True

            ' Same first-true-branch pattern as GetDBCommand, here matching on the command type.
            Select Case lblnPrefCnxnRcvd
                Case TypeOf (ricmd) Is OdbcCommand
                    riDA = New OdbcDataAdapter(CType(ricmd, OdbcCommand))
                Case TypeOf (ricmd) Is OleDbCommand
                    riDA = New OleDbDataAdapter(CType(ricmd, OleDbCommand))
                Case TypeOf (ricmd) Is SqlCommand
                    riDA = New SqlDataAdapter(CType(ricmd, SqlCommand))
                Case TypeOf (ricmd) Is OracleCommand
                    riDA = New OracleDataAdapter(CType(ricmd, OracleCommand))
            End Select

            Return 0
        Catch ex As Exception
            Return rzErr.AddError(CimeraError.CIM001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Exposes a provider adapter through IDbDataAdapter so its Select, Insert, Update and Delete
    ''' commands can be reached; an unmatched type leaves riDACommand unchanged and returns 0.
    ''' </summary>
    Public Shared Function GetDataAdapterCommandInterface(ByRef riDACommand As IDbDataAdapter, ByVal riDA As IDataAdapter, ByVal rzErr As ErrorInfo) As Integer
        Try
            'WE PREFFER TO USE A DATABASE CONNECTION THAT ALLOWS SQL STRING PARAMETERIZATION
            Dim lblnPrefCnxnRcvd As Boolean = True

            Select Case lblnPrefCnxnRcvd
                Case TypeOf (riDA) Is OdbcDataAdapter
                    riDACommand = CType(riDA, OdbcDataAdapter)
                Case TypeOf (riDA) Is OleDbDataAdapter
                    riDACommand = CType(riDA, OleDbDataAdapter)
                Case TypeOf (riDA) Is SqlDataAdapter
                    riDACommand = CType(riDA, SqlDataAdapter)
                Case TypeOf (riDA) Is OracleDataAdapter
                    riDACommand = CType(riDA, OracleDataAdapter)
            End Select
            Return 0
        Catch ex As Exception
            Return rzErr.AddError(CimeraError.CIM001(ex))
        End Try
    End Function

End Class

''' <summary>
''' An exception type that carries only a message string.
''' </summary>
Public Class DBInfoAttributeException
    Inherits System.Exception
    Public Sub New(rstrError As String)
        MyBase.New(rstrError)
    End Sub
End Class
