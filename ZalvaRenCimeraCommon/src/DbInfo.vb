' Holds the settings for one database connection: names, system and connection kind, Unicode flag,
' owner, and separate update and query credentials. Serialization packs all twelve settings into a
' SerializedObject by position. The ISerializable members store that object as the single string
' "BASE" and rebuild from it. GetTableRef, GetParmRef and GetUnicodeDelimeter turn the settings
' into SQL text pieces that the DBRequest classes use when they compose statements. Equals
' compares the twelve settings but not the attached CimeraDb.
<Serializable>
Partial Public Class DbInfo
	Implements System.Runtime.Serialization.ISerializable
	Implements ICimeraSerializable
	Implements IEquatable(Of DbInfo)

#Region "Enums"

	''' <summary>
	''' The deserializing constructor reads this back with CInt, so it is stored as its number.
	''' Reordering members changes what saved data means.
	''' </summary>
	Public Enum DBConnectionType
		ODBC
		OLEDB
		SQLSERVER
		ORACLE
		' Kinds no configuration sets up: they stand for no usable connection.
		None
		File
		Unconnected
		' Other names for the kinds above
		JET4_0 = OLEDB
		SqlClient = SQLSERVER
	End Enum

	Public Enum DBSystemType
		JET
		SQLSERVER
		ORACLE
		' The SQLite stand-in for the others, reached through ODBC
		SQLITE
		' Microsoft Access is the JET engine
		Access = JET
	End Enum

#End Region

#Region "Constructor"

	''' <summary>
	''' Values are stored as given; only the Set methods below turn Nothing into "".
	''' </summary>
	Public Sub New(ByVal rstrName As String, ByVal reDBType As DBSystemType, ByVal reConnectionType As DBConnectionType, ByVal rblnUnicode As Boolean, ByVal rstrConnectionString As String, ByVal rstrOwner As String, ByVal rstrDBUpdateUser As String, ByVal rstrDBUpdatePswd As String, ByVal rstrDbUpdateConfigSetting As String, ByVal rstrDBQueryUser As String, ByVal rstrDBQueryPswd As String, ByVal rstrDbQueryConfigSetting As String)

		mstrName = rstrName
		meDBType = reDBType
		meConnectionType = reConnectionType
		mblnUnicode = rblnUnicode
		mstrConnectionString = rstrConnectionString
		mstrOwner = rstrOwner
		mstrDBUpdateUser = rstrDBUpdateUser
		mstrDBUpdatePswd = rstrDBUpdatePswd
		mstrDBUpdateConfigSetting = rstrDbUpdateConfigSetting
		mstrDBQueryUser = rstrDBQueryUser
		mstrDBQueryPswd = rstrDBQueryPswd
		mstrDBQueryConfigSetting = rstrDbQueryConfigSetting

	End Sub

	Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
		' Parses the "BASE" string written by GetObjectData and hands it to the positional
		' constructor.
		Me.New(New SerializedObject(info.GetString("BASE")))
	End Sub

	Public Overridable Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
		' Only the twelve settings travel, so CimeraDb is Nothing after a round trip.
		info.AddValue("BASE", SerializeObject().ToString, GetType(System.String))
	End Sub

	Public Sub New(ByVal rzSO As SerializedObject)

		' Indexes 0 to 11 follow the argument order in SerializeObject. Example: a stored "1" at
		' index 1 gives DBSystemType.SQLSERVER, since JET is 0.
		mstrName = rzSO.GetString(0)
		meDBType = CInt(rzSO.GetString(1))
		meConnectionType = CInt(rzSO.GetString(2))
		mblnUnicode = CBool(rzSO.GetString(3))
		mstrConnectionString = rzSO.GetString(4)
		mstrOwner = rzSO.GetString(5)
		mstrDBUpdateUser = rzSO.GetString(6)
		mstrDBUpdatePswd = rzSO.GetString(7)
		mstrDBUpdateConfigSetting = rzSO.GetString(8)
		mstrDBQueryUser = rzSO.GetString(9)
		mstrDBQueryPswd = rzSO.GetString(10)
		mstrDBQueryConfigSetting = rzSO.GetString(11)

	End Sub

	Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
		' The twelve settings must stay in this order to match the GetString indexes read by the
		' constructor above.
		Return New SerializedObject(Me.GetType.Name, Nothing, mstrName, meDBType, meConnectionType, mblnUnicode, mstrConnectionString, mstrOwner, mstrDBUpdateUser, mstrDBUpdatePswd, mstrDBUpdateConfigSetting, mstrDBQueryUser, mstrDBQueryPswd, mstrDBQueryConfigSetting)
	End Function

#End Region

#Region "Constructor Params"

	Private mstrName As String
	Public ReadOnly Property Name As String
		Get
			Return mstrName
		End Get
	End Property

	Public Function ToDetailString() As String
		' CStr prints DBType as a number, while ToString prints ConnectionType by name. Example:
		' "Main (DBType=1, ConnectionType=SQLSERVER, ConnectionString=...)".
		Return Name & " (DBType=" & CStr(DBType) & ", ConnectionType=" & ConnectionType.ToString() & ", ConnectionString=" & ConnectionString & ")"
	End Function

	Private meDBType As DBSystemType
	Public ReadOnly Property DBType As DBSystemType
		Get
			DBType = meDBType
		End Get
	End Property

	Private meConnectionType As DBConnectionType
	Public ReadOnly Property ConnectionType As DBConnectionType
		Get
			Return meConnectionType
		End Get
	End Property

	Private mblnUnicode As Boolean
	Public ReadOnly Property Unicode As Boolean
		Get
			Return mblnUnicode
		End Get
	End Property

	Private mstrConnectionString As String
	Public ReadOnly Property ConnectionString As String
		Get
			Return mstrConnectionString
		End Get
	End Property

	Private mstrOwner As String
	Public ReadOnly Property Owner As String
		Get
			Return mstrOwner
		End Get
	End Property

	Private mstrDBUpdateUser As String
	Public ReadOnly Property DBUpdateUserid As String
		Get
			Return mstrDBUpdateUser
		End Get
	End Property
	''' <summary>
	''' Userid and config setting change together; Nothing becomes "".
	''' </summary>
	Public Sub SetDBUpdateUseridAndSetting(ByVal rstrUserid As String, ByVal rstrUpdateConfigSetting As String)
		mstrDBUpdateUser = If(rstrUserid, "")
		mstrDBUpdateConfigSetting = If(rstrUpdateConfigSetting, "")
	End Sub

	Private mstrDBUpdatePswd As String
	Public ReadOnly Property DBUpdatePassword As String
		Get
			Return mstrDBUpdatePswd
		End Get
	End Property
	Public Sub SetDBUpdatePassword(ByVal rstrPassword As String)
		mstrDBUpdatePswd = If(rstrPassword, "")
	End Sub

	Private mstrDBUpdateConfigSetting As String
	Public ReadOnly Property DbUpdateConfigSetting As String
		Get
			Return mstrDBUpdateConfigSetting
		End Get
	End Property

	Private mstrDBQueryUser As String
	Public ReadOnly Property DBQueryUserid As String
		Get
			Return mstrDBQueryUser
		End Get
	End Property

	Private mstrDBQueryPswd As String
	Public ReadOnly Property DBQueryPassword As String
		Get
			Return mstrDBQueryPswd
		End Get
	End Property

	Private mstrDBQueryConfigSetting As String
	Public ReadOnly Property DbQueryConfigSetting As String
		Get
			Return mstrDBQueryConfigSetting
		End Get
	End Property
	Public Sub SetDBQueryConfigSetting(ByVal value As String)
		mstrDBQueryConfigSetting = If(value, "")
	End Sub
#End Region

#Region "Artifacts"

	''' <summary>
	''' Not serialized and not compared by Equals; only code in the same assembly can set it,
	''' through SetCimeraDb.
	''' </summary>
	Private mzCimeraDb As CimeraDb
	Public ReadOnly Property CimeraDb As CimeraDb
		Get
			Return mzCimeraDb
		End Get
	End Property

	Friend Sub SetCimeraDb(ByVal rzCimeraDb As CimeraDb)
		mzCimeraDb = rzCimeraDb
	End Sub

	Public Function GetTableRef(ByVal rstrTableName As String) As String
		' In VB a Nothing owner compares equal to "", so it also gives an unqualified name. With
		' an owner, both the owner and the table are bracketed and joined by ".".
		If (mstrOwner <> "") Then
			Return mstrOwner.ToValidSqlObjectBracketedName & "." & rstrTableName.ToValidSqlObjectBracketedName
		Else
			Return rstrTableName.ToValidSqlObjectBracketedName
		End If
	End Function

	Public Function GetParmRef(ByVal rstrParmName As String) As String
		' Example for a name "ID": ODBC "?", OLEDB and SQL Server "@ID", Oracle ":ID". ODBC
		' markers are positional, so parameters must be added in placeholder order. None, File and
		' Unconnected throw.
		Select Case meConnectionType
			Case DBConnectionType.ODBC
				GetParmRef = "?"
			Case DBConnectionType.OLEDB
				GetParmRef = "@" & rstrParmName
			Case DBConnectionType.ORACLE
				GetParmRef = ":" & rstrParmName
			Case DBConnectionType.SQLSERVER
				GetParmRef = "@" & rstrParmName
			Case Else
				Throw New UnexpectedEnumValueException(Of DBConnectionType)(meConnectionType)
		End Select
	End Function

	''' <summary>
	''' Returns "N" only when Unicode is set and the system is SQL Server or Oracle. JET and SQLite
	''' get "" even when Unicode is set.
	''' </summary>
	Public Function GetUnicodeDelimeter() As String
		If (mblnUnicode) Then
			Select Case meDBType
				Case DBSystemType.SQLSERVER, DBSystemType.ORACLE
					Return "N"
			End Select
		End If
		Return ""
	End Function

#End Region

#Region "Equals"

	''' <summary>
	''' VB string comparison treats Nothing and "" as equal, so settings that differ only that way
	''' still match.
	''' </summary>
	Public Overloads Function Equals(ByVal other As DbInfo) As Boolean Implements IEquatable(Of DbInfo).Equals

		'-----------------------------------------------------------------------------
		'  Condition: result = FALSE if ANY of the values below are unequal
		'  Returns: True or False
		'-----------------------------------------------------------------------------

		' Check for null value.
		If (other Is Nothing) Then Return False

		' Check for differences in ANY class parameter.
		If (Name <> other.Name) Then Return False
		If (DBType <> other.DBType) Then Return False
		If (ConnectionType <> other.ConnectionType) Then Return False
		If (Unicode <> other.Unicode) Then Return False
		If (ConnectionString <> other.ConnectionString) Then Return False
		If (Owner <> other.Owner) Then Return False

		If (DBUpdateUserid <> other.DBUpdateUserid) Then Return False
		If (DBUpdatePassword <> other.DBUpdatePassword) Then Return False
		If (DbUpdateConfigSetting <> other.DbUpdateConfigSetting) Then Return False
		If (DBQueryUserid <> other.DBQueryUserid) Then Return False
		If (DBQueryPassword <> other.DBQueryPassword) Then Return False
		If (DbQueryConfigSetting <> other.DbQueryConfigSetting) Then Return False

		Return True
	End Function

#End Region

	''' <summary>
	''' Query credentials are left as they are.
	''' </summary>
	Public Sub ClearUpdateCredentials()

		mstrDBUpdateUser = ""
		mstrDBUpdatePswd = ""
		mstrDBUpdateConfigSetting = ""

	End Sub

End Class
