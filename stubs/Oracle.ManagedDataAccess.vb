' Stand-in for Oracle.ManagedDataAccess.Client (Oracle's ADO.NET provider), which no registry
' serves for net48. It has only the five types and members DBAccessor.vb and DBRequest.vb use.
' No Oracle server exists here: opening a connection throws an OracleException that says so,
' and so does any command run.
Imports System.Data
Imports System.Data.Common

Namespace Oracle.ManagedDataAccess.Client

    ''' <summary>
    ''' Imitates the Oracle managed provider's exception, connection, parameter, command and adapter
    ''' types: parameters and command settings are only held in memory, and ChangeDatabase,
    ''' BeginDbTransaction and every Execute method end in the same NoServer exception as Open.
    ''' </summary>
    Public Class OracleException
        Inherits DbException

        Public Sub New(ByVal rstrMessage As String)
            MyBase.New(rstrMessage)
        End Sub

        ''' <summary>The Oracle error number; 0 here, as no server ever answered.</summary>
        Public ReadOnly Property Number As Integer
            Get
                ' Always 0 here, whereas the real provider reports the Oracle error number that
                ' the server returned.
                Return 0
            End Get
        End Property

        Friend Shared Function NoServer() As OracleException
            Return New OracleException("Oracle is not available: this build has no Oracle client or server (stand-in provider).")
        End Function
    End Class

    Public Class OracleConnection
        Inherits DbConnection

        Private mstrConnectionString As String

        Public Sub New(ByVal rstrConnectionString As String)
            mstrConnectionString = rstrConnectionString
        End Sub

        ''' <summary>
        ''' Does nothing here; the real method clears the provider's connection pools.
        ''' </summary>
        Public Shared Sub ClearAllPools()
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return mstrConnectionString
            End Get
            Set(value As String)
                mstrConnectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                ' Fixed at Closed here, whereas the real connection reports its actual state.
                Return ConnectionState.Closed
            End Get
        End Property

        Public Overrides Sub Open()
            Throw OracleException.NoServer()
        End Sub

        Public Overrides Sub Close()
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw OracleException.NoServer()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Throw OracleException.NoServer()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OracleCommand With {.Connection = Me}
        End Function
    End Class

    Public Class OracleParameter
        Inherits DbParameter

        Public Overrides Property DbType As DbType
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String
        Public Overrides Property SourceColumn As String
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object
        Public Overrides Property Size As Integer

        Public Overrides Sub ResetDbType()
            DbType = DbType.String
        End Sub
    End Class

    Public Class OracleParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly mzList As New List(Of DbParameter)

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return mzList.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return mzList
            End Get
        End Property

        Public Overrides Function Add(value As Object) As Integer
            mzList.Add(CType(value, DbParameter))
            Return mzList.Count - 1
        End Function

        Public Overrides Sub AddRange(values As Array)
            For Each zValue As Object In values
                Add(zValue)
            Next
        End Sub

        Public Overrides Sub Clear()
            mzList.Clear()
        End Sub

        Public Overrides Function Contains(value As Object) As Boolean
            Return mzList.Contains(CType(value, DbParameter))
        End Function

        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            CType(mzList, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return mzList.GetEnumerator()
        End Function

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return mzList(index)
        End Function

        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Return mzList(IndexOf(parameterName))
        End Function

        Public Overrides Function IndexOf(value As Object) As Integer
            Return mzList.IndexOf(CType(value, DbParameter))
        End Function

        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return mzList.FindIndex(Function(p) p.ParameterName = parameterName)
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            mzList.Insert(index, CType(value, DbParameter))
        End Sub

        Public Overrides Sub Remove(value As Object)
            mzList.Remove(CType(value, DbParameter))
        End Sub

        Public Overrides Sub RemoveAt(index As Integer)
            mzList.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(parameterName As String)
            mzList.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            mzList(index) = value
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            mzList(IndexOf(parameterName)) = value
        End Sub
    End Class

    Public Class OracleCommand
        Inherits DbCommand

        Private ReadOnly mzParameters As New OracleParameterCollection

        Public Overrides Property CommandText As String
        ''' <summary>
        ''' Defaults to 30 here, whereas the real OracleCommand defaults to 0, meaning no time
        ''' limit.
        ''' </summary>
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Protected Overrides Property DbConnection As DbConnection
        Protected Overrides Property DbTransaction As DbTransaction

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return mzParameters
            End Get
        End Property

        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OracleParameter
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Throw OracleException.NoServer()
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Throw OracleException.NoServer()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Throw OracleException.NoServer()
        End Function
    End Class

    Public Class OracleDataAdapter
        Inherits DbDataAdapter

        Public Sub New(ByVal rzSelectCommand As OracleCommand)
            SelectCommand = rzSelectCommand
        End Sub
    End Class

End Namespace
