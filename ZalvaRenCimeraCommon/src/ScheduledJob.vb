''' <summary>
''' Stores scheduled jobs in a collection keyed by object ID, where each job holds its schedule, run
''' state, notification lists and an update level. A job is built directly, from a positional
''' SerializedObject whose indexes 0 to 11 follow SerializeObject's argument order, or from named
''' XML nodes. The collection rebuilds every child as a ScheduledJob. SetNextRunDate feeds the
''' current NextRunDue through the job's Calendar to move it forward. The audit functions produce
''' field-by-field old/new lists for create, delete and update by comparing string forms, while
''' IsChanged gives a single Boolean for the same fields but compares calendars by their serialized
''' text.
''' </summary>
<Serializable()>
Public Class ScheduledJobCollection
    Inherits SerializableKeyedCollectionBase

    Public Sub New()
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Every child is read as a ScheduledJob, with no check of its class name.
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        Me.Add(New ScheduledJob(rzSO))
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    ''' <summary>
    ''' The key is the ObjectID at the time of adding. Calling SetObjectID later changes the job's
    ''' field but not this key.
    ''' </summary>
    Public Sub Add(ByVal rzJob As ScheduledJob)
        Me.AddItem(rzJob, rzJob.ObjectID)
    End Sub
    Public Sub AddReplace(ByVal rzJob As ScheduledJob)
        Me.AddReplaceItem(rzJob, rzJob.ObjectID)
    End Sub

    ''' <summary>
    ''' Both indexers cast the base item to ScheduledJob. The string overload looks up by the same
    ''' ObjectID key that Add uses.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As ScheduledJob
        Get
            Return CType(MyBase.Item(rintIndex), ScheduledJob)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal rstrObjID As String) As ScheduledJob
        Get
            Return CType(MyBase.Item(rstrObjID), ScheduledJob)
        End Get
    End Property

End Class
<Serializable()>
Public Class ScheduledJob
    Inherits CimeraObject
    Implements ICimeraSerializableXML
    ''' <summary>
    ''' Status is persisted as these integers, so the numbers must stay fixed. Active is only
    ''' another name for 0, so a stored 0 comes back as the same value whichever name is used.
    ''' </summary>
    Public Enum JobStatus
        ' Aliases are ordered so that ToString still returns the original member names under Mono.
        Active = Enabled
        Enabled = 0
        Disabled = 1
        DisabledAfterFailure = 2
    End Enum

    Private mstrObjID As String
    Private mstrName As String
    Private mstrDesc As String
    Private meStatus As JobStatus
    ''' <summary>
    ''' Both run dates round-trip as CimeraDateTime.ToString text, which the deserializing
    ''' constructors parse back.
    ''' </summary>
    Private mzLastRun As CimeraDateTime
    Private mzNextRunDue As CimeraDateTime
    Private mstrItemToRun As String
    Private mintHighestRC As Integer
    Private mzSuccessNotifyees As Strings
    Private mzFailureNotifyees As Strings
    Private mzCalendar As Calendar
    ''' <summary>
    ''' The one field with a public setter; it is persisted at index 11 and in the UpdateLevel node.
    ''' </summary>
    Private mintUpdateLevel As Integer

#Region "Creation"
    Public Sub New(ByVal rstrObjID As String, ByVal rstrName As String, ByVal rstrDesc As String, ByVal reStatus As JobStatus, ByVal rzLastRun As CimeraDateTime, _
                   ByVal rzNextRunDue As CimeraDateTime, ByVal rstrItemToRun As String, ByVal rintHighestRC As Integer, ByVal rzSuccessNotifyees As Strings, _
                   ByVal rzFailureNotifyees As Strings, ByVal rzCalendar As Calendar, ByVal rintUpdateLevel As Integer)
        ' IDs are upper-cased here, in SetObjectID and in the XML constructor, so a Nothing ID
        ' throws NullReferenceException.
        mstrObjID = rstrObjID.ToUpper
        mstrName = rstrName
        mstrDesc = rstrDesc
        meStatus = reStatus
        mzLastRun = rzLastRun
        mzNextRunDue = rzNextRunDue
        mstrItemToRun = rstrItemToRun
        mintHighestRC = rintHighestRC
        mzSuccessNotifyees = rzSuccessNotifyees
        mzFailureNotifyees = rzFailureNotifyees
        mzCalendar = rzCalendar
        mintUpdateLevel = rintUpdateLevel
    End Sub

#End Region

#Region "Serialization"

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Takes the "BASE" string from the SerializationInfo, wraps it in a SerializedObject and
        ' reuses the positional constructor.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        ' Indexes must line up with the argument order in SerializeObject. This path keeps the
        ' ID's stored case instead of upper-casing it.
        mstrObjID = rzSO.GetString(0)
        mstrName = rzSO.GetString(1)
        mstrDesc = rzSO.GetString(2)
        ' Numeric fields arrive as strings and are converted with CInt, which throws
        ' InvalidCastException on non-numeric text.
        meStatus = CType(CInt(rzSO.GetString(3)), JobStatus)
        mzLastRun = New CimeraDateTime(rzSO.GetString(4))
        mzNextRunDue = New CimeraDateTime(rzSO.GetString(5))
        mstrItemToRun = rzSO.GetString(6)
        mintHighestRC = CInt(rzSO.GetString(7))
        mzSuccessNotifyees = New Strings(rzSO.GetSO(8))
        mzFailureNotifyees = New Strings(rzSO.GetSO(9))
        mzCalendar = New Calendar(rzSO.GetSO(10))
        mintUpdateLevel = CInt(rzSO.GetString(11))
    End Sub

    Public Overrides Function SerializeObject() As SerializedObject
        ' Changing the order or count of these arguments shifts the indexes read at
        ' deserialization and breaks data already stored in this form.
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrObjID, mstrName, mstrDesc, meStatus, mzLastRun.ToString, mzNextRunDue.ToString, mstrItemToRun, mintHighestRC, mzSuccessNotifyees, mzFailureNotifyees, mzCalendar, mintUpdateLevel)
    End Function
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        mstrObjID = rzXMLSerializedObject.GetValue("ObjectID").ToUpper
        mstrName = rzXMLSerializedObject.GetValue("Name")
        mstrDesc = rzXMLSerializedObject.GetValue("Description")
        meStatus = CType(CInt(rzXMLSerializedObject.GetValue("Status")), JobStatus)
        ' LastRun and NextRunDue must be text that the CimeraDateTime string constructor accepts,
        ' which is the same form XMLSerializeObject writes.
        mzLastRun = New CimeraDateTime(rzXMLSerializedObject.GetValue("LastRun"))
        mzNextRunDue = New CimeraDateTime(rzXMLSerializedObject.GetValue("NextRunDue"))
        mstrItemToRun = rzXMLSerializedObject.GetValue("ItemToRun")
        mintHighestRC = CInt(rzXMLSerializedObject.GetValue("HighestRC"))
        ' The notifyee lists and the calendar are stored as nested serialized objects under their
        ' own nodes and rebuilt through their XML constructors.
        mzSuccessNotifyees = New Strings(rzXMLSerializedObject.GetSerializedObject("SuccessNotifyees"))
        mzFailureNotifyees = New Strings(rzXMLSerializedObject.GetSerializedObject("FailureNotifyees"))
        mzCalendar = New Calendar(rzXMLSerializedObject.GetSerializedObject("Calendar"))
        mintUpdateLevel = CInt(rzXMLSerializedObject.GetValue("UpdateLevel"))
    End Sub
    Public Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
        ' Node names here must match the names read by the XML constructor above. Enums and
        ' integers are written as numeric text, so Disabled becomes "1".
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing,
                                                rzXMLSerializer.CreateNode("ObjectID", mstrObjID),
                                                rzXMLSerializer.CreateNode("Name", mstrName),
                                                rzXMLSerializer.CreateNode("Description", mstrDesc),
                                                rzXMLSerializer.CreateNode("Status", CStr(CInt(meStatus))),
                                                rzXMLSerializer.CreateNode("LastRun", mzLastRun.ToString),
                                                rzXMLSerializer.CreateNode("NextRunDue", mzNextRunDue.ToString),
                                                rzXMLSerializer.CreateNode("ItemToRun", mstrItemToRun),
                                                rzXMLSerializer.CreateNode("HighestRC", CStr(mintHighestRC)),
                                                rzXMLSerializer.CreateNode("SuccessNotifyees", mzSuccessNotifyees),
                                                rzXMLSerializer.CreateNode("FailureNotifyees", mzFailureNotifyees),
                                                rzXMLSerializer.CreateNode("Calendar", mzCalendar),
                                                rzXMLSerializer.CreateNode("UpdateLevel", CStr(mintUpdateLevel)))
    End Function

#End Region

#Region "Audit Detail Functions"
    ''' <summary>
    ''' Each entry has an empty old value and the current value as new. Description and the notifyee
    ''' lists are added only when non-empty, and LastRun and UpdateLevel are never listed.
    ''' </summary>
    Public Function GetAuditDetailsForCreate() As FieldActionsList
        Dim rzAuditDetailList As New FieldActionsList

        rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Name", "", Name))
        If Description <> "" Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Description", "", Description))
        End If
        ' Status is recorded by member name, so a status of 2 appears as "DisabledAfterFailure".
        rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Status", "", Status.ToString))
        rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Next Run Due", "", NextRunDue.ToString))
        rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Item To Run", "", ItemToRun))
        rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Highest RC", "", CStr(mintHighestRC)))
        ' The calendar is recorded as its multi-line ToString, with one line per entry.
        rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Calendar", "", mzCalendar.ToString))
        If SuccessNotifyees.Count <> 0 Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Success Notifyees", "", SuccessNotifyees.ToString))
        End If
        If FailureNotifyees.Count <> 0 Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Failure Notifyees", "", FailureNotifyees.ToString))
        End If

        Return rzAuditDetailList

    End Function

    ''' <summary>
    ''' Mirrors the create list: current values go in the old slot and the new value is empty, with
    ''' the same fields skipped.
    ''' </summary>
    Public Function GetAuditDetailsForDelete() As FieldActionsList
        Dim rzAuditDetailList As New FieldActionsList

        rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Name", Name, ""))
        If Description <> "" Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Description", Description, ""))
        End If
        rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Status", Status.ToString, ""))
        rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Next Run Due", NextRunDue.ToString, ""))
        rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Item To Run", ItemToRun, ""))
        rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Highest RC", CStr(mintHighestRC), ""))
        rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Calendar", mzCalendar.ToString, ""))
        If SuccessNotifyees.Count <> 0 Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Success Notifyees", SuccessNotifyees.ToString, ""))
        End If
        If FailureNotifyees.Count <> 0 Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Failure Notifyees", FailureNotifyees.ToString, ""))
        End If

        Return rzAuditDetailList

    End Function

    ''' <summary>
    ''' Lists only the fields whose value differs from rzOriginalJob, giving the original's value as
    ''' old and this job's as new. An unchanged job yields an empty list.
    ''' </summary>
    Public Function GetAuditDetailsForUpdate(ByVal rzOriginalJob As ScheduledJob) As FieldActionsList

        Dim rzAuditDetailList As New FieldActionsList
        Dim rstrOldValue As String
        Dim rstrNewValue As String

        If rzOriginalJob.Name <> Me.Name Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Name", rzOriginalJob.Name, Me.Name))
        End If
        If rzOriginalJob.Description <> Me.Description Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Description", rzOriginalJob.Description, Me.Description))
        End If
        If rzOriginalJob.Status <> Me.Status Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Status", rzOriginalJob.Status.ToString, Me.Status.ToString))
        End If
        ' Dates are compared by their text, so two CimeraDateTime values that render the same
        ' count as unchanged.
        If rzOriginalJob.NextRunDue.ToString <> NextRunDue.ToString Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Next Run Due", rzOriginalJob.NextRunDue.ToString, NextRunDue.ToString))
        End If
        If rzOriginalJob.ItemToRun <> ItemToRun Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Item To Run", rzOriginalJob.ItemToRun, ItemToRun))
        End If
        ' Reads the original's private field directly, which is allowed because both objects are
        ' ScheduledJob instances.
        If rzOriginalJob.mintHighestRC <> mintHighestRC Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Highest RC", CStr(rzOriginalJob.mintHighestRC), CStr(mintHighestRC)))
        End If
        ' Calendar, SuccessNotifyees and FailureNotifyees are compared through ToString, so a
        ' change that leaves the rendered text the same is not listed.
        rstrNewValue = Calendar.ToString
        rstrOldValue = rzOriginalJob.Calendar.ToString
        If rstrOldValue <> rstrNewValue Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Calendar", rstrOldValue, rstrNewValue))
        End If
        rstrNewValue = SuccessNotifyees.ToString
        rstrOldValue = rzOriginalJob.SuccessNotifyees.ToString
        If rstrNewValue <> rstrOldValue Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Success Notifyees", rstrOldValue, rstrNewValue))
        End If
        rstrNewValue = FailureNotifyees.ToString
        rstrOldValue = rzOriginalJob.FailureNotifyees.ToString
        If rstrNewValue <> rstrOldValue Then
            rzAuditDetailList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Failure Notifyees", rstrOldValue, rstrNewValue))
        End If

        Return rzAuditDetailList

    End Function

    ''' <summary>
    ''' Checks the same fields as GetAuditDetailsForUpdate but compares calendars by SerializeObject
    ''' text. A calendar change that ToString does not show therefore makes this True while the
    ''' update audit lists nothing for it.
    ''' </summary>
    Public Function IsChanged(ByVal rzOriginalJob As ScheduledJob) As Boolean

        If Name <> rzOriginalJob.Name OrElse _
                Description <> rzOriginalJob.Description OrElse _
                Status <> rzOriginalJob.Status OrElse _
                NextRunDue.ToString <> rzOriginalJob.NextRunDue.ToString OrElse _
                ItemToRun <> rzOriginalJob.ItemToRun OrElse _
                HighestRC <> rzOriginalJob.HighestRC OrElse _
                SuccessNotifyees.ToString <> rzOriginalJob.SuccessNotifyees.ToString OrElse _
                FailureNotifyees.ToString <> rzOriginalJob.FailureNotifyees.ToString OrElse _
                Calendar.SerializeObject.ToString <> rzOriginalJob.Calendar.SerializeObject.ToString Then
            Return True
        Else
            Return False
        End If

    End Function

#End Region

#Region "Methods"

    ''' <summary>
    ''' Converts NextRunDue to local time, passes it to Calendar.GetNextRunDate as the last run, and
    ''' stores the result in local mode. The base is the previous due time, not LastRun, so each
    ''' call moves forward from where the job was due. With an empty calendar, DateTime.MaxValue
    ''' becomes the new due time.
    ''' </summary>
    Public Sub SetNextRunDate()
        ' Set the next run date using the calendar that is stored within the job
        mzNextRunDue = New CimeraDateTime(Calendar.GetNextRunDate(NextRunDue.ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal)), CimeraDateTime.TimeZoneMode.eLocal)
    End Sub

    Public Overrides Function ToString() As String
        Return mstrName
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' ScheduledJobCollection uses this value as the key when the job is added.
    ''' </summary>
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

    ''' <summary>
    ''' Returns the job's own Calendar object, so entries added through it change this job and its
    ''' next-run calculation.
    ''' </summary>
    Public ReadOnly Property Calendar() As Calendar
        Get
            Return mzCalendar
        End Get
    End Property

    Public ReadOnly Property Status() As JobStatus
        Get
            Return meStatus
        End Get
    End Property

    Public ReadOnly Property LastRun() As CimeraDateTime
        Get
            Return mzLastRun
        End Get
    End Property

    Public ReadOnly Property NextRunDue() As CimeraDateTime
        Get
            Return mzNextRunDue
        End Get
    End Property

    Public ReadOnly Property ItemToRun() As String
        Get
            Return mstrItemToRun
        End Get
    End Property

    Public ReadOnly Property HighestRC() As Integer
        Get
            Return mintHighestRC
        End Get
    End Property

    Public ReadOnly Property SuccessNotifyees() As Strings
        Get
            Return mzSuccessNotifyees
        End Get
    End Property

    Public ReadOnly Property FailureNotifyees() As Strings
        Get
            Return mzFailureNotifyees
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

#End Region

End Class
