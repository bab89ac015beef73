''' <summary>Represents a single lifecycle</summary>
<Serializable()> Public Class LifeCycle
    Inherits CacheObject
    Implements IEquatable(Of LifeCycle)

    ''' <summary>
    ''' Prefix passed to the base ID validation by ValidateObjectId and returned from
    ''' GetObjectIdPrefix.
    ''' </summary>
    Public Const OBJECTID_PREFIX As String = "LCY"

#Region "Properties and Variables"
    Public Name As String
    ''' <summary>
    ''' Stored upper-cased by the field-based and XML constructors but kept exactly as read by the
    ''' SerializedObject constructor; IsTransitionValid and GetValidTransitions upper-case their
    ''' inputs before comparing, so they match only stored IDs that are upper case.
    ''' </summary>
    Public InitialStatusObjectId As String
    Public Description As String
    ''' <summary>
    ''' Transition sets keyed by from-status ID, where TransitionSets.Item(fromID) yields that
    ''' status's LifeCycleTransitionCollection; after construction only CreateClone replaces it.
    ''' </summary>
    Private mzTransitionSets As LifeCycleTransitionSetCollection
#End Region

#Region "Construction and Initialization"
    ''' <summary>
    ''' rstrInitialStatusObjID must not be Nothing because ToUpper is called on it; a new lifecycle
    ''' starts with an empty transition set collection.
    ''' </summary>
    Public Sub New(rstrObjID As String, rstrName As String, rstrInitialStatusObjID As String, rstrDesc As String, rintLastCacheUpdateLevel As Integer)
        MyBase.New(rstrObjID, rintLastCacheUpdateLevel)
        Me.Name = rstrName
        Me.InitialStatusObjectId = rstrInitialStatusObjID.ToUpper
        Me.Description = rstrDesc
        Me.mzTransitionSets = New LifeCycleTransitionSetCollection
    End Sub
    ''' <summary>
    ''' Binary serialization keeps the whole state as one "BASE" string, which is wrapped back into
    ''' a SerializedObject and handed to the positional constructor.
    ''' </summary>
    Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub
    ''' <summary>
    ''' Reads slots in the order SerializeObject writes them: 0 ID, 1 cache update level, 2 name, 3
    ''' initial status, 4 description, 5 nested transition sets; reordering either side breaks round
    ''' trips.
    ''' </summary>
    Public Sub New(rzSO As SerializedObject)
        MyBase.New(rzSO.GetString(0), Convert.ToInt32(rzSO.GetString(1)))
        Me.Name = rzSO.GetString(2)
        Me.InitialStatusObjectId = rzSO.GetString(3)
        Me.Description = rzSO.GetString(4)
        Me.mzTransitionSets = New LifeCycleTransitionSetCollection(rzSO.GetSO(5))
    End Sub
    ''' <summary>
    ''' The array order here is the contract read back by the SerializedObject constructor.
    ''' </summary>
    Public Overrides Function SerializeObject() As SerializedObject
        Return New SerializedObject(Me.GetType.Name, Nothing, New Object() {Me.mstrObjID, Me.CacheUpdateLevel, Me.Name, Me.InitialStatusObjectId, Me.Description, Me.mzTransitionSets})
    End Function
    Public Sub New(rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject.GetValue("ObjID"), Convert.ToInt32(rzXMLSerializedObject.GetValue("CacheUpdateLevel")))
        ' The default argument is evaluated before the call, so the ID needs at least four
        ' characters even when a Name node exists; without one, the name becomes the ID minus its
        ' first four characters, lower-cased, e.g. "LCY_OPEN" gives "open".
        Me.Name = rzXMLSerializedObject.GetValue("Name", Me.ObjectID.Substring(4).ToLower)
        Me.InitialStatusObjectId = rzXMLSerializedObject.GetValue("InitialStatusObjID").ToUpper
        Me.Description = rzXMLSerializedObject.GetValue("Description")
        Me.mzTransitionSets = New LifeCycleTransitionSetCollection(rzXMLSerializedObject.GetSerializedObject("Transitions"))
    End Sub

    ''' <summary>
    ''' Node names must match those read by the XML constructor; CacheUpdateLevel is written as text
    ''' and parsed back with Convert.ToInt32.
    ''' </summary>
    Public Overrides Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As Xml.XmlNode
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing,
                                                rzXMLSerializer.CreateNode("ObjID", Me.mstrObjID),
                                                rzXMLSerializer.CreateNode("Name", Me.Name),
                                                rzXMLSerializer.CreateNode("InitialStatusObjID", Me.InitialStatusObjectId),
                                                rzXMLSerializer.CreateNode("Description", Me.Description),
                                                rzXMLSerializer.CreateNode("Transitions", Me.mzTransitionSets),
                                                rzXMLSerializer.CreateNode("CacheUpdateLevel", CStr(Me.CacheUpdateLevel)))
    End Function
#End Region
    Public Overrides Function CacheType() As String
        Return "Lifecycle"
    End Function
    Public Overrides Function GetObjectIdPrefix() As String
        Return OBJECTID_PREFIX
    End Function
#Region "CacheObject Implementation"
    Public Function Clone() As LifeCycle
        ' Round-trips through SerializeObject, so the copy keeps the ID and cache update level.
        Return New LifeCycle(Me.SerializeObject)
    End Function
    Public Function CreateClone() As LifeCycle
        ' Unlike Clone, the copy gets an empty ObjectID and cache update level 0, so it carries
        ' the source's content but not its identity; transition sets are taken from
        ' TransitionSets.Clone.
        Dim rzReturnCopy As New LifeCycle("", Name, InitialStatusObjectId, Description, 0)
        rzReturnCopy.mzTransitionSets = Me.TransitionSets.Clone
        Return rzReturnCopy
    End Function
    Public Overrides Function CacheObjectName() As String
        Return Name
    End Function

    ''' <summary>
    ''' Entries are (field, old value, new value); on create the old values are empty, and the
    ''' initial status is recorded by name, so it must exist in rzCache.Statuses.
    ''' </summary>
    Public Overrides Function GetAuditDetailsForCreate(rzCache As CacheBase) As FieldActionsList
        Dim rzRtn As New FieldActionsList
        rzRtn.Add(FieldAction.FieldChangeType.eNormal, "ObjectID", "", ObjectID)
        rzRtn.Add(FieldAction.FieldChangeType.eNormal, "Name", "", Name)
        rzRtn.Add(FieldAction.FieldChangeType.eNormal, "Description", "", Description)
        rzRtn.Add(FieldAction.FieldChangeType.eNormal, "Initial Status", "", rzCache.Statuses.Item(Me.InitialStatusObjectId).Name)
        Return rzRtn
    End Function
    ''' <summary>
    ''' Mirror of the create audit: old values are filled and new values are empty.
    ''' </summary>
    Public Overrides Function GetAuditDetailsForDelete(rzCache As CacheBase) As FieldActionsList
        Dim rzRtn As New FieldActionsList
        rzRtn.Add(FieldAction.FieldChangeType.eNormal, "ObjectID", ObjectID, "")
        rzRtn.Add(FieldAction.FieldChangeType.eNormal, "Name", Name, "")
        rzRtn.Add(FieldAction.FieldChangeType.eNormal, "Description", Description, "")
        rzRtn.Add(FieldAction.FieldChangeType.eNormal, "Initial Status", rzCache.Statuses.Item(Me.InitialStatusObjectId).Name, "")
        Return rzRtn
    End Function
    ''' <summary>
    ''' rzOriginalObject must be a LifeCycle or CType throws InvalidCastException; every field is
    ''' listed even when unchanged, and both initial statuses must exist in the cache.
    ''' </summary>
    Public Overrides Function GetAuditDetailsForUpdate(rzCache As CacheBase, rzOriginalObject As CacheObject) As FieldActionsList
        Dim rzRtn As New FieldActionsList
        Dim priorLC As LifeCycle = CType(rzOriginalObject, LifeCycle)
        rzRtn.Add(FieldAction.FieldChangeType.eNormal, "ObjectID", priorLC.ObjectID, Me.ObjectID)
        rzRtn.Add(FieldAction.FieldChangeType.eNormal, "Name", priorLC.Name, Me.Name)
        rzRtn.Add(FieldAction.FieldChangeType.eNormal, "Description", priorLC.Description, Me.Description)
        rzRtn.Add(FieldAction.FieldChangeType.eNormal, "Initial Status", rzCache.Statuses.Item(priorLC.InitialStatusObjectId).Name, rzCache.Statuses.Item(Me.InitialStatusObjectId).Name)
        Return rzRtn
    End Function

    ''' <summary>Verifies that all properties are set up correctly for this object</summary>
    Public Overrides Sub CacheValidation(rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
        ' Problems are added to rzCacheMsgs rather than thrown, so one pass reports every error
        ' found.
        Dim strError As String

        'ObjectId
        strError = ValidateObjectId(Me.ObjectID)
        If (strError <> "") Then rzCacheMsgs.AddError(strError)

        'Name
        strError = CacheObject.ValidateName(Me.Name)
        If (strError <> "") Then rzCacheMsgs.AddError(strError)
        ' Case-insensitive, and this lifecycle's own ID is excluded so it does not clash with
        ' itself.
        If (Not IsNameUnique(rzCache)) Then rzCacheMsgs.AddError("Name must be unique. There is another Lifecycle with the name " & Me.Name)

        'Description
        strError = CacheObject.ValidateDescription(Me.Description)
        If (strError <> "") Then rzCacheMsgs.AddError(strError)

        'Initial Status
        If (Not IsInitialStatusValid(rzCache)) Then
            rzCacheMsgs.AddError("Lifecycle has an Initial Status of '" & Me.InitialStatusObjectId & "'.  This is not a valid Status")
        End If

        'Statuses can only appear once in a Lifecycle (name-wise)
        Dim uniqueStatusList As New KeyList
        ' Checks display names rather than IDs, e.g. two status IDs both named "Open" give one
        ' error for the repeat.
        For Each strStatusID As String In GetAllStatusIDs()
            ' Undefined statuses are reported by the initial status and transition checks.
            If Not rzCache.Statuses.Exists(strStatusID) Then Continue For
            Dim rzStatus As Status = rzCache.Statuses.Item(strStatusID)
            If uniqueStatusList.Contains(rzStatus.Name.ToUpper) Then
                rzCacheMsgs.AddError("Multiple statuses in this lifecycle found with name '" & rzStatus.Name & "'. Each status used in a lifecycle must have a unique name")
            End If
            uniqueStatusList.Add(rzStatus.Name)
        Next

        'Transition Sets
        Me.TransitionSets.CacheValidation(Me, rzCache, rzCacheMsgs)
    End Sub

    ''' <summary>
    ''' Shadows the base check so callers need not supply the prefix.
    ''' </summary>
    Public Shared Shadows Function ValidateObjectId(rstrObjId As String) As String
        Return CacheObject.ValidateObjectId(rstrObjId, OBJECTID_PREFIX)
    End Function

    ''' <summary>
    ''' Shared so a candidate name can be checked before any object exists; the given ID is skipped
    ''' and names are compared upper-cased, so an empty cache returns True.
    ''' </summary>
    Public Shared Function IsNameUnique(rstrName As String, rstrObjId As String, rzCache As CacheBase) As Boolean
        For Each rzOtherLC As LifeCycle In rzCache.LifeCycles
            'Name Check
            If (rzOtherLC.ObjectID <> rstrObjId AndAlso rzOtherLC.Name.ToUpper = rstrName.ToUpper) Then Return False
        Next
        Return True
    End Function
    Public Function IsNameUnique(rzCache As CacheBase) As Boolean
        Return LifeCycle.IsNameUnique(Me.Name, Me.ObjectID, rzCache)
    End Function

    ''' <summary>
    ''' Only checks that the ID exists in the cache, not that the status takes part in any
    ''' transition.
    ''' </summary>
    Friend Function IsInitialStatusValid(rzCache As CacheBase) As Boolean
        Return rzCache.Statuses.Exists(Me.InitialStatusObjectId)
    End Function

#End Region

#Region "Transitions"
    ''' <summary>Returns the list of valid transitions for this item</summary>
    Public ReadOnly Property TransitionSets As LifeCycleTransitionSetCollection
        Get
            Return (mzTransitionSets)
        End Get
    End Property
#End Region

#Region "Functions and Methods"
    ''' <summary>Returns a string that represents the current object.</summary>
    Public Overrides Function ToString() As String
        Return (Me.Name)
    End Function

    Public Function IsTransitionValid(rstrFromStateObjID As String, rstrToStateObjID As String) As Boolean
        rstrFromStateObjID = rstrFromStateObjID.ToUpper
        rstrToStateObjID = rstrToStateObjID.ToUpper
        ' No Exists check precedes Item here, so the from-status is expected to have a transition
        ' set.
        Dim rzTransitions As LifeCycleTransitionCollection = Me.TransitionSets.Item(rstrFromStateObjID)
        Dim blnReturn As Boolean = False
        ' Scans from 1 to Count, so the collection is indexed from one; the first matching target
        ' ends the loop.
        For i As Integer = 1 To rzTransitions.Count
            If rzTransitions.Item(i).ToStatusObjectID = rstrToStateObjID Then
                blnReturn = True
                Exit For
            End If
        Next
        Return blnReturn
    End Function

    ''' <summary>
    ''' Elevated mode offers every other participating status, flagged False; normal mode offers
    ''' only a reset to the initial status for a status outside this lifecycle, flagged True, the
    ''' stored set for a status that has one, and otherwise nothing. E.g. with statuses A, B, C and
    ''' initial A, elevated from B gives B to A and B to C, and normal from X gives X to A.
    ''' </summary>
    Public Function GetValidTransitions(rstrFromState As String, rblnElevatedAdminMode As Boolean) As LifeCycleTransitionCollection
        rstrFromState = rstrFromState.ToUpper
        Dim rzReturnCol As New LifeCycleTransitionCollection
        If rblnElevatedAdminMode Then
            For Each stParticipatingStatusID As String In Me.GetAllStatusIDs()
                If stParticipatingStatusID = rstrFromState Then Continue For
                rzReturnCol.Add(New LifeCycleTransition(rstrFromState, stParticipatingStatusID, False))
            Next
        Else
            If Me.GetAllStatusIDs().Contains(rstrFromState) = False Then
                'normal mode and not in participating statuses, allow reset to the initial status.
                rzReturnCol.Add(New LifeCycleTransition(rstrFromState, Me.InitialStatusObjectId, True))
            ElseIf Me.TransitionSets.Exists(rstrFromState) Then
                'normal mode, get the valid transitions.
                rzReturnCol = Me.TransitionSets.Item(rstrFromState)
            Else
                'normal mode, not an existing state, nothing to transition to
                rzReturnCol = New LifeCycleTransitionCollection
            End If
        End If
        Return rzReturnCol
    End Function

    Public Function GetAllStatusIDs() As KeyList
        ' Union of the statuses used in transition sets and the initial status, which is skipped
        ' when empty and added only if not already listed.
        Dim lstStatusIDs As KeyList = mzTransitionSets.GetAllStatusIDs()
        If Me.InitialStatusObjectId <> "" Then
            lstStatusIDs.AddIfNotPresent(Me.InitialStatusObjectId)
        End If
        Return lstStatusIDs
    End Function
    Public Function GetAllStatuses(rzCache As CacheBase) As StatusCollection
        ' Every ID must exist in rzCache.Statuses, since the lookup does not check first.
        Return rzCache.Statuses.GetStatusesFromStatusIDs(GetAllStatusIDs())
    End Function
    Public Function GetAllStatusIDs_FinalState(rzCache As CacheBase, rblnIsFinal As Boolean) As KeyList
        Return GetAllStatuses_FinalState(rzCache, rblnIsFinal).KeyList
    End Function
    Public Function GetAllStatuses_FinalState(rzCache As CacheBase, rblnIsFinal As Boolean) As StatusCollection
        'returns all of the statuses in the lifecycle where IsFinal = rblnIsFinal
        Dim rzStatuses As StatusCollection = rzCache.Statuses.GetStatusesFromStatusIDs(Me.GetAllStatusIDs)
        Return rzStatuses.GetAllStatuses_FinalState(rblnIsFinal)
    End Function

    Public Function GetChangeAgentStatuses(rzCache As CacheBase) As StatusCollection
        'return all of the statuses in the lifecyle with IsChangeAgent = true
        Return rzCache.Statuses.GetChangeAgentStatusesFromStatusIDs(Me.GetAllStatusIDs)
    End Function

    Public Function LifeCycleReport(rzCache As CacheBase) As String
        Dim strItemsUsingLC As String = ""
        Dim intIndentWidth As Integer = 40
        Dim zItemTypes As ItemTypeCollection = GetItemTypesUsingLifecycle(rzCache)
        For Each zItemType As ItemType In zItemTypes
            ' Each item type takes a name padded to 26 characters and its ID, followed by a line
            ' break and 40 spaces that indent the next entry.
            strItemsUsingLC = strItemsUsingLC & zItemType.Name.PadRight(26) & "(" & zItemType.ObjectID & ")" & vbCrLf & "".PadRight(intIndentWidth)
        Next
        ' Prefixing a space and trimming removes the trailing break and indentation after the last
        ' entry, and gives an empty string when no item types use the lifecycle.
        strItemsUsingLC = (" " & strItemsUsingLC).Trim

        Dim rzReportBuilder As New Text.StringBuilder
        rzReportBuilder.Append(vbTab & "Lifecycle : " & Name & "  (" & ObjectID & ")" & vbCrLf)
        rzReportBuilder.Append(vbTab & vbTab & "Initial Status            : " & Convert_StatusObjID_To_Text(rzCache, InitialStatusObjectId) & vbCrLf)
        rzReportBuilder.Append(vbTab & vbTab & "Item Types using this LC  : " & strItemsUsingLC & vbCrLf)
        rzReportBuilder.Append(vbTab & vbTab & vbTab & "Status flags are IsChange, IsFinal, IsStatic, IsWorkflow" & vbCrLf)

        ' Writes one line per transition across all sets, in collection order.
        For Each rzTransitionCol As LifeCycleTransitionCollection In TransitionSets
            For Each rzTransition As LifeCycleTransition In rzTransitionCol
                rzReportBuilder.Append(vbTab & vbTab & vbTab & Convert_StatusObjID_To_Text(rzCache, rzTransition.FromStatusObjectID) & "  to  " & Convert_StatusObjID_To_Text(rzCache, rzTransition.ToStatusObjectID) & rzTransition.IsNormalText & vbCrLf)
            Next
        Next
        Return rzReportBuilder.ToString()
    End Function
    Private Shared Function Convert_StatusObjID_To_Text(rzCache As CacheBase, rstrStatusID As String) As String
        ' The status must exist in the cache; the detail is padded to 37 characters so the "to"
        ' column lines up for shorter entries.
        Dim zStatus As Common.Status = rzCache.Statuses(rstrStatusID)
        Dim strStatusDetail As String = zStatus.Name & " (" & zStatus.ObjectID & " " & zStatus.ToFlags() & ")"
        Return strStatusDetail.PadRight(37)
    End Function
    Public Function GetItemTypesUsingLifecycle(rzCache As CacheBase) As ItemTypeCollection
        Return rzCache.CITypes.GetItemTypesUsingLifeCycle(Me.ObjectID)
    End Function

#End Region
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Any object that is not a LifeCycle, including Nothing, is unequal.
        If (TypeOf obj Is LifeCycle) Then Return Me.Equals(DirectCast(obj, LifeCycle))
        Return False
    End Function
    ''' <summary>
    ''' Compares ID, name, description, initial status and transition sets, but not the cache update
    ''' level.
    ''' </summary>
    Public Overloads Function Equals(other As LifeCycle) As Boolean Implements IEquatable(Of LifeCycle).Equals
        If (other Is Nothing) Then Return False
        If (Me.ObjectID <> other.ObjectID) Then Return False
        If (Me.Name <> other.Name) Then Return False
        If (Me.Description <> other.Description) Then Return False
        If (Me.InitialStatusObjectId <> other.InitialStatusObjectId) Then Return False
        If (Not Me.TransitionSets.Equals(other.TransitionSets)) Then Return False
        Return True
    End Function
End Class
