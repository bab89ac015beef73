' Builds parameterized SQL statements for one database described by a DbInfo and loads them into
' an ADO.NET command. Each subclass constructor writes the statement into Sql and registers one
' provider parameter per DBRequestParm through AddParm. PrepareCommand then copies the text and
' parameters onto the caller's command. Placeholders come from DbInfo.GetParmRef and are appended
' in the same loop as their parameters, which keeps the positional ODBC "?" markers matched.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Oracle.ManagedDataAccess.Client

Public MustInherit Class DBRequest

	Private mzDBInfo As DbInfo
	''' <summary>
	''' Kept in the order added; PrepareCommand attaches them in this order, which is how ODBC pairs
	''' them with "?" markers.
	''' </summary>
	Private mzParms As New List(Of IDataParameter)
	Private mstrSql As String = ""

	Protected Sub New(ByVal rzDBInfo As DbInfo)
		mzDBInfo = rzDBInfo
	End Sub

	Protected Property Sql As String
		Get
			Return mstrSql
		End Get
		Set(ByVal value As String)
			mstrSql = value
		End Set
	End Property

	Public Sub AddParm(ByVal rzParm As DBRequestParm)
		AddParm(rzParm.Name, rzParm.Type, rzParm.Value)
	End Sub

	''' <summary>
	''' Oracle names get no prefix, to match the ":" + name placeholder, and the other providers get
	''' "@" + name. Any other connection type leaves zParm as Nothing, so the DbType assignment
	''' below throws.
	''' </summary>
	Public Sub AddParm(ByVal rstrName As String, ByVal reType As DbType, ByVal roValue As Object)

		Dim zParm As IDataParameter = Nothing

		Select Case mzDBInfo.ConnectionType
			Case DbInfo.DBConnectionType.ODBC
				zParm = New OdbcParameter
				zParm.ParameterName = "@" & rstrName
			Case DbInfo.DBConnectionType.OLEDB
				zParm = New OleDbParameter
				zParm.ParameterName = "@" & rstrName
			Case DbInfo.DBConnectionType.ORACLE
				zParm = New OracleParameter
				zParm.ParameterName = rstrName
			Case DbInfo.DBConnectionType.SQLSERVER
				zParm = New SqlParameter
				zParm.ParameterName = "@" & rstrName
		End Select

		' Non-unicode databases get ANSI string types
		If (Not mzDBInfo.Unicode) Then
			' Example: with Unicode False, DbType.String is sent as DbType.AnsiString, and other
			' types pass through.
			Select Case reType
				Case DbType.String
					reType = DbType.AnsiString
				Case DbType.StringFixedLength
					reType = DbType.AnsiStringFixedLength
			End Select
		End If

		zParm.DbType = reType
		zParm.Value = roValue
		mzParms.Add(zParm)

	End Sub

	''' <summary>
	''' CommandText is replaced but Parameters is only appended to, using the objects held in
	''' mzParms themselves.
	''' </summary>
	Public Sub PrepareCommand(ByVal ricmd As IDbCommand)
		ricmd.CommandText = mstrSql
		ricmd.CommandType = CommandType.Text
		For Each zParm As IDataParameter In mzParms
			ricmd.Parameters.Add(zParm)
		Next
	End Sub

End Class

Public Class DBRequest_INSERT
	Inherits DBRequest

	Public Sub New(ByVal rzDBInfo As DbInfo, ByVal rstrTableName As String, ByVal rzParms As DBRequestParmList)
		MyBase.New(rzDBInfo)

		Dim strColumns As String = ""
		Dim strValues As String = ""

		For Each zParm As DBRequestParm In rzParms
			strColumns = strColumns & "[" & zParm.Name & "],"
			strValues = strValues & rzDBInfo.GetParmRef(zParm.Name) & ","
			AddParm(zParm)
		Next

		strColumns = strColumns.Trim(","c)
		strValues = strValues.Trim(","c)

		Sql = "INSERT INTO " & rzDBInfo.GetTableRef(rstrTableName) & " (" & strColumns & ") VALUES(" & strValues & ")"
	End Sub

End Class

Public Class DBRequest_UPDATE
	Inherits DBRequest

	''' <summary>
	''' rstrWhere is used verbatim, so its placeholders need parameters added afterwards, after the
	''' SET ones, as ODBC needs. An empty rstrWhere updates every row.
	''' </summary>
	Public Sub New(ByVal rzDBInfo As DbInfo, ByVal rstrTableName As String, ByVal rzParms As DBRequestParmList, ByVal rstrWhere As String)
		MyBase.New(rzDBInfo)

		Dim zAssignments As New Strings

		For Each zParm As DBRequestParm In rzParms
			zAssignments.Add("[" & zParm.Name & "]=" & rzDBInfo.GetParmRef(zParm.Name))
			AddParm(zParm)
		Next

		Sql = "UPDATE " & rzDBInfo.GetTableRef(rstrTableName) & " SET " & zAssignments.ToString()
		If (rstrWhere <> "") Then
			Sql = Sql & " WHERE " & rstrWhere
		End If
	End Sub

End Class

Public Class DBRequest_DELETE
	Inherits DBRequest

	Public Sub New(ByVal rzDBInfo As DbInfo, ByVal rstrTableName As String, ByVal rstrWhere As String)
		MyBase.New(rzDBInfo)

		Sql = "DELETE FROM " & rzDBInfo.GetTableRef(rstrTableName)
		If (rstrWhere <> "") Then
			Sql = Sql & " WHERE " & rstrWhere
		End If
	End Sub

End Class

Public Class DBRequest_SELECT
	Inherits DBRequest

	Public Sub New(ByVal rzDBInfo As DbInfo, ByVal rstrTableName As String, ByVal rstrFieldList As String, ByVal rstrWhere As String, ByVal rstrOrder As String)
		MyBase.New(rzDBInfo)

		' Field list and order text are inserted verbatim; an empty rstrOrder leaves the row order
		' to the database.
		Sql = "SELECT " & rstrFieldList & " FROM " & rzDBInfo.GetTableRef(rstrTableName)
		If (rstrWhere <> "") Then
			Sql = Sql & " WHERE " & rstrWhere
		End If
		If (rstrOrder <> "") Then
			Sql = Sql & " ORDER BY " & rstrOrder
		End If
	End Sub

End Class

Public Class DBRequest_GENERAL
	Inherits DBRequest

	Public Sub New(ByVal rzDBInfo As DbInfo)
		MyBase.New(rzDBInfo)
	End Sub

	''' <summary>
	''' Makes the protected property public so callers can supply their own statement text and then
	''' add its parameters with AddParm.
	''' </summary>
	Public Shadows Property Sql As String
		Get
			Return MyBase.Sql
		End Get
		Set(ByVal value As String)
			MyBase.Sql = value
		End Set
	End Property

End Class

<Serializable>
Public Class DBRequestParmList
	Inherits TypedArrayList

	Public Sub New()
	End Sub

	Public Sub New(ByVal ParamArray zParms As DBRequestParm())
		For Each zParm As DBRequestParm In zParms
			Add(zParm)
		Next
	End Sub

	Public Overloads Function Add(ByVal rzDBRequestParm As DBRequestParm) As DBRequestParm
		MyBase.Add(rzDBRequestParm)
		Return rzDBRequestParm
	End Function

	Public Overloads Function Add(ByVal rstrName As String, ByVal reType As DbType, ByVal roValue As Object) As DBRequestParm
		Dim zParm As New DBRequestParm(rstrName, reType, roValue)
		MyBase.Add(zParm)
		Return zParm
	End Function

	Public Overloads Function Insert(ByVal rintPos As Integer, ByVal rzDBRequestParm As DBRequestParm) As DBRequestParm
		MyBase.Insert(rintPos, rzDBRequestParm)
		Return rzDBRequestParm
	End Function

	Default Public Shadows Property Item(ByVal rintIndex As Integer) As DBRequestParm
		Get
			Return CType(MyBase.Item(rintIndex), DBRequestParm)
		End Get
		Set(ByVal value As DBRequestParm)
			MyBase.Item(rintIndex) = value
		End Set
	End Property

End Class

Public Class DBRequestParm

	Private mstrName As String
	Private meType As DbType
	Private moValue As Object

	''' <summary>
	''' Example: a String parm built with "" or Nothing stores DBNull.Value, because VB compares
	''' Nothing equal to "".
	''' </summary>
	Public Sub New(ByVal rstrName As String, ByVal reType As DbType, ByVal roValue As Object)
		mstrName = rstrName
		meType = reType

		' Empty strings are stored as NULL
		Select Case reType
			Case DbType.AnsiString, DbType.String, DbType.AnsiStringFixedLength, DbType.StringFixedLength
				If (CStr(roValue) = "") Then
					roValue = DBNull.Value
				End If
		End Select

		moValue = roValue
	End Sub

	Public ReadOnly Property Name As String
		Get
			Return mstrName
		End Get
	End Property

	Public ReadOnly Property [Type] As DbType
		Get
			Return meType
		End Get
	End Property

	Public ReadOnly Property Value As Object
		Get
			Return moValue
		End Get
	End Property

End Class
