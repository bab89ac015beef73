Option Strict On
Option Explicit On

Imports System.IO
Imports System.Security.Cryptography
Imports System.Runtime.Serialization
Imports System.Text


#Region "Action-based updates"

''' <summary>
''' Holds one audited activity: its type, a timestamp, a primary object and up to two secondary
''' objects (each an ID plus a spec string), and the list of per-field changes. It has two
''' persistence routes. SerializeObject and the SerializedObject constructor use a positional
''' layout. GetObjectData and the SerializationInfo constructor wrap that layout as one string for
''' .NET serialization.
''' </summary>
<Serializable()> _
Public Class Action
	Implements ISerializable
	Implements ICimeraSerializable

#Region "Members"

	Private mstrActivityID As String
	''' <summary>
	''' Kept as a CimeraDateTime built from the constructor's string, so the DateTime property
	''' converts it to local time on each read rather than storing a DateTime.
	''' </summary>
	Private mzDateTime As CimeraDateTime
	Private meType As ActionType
	Private mstrPrimaryObjID As String
	Private mstrPrimaryObjSpec As String
	Private mstrSecondaryObjID1 As String
	Private mstrSecondaryObjSpec1 As String
	Private mstrSecondaryObjID2 As String
	Private mstrSecondaryObjSpec2 As String
	Private mzFieldActions As FieldActionsList

#End Region

#Region "Shared"

	''' <summary>
	''' Create, Update and Delete are aliases sharing the values 1 to 3, so either spelling matches
	''' the same Case in GetActionType.
	''' </summary>
	Public Enum ActionMode
		eCreate = 1
		eUpdate = 2
		eDelete = 3
		Create = eCreate
		Update = eUpdate
		Delete = eDelete
	End Enum
	''' <summary>
	''' Values are grouped so that for each object family the create value is a base, update is
	''' base+1 and delete is base+2 (111/112/113, 121/122/123 and so on). GetActionType depends on
	''' this spacing for families 111 to 181. The unprefixed names are aliases with the same values,
	''' so Select Case treats them as the prefixed member. DeleteCIVraw (4) has no prefixed twin,
	''' and ToString has no label for it.
	''' </summary>
	Public Enum ActionType
		eAction_CreateCI = 1
		eAction_UpdateCI = 2
		eAction_DeleteCI = 3
		eAction_CreateCILink = 21
		eAction_UpdateCILink = 22
		eAction_DeleteCILink = 23
		eAction_CreateUserQuery = 61
		eAction_UpdateUserQuery = 62
		eAction_DeleteUserQuery = 63
		eAction_CreateDashboard = 71
		eAction_UpdateDashboard = 72
		eAction_DeleteDashboard = 73

		eAction_CreateUser = 101
		eAction_UpdateUser = 102
		eAction_DeleteUser = 103
		eAction_CreateGroupMembership = 104
		eAction_DeleteGroupMembership = 105
		eAction_SetPassword = 106

		eAction_CreateBucket = 111
		eAction_UpdateBucket = 112
		eAction_DeleteBucket = 113
		eAction_CreateItemType = 121
		eAction_UpdateItemType = 122
		eAction_DeleteItemType = 123
		eAction_CreateLink = 131
		eAction_UpdateLink = 132
		eAction_DeleteLink = 133
		eAction_CreateValidLink = 141
		eAction_UpdateValidLink = 142
		eAction_DeleteValidLink = 143
		eAction_CreateLifeCycle = 151
		eAction_UpdateLifeCycle = 152
		eAction_DeleteLifeCycle = 153
		eAction_CreateStatus = 161
		eAction_UpdateStatus = 162
		eAction_DeleteStatus = 163
		eAction_CreateGroup = 171
		eAction_UpdateGroup = 172
		eAction_DeleteGroup = 173
		eAction_CreateRole = 181
		eAction_UpdateRole = 182
		eAction_DeleteRole = 183

		eAction_CreateExternalDataSource = 191
		eAction_UpdateExternalDataSource = 192
		eAction_DeleteExternalDataSource = 193

		eAction_CreateScheduledJob = 201
		eAction_UpdateScheduledJob = 202
		eAction_DeleteScheduledJob = 203

		eAction_CreateSecProfile = 211
		eAction_UpdateSecProfile = 212
		eAction_DeleteSecProfile = 213
		eAction_PermitAccess = 214
		eAction_RemoveAccess = 215

		CreateCI = eAction_CreateCI
		Update = eAction_UpdateCI
		DeleteCI = eAction_DeleteCI
		DeleteCIraw = eAction_DeleteCI
		DeleteCIVraw = 4
		LinkCreate = eAction_CreateCILink
		LinkUpdate = eAction_UpdateCILink
		LinkDelete = eAction_DeleteCILink
		CREATE_QUERY = eAction_CreateUserQuery
		UPDATE_QUERY = eAction_UpdateUserQuery
		DELETE_QUERY = eAction_DeleteUserQuery
		CREATE_DASHBOARD = eAction_CreateDashboard
		UPDATE_DASHBOARD = eAction_UpdateDashboard
		DELETE_DASHBOARD = eAction_DeleteDashboard
		AddGroupMembership = eAction_CreateGroupMembership
		DeleteGroupMembership = eAction_DeleteGroupMembership
		SetPassword = eAction_SetPassword
		CreateExternalDataSource = eAction_CreateExternalDataSource
		UpdateExternalDataSource = eAction_UpdateExternalDataSource
		DeleteExternalDataSource = eAction_DeleteExternalDataSource
		SCHEDULED_JOB_CREATE = eAction_CreateScheduledJob
		SCHEDULED_JOB_UPDATE = eAction_UpdateScheduledJob
		SCHEDULED_JOB_DELETE = eAction_DeleteScheduledJob
		CreateAccessProfile = eAction_CreateSecProfile
		ChangeAccessProfile = eAction_UpdateSecProfile
		DeleteAccessProfile = eAction_DeleteSecProfile
		GrantAccessPermission = eAction_PermitAccess
		DenyAccessPermission = eAction_RemoveAccess
	End Enum
	''' <summary>
	''' Works in two steps: the runtime type of the cache object picks the family's create value,
	''' then the mode adds an offset of 0, 1 or 2. For example, a Status with eDelete gives 161 + 2
	''' = 163, eAction_DeleteStatus. Select Case True takes the first TypeOf that matches, so the
	''' order of the checks decides the mapping for any type that passes more than one. Unmapped
	''' types throw ArgumentException. If rzCacheObject is Nothing, no TypeOf matches and the
	''' GetType call in Case Else raises NullReferenceException.
	''' </summary>
	Public Shared Function GetActionType( _
	 ByVal reMode As ActionMode, _
	 ByVal rzCacheObject As CacheObject) _
	 As ActionType
		Dim reType As ActionType

		Select Case True
			Case TypeOf rzCacheObject Is Bucket
				reType = Common.Action.ActionType.eAction_CreateBucket
			Case TypeOf rzCacheObject Is ItemType
				reType = Common.Action.ActionType.eAction_CreateItemType
			Case TypeOf rzCacheObject Is Link
				reType = Common.Action.ActionType.eAction_CreateLink
			Case TypeOf rzCacheObject Is ValidLink
				reType = Common.Action.ActionType.eAction_CreateValidLink
			Case TypeOf rzCacheObject Is LifeCycle
				reType = Common.Action.ActionType.eAction_CreateLifeCycle
			Case TypeOf rzCacheObject Is Status
				reType = Common.Action.ActionType.eAction_CreateStatus
			Case TypeOf rzCacheObject Is User
				reType = Common.Action.ActionType.eAction_CreateUser
			Case TypeOf rzCacheObject Is Group
				reType = Common.Action.ActionType.eAction_CreateGroup
			Case TypeOf rzCacheObject Is Role
				reType = Common.Action.ActionType.eAction_CreateRole
			Case Else
				Throw New ArgumentException("Invalid argument value: " & rzCacheObject.GetType.Name, "rzCacheObject")
		End Select

		Select Case reMode
			Case Common.Action.ActionMode.eCreate
				GetActionType = reType
			Case Common.Action.ActionMode.eUpdate
				' The enum arithmetic produces an Integer that is cast back. For example, a Bucket
				' update gives 111 + 1 = 112, eAction_UpdateBucket.
				GetActionType = CType(reType + 1, Common.Action.ActionType)
			Case Common.Action.ActionMode.eDelete
				GetActionType = CType(reType + 2, Common.Action.ActionType)
			Case Else
				Throw New ArgumentException("Invalid argument value: " & CStr(reMode), "reMode")
		End Select
	End Function

#End Region

#Region "New"

	''' <summary>
	''' Stores every argument as given; only the date string is converted, into a CimeraDateTime.
	''' The field action list is kept by reference, so later changes to it are visible through
	''' FieldActions.
	''' </summary>
	Public Sub New( _
	 ByVal rstrActivityID As String, _
	 ByVal rstrDatetime As String, _
	 ByVal reType As ActionType, _
	 ByVal rstrPrimaryObjID As String, _
	 ByVal rstrPrimaryObjSpec As String, _
	 ByVal rstrSecondaryObjID1 As String, _
	 ByVal rstrSecondaryObjSpec1 As String, _
	 ByVal rstrSecondaryObjID2 As String, _
	 ByVal rstrSecondaryObjSpec2 As String, _
	 ByVal rzFieldActions As FieldActionsList)

		mstrActivityID = rstrActivityID
		mzDateTime = New CimeraDateTime(rstrDatetime)
		meType = reType
		mstrPrimaryObjID = rstrPrimaryObjID
		mstrPrimaryObjSpec = rstrPrimaryObjSpec
		mstrSecondaryObjID1 = rstrSecondaryObjID1
		mstrSecondaryObjSpec1 = rstrSecondaryObjSpec1
		mstrSecondaryObjID2 = rstrSecondaryObjID2
		mstrSecondaryObjSpec2 = rstrSecondaryObjSpec2
		mzFieldActions = rzFieldActions

	End Sub
	''' <summary>
	''' Supplies a new empty FieldActionsList, so actions built this way never have a Nothing
	''' FieldActions.
	''' </summary>
	Public Sub New( _
	 ByVal rstrActivityID As String, _
	 ByVal rstrDatetime As String, _
	 ByVal reType As ActionType, _
	 ByVal rstrPrimaryObjID As String, _
	 ByVal rstrPrimaryObjSpec As String, _
	 ByVal rstrSecondaryObjID1 As String, _
	 ByVal rstrSecondaryObjSpec1 As String, _
	 ByVal rstrSecondaryObjID2 As String, _
	 ByVal rstrSecondaryObjSpec2 As String)
		Me.New( _
		 rstrActivityID, rstrDatetime, reType, _
		 rstrPrimaryObjID, rstrPrimaryObjSpec, _
		 rstrSecondaryObjID1, rstrSecondaryObjSpec1, _
		 rstrSecondaryObjID2, rstrSecondaryObjSpec2, _
		 New FieldActionsList _
		 )
	End Sub


	''' <summary>
	''' This is the only constructor that upper-cases the three object IDs (the specs are left as
	''' they are). A Nothing ID therefore fails in ToUpper with NullReferenceException. Field
	''' actions are rebuilt from their serialized form.
	''' </summary>
	Public Sub New( _
	 ByVal rstrActivityID As String, _
	 ByVal rstrDatetime As String, _
	 ByVal reType As ActionType, _
	 ByVal rstrPrimaryObjID As String, _
	 ByVal rstrPrimaryObjSpec As String, _
	 ByVal rstrSecondaryObjID1 As String, _
	 ByVal rstrSecondaryObjSpec1 As String, _
	 ByVal rstrSecondaryObjID2 As String, _
	 ByVal rstrSecondaryObjSpec2 As String, _
	 ByVal rzSerializedFieldActions As SerializedObject)
		Me.New(rstrActivityID, rstrDatetime, reType, _
		 rstrPrimaryObjID.ToUpper, rstrPrimaryObjSpec, _
		 rstrSecondaryObjID1.ToUpper, rstrSecondaryObjSpec1, _
		 rstrSecondaryObjID2.ToUpper, rstrSecondaryObjSpec2, _
		  New FieldActionsList(rzSerializedFieldActions))
	End Sub

#End Region

#Region "Serialization"

	''' <summary>
	''' Deserialization reads the whole action from the single "BASE" string that GetObjectData
	''' wrote, then defers to the positional SerializedObject constructor. The key name must match
	''' GetObjectData.
	''' </summary>
	Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		Me.New(New SerializedObject(info.GetString("BASE")))
	End Sub
	''' <summary>
	''' Stores the positional SerializedObject as text under "BASE", so .NET serialization and
	''' SerializeObject share one format.
	''' </summary>
	Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
		info.AddValue("BASE", SerializeObject.ToString, GetType(String))
	End Sub

	''' <summary>
	''' Reads slots 0 to 9 in exactly the order that SerializeObject writes its payload, after the
	''' type name and Nothing arguments. ActivityID sits last, in slot 9, although it comes first in
	''' the public constructors. Changing the order on either side would misread data written in the
	''' current layout.
	''' </summary>
	Public Sub New(ByVal rzSO As SerializedObject)
		mzDateTime = New CimeraDateTime(rzSO.GetString(0))
		' The action type is read back as a string and converted to ActionType.
		meType = CType(rzSO.GetString(1), ActionType)
		mstrPrimaryObjID = rzSO.GetString(2)
		mstrPrimaryObjSpec = rzSO.GetString(3)
		mstrSecondaryObjID1 = rzSO.GetString(4)
		mstrSecondaryObjSpec1 = rzSO.GetString(5)
		mstrSecondaryObjID2 = rzSO.GetString(6)
		mstrSecondaryObjSpec2 = rzSO.GetString(7)
		' Slot 8 holds the nested serialized field action list, which is why it is read with GetSO
		' rather than GetString.
		mzFieldActions = New FieldActionsList(rzSO.GetSO(8))
		mstrActivityID = rzSO.GetString(9)
	End Sub
	''' <summary>
	''' The first two arguments are the type name and Nothing; the remaining ten form the payload
	''' that the SerializedObject constructor reads back by index 0 to 9. The field action list is
	''' passed as an object and comes back as a nested SerializedObject.
	''' </summary>
	Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
		SerializeObject = New SerializedObject( _
		 Me.GetType.Name, Nothing, _
		 mzDateTime.ToString, meType, _
		 mstrPrimaryObjID, mstrPrimaryObjSpec, _
		 mstrSecondaryObjID1, mstrSecondaryObjSpec1, _
		 mstrSecondaryObjID2, mstrSecondaryObjSpec2, _
		 mzFieldActions, _
		 mstrActivityID _
		 )
	End Function

#End Region

	Public ReadOnly Property ActivityID() As String
		Get
			Return mstrActivityID
		End Get
	End Property
	Public ReadOnly Property DateTime() As DateTime
		Get
			' Converts on every read, so the result depends on the local time zone of the machine
			' reading it.
			Return mzDateTime.ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal)
		End Get
	End Property
	Public ReadOnly Property Type() As ActionType
		Get
			Return meType
		End Get
	End Property
	Public ReadOnly Property PrimaryObjectID() As String
		Get
			Return mstrPrimaryObjID
		End Get
	End Property
	Public ReadOnly Property PrimaryObjectSpec() As String
		Get
			Return mstrPrimaryObjSpec
		End Get
	End Property
	Public ReadOnly Property SecondaryObjectID1() As String
		Get
			Return mstrSecondaryObjID1
		End Get
	End Property
	Public ReadOnly Property SecondaryObjectSpec1() As String
		Get
			Return mstrSecondaryObjSpec1
		End Get
	End Property
	Public ReadOnly Property SecondaryObjectID2() As String
		Get
			Return mstrSecondaryObjID2
		End Get
	End Property
	Public ReadOnly Property SecondaryObjectSpec2() As String
		Get
			Return mstrSecondaryObjSpec2
		End Get
	End Property

	Public ReadOnly Property FieldActions() As FieldActionsList
		Get
			Return mzFieldActions
		End Get
	End Property

	''' <summary>
	''' This is a Shared overload taking an ActionType and is separate from Object.ToString. Because
	''' it matches on values, the alias names get the same labels as their prefixed twins. The CI
	''' link family (21 to 23) and the Link family (131 to 133) share the labels
	''' "Create/Update/Delete Link", so the text alone does not tell them apart. Any value without a
	''' Case, such as 4, throws ArgumentOutOfRangeException.
	''' </summary>
	Public Shared Function ToString(ByVal reActionType As Action.ActionType) As String
		Select Case reActionType
			Case Action.ActionType.eAction_CreateCI
				Return "Create Item"
			Case Action.ActionType.eAction_UpdateCI
				Return "Update Item"
			Case Action.ActionType.eAction_DeleteCI
				Return "Delete Item"


			Case Action.ActionType.eAction_CreateCILink
				Return "Create Link"
			Case Action.ActionType.eAction_UpdateCILink
				Return "Update Link"
			Case Action.ActionType.eAction_DeleteCILink
				Return "Delete Link"


			Case Action.ActionType.eAction_CreateUserQuery
				Return "Create Query"
			Case Action.ActionType.eAction_UpdateUserQuery
				Return "Update Query"
			Case Action.ActionType.eAction_DeleteUserQuery
				Return "Delete Query"


			Case Action.ActionType.eAction_CreateDashboard
				Return "Create Dashboard"
			Case Action.ActionType.eAction_UpdateDashboard
				Return "Update Dashboard"
			Case Action.ActionType.eAction_DeleteDashboard
				Return "Delete Dashboard"


			Case Action.ActionType.eAction_CreateUser
				Return "Create User"
			Case Action.ActionType.eAction_UpdateUser
				Return "Update User"
			Case Action.ActionType.eAction_DeleteUser
				Return "Delete User"


			Case Action.ActionType.eAction_CreateGroupMembership
				Return "Add Group Membership"
			Case Action.ActionType.eAction_DeleteGroupMembership
				Return "Remove Group Membership"


			Case Action.ActionType.eAction_SetPassword
				Return "Set Password"


			Case Action.ActionType.eAction_CreateBucket
				Return "Create Bucket"
			Case Action.ActionType.eAction_UpdateBucket
				Return "Update Bucket"
			Case Action.ActionType.eAction_DeleteBucket
				Return "Delete Bucket"
			Case Action.ActionType.eAction_CreateItemType
				Return "Create Item Type"
			Case Action.ActionType.eAction_UpdateItemType
				Return "Update Item Type"
			Case Action.ActionType.eAction_DeleteItemType
				Return "Delete Item Type"
			Case Action.ActionType.eAction_CreateLink
				Return "Create Link"
			Case Action.ActionType.eAction_UpdateLink
				Return "Update Link"
			Case Action.ActionType.eAction_DeleteLink
				Return "Delete Link"
			Case Action.ActionType.eAction_CreateValidLink
				Return "Create Valid Link"
			Case Action.ActionType.eAction_UpdateValidLink
				Return "Update Valid Link"
			Case Action.ActionType.eAction_DeleteValidLink
				Return "Delete Valid Link"
			Case Action.ActionType.eAction_CreateLifeCycle
				Return "Create Lifecycle"
			Case Action.ActionType.eAction_UpdateLifeCycle
				Return "Update Lifecycle"
			Case Action.ActionType.eAction_DeleteLifeCycle
				Return "Delete Lifecycle"
			Case Action.ActionType.eAction_CreateStatus
				Return "Create Status"
			Case Action.ActionType.eAction_UpdateStatus
				Return "Update Status"
			Case Action.ActionType.eAction_DeleteStatus
				Return "Delete Status"
			Case Action.ActionType.eAction_CreateGroup
				Return "Create Group"
			Case Action.ActionType.eAction_UpdateGroup
				Return "Update Group"
			Case Action.ActionType.eAction_DeleteGroup
				Return "Delete Group"
			Case Action.ActionType.eAction_CreateRole
				Return "Create Role"
			Case Action.ActionType.eAction_UpdateRole
				Return "Update Role"
			Case Action.ActionType.eAction_DeleteRole
				Return "Delete Role"


			Case Action.ActionType.eAction_CreateExternalDataSource
				Return "Create External Data Source"
			Case Action.ActionType.eAction_UpdateExternalDataSource
				Return "Update External Data Source"
			Case Action.ActionType.eAction_DeleteExternalDataSource
				Return "Delete External Data Source"

			Case Action.ActionType.eAction_CreateScheduledJob
				Return "Create Scheduled Job"
			Case Action.ActionType.eAction_UpdateScheduledJob
				Return "Update Scheduled Job"
			Case Action.ActionType.eAction_DeleteScheduledJob
				Return "Delete Scheduled Job"

			Case Action.ActionType.eAction_CreateSecProfile
				Return "Create Security Profile"
			Case Action.ActionType.eAction_UpdateSecProfile
				Return "Update Security Profile"
			Case Action.ActionType.eAction_DeleteSecProfile
				Return "Delete Security Profile"
			Case Action.ActionType.eAction_PermitAccess
				Return "Permit Access"
			Case Action.ActionType.eAction_RemoveAccess
				Return "Remove Access"

			Case Else
				Throw New System.ArgumentOutOfRangeException("reActionType")
		End Select
	End Function


End Class

''' <summary>
''' A typed list of FieldAction built on SerializableTypedArrayList, which provides storage and
''' serialization. NewMember turns one serialized member back into a FieldAction. The Add overloads
''' differ in filtering: the FieldAction overload adds unconditionally, the string overload skips
''' unchanged values, and the form overload applies mode, change and audit rules.
''' </summary>
<Serializable()> _
Public Class FieldActionsList
	Inherits SerializableTypedArrayList

	''' <summary>
	''' These numbers (eDelete=0, eUpdate=1, eCreate=2) run in the opposite order to
	''' Action.ActionMode (1 to 3), so the two enums cannot be cast into each other. The extra names
	''' are aliases that share the three values.
	''' </summary>
	Public Enum eActionMode
		eDelete
		eUpdate
		eCreate
		DeletedObjectInfo = eDelete
		DontDetectDifferences = eDelete
		Created = eUpdate
		ActionLogForSingleItem = eUpdate
		SetFields = eCreate
		DetectDifferences = eCreate
	End Enum
	Public Sub New()
	End Sub
	Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)
	End Sub
	Public Overloads Sub Add(ByVal rzFieldAction As FieldAction)
		MyBase.Add(rzFieldAction)
	End Sub

	Public Sub New(ByVal rzSO As SerializedObject)
		MyBase.New(rzSO)
	End Sub
	Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
		Add(New FieldAction(rzSO))
	End Sub

	''' <summary>
	''' Appends every entry of the other list through the typed Add, in its order. Passing Nothing
	''' fails when For Each starts.
	''' </summary>
	Public Overloads Sub Add(ByVal rzFieldActions As FieldActionsList)
		For Each zFieldAction As FieldAction In rzFieldActions
			Add(zFieldAction)
		Next
	End Sub
	''' <summary>
	''' No entry is recorded when the values are equal. VB string equality treats Nothing and "" as
	''' equal, so a change from Nothing to "" is also skipped.
	''' </summary>
	Public Overloads Sub Add( _
	 ByVal reChangeType As FieldAction.FieldChangeType, _
	 ByVal rstrFieldname As String, _
	 ByVal rstrOldValue As String, _
	 ByVal rstrNewValue As String)
		If rstrOldValue = rstrNewValue Then Return
		MyBase.Add(New FieldAction(reChangeType, rstrFieldname, rstrOldValue, rstrNewValue))
	End Sub
	''' <summary>
	''' Nothing lists are replaced by empty ones before comparing, so a missing side counts as no
	''' values. At most one eDelta entry is added. Its old value is the resolved text of the
	''' deletions Compare reports, and its new value is the resolved text of the additions. Nothing
	''' is added when Compare reports neither.
	''' </summary>
	Public Sub AddResolve( _
	 ByVal rzCache As CacheBase, _
	 ByVal rstrFieldname As String, _
	 ByVal rzOldValues As Strings, _
	 ByVal rzNewValues As Strings)
		If rzOldValues Is Nothing Then rzOldValues = New Strings
		If rzNewValues Is Nothing Then rzNewValues = New Strings
		Dim zCompare As StringsListComparisonResults
		zCompare = rzOldValues.Compare(rzNewValues)
		If zCompare.Additions.Count > 0 OrElse zCompare.Deletions.Count > 0 Then
			MyBase.Add(New FieldAction( _
			 FieldAction.FieldChangeType.eDelta, _
			 rstrFieldname, _
			 zCompare.Deletions.ResolveItems(rzCache).ToString, _
			 zCompare.Additions.ResolveItems(rzCache).ToString _
			 ))
		End If

	End Sub

	''' <summary>
	''' Walks the field definitions in their order and only considers fields that have data. A field
	''' is audited in update mode when IsChanged is set, and in create or delete mode when its Value
	''' is non-empty. It must also be marked IsAudited. History and attachment fields hand off to
	''' their own GetAudit, which appends to this list. Every other audited field gets one eNormal
	''' entry, labelled with the form's label text or, failing that, the field ID.
	''' </summary>
	Public Overloads Sub Add( _
	 ByVal rzCache As CacheBase, _
	 ByVal rzFieldDefs As FieldDefCollection, _
	 ByVal rzDisplayItems As FormDisplayItemCollection, _
	 ByVal rzFieldDatas As FieldDataCollection, _
	 ByVal rzActionMode As eActionMode _
	 )
		For Each zFieldDef As FieldDef In rzFieldDefs
			If rzFieldDatas.Exists(zFieldDef.ID) Then
				Dim zFieldData As FieldData = rzFieldDatas(zFieldDef.ID)
				If _
				 (rzActionMode = eActionMode.eUpdate AndAlso zFieldData.IsChanged) _
				 OrElse _
				 (rzActionMode = eActionMode.eDelete AndAlso zFieldData.Value <> "") _
				 OrElse _
				 (rzActionMode = eActionMode.eCreate AndAlso zFieldData.Value <> "") _
				 Then
					If zFieldDef.IsAudited Then
						Dim rstrFieldDisplayName As String = ""
						If rzDisplayItems.Exists(zFieldDef.ID) Then
							rstrFieldDisplayName = rzDisplayItems(zFieldDef.ID).LabelText
						End If
						' A missing form item or an empty label both fall back to the field ID, so
						' entries never carry an empty field name.
						If rstrFieldDisplayName = "" Then
							rstrFieldDisplayName = zFieldDef.ID
						End If

						' Me is passed to GetAudit so that those collections add their own entries
						' here. Continue For then skips the generic entry, so these formats never
						' get a second, plain before/after entry.
						Select Case zFieldDef.Format
							Case FieldDef.FieldFormat.History
								Dim zOldHistory As HistoryEntryList, zNewHistory As HistoryEntryListChanges
								' History always compares OriginalValue with NewValue, whatever
								' the mode.
								zOldHistory = New HistoryEntryList(zFieldData.OriginalValue)
								zNewHistory = New HistoryEntryListChanges(New SerializedData(zFieldData.NewValue))
								zNewHistory.GetAudit(Me, rstrFieldDisplayName, zOldHistory)
								Continue For

							Case FieldDef.FieldFormat.Attachments
								Dim zOldFiles, zNewFiles As FileAttachmentCollection
								zOldFiles = Nothing
								zNewFiles = Nothing
								' An empty collection stands in for the side that does not exist.
								' Create compares nothing against the new files, delete compares
								' the old files against nothing, and update compares both.
								Select Case rzActionMode
									Case eActionMode.eCreate
										zOldFiles = New FileAttachmentCollection
										zNewFiles = New FileAttachmentCollection(New SerializedData(zFieldData.NewValue))
									Case eActionMode.eDelete
										zOldFiles = New FileAttachmentCollection(New SerializedData(zFieldData.OriginalValue))
										zNewFiles = New FileAttachmentCollection
									Case eActionMode.eUpdate
										zOldFiles = New FileAttachmentCollection(New SerializedData(zFieldData.OriginalValue))
										zNewFiles = New FileAttachmentCollection(New SerializedData(zFieldData.NewValue))
								End Select
								zOldFiles.GetAudit(Me, rstrFieldDisplayName, zNewFiles)
								Continue For

						End Select

						Dim rstrOldValue As String = ""
						Dim rstrNewValue As String = ""
						Dim rstrOrigValue As String = ""
						Dim rstrFinalVal As String = ""
						' Decides what counts as before and after. Create treats Value as the
						' final value with an empty original, delete treats Value as the original
						' with an empty final, and update uses OriginalValue and NewValue.
						Select Case rzActionMode
							Case eActionMode.eCreate
								rstrOrigValue = ""
								rstrFinalVal = zFieldData.Value
							Case eActionMode.eDelete
								rstrOrigValue = zFieldData.Value
								rstrFinalVal = ""
							Case eActionMode.eUpdate
								rstrOrigValue = zFieldData.OriginalValue
								rstrFinalVal = zFieldData.NewValue
						End Select

						' Alphanumeric and Text values have each single quote doubled, so it's
						' becomes it''s. CimeraObject values are turned into display text by the
						' cache only when non-empty, so an empty ID stays "". Boolean values go
						' through FormatBooleanValue. Other formats are copied unchanged.
						Select Case zFieldDef.Format
							Case FieldDef.FieldFormat.Alphanumeric, FieldDef.FieldFormat.Text
								rstrOldValue = rstrOrigValue.Replace("'", "''")
								rstrNewValue = rstrFinalVal.Replace("'", "''")
							Case FieldDef.FieldFormat.History
								rstrNewValue = rstrFinalVal.Replace("'", "''")
							Case FieldDef.FieldFormat.CimeraObject
								If rstrOrigValue <> "" Then rstrOldValue = rzCache.ToString(rstrOrigValue)
								If rstrFinalVal <> "" Then rstrNewValue = rzCache.ToString(rstrFinalVal)
							Case FieldDef.FieldFormat.Boolean
								rstrOldValue = FormatBooleanValue(rstrOrigValue)
								rstrNewValue = FormatBooleanValue(rstrFinalVal)
							Case Else
								rstrOldValue = rstrOrigValue
								rstrNewValue = rstrFinalVal
						End Select

						' Unlike the string Add overload, no old-equals-new check is made here.
						' The filtering has already happened through IsChanged or the non-empty
						' Value test.
						Dim zFieldAction As New FieldAction(FieldAction.FieldChangeType.eNormal, rstrFieldDisplayName, rstrOldValue, rstrNewValue)
						MyBase.Add(zFieldAction)
					End If
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' Maps only the exact strings "0" and "1". Anything else, including "", "true" or "-1",
	''' becomes "", which then shows as an absent value in FieldAction.ToString.
	''' </summary>
	Private Shared Function FormatBooleanValue(rstrValue As String) As String
		Select Case rstrValue
			Case "0"
				Return "False"
			Case "1"
				Return "True"
			Case Else
				Return ""
		End Select
	End Function

	Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As FieldAction
		Get
			' Casts the base list's element, which holds because every Add overload only inserts
			' FieldAction objects.
			Item = CType(MyBase.Item(rintIndex), FieldAction)
		End Get
	End Property

	''' <summary>
	''' Joins the text of each entry with a trailing space after every one, so two entries give "[A]
	''' +'x' [B] -'y' ". An empty list gives "".
	''' </summary>
	Public Overrides Function ToString() As String
		Dim rstr As New System.Text.StringBuilder
		For Each zFieldAction As FieldAction In Me
			rstr.Append(zFieldAction.ToString)
			rstr.Append(" ")
		Next
		Return rstr.ToString
	End Function
End Class

''' <summary>
''' Records one field change: its kind, the field's display name, and the old and new text. It is
''' read-only after construction and persists the same way as Action, with a positional
''' SerializedObject wrapped under "BASE".
''' </summary>
<Serializable()> _
Public Class FieldAction
	Implements ISerializable
	Implements ICimeraSerializable

	''' <summary>
	''' eNormal entries hold a plain before and after value. eDelta entries, made by AddResolve,
	''' hold the removed items as the old value and the added items as the new value. Created is an
	''' alias of eNormal.
	''' </summary>
	Public Enum FieldChangeType
		eNormal
		eDelta
		Created = eNormal
	End Enum
	Private meChangeType As FieldChangeType
	Private mstrFieldname As String
	Private mstrOldValue As String
	Private mstrNewValue As String

	Public Sub New(ByVal reChangeType As FieldChangeType, ByVal rstrFieldname As String, ByVal rstrOldValue As String, ByVal rstrNewValue As String)
		meChangeType = reChangeType
		mstrFieldname = rstrFieldname
		mstrOldValue = rstrOldValue
		mstrNewValue = rstrNewValue
	End Sub
	Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
		Me.New(New SerializedObject(info.GetString("BASE")))
	End Sub
	Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements ISerializable.GetObjectData
		info.AddValue("BASE", SerializeObject.ToString, GetType(String))
	End Sub

	''' <summary>
	''' Slots 0 to 3 mirror the payload order in SerializeObject; both must change together.
	''' </summary>
	Public Sub New(ByVal rzSO As SerializedObject)
		meChangeType = CType(rzSO.GetString(0), FieldChangeType)
		mstrFieldname = rzSO.GetString(1)
		mstrOldValue = rzSO.GetString(2)
		mstrNewValue = rzSO.GetString(3)
	End Sub
	Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
		SerializeObject = New SerializedObject( _
		 Me.GetType.Name, Nothing, _
		 meChangeType, _
		 mstrFieldname, _
		 mstrOldValue, _
		 mstrNewValue _
		 )
	End Function

	Public ReadOnly Property ChangeType() As FieldChangeType
		Get
			Return meChangeType
		End Get
	End Property
	Public ReadOnly Property FieldName() As String
		Get
			Return mstrFieldname
		End Get
	End Property
	Public ReadOnly Property OldValue() As String
		Get
			Return mstrOldValue
		End Get
	End Property
	Public ReadOnly Property NewValue() As String
		Get
			Return mstrNewValue
		End Get
	End Property
	''' <summary>
	''' Empty sides are left out and eDelta entries get a "d" marker. For example, Status changing
	''' from Open to Closed gives "[Status] -'Open' +'Closed'". A delta that only added B to Owners
	''' gives "[Owners] +d'B'". Values are inserted without escaping, so a quote inside a value is
	''' not distinguished from the delimiters.
	''' </summary>
	Public Overrides Function ToString() As String
		Dim rstr As New Text.StringBuilder
		Dim rstrDelta As String
		rstrDelta = ""
		If ChangeType = FieldChangeType.eDelta Then
			rstrDelta = "d"
		End If
		rstr.Append("[")
		rstr.Append(FieldName)
		rstr.Append("]")
		If OldValue <> "" Then
			rstr.Append(" -")
			rstr.Append(rstrDelta)
			rstr.Append("'")
			rstr.Append(OldValue)
			rstr.Append("'")
		End If
		If NewValue <> "" Then
			rstr.Append(" +")
			rstr.Append(rstrDelta)
			rstr.Append("'")
			rstr.Append(NewValue)
			rstr.Append("'")
		End If
		Return rstr.ToString
	End Function
End Class

#End Region

#Region "Security"

Public Class SecurityServices

#Region "Key-based encrypt/decrypt"

	''' <summary>Encrypts data using a key.</summary>
	Public Shared Function Encrypt(ByVal rstrDataToEncrypt As String, ByVal rstrKeyAndIV As String) As String
		' The exact key string "SSPI" turns encryption into a pass-through that returns the input
		' unchanged; Decrypt honours the same value.
		If rstrKeyAndIV = "SSPI" Then Return rstrDataToEncrypt

		Dim rbyDataToEncrypt() As Byte

		rbyDataToEncrypt = (New System.Text.UTF8Encoding).GetBytes(rstrDataToEncrypt)

		Using rstr As MemoryStream = New MemoryStream
			Dim rzEncryption As System.Security.Cryptography.SymmetricAlgorithm
			Dim rbyKey(), rbyIV() As Byte
			Dim rstrKeyParts() As String

			' SymmetricAlgorithm.Create returns the runtime's default symmetric algorithm.
			' Encrypt, Decrypt and GetSessionKey all call it, so they agree only while that
			' default stays the same, and the key and IV sizes must suit it.
			rzEncryption = SymmetricAlgorithm.Create
			' The key string must contain a "#". Without one, reading part 1 raises
			' IndexOutOfRangeException. Text that is not valid base64 on either side raises
			' FormatException.
			rstrKeyParts = rstrKeyAndIV.Split("#"c)
			rbyKey = System.Convert.FromBase64String(rstrKeyParts(0))
			rbyIV = System.Convert.FromBase64String(rstrKeyParts(1))

			Dim rzCryptoStream As New CryptoStream(rstr, rzEncryption.CreateEncryptor(rbyKey, rbyIV), CryptoStreamMode.Write)
			rzCryptoStream.Write(rbyDataToEncrypt, 0, rbyDataToEncrypt.Length)
			' Closing the CryptoStream writes the final padded block. It must happen before
			' ToArray or the output would be truncated. ToArray still works after the MemoryStream
			' is closed.
			rzCryptoStream.Close()

			Dim rstrEncryptedData As String
			rstrEncryptedData = System.Convert.ToBase64String(rstr.ToArray)

			rstr.Close()
			Return rstrEncryptedData
		End Using
	End Function

	''' <summary>Decrypts data using a key.</summary>
	Public Shared Function Decrypt(ByVal rstrDataToDecrypt As String, ByVal rstrKeyAndIV As String) As String
		If rstrKeyAndIV = "SSPI" Then Return rstrDataToDecrypt

		Dim rbyDataToDecrypt() As Byte

		' The input must be the base64 text that Encrypt produced; anything else fails here with
		' FormatException before any decryption.
		rbyDataToDecrypt = System.Convert.FromBase64String(rstrDataToDecrypt)

		Using rzInput As MemoryStream = New MemoryStream(rbyDataToDecrypt)
			Dim rzEncryption As System.Security.Cryptography.SymmetricAlgorithm
			Dim rbyKey(), rbyIV() As Byte
			Dim rstrKeyParts() As String

			rzEncryption = SymmetricAlgorithm.Create
			Using rzEncryption
				rstrKeyParts = rstrKeyAndIV.Split("#"c)
				rbyKey = System.Convert.FromBase64String(rstrKeyParts(0))
				rbyIV = System.Convert.FromBase64String(rstrKeyParts(1))

				' The reader decodes as UTF-8 unless a byte order mark says otherwise, which
				' matches the UTF-8 bytes that Encrypt wrote. ReadToEnd returns the whole
				' plaintext as one string.
				Using rzDecryptor As ICryptoTransform = rzEncryption.CreateDecryptor(rbyKey, rbyIV), rzCryptoStream As New CryptoStream(rzInput, rzDecryptor, CryptoStreamMode.Read), rstrReader As New StreamReader(rzCryptoStream, True)
					Return rstrReader.ReadToEnd
				End Using
			End Using
		End Using
	End Function

#End Region

#Region "Generate encryption keys"

	''' <summary>Uses a password/passphrase to generate a key and IV for use in encryption.</summary>
	''' <remarks>
	'''  The standard scheme for generating encryption keys and IVs from a passphrase is to use the
	'''  PasswordDeriveBytes, specifying a salt with it. See:
	'''  http://msdn.microsoft.com/en-us/library/92f9ye3s(v=VS.80).aspx#Y303
	'''  The salt is hard-coded to avoid any unpleasant surprises if the salt changes.
	''' </remarks>
	Public Shared Function GetKeyFromPassword(ByVal rstrPassword As String) As String
		GetKeyFromPassword = ""

		Dim rstrPassPhrase As String
		' Leading and trailing spaces are removed first, so " pass " and "pass" derive the same
		' key.
		rstrPassPhrase = rstrPassword.Trim

		Dim rstrSaltValue As String
		Dim rzSaltValueBytes() As Byte

		rstrSaltValue = "ciaoforthat"
		' The salt is fixed, so the same password always yields the same key and IV. Changing it
		' would make text encrypted under the existing keys undecryptable.
		rzSaltValueBytes = System.Text.Encoding.UTF8.GetBytes(rstrSaltValue)

		Using rzPasswordDeriveBytes As PasswordDeriveBytes = New PasswordDeriveBytes(rstrPassPhrase, rzSaltValueBytes)
			Dim rbyKey(), rbyIV() As Byte
			' GetBytes reads successive bytes from one derivation stream: the key is the first 32
			' bytes and the IV the next 16. Swapping these calls or changing the lengths gives a
			' different key and IV for every password.
			rbyKey = rzPasswordDeriveBytes.GetBytes(32) '32 bytes = 256 bits for the key
			rbyIV = rzPasswordDeriveBytes.GetBytes(16) '16 bytes = 128 bits for IV

			' Produces the same "key#IV" layout that Encrypt and Decrypt split apart.
			GetKeyFromPassword = System.Convert.ToBase64String(rbyKey) & "#" & System.Convert.ToBase64String(rbyIV)

		End Using
	End Function

	''' <summary>
	''' Each call returns a fresh random key and IV from the default algorithm in the "key#IV"
	''' layout. Unlike GetKeyFromPassword, it cannot be reproduced later, so the caller has to keep
	''' the result.
	''' </summary>
	Public Shared Function GetSessionKey() As String
		GetSessionKey = ""

		Using rzEncryption As SymmetricAlgorithm = SymmetricAlgorithm.Create
			GetSessionKey = Convert.ToBase64String(rzEncryption.Key) & "#" & Convert.ToBase64String(rzEncryption.IV)
		End Using
	End Function

#End Region

#Region "Access Enums"


	''' <summary>
	''' Unlisted values return "" instead of throwing, unlike Action.ToString.
	''' </summary>
	Public Shared Function AccessLevelToString(ByVal reAccessLevel As ge_AccessLevel) As String

		Select Case reAccessLevel
			Case ge_AccessLevel.None
				AccessLevelToString = "None"
			Case ge_AccessLevel.Execute
				AccessLevelToString = "Execute"
			Case ge_AccessLevel.Read
				AccessLevelToString = "Read"
			Case ge_AccessLevel.Use
				AccessLevelToString = "Use"
			Case ge_AccessLevel.Update
				AccessLevelToString = "Update"
			Case ge_AccessLevel.Create
				AccessLevelToString = "Create"
			Case ge_AccessLevel.Delete
				AccessLevelToString = "Delete"
			Case ge_AccessLevel.Undefined
				AccessLevelToString = "Undefined"
			Case Else
				AccessLevelToString = ""
		End Select
	End Function

#End Region

#Region "Domain/User"
	Public Class DomainAndUser
		Public Domain As String
		Public UserId As String
	End Class

	''' <summary>
	''' Splits on every backslash but uses only the first two parts. "DOMAIN\someone" gives Domain
	''' "DOMAIN" and UserId "someone". A name without a backslash gives Domain "" and the whole
	''' string as UserId. "A\B\C" gives Domain "A" and UserId "B", dropping "C". A Nothing input
	''' fails in Split with NullReferenceException.
	''' </summary>
	Public Shared Function ExtractDomainAndUserFromDomainUser(ByVal rstrDomainUser As String) As DomainAndUser

		Dim rstrUserDomain As String()
		rstrUserDomain = rstrDomainUser.Split("\"c)
		If rstrUserDomain.Length > 1 Then
			Return New DomainAndUser With {.Domain = rstrUserDomain(0), .UserId = rstrUserDomain(1)}
		Else
			Return New DomainAndUser With {.Domain = "", .UserId = rstrUserDomain(0)}
		End If

	End Function

#End Region


End Class

#End Region
