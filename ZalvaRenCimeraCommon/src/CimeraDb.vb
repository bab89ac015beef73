' Holds the settings of one configured database: its ID, a main connection, an optional reporting
' connection, folder paths, flags, a working calendar and a web URL. Settings come in through
' three constructors: a direct one, one reading an XML "Database" element, and one reading a
' SerializedObject, which the ISerializable constructor also uses by parsing the stored "BASE"
' string. They go out through ToXML or SerializeObject, and each writer must stay in step with its
' reader on attribute names or positions. Each constructor links its DbInfo objects back to this
' instance with SetCimeraDb. CimeraObjects is a separate keyed collection of CimeraObject items,
' keyed by ObjectID.
Option Explicit On
Option Strict On

Imports System.Xml
Imports System.Runtime.Serialization

<Serializable()> Public Class CimeraDb
	Implements ICimeraSerializable, ISerializable
	Implements IEquatable(Of CimeraDb)


	''' <summary>
	''' Wrapped in a new SchemaLevel on every GetSchemaLevel call rather than cached.
	''' </summary>
	Private Const DB_SCHEMA_LEVEL As String = "9.1"

	Private mstrDBID As String
	Private mzMainDbInfo As DbInfo
	''' <summary>
	''' Stays Nothing when no reporting connection string was supplied, so users of ReportingDb must
	''' check for Nothing.
	''' </summary>
	Private mzReportingDbInfo As DbInfo	  ' v9.1
	Private mstrPluginsMasterDir As String	  ' v6.0
	Private mstrItemLibrary As String		  ' v6.0
	''' <summary>
	''' The XML constructor sets "USR:$ADMIN" when the SchedulerUserID attribute is absent.
	''' </summary>
	Private mstrSchedulerUserID As String		  ' v9.1
	Private mblnEnabled As Boolean			  ' v4.2
	Private mblnIndexEnabled As Boolean	  ' v6.0
	Private mstrIndexDir As String			  ' v6.0
	Private mstrDescription As String			  ' v6.0
	Private mzWorkingCalendar As WorkingCalendar		   ' v9.0
	''' <summary>
	''' Kept apart from mzReportingDbInfo, so True does not mean a reporting DbInfo exists.
	''' </summary>
	Private mblnReportingDbEnabled As Boolean 'v9.1.0.1
	Private mstrWebUrl As String				 'v4.3

	''' <summary>
	''' rzMainDbInfo must not be Nothing, because SetCimeraDb is called on it without a check;
	''' rzReportingDbInfo may be Nothing.
	''' </summary>
	Public Sub New(ByVal rstrDBID As String,
   ByVal rzMainDbInfo As DbInfo, ByVal rzReportingDbInfo As DbInfo, ByVal rstrPluginsMasterDir As String, ByVal rstrItemLibrary As String, ByVal rstrSchedulerUserID As String, ByVal rblnEnabled As Boolean, ByVal rblnIndexed As Boolean, ByVal rstrIndexDir As String, ByVal rstrDescription As String,
   ByVal rzWorkingCalendar As WorkingCalendar, ByVal rblnReportingDbEnabled As Boolean, ByVal rstrWebUrl As String)

		mstrDBID = rstrDBID
		mzMainDbInfo = rzMainDbInfo
		' Gives the DbInfo a link back to its owning CimeraDb; every constructor does this for
		' each DbInfo it holds.
		mzMainDbInfo.SetCimeraDb(Me)
		mzReportingDbInfo = rzReportingDbInfo
		If mzReportingDbInfo IsNot Nothing Then
			mzReportingDbInfo.SetCimeraDb(Me)
		End If
		mstrPluginsMasterDir = rstrPluginsMasterDir 	   ' v6.0
		mstrItemLibrary = rstrItemLibrary 				 ' v6.0
		mstrSchedulerUserID = rstrSchedulerUserID
		mblnEnabled = rblnEnabled
		mblnIndexEnabled = rblnIndexed 					' v6.0
		mstrIndexDir = rstrIndexDir							   ' v6.0
		mstrDescription = rstrDescription
		mzWorkingCalendar = rzWorkingCalendar	   ' v9.0
		mblnReportingDbEnabled = rblnReportingDbEnabled
		mstrWebUrl = rstrWebUrl		  'v4.3

	End Sub

	''' <summary>
	''' Reads the attributes that ToXML writes. Most are required: Attributes(name) gives Nothing
	''' for a missing attribute, and reading .Value from it throws, which the Catch turns into
	''' CimeraDbAttributeException. Credentials, SchedulerUserID, the calendar, the reporting block
	''' and WebUrl have fallbacks or are optional.
	''' </summary>
	Public Sub New(ByVal rzCimeraDbNode As XmlNode)
		Dim lstrAttrID As String = ""
		Dim lstrCalendar As String = ""
		' These keep their default values when WorkingDays is absent, but then lstrCalendar stays
		' "" and the default calendar is built, so they go unused.
		Dim lzWorkingHoursStart As CimeraTime = New CimeraTime()	 ' v9.0
		Dim lzWorkingHoursEnd As CimeraTime = New CimeraTime()	 ' v9.0
		Dim lstrHolidays As String = ""
		Dim lzDBType As DbInfo.DBSystemType
		Dim lzConnectionType As DbInfo.DBConnectionType
		Dim lstrConnectionString As String = ""
		Dim lblnUnicode As Boolean = False
		Dim lstrOwner As String = ""
		Dim lstrDbUpdateUserid As String = ""
		Dim lstrDbUpdatePassword As String = ""
		Dim lstrQueryUserid As String = ""
		Dim lstrQueryPassword As String = ""
		Dim lblnReportingDbEnabled As Boolean = False
		Dim lstrReportingDbConnectionString As String = ""
		Dim lblnReportingUnicode As Boolean = False
		Dim lstrReportingDbOwner As String = ""
		Dim lstrReportingDBUpdateUserid As String = ""
		Dim lstrReportingDBUpdatePassword As String = ""
		Dim lstrReportingDBQueryUserid As String = ""
		Dim lstrReportingDBQueryPassword As String = ""
		' Reporting type and connection type default to SQL Server because their attributes are
		' optional even when the reporting block is read.
		Dim lzReportingDBType As DbInfo.DBSystemType = DbInfo.DBSystemType.SQLSERVER
		Dim lzReportingConnectionType As DbInfo.DBConnectionType = DbInfo.DBConnectionType.SQLSERVER
		Try
			' lstrAttrID is set before every read so that the Catch message names the failing
			' attribute. For example, Unicode="yes" makes CBool throw, and the message reads
			' "Attribute 'Unicode' was not found or has invalid format".
			lstrAttrID = "ID"
			mstrDBID = rzCimeraDbNode.Attributes(lstrAttrID).Value
			lstrAttrID = "DBType"
			' The value must match a DBSystemType member name exactly as Enum.ToString writes it,
			' or be a numeric value; otherwise Enum.Parse throws.
			lzDBType = CType([Enum].Parse(GetType(DbInfo.DBSystemType), rzCimeraDbNode.Attributes(lstrAttrID).Value), DbInfo.DBSystemType)
			lstrAttrID = "ConnectionType"
			lzConnectionType = CType([Enum].Parse(GetType(DbInfo.DBConnectionType), rzCimeraDbNode.Attributes(lstrAttrID).Value), DbInfo.DBConnectionType)
			lstrAttrID = "Unicode"
			lblnUnicode = CBool(rzCimeraDbNode.Attributes(lstrAttrID).Value)
			lstrAttrID = "ConnectionString"
			lstrConnectionString = rzCimeraDbNode.Attributes(lstrAttrID).Value
			lstrAttrID = "Owner"
			lstrOwner = rzCimeraDbNode.Attributes(lstrAttrID).Value
			lstrAttrID = "PluginsMasterDir"
			mstrPluginsMasterDir = rzCimeraDbNode.Attributes(lstrAttrID).Value
			lstrAttrID = "UpdateUserid"
			' UpdateUserid is tried first, then Userid. If neither exists, the error names Userid
			' because lstrAttrID was reassigned before the second read.
			If rzCimeraDbNode.Attributes(lstrAttrID) IsNot Nothing Then
				lstrDbUpdateUserid = rzCimeraDbNode.Attributes(lstrAttrID).Value
			Else
				lstrAttrID = "Userid"
				lstrDbUpdateUserid = rzCimeraDbNode.Attributes(lstrAttrID).Value
			End If
			lstrAttrID = "UpdatePassword"
			' Same fallback as the user ID: UpdatePassword first, then Password.
			If rzCimeraDbNode.Attributes(lstrAttrID) IsNot Nothing Then
				lstrDbUpdatePassword = rzCimeraDbNode.Attributes(lstrAttrID).Value
			Else
				lstrAttrID = "Password"
				lstrDbUpdatePassword = rzCimeraDbNode.Attributes(lstrAttrID).Value
			End If
			lstrAttrID = "QueryUserid"
			lstrQueryUserid = rzCimeraDbNode.Attributes(lstrAttrID).Value
			lstrAttrID = "QueryPassword"
			lstrQueryPassword = rzCimeraDbNode.Attributes(lstrAttrID).Value
			lstrAttrID = "ItemLibrary"
			mstrItemLibrary = rzCimeraDbNode.Attributes(lstrAttrID).Value
			lstrAttrID = "SchedulerUserID"
			If rzCimeraDbNode.Attributes(lstrAttrID) Is Nothing Then
				mstrSchedulerUserID = "USR:$ADMIN"
			Else
				mstrSchedulerUserID = rzCimeraDbNode.Attributes(lstrAttrID).Value
			End If
			lstrAttrID = "Enabled"
			mblnEnabled = CBool(rzCimeraDbNode.Attributes(lstrAttrID).Value)
			lstrAttrID = "Indexed"
			mblnIndexEnabled = CBool(rzCimeraDbNode.Attributes(lstrAttrID).Value)
			lstrAttrID = "IndexDir"
			mstrIndexDir = rzCimeraDbNode.Attributes(lstrAttrID).Value
			lstrAttrID = "Description"
			mstrDescription = rzCimeraDbNode.Attributes(lstrAttrID).Value
			lstrAttrID = "WorkingDays"
			' WorkingDays gates the other calendar attributes. When it is present,
			' WorkingHoursStart, WorkingHoursEnd and Holidays all become required and must parse.
			If rzCimeraDbNode.Attributes(lstrAttrID) IsNot Nothing Then
				lstrCalendar = rzCimeraDbNode.Attributes(lstrAttrID).Value
				lstrAttrID = "WorkingHoursStart"
				lzWorkingHoursStart = New CimeraTime(rzCimeraDbNode.Attributes(lstrAttrID).Value)
				lstrAttrID = "WorkingHoursEnd"
				lzWorkingHoursEnd = New CimeraTime(rzCimeraDbNode.Attributes(lstrAttrID).Value)
				lstrAttrID = "Holidays"
				lstrHolidays = rzCimeraDbNode.Attributes(lstrAttrID).Value
			End If
			lstrAttrID = "ReportingDbEnabled"
			' When ReportingDbEnabled is absent, the flag stays False and no reporting attributes
			' are read at all, even if a reporting connection string is present.
			If rzCimeraDbNode.Attributes(lstrAttrID) IsNot Nothing Then
				mblnReportingDbEnabled = CBool(rzCimeraDbNode.Attributes(lstrAttrID).Value)
				lstrAttrID = "ReportingDbConnectionString"
				' A reporting connection string makes the Unicode, owner and four credential
				' attributes required. The two type attributes stay optional and keep their SQL
				' Server defaults.
				If rzCimeraDbNode.Attributes(lstrAttrID) IsNot Nothing Then
					lstrReportingDbConnectionString = rzCimeraDbNode.Attributes(lstrAttrID).Value
					lstrAttrID = "ReportingDbUnicode"
					lblnReportingUnicode = CBool(rzCimeraDbNode.Attributes(lstrAttrID).Value)
					lstrAttrID = "ReportingDbOwner"
					lstrReportingDbOwner = rzCimeraDbNode.Attributes(lstrAttrID).Value
					lstrAttrID = "ReportingDBUpdateUserid"
					lstrReportingDBUpdateUserid = rzCimeraDbNode.Attributes(lstrAttrID).Value
					lstrAttrID = "ReportingDBUpdatePassword"
					lstrReportingDBUpdatePassword = rzCimeraDbNode.Attributes(lstrAttrID).Value
					lstrAttrID = "ReportingDBQueryUserid"
					lstrReportingDBQueryUserid = rzCimeraDbNode.Attributes(lstrAttrID).Value
					lstrAttrID = "ReportingDBQueryPassword"
					lstrReportingDBQueryPassword = rzCimeraDbNode.Attributes(lstrAttrID).Value
					lstrAttrID = "ReportingDbDBType"
					If rzCimeraDbNode.Attributes(lstrAttrID) IsNot Nothing Then lzReportingDBType = CType([Enum].Parse(GetType(DbInfo.DBSystemType), rzCimeraDbNode.Attributes(lstrAttrID).Value), DbInfo.DBSystemType)
					lstrAttrID = "ReportingDbConnectionType"
					If rzCimeraDbNode.Attributes(lstrAttrID) IsNot Nothing Then lzReportingConnectionType = CType([Enum].Parse(GetType(DbInfo.DBConnectionType), rzCimeraDbNode.Attributes(lstrAttrID).Value), DbInfo.DBConnectionType)
				End If
			End If
			' Optional; mstrWebUrl stays Nothing when the attribute is missing.
			lstrAttrID = "WebUrl"
			If rzCimeraDbNode.Attributes(lstrAttrID) IsNot Nothing Then
				mstrWebUrl = rzCimeraDbNode.Attributes(lstrAttrID).Value
			End If
		Catch ex As System.Exception
			' Any failure inside the Try, whether from a missing attribute, Enum.Parse, CBool or
			' CimeraTime, surfaces as this one exception type. The message carries only the
			' attribute name.
			Throw New CimeraDbAttributeException("Attribute '" & lstrAttrID & "' was not found or has invalid format")
		End Try				 ' v9.1

		' Built after the Try, so DbInfo constructor errors are not relabelled as attribute
		' errors. The label strings name the config attributes each credential pair came from.
		mzMainDbInfo = New DbInfo(mstrDBID, lzDBType, lzConnectionType, lblnUnicode, lstrConnectionString,
			lstrOwner, lstrDbUpdateUserid, lstrDbUpdatePassword, "CimeraDB.Config - [UpdateUserid] or [Userid]", lstrQueryUserid, lstrQueryPassword, "CimeraDB.Config - [QueryUserid]")
		mzMainDbInfo.SetCimeraDb(Me)
		' A reporting DbInfo exists only when a non-empty connection string was read. This
		' holds even if ReportingDbEnabled is True. It is SQL Server unless ReportingDbDBType and
		' ReportingDbConnectionType say otherwise. Its ID gets a
		' suffix, e.g. "PROD" becomes "PROD (reporting)".
		If lstrReportingDbConnectionString <> "" Then
			mzReportingDbInfo = New DbInfo(mstrDBID & " (reporting)", lzReportingDBType, lzReportingConnectionType, lblnReportingUnicode, lstrReportingDbConnectionString,
				lstrReportingDbOwner, lstrReportingDBUpdateUserid, lstrReportingDBUpdatePassword, "CimeraDB.Config - [ReportingDBUpdateUserid]", lstrReportingDBQueryUserid, lstrReportingDBQueryPassword, "CimeraDB.Config - [ReportingDBQueryUserid]")
			mzReportingDbInfo.SetCimeraDb(Me)
		End If

		' A missing or empty WorkingDays gives a default WorkingCalendar. Otherwise errors from
		' the calendar constructor are rewrapped, keeping their message.
		If lstrCalendar = "" Then
			mzWorkingCalendar = New WorkingCalendar()
		Else
			Try
				mzWorkingCalendar = New WorkingCalendar(lstrCalendar, lzWorkingHoursStart, lzWorkingHoursEnd, lstrHolidays)
			Catch ex As Exception
				Throw New CimeraDbAttributeException("Error processing Working Calendar attributes: " & ex.Message)
			End Try
		End If
	End Sub 			' v9.0

	''' <summary>
	''' Shared, so callers can read the schema level without an instance.
	''' </summary>
	Public Shared Function GetSchemaLevel() As SchemaLevel
		Return New SchemaLevel(DB_SCHEMA_LEVEL)
	End Function

	''' <summary>
	''' Creates the element in rzXMLDoc but does not insert it; the caller must append the returned
	''' node. The reader's preferred names are used (UpdateUserid, not Userid), so the node can be
	''' fed back to the XML constructor.
	''' </summary>
	Public Function ToXML(ByVal rzXMLDoc As XmlDocument) As XmlNode
		Dim lzCimeraDbNode As XmlElement = rzXMLDoc.CreateElement("Database")
		Dim lzAttr As XmlAttribute
		lzAttr = rzXMLDoc.CreateAttribute("ID")
		lzAttr.Value = mstrDBID
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("DBType")
		' Enum.ToString writes member names, which Enum.Parse in the XML constructor reads back.
		lzAttr.Value = mzMainDbInfo.DBType.ToString
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("ConnectionType")
		lzAttr.Value = mzMainDbInfo.ConnectionType.ToString
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("Unicode")
		lzAttr.Value = mzMainDbInfo.Unicode.ToString
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("ConnectionString")
		lzAttr.Value = mzMainDbInfo.ConnectionString
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("Owner")
		lzAttr.Value = mzMainDbInfo.Owner
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("PluginsMasterDir")
		lzAttr.Value = mstrPluginsMasterDir
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("UpdateUserid")
		lzAttr.Value = mzMainDbInfo.DBUpdateUserid
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("UpdatePassword")
		lzAttr.Value = mzMainDbInfo.DBUpdatePassword
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("QueryUserid")
		lzAttr.Value = mzMainDbInfo.DBQueryUserid
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("QueryPassword")
		lzAttr.Value = mzMainDbInfo.DBQueryPassword
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("ItemLibrary")
		lzAttr.Value = mstrItemLibrary
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("SchedulerUserID")
		lzAttr.Value = mstrSchedulerUserID
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("Enabled")
		lzAttr.Value = mblnEnabled.ToString
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("Indexed")
		lzAttr.Value = mblnIndexEnabled.ToString
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("IndexDir")
		lzAttr.Value = mstrIndexDir
		lzCimeraDbNode.Attributes.Append(lzAttr)

		' Calendar attributes are always written, so a reloaded object always takes the calendar
		' branch of the XML constructor. This needs mzWorkingCalendar to be non-Nothing here.
		lzAttr = rzXMLDoc.CreateAttribute("WorkingDays")			' v9.0
		lzAttr.Value = mzWorkingCalendar.WorkingDays
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("WorkingHoursStart")
		lzAttr.Value = mzWorkingCalendar.WorkingHoursStart.ShortTime
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("WorkingHoursEnd")
		lzAttr.Value = mzWorkingCalendar.WorkingHoursEnd.ShortTime
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("Holidays")
		' Holidays are written from GetHolidaysList.ToString, the form the XML constructor passes
		' back to the WorkingCalendar constructor.
		lzAttr.Value = mzWorkingCalendar.GetHolidaysList.ToString
		lzCimeraDbNode.Attributes.Append(lzAttr)

		' Written even when no reporting DbInfo exists. On reload, a True flag without
		' ReportingDbConnectionString gives IsReportingDbEnabled True and ReportingDb Nothing.
		lzAttr = rzXMLDoc.CreateAttribute("ReportingDbEnabled")	'v9.1.0.1
		lzAttr.Value = mblnReportingDbEnabled.ToString
		lzCimeraDbNode.Attributes.Append(lzAttr)

		' The reporting block is written only when a reporting DbInfo exists. This matches the
		' reader, which builds one only from a non-empty connection string.
		If mzReportingDbInfo IsNot Nothing Then
			lzAttr = rzXMLDoc.CreateAttribute("ReportingDbConnectionString")	 ' v9.1
			lzAttr.Value = mzReportingDbInfo.ConnectionString
			lzCimeraDbNode.Attributes.Append(lzAttr)

			lzAttr = rzXMLDoc.CreateAttribute("ReportingDbUnicode") 	 ' v9.1
			lzAttr.Value = mzReportingDbInfo.Unicode.ToString
			lzCimeraDbNode.Attributes.Append(lzAttr)
			lzAttr = rzXMLDoc.CreateAttribute("ReportingDbOwner")	 ' v9.1
			lzAttr.Value = mzReportingDbInfo.Owner
			lzCimeraDbNode.Attributes.Append(lzAttr)

			lzAttr = rzXMLDoc.CreateAttribute("ReportingDBUpdateUserid")	' v9.1
			lzAttr.Value = mzReportingDbInfo.DBUpdateUserid
			lzCimeraDbNode.Attributes.Append(lzAttr)

			lzAttr = rzXMLDoc.CreateAttribute("ReportingDBUpdatePassword")	' v9.1
			lzAttr.Value = mzReportingDbInfo.DBUpdatePassword
			lzCimeraDbNode.Attributes.Append(lzAttr)

			lzAttr = rzXMLDoc.CreateAttribute("ReportingDBQueryUserid")	' v9.1
			lzAttr.Value = mzReportingDbInfo.DBQueryUserid
			lzCimeraDbNode.Attributes.Append(lzAttr)

			lzAttr = rzXMLDoc.CreateAttribute("ReportingDBQueryPassword")	' v9.1
			lzAttr.Value = mzReportingDbInfo.DBQueryPassword
			lzCimeraDbNode.Attributes.Append(lzAttr)

			lzAttr = rzXMLDoc.CreateAttribute("ReportingDbDBType")
			lzAttr.Value = mzReportingDbInfo.DBType.ToString
			lzCimeraDbNode.Attributes.Append(lzAttr)

			lzAttr = rzXMLDoc.CreateAttribute("ReportingDbConnectionType")
			lzAttr.Value = mzReportingDbInfo.ConnectionType.ToString
			lzCimeraDbNode.Attributes.Append(lzAttr)
		End If

		lzAttr = rzXMLDoc.CreateAttribute("Description")	' v6.0
		lzAttr.Value = mstrDescription
		lzCimeraDbNode.Attributes.Append(lzAttr)

		lzAttr = rzXMLDoc.CreateAttribute("WebUrl") ' v4.3
		lzAttr.Value = mstrWebUrl
		lzCimeraDbNode.Attributes.Append(lzAttr)

		Return lzCimeraDbNode
	End Function

	''' <summary>
	''' Rebuilds from the "BASE" string stored by GetObjectData by parsing it into a
	''' SerializedObject and delegating to that constructor.
	''' </summary>
	Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
		Me.New(New SerializedObject(info.GetString("BASE")))
	End Sub

	Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

		' The whole object is stored as one string value, so format changes fall to
		' SerializeObject and the SerializedObject constructor.
		info.AddValue("BASE", Me.SerializeObject().ToString, GetType(String))

	End Sub

	''' <summary>
	''' Positions 0 to 12 follow the argument order of SerializeObject after its first two
	''' arguments. That order differs from the field declarations: 3 is ItemLibrary, while
	''' PluginsMasterDir is 8.
	''' </summary>
	Public Sub New(ByVal rzSO As SerializedObject)
		mstrDBID = rzSO.GetString(0)
		mzMainDbInfo = New DbInfo(rzSO.GetSO(1))
		mzMainDbInfo.SetCimeraDb(Me)
		' Position 2 is null when SerializeObject was given a Nothing reporting DbInfo.
		If Not rzSO.IsNull(2) Then
			mzReportingDbInfo = New DbInfo(rzSO.GetSO(2))
			mzReportingDbInfo.SetCimeraDb(Me)
		End If

		mstrItemLibrary = rzSO.GetString(3)
		mstrSchedulerUserID = rzSO.GetString(4)
		' Booleans come back as strings and are converted with CBool, so their stored text must be
		' a form CBool accepts.
		mblnEnabled = CBool(rzSO.GetString(5))
		mblnIndexEnabled = CBool(rzSO.GetString(6))
		mstrIndexDir = rzSO.GetString(7)
		mstrPluginsMasterDir = rzSO.GetString(8)
		mstrDescription = rzSO.GetString(9)
		mzWorkingCalendar = New WorkingCalendar(rzSO.GetSO(10))
		mblnReportingDbEnabled = CBool(rzSO.GetString(11))
		mstrWebUrl = rzSO.GetString(12)
	End Sub

	Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
		' The values after the type name and Nothing become positions 0 to 12 read by the
		' SerializedObject constructor. Reordering here means reordering there too.
		Return New SerializedObject(Me.GetType.Name, Nothing, mstrDBID, mzMainDbInfo, mzReportingDbInfo, mstrItemLibrary, mstrSchedulerUserID, mblnEnabled, mblnIndexEnabled, mstrIndexDir, mstrPluginsMasterDir, mstrDescription, mzWorkingCalendar, mblnReportingDbEnabled, mstrWebUrl)
	End Function

	Public Overrides Function ToString() As String
		Return mstrDBID
	End Function

	Public ReadOnly Property DBID() As String
		Get
			Return mstrDBID
		End Get
	End Property

	Public ReadOnly Property MainDb() As DbInfo
		Get
			Return mzMainDbInfo
		End Get
	End Property

	Public ReadOnly Property ReportingDb() As DbInfo
		Get
			Return mzReportingDbInfo
		End Get
	End Property

	Public ReadOnly Property PluginsMasterDir() As String
		Get
			Return mstrPluginsMasterDir
		End Get
	End Property

	''' <summary>
	''' An empty or Nothing setting falls back to a folder under the database's default path.
	''' For DBID "PROD" that is CommonApplicationData\ZalvaRen\Cimera\Server\PROD\PlugIns.
	''' PluginsMasterDir returns the raw setting instead.
	''' </summary>
	Public Function GetPluginsMasterDir() As String
		Dim lstrDir As String = mstrPluginsMasterDir
		If lstrDir = "" Then
			lstrDir = GetDefaultDBPath() + "\PlugIns"
		End If
		Return lstrDir
	End Function

	Public ReadOnly Property ItemLibrary() As String
		Get
			Return mstrItemLibrary
		End Get
	End Property

	''' <summary>
	''' Same fallback rule as GetPluginsMasterDir. For DBID "PROD" with no setting, it gives the
	''' default path ending in "\PROD\Item Library".
	''' </summary>
	Public Function GetItemLibrary() As String
		Dim lstrDir As String = mstrItemLibrary
		' In Visual Basic, comparing Nothing with "" gives equal, so a Nothing setting also takes
		' the default.
		If lstrDir = "" Then
			lstrDir = GetDefaultDBPath() + "\Item Library"
		End If
		Return lstrDir
	End Function

	Public ReadOnly Property SchedulerUserID() As String
		Get
			Return mstrSchedulerUserID
		End Get
	End Property

	''' <summary>
	''' The only setter on the class; a change shows up in later ToXML and SerializeObject output.
	''' </summary>
	Public Property IsEnabled() As Boolean
		Get
			Return mblnEnabled
		End Get
		Set(ByVal value As Boolean)
			mblnEnabled = value
		End Set
	End Property

	Public ReadOnly Property IsIndexed() As Boolean
		Get
			Return mblnIndexEnabled
		End Get
	End Property

	Public ReadOnly Property IndexDir() As String
		Get
			Return mstrIndexDir
		End Get
	End Property

	''' <summary>
	''' An empty or Nothing IndexDir resolves to the "Index" folder under the default database path.
	''' </summary>
	Public Function GetIndexDir() As String
		Dim lstrDir As String = mstrIndexDir
		If lstrDir = "" Then
			lstrDir = GetDefaultDBPath() + "\Index"
		End If
		Return lstrDir
	End Function

	''' <summary>
	''' Builds on the resolved folder, so with no IndexDir set and DBID "PROD" the result ends in
	''' "\PROD\Index\text".
	''' </summary>
	Public Function GetIndexTextDir() As String
		Return System.IO.Path.Combine(GetIndexDir, "text")
	End Function

	Public ReadOnly Property Description() As String
		Get
			Return mstrDescription
		End Get
	End Property

	' v9.0 Begin
	Public ReadOnly Property WorkingCalendar() As WorkingCalendar
		Get
			Return mzWorkingCalendar
		End Get
	End Property
	' v9.0 End

	' v9.1.0.1 Begin
	Public ReadOnly Property IsReportingDbEnabled() As Boolean
		Get
			Return mblnReportingDbEnabled
		End Get
	End Property
	' v9.1.0.1 End

	' v4.3.0.0 Begin
	Public ReadOnly Property WebUrl() As String
		Get
			Return mstrWebUrl
		End Get
	End Property
	' v4.3.0.0 End

	' v6.0 Begin
	Private Function GetDefaultDBPath() As String
		' The DBID is used as given as the last folder name, joined with literal backslashes to
		' the common application data folder.
		Return Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\ZalvaRen\Cimera\Server\" + mstrDBID
	End Function
	' v6.0 End

	Public Overloads Function Equals(ByVal other As CimeraDb) As Boolean Implements IEquatable(Of CimeraDb).Equals
		' Compares raw settings, not resolved folders, so an empty PluginsMasterDir and an
		' explicit default path compare unequal. String comparison uses Visual Basic's <>, under
		' which Nothing and "" count as equal.
		If other Is Nothing Then Return False

		If Me.DBID <> other.DBID Then Return False

		If Me.PluginsMasterDir <> other.PluginsMasterDir Then Return False

		If Me.ItemLibrary <> other.ItemLibrary Then Return False

		If Me.SchedulerUserID <> other.SchedulerUserID Then Return False

		If Me.IsEnabled <> other.IsEnabled Then Return False

		If Me.IsIndexed <> other.IsIndexed Then Return False

		If Me.IndexDir <> other.IndexDir Then Return False

		If Me.Description <> other.Description Then Return False

		If Me.IsReportingDbEnabled <> other.IsReportingDbEnabled Then Return False

		If Me.WebUrl <> other.WebUrl Then Return False

		' The calendar and both DbInfo objects are first checked for Nothing on each side, then
		' compared with their own Equals.
		If Me.WorkingCalendar Is Nothing Then
			If other.WorkingCalendar IsNot Nothing Then Return False
		Else
			If other.WorkingCalendar Is Nothing Then Return False
			If Not Me.WorkingCalendar.Equals(other.WorkingCalendar) Then Return False
		End If

		If Me.MainDb Is Nothing Then
			If other.MainDb IsNot Nothing Then Return False
		Else
			If other.MainDb Is Nothing Then Return False
			If Not Me.MainDb.Equals(other.MainDb) Then Return False
		End If

		' Two databases with no reporting DbInfo are equal on this point; one with and one without
		' are not.
		If Me.ReportingDb Is Nothing Then
			If other.ReportingDb IsNot Nothing Then Return False
		Else
			If other.ReportingDb Is Nothing Then Return False
			If Not Me.ReportingDb.Equals(other.ReportingDb) Then Return False
		End If

		Return True

	End Function
End Class

''' <summary>
''' Holds CimeraObject items in a KeyedCollectionBase, using each item's ObjectID as the key.
''' </summary>
Public Class CimeraObjects
	Inherits KeyedCollectionBase

	Public Sub New()
	End Sub

	Public Sub New(ByVal rzCimeraObjects As CimeraObjects)
		MyBase.New(rzCimeraObjects)
	End Sub

	Public Sub Add(ByVal rzCimeraObject As CimeraObject)
		' The key always comes from ObjectID, so lookups through Item(String) use the same ID.
		Call Me.AddItem(rzCimeraObject, rzCimeraObject.ObjectID)
	End Sub

	Public Sub AddIfNotPresent(ByVal rzCimeraObject As CimeraObject)
		' When the ID is already present, the existing item is kept and the new one is dropped.
		If Not Me.Exists(rzCimeraObject.ObjectID) Then
			Call Me.AddItem(rzCimeraObject, rzCimeraObject.ObjectID)
		End If
	End Sub

	''' <summary>
	''' Removing any existing entry first ensures the new object is added under the same ID without
	''' a second entry for that key.
	''' </summary>
	Public Sub AddOrUpdate(ByVal rzCimeraObject As CimeraObject)
		Dim lstrID As String = rzCimeraObject.ObjectID
		If Exists(lstrID) Then
			Remove(lstrID)
		End If
		Call Me.AddItem(rzCimeraObject, lstrID)
	End Sub

	''' <summary>
	''' One header line, one line per item, then the count. For example, two items give four lines
	''' ending with "Count: 2".
	''' </summary>
	Public Overloads Overrides Function ToString() As String
		Dim lzSb As System.Text.StringBuilder = New System.Text.StringBuilder()
		lzSb.Append("CimeraObjects:" & vbCrLf)
		For Each lzObject As CimeraObject In Me
			lzSb.Append(lzObject.ToString + vbCrLf)
		Next
		lzSb.Append("Count: " & Me.Count & vbCrLf)
		Return lzSb.ToString
	End Function

	Public Overloads Function ToString(ByVal rzCache As CacheBase) As String
		' Builds the plain text first, then lets the cache resolve the object references in it.
		Return rzCache.ResolveObjectReferences(ToString)
	End Function

	Default Public Overloads ReadOnly Property Item(ByVal rstrObjID As String) As CimeraObject
		Get
			' The cast assumes only CimeraObject items were stored, which the Add methods here
			' ensure.
			Return CType(MyBase.Item(rstrObjID), CimeraObject)
		End Get
	End Property

	Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As CimeraObject
		Get
			Return CType(MyBase.Item(rintIndex), CimeraObject)
		End Get
	End Property
End Class
