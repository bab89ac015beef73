Option Explicit On
Option Strict On

''' <summary>
''' An external data source definition. It is written three ways (SerializationInfo,
''' SerializedObject and XML), and each reader must stay in step with its writer.
''' </summary>
<Serializable()> Public Class ExternalDataSource
  Inherits CimeraObject
  Implements ICimeraSerializableXML

#Region " Properties "
  Private mstrObjID As String
  Private mstrName As String
  Private mstrDesc As String
  Private meType As DataSourceType
  Private mstrConnectionString As String
  Private mstrSQL As String
  Private mstrTypeObjID As String
  Private meOptions As ReconcileOptions
  Private mzLastSuccessfulRunUTC As CimeraDateTime
  Private mintTimeZoneIndex As Integer
  Private mintUpdateLevel As Integer

  Public Const OBJECTID_PREFIX As String = "EXT"
#End Region ' Properties

#Region " DataSourceType "
  Public Enum DataSourceType
    ODBC = 0
    OLEDB = 1
    SQL = 2
  End Enum
#End Region


#Region " ReconcileOptions "
  ''' <summary>
  ''' A flags enum, so the options can be combined; a value of 3 means both add and delete.
  ''' </summary>
  <Flags()> Public Enum ReconcileOptions
    eAddIfNotPresent = 1
    eDeleteIfNotPresent = 2
  End Enum
#End Region

#Region " Create "
  Public Sub New(ByVal rstrObjID As String, ByVal rstrName As String, ByVal rstrDesc As String, ByVal reType As DataSourceType, ByVal rstrConnectionString As String, ByVal rstrSQL As String, ByVal rstrTypeObjID As String, ByVal reOptions As ReconcileOptions, ByVal rzLastSuccessfulRunUTC As CimeraDateTime, ByVal rintTimeZoneIndex As Integer, ByVal rintUpdateLevel As Integer)
    ' Both IDs are upper-cased, so a Nothing ID or item type throws a NullReferenceException
    ' here.
    mstrObjID = rstrObjID.ToUpper
    mstrName = rstrName
    mstrDesc = rstrDesc
    meType = reType
    mstrConnectionString = rstrConnectionString
    mstrSQL = rstrSQL
    mstrTypeObjID = rstrTypeObjID.ToUpper
    meOptions = reOptions
    mzLastSuccessfulRunUTC = rzLastSuccessfulRunUTC
    mintTimeZoneIndex = rintTimeZoneIndex
    mintUpdateLevel = rintUpdateLevel
  End Sub
#End Region

#Region " Serialize/Deserialize "
  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    ' Rebuilds from the serialized string kept under the "BASE" entry, using the same index
    ' layout as SerializeObject.
    Me.New(New SerializedObject(info.GetString("BASE")))
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    ' Indexes 0 to 10 must match the array order in SerializeObject. The IDs are taken as
    ' stored, without upper-casing.
    mstrObjID = rzSO.GetString(0)
    mstrName = rzSO.GetString(1)
    mstrDesc = rzSO.GetString(2)
    ' Enums are stored as their numbers. CType does not check the range, so an unknown number
    ' gives an undefined enum value rather than an error.
    meType = CType(CInt(rzSO.GetString(3)), DataSourceType)
    mstrConnectionString = rzSO.GetString(4)
    mstrSQL = rzSO.GetString(5)
    mstrTypeObjID = rzSO.GetString(6)
    meOptions = CType(CInt(rzSO.GetString(7)), ExternalDataSource.ReconcileOptions)
    ' The last run is rebuilt from its ToString form, as written by SerializeObject.
    mzLastSuccessfulRunUTC = New CimeraDateTime(rzSO.GetString(8))
    mintTimeZoneIndex = CInt(rzSO.GetString(9))
    mintUpdateLevel = CInt(rzSO.GetString(10))
  End Sub

  Public Overrides Function SerializeObject() As SerializedObject
    Return New SerializedObject(Me.GetType.Name, Nothing, _
               New Object() {mstrObjID, mstrName, mstrDesc, meType, _
               mstrConnectionString, mstrSQL, mstrTypeObjID, _
               meOptions, mzLastSuccessfulRunUTC.ToString, _
               mintTimeZoneIndex, mintUpdateLevel})
  End Function
#End Region ' Serialize/Deserialize

#Region " XMLSerialize/Deserialize "
  Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
    ' Unlike the SerializedObject path, the XML path upper-cases both IDs on reading.
    mstrObjID = rzXMLSerializedObject.GetValue("ObjectID").ToUpper
    mstrName = rzXMLSerializedObject.GetValue("Name")
    mstrDesc = rzXMLSerializedObject.GetValue("Description")
    meType = CType(CInt(rzXMLSerializedObject.GetValue("Type")), DataSourceType)
    mstrConnectionString = rzXMLSerializedObject.GetValue("ConnectionString")
    mstrSQL = rzXMLSerializedObject.GetValue("SQL")
    mstrTypeObjID = rzXMLSerializedObject.GetValue("ItemType").ToUpper
    meOptions = CType(CInt(rzXMLSerializedObject.GetValue("Options")), ExternalDataSource.ReconcileOptions)
    mzLastSuccessfulRunUTC = New CimeraDateTime(rzXMLSerializedObject.GetValue("LastSuccessfulRun"))
    mintTimeZoneIndex = CInt(rzXMLSerializedObject.GetValue("TimeZoneIndex"))
    mintUpdateLevel = CInt(rzXMLSerializedObject.GetValue("UpdateLevel"))
  End Sub

  Public Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
    ' Enums are written as integer text so that the CInt reads in the XML constructor accept
    ' them. Each element name here must match a GetValue key there.
    Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, _
             New System.Xml.XmlNode() {rzXMLSerializer.CreateNode("ObjectID", mstrObjID), _
                                     rzXMLSerializer.CreateNode("Name", mstrName), _
                                     rzXMLSerializer.CreateNode("Description", mstrDesc), _
                                     rzXMLSerializer.CreateNode("Type", CStr(CInt(meType))), _
                                     rzXMLSerializer.CreateNode("ConnectionString", mstrConnectionString), _
                                     rzXMLSerializer.CreateNode("SQL", mstrSQL), _
                                     rzXMLSerializer.CreateNode("ItemType", mstrTypeObjID), _
                                     rzXMLSerializer.CreateNode("Options", CStr(CInt(meOptions))), _
                                     rzXMLSerializer.CreateNode("LastSuccessfulRun", mzLastSuccessfulRunUTC.ToString), _
                                     rzXMLSerializer.CreateNode("TimeZoneIndex", CStr(mintTimeZoneIndex)), _
                                     rzXMLSerializer.CreateNode("UpdateLevel", CStr(mintUpdateLevel))})
  End Function


#End Region ' XMLSerialize/Deserialize

#Region " GetAuditDetailsFor.... "
  ''' <summary>
  ''' Records each audited field with an empty old value. Description is left out when empty, and
  ''' the data source type is recorded by its number (0 ODBC, 1 OLEDB, 2 SQL).
  ''' </summary>
  Public Function GetAuditDetailsForCreate() As FieldActionsList
    Dim lzFieldActionsList As FieldActionsList

    lzFieldActionsList = New FieldActionsList
    lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Name", "", Name))
    If Description <> "" Then
      lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Description", "", Description))
    End If
    lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Item Type", "", ItemType))
    lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Data Source Type", "", CStr(CInt(Type))))
    lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Connection String", "", ConnectionString))
    lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "SQL", "", SQL))
    lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Time Zone", "", CimeraTimeZone.GetTimeZone(TimeZoneIndex).WindowsName))

    Return lzFieldActionsList

  End Function


  Public Function GetAuditDetailsForDelete() As FieldActionsList
    Dim lzFieldActionsList As FieldActionsList

    lzFieldActionsList = New FieldActionsList
    lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Name", Name, ""))
    If Description <> "" Then
      lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Description", Description, ""))
    End If
    lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Item Type", ItemType, ""))
    lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Data Source Type", CStr(CInt(Type)), ""))
    lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Connection String", ConnectionString, ""))
    lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "SQL", SQL, ""))
    lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Time Zone", CimeraTimeZone.GetTimeZone(TimeZoneIndex).WindowsName, ""))
    ' A last run whose UTC value equals the default Date is treated as never run and left out of
    ' the audit.
    If LastSuccessfulRunUTC.ToDateAndTime(CimeraDateTime.TimeZoneMode.eUTC) <> Nothing Then
      lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Last Successful Run", LastSuccessfulRunUTC.ToString(), ""))
    End If

    Return lzFieldActionsList

  End Function


  Public Function GetAuditDetailsForUpdate(ByVal rzOriginalDataSource As ExternalDataSource) As FieldActionsList
    Dim lzFieldActionsList As FieldActionsList

    lzFieldActionsList = New FieldActionsList
    If rzOriginalDataSource.Name <> Name Then
      lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Name", rzOriginalDataSource.Name, Name))
    End If
    If rzOriginalDataSource.Description <> Description Then
      lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Description", rzOriginalDataSource.Description, Description))
    End If
    If rzOriginalDataSource.ItemType <> ItemType Then
      lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Item Type", rzOriginalDataSource.ItemType, ItemType))
    End If
    If rzOriginalDataSource.Type <> Type Then
      lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Data Source Type", CStr(CInt(rzOriginalDataSource.Type)), CStr(CInt(Type))))
    End If
    If rzOriginalDataSource.Options <> Options Then
      lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Reconcile Options", CStr(CInt(rzOriginalDataSource.Options)), CStr(CInt(Options))))
    End If
    If rzOriginalDataSource.ConnectionString <> ConnectionString Then
      lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Connection String", rzOriginalDataSource.ConnectionString, ConnectionString))
    End If
    If rzOriginalDataSource.SQL <> SQL Then
      lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "SQL", rzOriginalDataSource.SQL, SQL))
    End If
    If rzOriginalDataSource.TimeZoneIndex <> TimeZoneIndex Then
      lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Time Zone", CimeraTimeZone.GetTimeZone(rzOriginalDataSource.TimeZoneIndex).WindowsName, CimeraTimeZone.GetTimeZone(TimeZoneIndex).WindowsName))
    End If
    ' Last runs are compared by their text form, so two values that print the same count as
    ' unchanged.
    If rzOriginalDataSource.LastSuccessfulRunUTC.ToString() <> LastSuccessfulRunUTC.ToString() Then
      lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Last Successful Run", rzOriginalDataSource.LastSuccessfulRunUTC.ToString(), LastSuccessfulRunUTC.ToString()))
    End If

    Return lzFieldActionsList

  End Function

  ''' <summary>
  ''' Returns True when any compared property differs. UpdateLevel is not compared.
  ''' </summary>
  Public Function IsChanged(ByVal rzOriginalDataSource As ExternalDataSource) As Boolean
    If Name <> rzOriginalDataSource.Name _
       OrElse Description <> rzOriginalDataSource.Description _
       OrElse ItemType <> rzOriginalDataSource.ItemType _
       OrElse Options <> rzOriginalDataSource.Options _
       OrElse Type <> rzOriginalDataSource.Type _
       OrElse ConnectionString <> rzOriginalDataSource.ConnectionString _
       OrElse SQL <> rzOriginalDataSource.SQL _
       OrElse LastSuccessfulRunUTC.ToString() <> rzOriginalDataSource.LastSuccessfulRunUTC.ToString() _
       OrElse TimeZoneIndex <> rzOriginalDataSource.TimeZoneIndex Then
      Return True
    End If

    Return False
  End Function

#End Region

  Public Overrides Function ToString() As String
    Return mstrName
  End Function


#Region " Properties "
  Public Overrides ReadOnly Property ObjectID() As String
    Get
      Return mstrObjID
    End Get
  End Property

  Public Sub SetObjectID(ByVal rstrObjID As String)
    mstrObjID = rstrObjID.ToUpper
  End Sub

  Public ReadOnly Property Name() As String
    Get
      Return mstrName
    End Get
  End Property

  Public ReadOnly Property Description() As String
    Get
      Return mstrDesc
    End Get
  End Property

  Public ReadOnly Property Type() As DataSourceType
    Get
      Return meType
    End Get
  End Property

  Public ReadOnly Property ConnectionString() As String
    Get
      Return mstrConnectionString
    End Get
  End Property

  Public ReadOnly Property SQL() As String
    Get
      Return mstrSQL
    End Get
  End Property

  Public ReadOnly Property ItemType() As String
    Get
      Return mstrTypeObjID
    End Get
  End Property

  Public ReadOnly Property Options() As ReconcileOptions
    Get
      Return meOptions
    End Get
  End Property

  Public ReadOnly Property LastSuccessfulRunUTC() As CimeraDateTime
    Get
      Return mzLastSuccessfulRunUTC
    End Get
  End Property

  Public ReadOnly Property TimeZoneIndex() As Integer
    Get
      Return mintTimeZoneIndex
    End Get
  End Property

  Public Property UpdateLevel() As Integer
    Get
      Return mintUpdateLevel
    End Get
    Set(ByVal value As Integer)
      mintUpdateLevel = value
    End Set
  End Property
#End Region ' Properties

  ' Return our Sql updated so that all default language
  '   placeholders get replaced by their actual values.
  Public Function GetResolvedSql() As String

    ' Uses this source's own SQL, last run and time zone.
    Return GetResolvedSql(SQL, LastSuccessfulRunUTC, TimeZoneIndex)

  End Function

  ''' <summary>
  ''' Removes SQL comments, then fills the [LastRun...] and [Now...] placeholders with parts of
  ''' the last run and the current time. Both times are shifted into the given time zone and moved
  ''' 10 minutes earlier.
  ''' </summary>
  Public Shared Function GetResolvedSql(ByVal rSql As String, _
                                        ByVal rLastSuccessfulRunUTC As CimeraDateTime, _
                                        ByVal rTimeZoneIndex As Integer) As String

    Dim lstrRetSql As String
    Dim lstrLast As String
    Dim lzDictPlaceholderAndValues As Dictionary(Of String, String)
    Dim lzPlaceholder As String
    Dim lstrNow As String
    Dim lzDateTime As Date

    '   Strip the SQL comments ("--" and "/* */") so that
    '   placeholders inside them are not processed; only the
    '   text outside comments is kept.
    lstrRetSql = RemoveSqlComments(rSql)

    '   Obtain our actual today as well as the values we will 
    '   use to replace the default language placeholders.

    '   Lets subtract 10 minutes from the last successful run
    '   to try to prevent possible problems caused by time differences
    '   between cimera-server and the server on which the database
    '   is running.
    lstrLast = "1800-01-01 00:00"
    ' With no last run, the fixed "1800-01-01 00:00" is used. That gives [LastRunCCYY] 1800,
    ' [LastRunYY] 00, [LastRunMonth] 01, [LastRunDay] 01, [LastRunTime] 00:00, and 00 for
    ' [LastRunHour] and [LastRunMinute].
    If rLastSuccessfulRunUTC.IsNotNull Then
      ' Converted into the source's time zone, so the placeholders follow that zone's local time
      ' rather than UTC.
      lzDateTime = rLastSuccessfulRunUTC.ToDateAndTime(rTimeZoneIndex)
      lzDateTime = lzDateTime.AddMinutes(-10)
      lstrLast = lzDateTime.ToString("yyyy-MM-dd HH:mm")
    End If
    lzDictPlaceholderAndValues = New Dictionary(Of String, String)
    ' These offsets assume the 16-character "yyyy-MM-dd HH:mm" layout: year 0-3, month 5-6, day
    ' 8-9, time 11-15. Changing the format string means changing every Substring here and below.
    lzDictPlaceholderAndValues.Add("[LastRunCCYY]", lstrLast.Substring(0, 4))
    lzDictPlaceholderAndValues.Add("[LastRunYY]", lstrLast.Substring(2, 2))
    lzDictPlaceholderAndValues.Add("[LastRunMonth]", lstrLast.Substring(5, 2))
    lzDictPlaceholderAndValues.Add("[LastRunDay]", lstrLast.Substring(8, 2))
    lzDictPlaceholderAndValues.Add("[LastRunTime]", lstrLast.Substring(11, 5))
    lzDictPlaceholderAndValues.Add("[LastRunHour]", lstrLast.Substring(11, 2))
    lzDictPlaceholderAndValues.Add("[LastRunMinute]", lstrLast.Substring(14, 2))

    '   Lets subtract 10 minutes from the "Now" time
    '   to try to prevent possible problems caused by time differences
    '   between cimera-server and the server on which the database
    '   is running.
    lzDateTime = New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.eLocal).ToDateAndTime(rTimeZoneIndex)
    ' Uses the same 10-minute margin as the last run, so a query bounded by [Now...] stops
    ' slightly before the actual current time.
    lzDateTime = lzDateTime.AddMinutes(-10)
    lstrNow = lzDateTime.ToString("yyyy-MM-dd HH:mm")

    lzDictPlaceholderAndValues.Add("[NowCCYY]", lstrNow.Substring(0, 4))
    lzDictPlaceholderAndValues.Add("[NowYY]", lstrNow.Substring(2, 2))
    lzDictPlaceholderAndValues.Add("[NowMonth]", lstrNow.Substring(5, 2))
    lzDictPlaceholderAndValues.Add("[NowDay]", lstrNow.Substring(8, 2))
    lzDictPlaceholderAndValues.Add("[NowTime]", lstrNow.Substring(11, 5))
    lzDictPlaceholderAndValues.Add("[NowHour]", lstrNow.Substring(11, 2))
    lzDictPlaceholderAndValues.Add("[NowMinute]", lstrNow.Substring(14, 2))

    '   Now, go through all of the default language placeholders, and
    '   replace any occurrences with the actual values.
    For Each lzPlaceholder In lzDictPlaceholderAndValues.Keys

      ' Matching ignores case, so [nowday] is replaced as well as [NowDay]. The order of
      ' replacement does not matter, because the bracketed names do not overlap and no value
      ' contains brackets.
      If lstrRetSql.Contains(lzPlaceholder, StringComparison.OrdinalIgnoreCase) Then
        lstrRetSql = lstrRetSql.Replace(lzPlaceholder,
                                        lzDictPlaceholderAndValues(lzPlaceholder),
                                        StringComparison.OrdinalIgnoreCase)
      End If
    Next

    Return lstrRetSql

  End Function

  Public Shared Function RemoveSqlComments(ByVal rSql As String) As String

    Dim lstrText As New System.Text.StringBuilder
    '   Assume we are not within quotes.
    Dim lblnInQuote As Boolean = False
    '   Assume we are not within a comment
    Dim lblnInComment As Boolean = False
    '   Assume we are not within a block comment.
    Dim lblnInBlockComment As Boolean = False
    '   Loop through the text character by character
    '   looking for quotes and comments, copying over only
    '   the text not inside comments, and being mindful of
    '   the fact when we are in quotes.
    Dim lstrWorkSql As String = rSql & " " ' Add a space so we can check the last char.
    ' The space appended above lets Substring(lintIndex, 2) read two characters at every
    ' original position. The loop stops before that space, so it never reaches the output.
    For lintIndex As Integer = 0 To lstrWorkSql.Length - 2 ' Minus 2, because if the last char is a single dash, it doesn't need to be checked because it can't be the beginning of a comment.
      '   A line break ends a single line comment.
      If lstrWorkSql.Substring(lintIndex, 2) = vbCrLf OrElse lstrWorkSql.Substring(lintIndex, 1) = vbLf Then
        ' A CR LF pair or a bare LF ends a line comment. The line break itself is then
        ' copied, so line breaks survive.
        lblnInComment = False
      End If
      If Not lblnInComment Then
        If lblnInBlockComment Then
          '   Check if this is the end of the block comment.
          If lstrWorkSql.Substring(lintIndex, 2) = "*/" Then
            lblnInBlockComment = False
            lintIndex += 1 ' Move past the terminating slash.
          End If
        Else
          If lblnInQuote Then
            '   Check if this is the end of the quote.
            If lstrWorkSql.Substring(lintIndex, 1) = "'" Then
              ' A doubled quote closes and at once reopens the quote. So in 'it''s -- x' the
              ' text stays quoted and the dashes are kept.
              lblnInQuote = False
            End If
          Else
            '   Check if this is the start of a single line comment.
            If lstrWorkSql.Substring(lintIndex, 2) = "--" Then
              lblnInComment = True
              ' The dashes are not copied, and everything up to the next line break is dropped. An
              ' unclosed block comment likewise drops the rest of the text.
              lintIndex += 1 ' Move past the second dash.
              Continue For ' Back to the For statement
            End If
            '   Check if this is the start of a block comment.
            If lstrWorkSql.Substring(lintIndex, 2) = "/*" Then
              lblnInBlockComment = True
              lintIndex += 1 ' Move past the astrisk.
              Continue For ' Back to the For statement
            End If
            '   Check if this is the start of a quote.
            If lstrWorkSql.Substring(lintIndex, 1) = "'" Then
              lblnInQuote = True
            End If
          End If
          '   Add the current character to our output text since it is not
          '   part of any comment.
          lstrText.Append(lstrWorkSql.Substring(lintIndex, 1))
        End If
      End If
    Next

    Return lstrText.ToString

  End Function

End Class ' ExternalDataSource Class
