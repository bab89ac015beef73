Imports System.Runtime.Serialization
Imports System.Xml
Imports System.IO

''' -----------------------------------------------------------------------------
''' Class	 : DBInfo
''' -----------------------------------------------------------------------------
''' <summary>
''' A Database Object containing connection and descriptive information.
''' </summary>
''' -----------------------------------------------------------------------------
' The class is declared in DbInfo.vb; this file adds the members only it has. Members that
' DbInfo.vb also declares are built from there and left out here by #If False.
#If False Then
<Serializable()> _
Public Class DBInfo
    Implements ISerializable, ICimeraSerializable
#End If
Partial Public Class DbInfo


    ''' <summary>
    ''' The level GetSchemaLevel reports. It is fixed in the class and is not read from the file
    ''' or from serialized data.
    ''' </summary>
    Private Const mstrDBSchemaLevel As String = "5.2"

#If False Then
    Private mstrDBID As String
    Private meDBType As DBSystemType
    Private meConnectionType As DBConnectionType
    Private mblnUnicode As Boolean
    Private mstrConnectionString As String
    Private mstrOwner As String
#End If
    ''' <summary>
    ''' The id this file reads and writes is the name DbInfo.vb keeps.
    ''' </summary>
    Private Property mstrDBID As String
        Get
            Return mstrName
        End Get
        Set(value As String)
            mstrName = value
        End Set
    End Property
    Private mstrPluginsMasterDir As String
#If False Then
    Private mstrDBUpdateUser As String
    Private mstrDBUpdatePswd As String
    Private mstrDBQueryUser As String
    Private mstrDBQueryPswd As String
#End If
    Private mstrItemLibrary As String
    Private mstrSchedulerUserID As String
    Private mblnEnabled As Boolean
    Private mblnIndexed As Boolean
    Private mstrIndexDir As String
    Private mstrDescription As String
    Private mzWorkingCalendar As WorkingCalendar

    '********************************************
    'Constructors
    '********************************************
    Public Sub New(ByVal rstrDBID As String, _
                   ByVal reDBType As DBSystemType, _
                   ByVal reConnectionType As DBConnectionType, _
                   ByVal rblnUnicode As Boolean, _
                   ByVal rstrConnectionString As String, _
                   ByVal rstrOwner As String, _
                   ByVal rstrPluginsMasterDir As String, _
                   ByVal rstrDBUpdateUser As String, _
                   ByVal rstrDBUpdatePswd As String, _
                   ByVal rstrDBQueryUser As String, _
                   ByVal rstrDBQueryPswd As String, _
                   ByVal rstrItemLibrary As String, _
                   ByVal rstrSchedulerUserID As String, _
                   ByVal rblnEnabled As Boolean, _
                   ByVal rblnIndexed As Boolean, _
                   ByVal rstrIndexDir As String, _
                   ByVal rstrDescription As String, _
                   ByVal rzWorkingCalendar As WorkingCalendar)

        mstrDBID = rstrDBID
        meDBType = reDBType
        meConnectionType = reConnectionType
        mblnUnicode = rblnUnicode
        mstrConnectionString = rstrConnectionString
        mstrOwner = rstrOwner
        mstrPluginsMasterDir = rstrPluginsMasterDir
        mstrDBUpdateUser = rstrDBUpdateUser
        mstrDBUpdatePswd = rstrDBUpdatePswd
        mstrDBQueryUser = rstrDBQueryUser
        mstrDBQueryPswd = rstrDBQueryPswd
        mstrItemLibrary = rstrItemLibrary
        mstrSchedulerUserID = rstrSchedulerUserID
        mblnEnabled = rblnEnabled
        mblnIndexed = rblnIndexed
        mstrIndexDir = rstrIndexDir
        mstrDescription = rstrDescription
        mzWorkingCalendar = rzWorkingCalendar
    End Sub
    ''' <summary>
    ''' Builds an entry from one Database element. strCurAttName tracks the attribute being
    ''' read. Any failure, such as a missing attribute, an unknown enum name or a value CBool
    ''' rejects, is rethrown as DBInfoAttributeException naming that attribute.
    ''' </summary>
    Public Sub New(ByVal rzDBInfoNode As XmlNode)
        Dim strCurAttName As String = ""
        Dim strWorkingDays As String = ""
        Dim tmWorkingHoursStart As New CimeraTime
        Dim tmWorkingHoursEnd As New CimeraTime
        Dim strHolidays As String = ""

        Try
            strCurAttName = "ID"
            mstrDBID = rzDBInfoNode.Attributes(strCurAttName).Value
            strCurAttName = "DBType"
            ' Enum.Parse takes the names ToXML writes, such as "SQLSERVER", and is case
            ' sensitive.
            meDBType = CType([Enum].Parse(GetType(DBSystemType), rzDBInfoNode.Attributes(strCurAttName).Value), DBSystemType)
            strCurAttName = "ConnectionType"
            meConnectionType = CType([Enum].Parse(GetType(DBConnectionType), rzDBInfoNode.Attributes(strCurAttName).Value), DBConnectionType)
            strCurAttName = "Unicode"
            ' CBool accepts the "True"/"False" that ToXML writes. Other text throws and is
            ' reported under this attribute name.
            mblnUnicode = CBool(rzDBInfoNode.Attributes(strCurAttName).Value)
            strCurAttName = "ConnectionString"
            mstrConnectionString = rzDBInfoNode.Attributes(strCurAttName).Value
            strCurAttName = "Owner"
            mstrOwner = rzDBInfoNode.Attributes(strCurAttName).Value
            strCurAttName = "PluginsMasterDir"
            mstrPluginsMasterDir = rzDBInfoNode.Attributes(strCurAttName).Value
            strCurAttName = "UpdateUserid"
            ' If UpdateUserid is absent, Userid is accepted in its place. ToXML only writes
            ' UpdateUserid, so a saved file always takes the first branch.
            If Not rzDBInfoNode.Attributes(strCurAttName) Is Nothing Then
                mstrDBUpdateUser = rzDBInfoNode.Attributes(strCurAttName).Value
            Else
                ' The name is switched so that when both attributes are missing, the error
                ' names Userid.
                strCurAttName = "Userid"
                mstrDBUpdateUser = rzDBInfoNode.Attributes(strCurAttName).Value
            End If
            strCurAttName = "UpdatePassword"
            If Not rzDBInfoNode.Attributes(strCurAttName) Is Nothing Then
                mstrDBUpdatePswd = rzDBInfoNode.Attributes(strCurAttName).Value
            Else
                strCurAttName = "Password"
                mstrDBUpdatePswd = rzDBInfoNode.Attributes(strCurAttName).Value
            End If
            strCurAttName = "QueryUserid"
            mstrDBQueryUser = rzDBInfoNode.Attributes(strCurAttName).Value
            strCurAttName = "QueryPassword"
            mstrDBQueryPswd = rzDBInfoNode.Attributes(strCurAttName).Value
            strCurAttName = "ItemLibrary"
            mstrItemLibrary = rzDBInfoNode.Attributes(strCurAttName).Value
            strCurAttName = "SchedulerUserID"
            If rzDBInfoNode.Attributes(strCurAttName) Is Nothing Then
                ' Default used only when the attribute is absent. An empty value is kept as
                ' empty.
                mstrSchedulerUserID = "USR:$ADMIN"
            Else
                mstrSchedulerUserID = rzDBInfoNode.Attributes(strCurAttName).Value
            End If
            strCurAttName = "Enabled"
            mblnEnabled = CBool(rzDBInfoNode.Attributes(strCurAttName).Value)
            strCurAttName = "Indexed"
            mblnIndexed = CBool(rzDBInfoNode.Attributes(strCurAttName).Value)
            strCurAttName = "IndexDir"
            mstrIndexDir = rzDBInfoNode.Attributes(strCurAttName).Value
            strCurAttName = "Description"
            mstrDescription = rzDBInfoNode.Attributes(strCurAttName).Value

            'Create Working Calendar
            strCurAttName = "WorkingDays"
            ' WorkingDays controls the whole calendar. When it is present, WorkingHoursStart,
            ' WorkingHoursEnd and Holidays are required too. When it is absent, they are not
            ' read.
            If Not rzDBInfoNode.Attributes(strCurAttName) Is Nothing Then
                strWorkingDays = rzDBInfoNode.Attributes(strCurAttName).Value

                strCurAttName = "WorkingHoursStart"
                tmWorkingHoursStart = New CimeraTime(rzDBInfoNode.Attributes(strCurAttName).Value)
                strCurAttName = "WorkingHoursEnd"
                tmWorkingHoursEnd = New CimeraTime(rzDBInfoNode.Attributes(strCurAttName).Value)

                strCurAttName = "Holidays"
                strHolidays = rzDBInfoNode.Attributes(strCurAttName).Value
            End If
        Catch ex As Exception
            Throw New DBInfoAttributeException("Attribute '" & strCurAttName & "' was not found or has invalid format")
        End Try

        ' An empty WorkingDays gives the default calendar, the same as a missing attribute.
        If strWorkingDays = "" Then
            mzWorkingCalendar = New WorkingCalendar
        Else
            ' Calendar errors are wrapped separately because they come from the content of the
            ' values rather than from a missing attribute.
            Try
                mzWorkingCalendar = New WorkingCalendar(strWorkingDays, tmWorkingHoursStart, tmWorkingHoursEnd, strHolidays)
            Catch ex As Exception
                Throw New DBInfoAttributeException("Error processing Working Calendar attributes: " & ex.Message)
            End Try
        End If
    End Sub

    Public Function GetSchemaLevel() As SchemaLevel
        Return New SchemaLevel(mstrDBSchemaLevel)
    End Function
    ''' <summary>
    ''' Writes every field as an attribute, with enums by name and booleans as "True"/"False",
    ''' which is what the XmlNode constructor parses. It always writes UpdateUserid,
    ''' UpdatePassword and the four calendar attributes.
    ''' </summary>
    Public Function ToXML(ByVal rzXMLDoc As XmlDocument) As XmlNode
        Dim zDBElem As XmlElement
        Dim zAtt As XmlAttribute
        zDBElem = rzXMLDoc.CreateElement("Database")
        zAtt = rzXMLDoc.CreateAttribute("ID")
        zAtt.Value = mstrDBID
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("DBType")
        zAtt.Value = meDBType.ToString
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("ConnectionType")
        zAtt.Value = meConnectionType.ToString
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("Unicode")
        zAtt.Value = mblnUnicode.ToString
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("ConnectionString")
        zAtt.Value = mstrConnectionString
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("Owner")
        zAtt.Value = mstrOwner
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("PluginsMasterDir")
        zAtt.Value = mstrPluginsMasterDir
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("UpdateUserid")
        zAtt.Value = mstrDBUpdateUser
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("UpdatePassword")
        zAtt.Value = mstrDBUpdatePswd
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("QueryUserid")
        zAtt.Value = mstrDBQueryUser
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("QueryPassword")
        zAtt.Value = mstrDBQueryPswd
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("ItemLibrary")
        zAtt.Value = mstrItemLibrary
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("SchedulerUserID")
        zAtt.Value = mstrSchedulerUserID
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("Enabled")
        zAtt.Value = mblnEnabled.ToString
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("Indexed")
        zAtt.Value = mblnIndexed.ToString
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("IndexDir")
        zAtt.Value = mstrIndexDir
        zDBElem.Attributes.Append(zAtt)

        'Working Calendar Attributes
        zAtt = rzXMLDoc.CreateAttribute("WorkingDays")
        ' Requires a calendar. The XML and serialized constructors always create one. The
        ' field constructor stores whatever it is given.
        zAtt.Value = mzWorkingCalendar.WorkingDays
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("WorkingHoursStart")
        zAtt.Value = mzWorkingCalendar.WorkingHoursStart.ShortTime
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("WorkingHoursEnd")
        zAtt.Value = mzWorkingCalendar.WorkingHoursEnd.ShortTime
        zDBElem.Attributes.Append(zAtt)
        zAtt = rzXMLDoc.CreateAttribute("Holidays")
        zAtt.Value = mzWorkingCalendar.GetHolidaysList.ToString
        zDBElem.Attributes.Append(zAtt)

        zAtt = rzXMLDoc.CreateAttribute("Description")
        zAtt.Value = mstrDescription
        zDBElem.Attributes.Append(zAtt)
        Return zDBElem
    End Function

#If False Then
    ''' <summary>
    ''' The whole entry is stored as one string under "BASE", produced by SerializeObject.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("BASE", SerializeObject().ToString, GetType(String))
    End Sub
#End If

#If False Then
    ' This constructor is used for deserialization.
    Public Sub New(ByRef rzSerializedObject As SerializedObject)
        mstrDBID = rzSerializedObject.Values(0)
        ' Enums travel as integer codes. For example, SQLSERVER arrives as "1" for DBType but
        ' as "2" for ConnectionType.
        meDBType = CType(rzSerializedObject.Values(1), DBSystemType)
        meConnectionType = CType(rzSerializedObject.Values(2), DBConnectionType)
        mblnUnicode = CBool(rzSerializedObject.Values(3))
        mstrConnectionString = rzSerializedObject.Values(4)
        mstrOwner = rzSerializedObject.Values(5)
        mstrDBUpdateUser = ""
        mstrDBUpdatePswd = ""
        mstrDBQueryUser = rzSerializedObject.Values(6)
        mstrDBQueryPswd = rzSerializedObject.Values(7)
        mstrItemLibrary = rzSerializedObject.Values(8)
        mstrSchedulerUserID = rzSerializedObject.Values(9)
        mblnEnabled = CBool(rzSerializedObject.Values(10))
        mblnIndexed = CBool(rzSerializedObject.Values(11))
        mstrIndexDir = rzSerializedObject.Values(12)
        mstrPluginsMasterDir = rzSerializedObject.Values(13)
        mstrDescription = rzSerializedObject.Values(14)
        ' Slot 15 holds the calendar's own serialized text, which is rebuilt as a nested
        ' SerializedObject.
        mzWorkingCalendar = New WorkingCalendar(New SerializedObject(rzSerializedObject.Values(15)))
    End Sub
#End If

#If False Then
    ''' <summary>
    ''' Values are positional in 16 slots. A new field needs a new index here and the same index
    ''' in the SerializedObject constructor. Reordering slots changes how values sent by the
    ''' other side are read.
    ''' </summary>
    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Dim strClass As String = Me.GetType.Name
        Dim zSerializedObject As SerializedObject = Nothing

        ' Declares 16 elements, indexes 0 to 15.
        Dim strValues(15) As String
        strValues(0) = mstrDBID
        strValues(1) = CStr(CInt(meDBType))
        strValues(2) = CStr(CInt(meConnectionType))
        strValues(3) = CStr(mblnUnicode)
        strValues(4) = mstrConnectionString
        strValues(5) = mstrOwner
        strValues(6) = mstrDBQueryUser
        strValues(7) = mstrDBQueryPswd
        strValues(8) = mstrItemLibrary
        strValues(9) = mstrSchedulerUserID
        strValues(10) = mblnEnabled.ToString
        strValues(11) = mblnIndexed.ToString
        strValues(12) = mstrIndexDir
        strValues(13) = mstrPluginsMasterDir
        strValues(14) = mstrDescription
        strValues(15) = mzWorkingCalendar.SerializeObject.ToString

        Return New SerializedObject(strClass, zSerializedObject, strValues)
    End Function

    Public Function ToDetailString() As String
        ' DBType is shown as its number and ConnectionType by name, e.g. "Main (DBType=1,
        ' ConnectionType=OLEDB, ConnectionString=...)".
        Return mstrDBID & " (DBType=" & CStr(CInt(DBType)) & ", ConnectionType=" & ConnectionType.ToString & ", ConnectionString=" & ConnectionString & ")"
    End Function
#End If
    Public Overrides Function ToString() As String
        Return mstrDBID
    End Function

    '********************************************
    'Public Properties
    '********************************************
#If False Then
    Public Enum DBSystemType
        ''' <summary>
        ''' SerializeObject sends these numbers and the XML file stores the names. Changing a
        ''' number alters serialized entries, and renaming a member stops existing files from
        ''' loading.
        ''' </summary>
        JET = 0
        SQLSERVER = 1
        ORACLE = 2
    End Enum
    Public Enum DBConnectionType
        ''' <summary>
        ''' Same rule as DBSystemType. The numbers differ from it, so SQLSERVER is 1 there and 2
        ''' here.
        ''' </summary>
        ODBC = 0
        OLEDB = 1
        SQLSERVER = 2
        ORACLE = 3
    End Enum
#End If

    Public ReadOnly Property DBID() As String
        Get
            Return mstrDBID
        End Get
    End Property
#If False Then
    Public ReadOnly Property DBType() As DBSystemType
        Get
            Return meDBType
        End Get
    End Property
    Public ReadOnly Property ConnectionType() As DBConnectionType
        Get
            Return meConnectionType
        End Get
    End Property
    Public ReadOnly Property Unicode() As Boolean
        Get
            Return mblnUnicode
        End Get
    End Property
    Public ReadOnly Property ConnectionString() As String
        Get
            Return mstrConnectionString
        End Get
    End Property
    Public ReadOnly Property Owner() As String
        Get
            Return mstrOwner
        End Get
    End Property
#End If
    Public ReadOnly Property PluginsMasterDir() As String
        Get
            Return mstrPluginsMasterDir
        End Get
    End Property
    ''' <summary>
    ''' An empty setting falls back to the per-database default. For DBID "Main" this is
    ''' &lt;CommonApplicationData&gt;\ZalvaRen\Cimera\Server\Main\PlugIns.
    ''' </summary>
    Public Function GetPluginsMasterDir() As String
        Dim strPluginsMasterDir As String = mstrPluginsMasterDir
        If strPluginsMasterDir = "" Then
            strPluginsMasterDir = GetDefaultDBPath() & "\PlugIns"
        End If
        Return strPluginsMasterDir
    End Function
#If False Then
    Public ReadOnly Property DBUpdateUserid() As String
        Get
            Return mstrDBUpdateUser
        End Get
    End Property
    Public ReadOnly Property DBUpdatePassword() As String
        Get
            Return mstrDBUpdatePswd
        End Get
    End Property
    Public ReadOnly Property DBQueryUserid() As String
        Get
            Return mstrDBQueryUser
        End Get
    End Property
    Public ReadOnly Property DBQueryPassword() As String
        Get
            Return mstrDBQueryPswd
        End Get
    End Property
#End If
    Public ReadOnly Property ItemLibrary() As String
        Get
            Return mstrItemLibrary
        End Get
    End Property
    ''' <summary>
    ''' An empty setting falls back to "Item Library" under the per-database default folder.
    ''' </summary>
    Public Function GetItemLibrary() As String
        Dim strItemLibrary As String = mstrItemLibrary
        If strItemLibrary = "" Then
            strItemLibrary = GetDefaultDBPath() & "\Item Library"
        End If
        Return strItemLibrary
    End Function
    Public ReadOnly Property SchedulerUserID() As String
        Get
            Return mstrSchedulerUserID
        End Get
    End Property
    Public Property IsEnabled() As Boolean
        Get
            Return mblnEnabled
        End Get
        Set(ByVal Value As Boolean)
            mblnEnabled = Value
        End Set
    End Property
    Public ReadOnly Property IsIndexed() As Boolean
        Get
            Return mblnIndexed
        End Get
    End Property
    Public ReadOnly Property IndexDir() As String
        Get
            Return mstrIndexDir
        End Get
    End Property
    ''' <summary>
    ''' An empty setting falls back to "Index" under the per-database default folder.
    ''' </summary>
    Public Function GetIndexDir() As String
        Dim strIndexDir As String = mstrIndexDir
        If strIndexDir = "" Then
            strIndexDir = GetDefaultDBPath() & "\Index"
        End If
        Return strIndexDir
    End Function
    ''' <summary>
    ''' Always the "text" subfolder of the resolved index folder, so the default applies here
    ''' too.
    ''' </summary>
    Public Function GetIndexTextDir() As String
        Return Path.Combine(GetIndexDir(), "text")
    End Function
    Public ReadOnly Property Description() As String
        Get
            Return mstrDescription
        End Get
    End Property
    Public ReadOnly Property WorkingCalendar() As WorkingCalendar
        Get
            Return mzWorkingCalendar
        End Get
    End Property

    ''' <summary>
    ''' The DBID is appended as a folder name without change. For "Main" this gives
    ''' &lt;CommonApplicationData&gt;\ZalvaRen\Cimera\Server\Main.
    ''' </summary>
    Private Function GetDefaultDBPath() As String
        Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\ZalvaRen\Cimera\Server\" & mstrDBID
    End Function

#If False Then
    ''' <summary>
    ''' Owner "dbo" with table "Items" gives "dbo.Items". An empty owner leaves the name bare.
    ''' </summary>
    Public Function GetTableRef(ByVal rstrTableName As String) As String
        If mstrOwner <> "" Then
            Return mstrOwner & "." & rstrTableName
        Else
            Return rstrTableName
        End If
    End Function

    Public Function GetParmRef(ByVal rstrParmName As String) As String
        Select Case meConnectionType
            Case DBConnectionType.ODBC
                Return "@" & rstrParmName
            Case DBConnectionType.OLEDB
                Return "@" & rstrParmName
            Case DBConnectionType.ORACLE
                Return ":" & rstrParmName
            Case DBConnectionType.SQLSERVER
                Return "@" & rstrParmName
        End Select
    End Function

    ''' <summary>
    ''' Gives the "N" prefix for Unicode string literals, as in N'abc'. It applies only when
    ''' Unicode is set and the DB is SQL Server or Oracle. JET or a non-Unicode entry gives "".
    ''' </summary>
    Public Function GetUnicodeDelimeter() As String
        If mblnUnicode Then
            Select Case meDBType
                Case DBSystemType.SQLSERVER, DBSystemType.ORACLE
                    Return "N"
            End Select
        End If
        Return ""
    End Function
#End If

End Class

#Region "DB Attribute Exceptions"
#End Region
