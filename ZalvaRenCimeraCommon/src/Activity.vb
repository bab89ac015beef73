' Records one audited operation: the session and user object IDs behind it, when it happened, its
' ActivityType, the primary object it concerned, an optional reason and a list of Actions. A new
' activity gets an uppercase GUID ID and the current local time. The other constructors rebuild an
' activity from stored text values or from a SerializedObject. SerializeObject writes the fields
' into positional slots, and the SerializedObject constructor reads them back in the same order.
' The ISerializable pair wraps that serialized text under the single key "BASE", while
' GetActivityType derives a code from a cached object's class and a mode.
Imports System.Runtime.Serialization

''' <summary>
'''   Defines an activity that the system can store.
''' </summary>
<Serializable()> Public Class Activity
	Implements ISerializable
	Implements ICimeraSerializable

	''' <summary>
	'''   Defines a type of activity. Please note: This should be updated as Actions are added.
	''' </summary>
	Public Enum ActivityType
		''' <summary>
		''' The CI codes reuse the ActivityMode values 1, 2 and 3, so creating, updating and
		''' deleting an item share their numbers with the modes themselves.
		''' </summary>
		eActivity_CreateCI = ActivityMode.eCreate
		eActivity_UpdateCI = ActivityMode.eUpdate
		eActivity_DeleteCI = ActivityMode.eDelete
		eActivity_PromoteCI = 4

		''' <summary>
		''' Each group keeps create, update and delete on consecutive numbers, and GetActivityType
		''' relies on this when it adds 1 or 2 to the create code.
		''' </summary>
		eActivity_CreateCILink = 21
		eActivity_UpdateCILink = 22
		eActivity_DeleteCILink = 23

		eActivity_Connect = 41
		eActivity_Disconnect = 42

		eActivity_CreateUserQuery = 61
		eActivity_UpdateUserQuery = 62
		eActivity_DeleteUserQuery = 63

		eActivity_CreateDashboard = 71
		eActivity_UpdateDashboard = 72
		eActivity_DeleteDashboard = 73

		eActivity_CreateUser = 101
		eActivity_UpdateUser = 102
		eActivity_DeleteUser = 103
		eActivity_EnableUser = 104
		eActivity_DisableUser = 105
		eActivity_SetPassword = 106

		''' <summary>
		''' From here the groups are written in hex and spaced ten apart: &amp;H6F is 111, &amp;H79
		''' is 121 and &amp;H83 is 131, up to &amp;HDD, which is 221.
		''' </summary>
		eActivity_CreateBucket = &H6F
		eActivity_UpdateBucket = &H70
		eActivity_DeleteBucket = &H71

		eActivity_CreateItemType = &H79
		eActivity_UpdateItemType = &H7A
		eActivity_DeleteItemType = &H7B

		eActivity_CreateLink = &H83
		eActivity_UpdateLink = &H84
		eActivity_DeleteLink = &H85

		eActivity_CreateValidLink = &H8D
		eActivity_UpdateValidLink = &H8E
		eActivity_DeleteValidLink = &H8F

		eActivity_CreateLifeCycle = &H97
		eActivity_UpdateLifeCycle = &H98
		eActivity_DeleteLifeCycle = &H99

		eActivity_CreateStatus = &HA1
		eActivity_UpdateStatus = &HA2
		eActivity_DeleteStatus = &HA3

		eActivity_CreateGroup = &HAB
		eActivity_UpdateGroup = &HAC
		eActivity_DeleteGroup = &HAD

		eActivity_CreateRole = &HB5
		eActivity_UpdateRole = &HB6
		eActivity_DeleteRole = &HB7

		eActivity_CreateExternalDataSource = &HBF
		eActivity_UpdateExternalDataSource = &HC0
		eActivity_DeleteExternalDataSource = &HC1

		eActivity_CreateScheduledJob = &HC9
		eActivity_UpdateScheduledJob = &HCA
		eActivity_DeleteScheduledJob = &HCB

		eActivity_CreateSecProfile = &HD3
		eActivity_UpdateSecProfile = &HD4
		eActivity_DeleteSecProfile = &HD5

		eActivity_CreateExtractDatabase=&HDD
		''' <summary>
		''' The names from here on are aliases that carry the same values as the primary names
		''' above. A Select on either name matches the same case, and ToString returns the same
		''' label for both.
		''' </summary>
		CICreate = eActivity_CreateCI
		CIUpdate = eActivity_UpdateCI
		CIDelete = eActivity_DeleteCI
		CIStatusChange = eActivity_PromoteCI
		Logon = eActivity_Connect
		UserQueryCreate = eActivity_CreateUserQuery
		UserQueryUpdate = eActivity_UpdateUserQuery
		UserQueryDelete = eActivity_DeleteUserQuery
		DashboardCreate = eActivity_CreateDashboard
		DashboardUpdate = eActivity_UpdateDashboard
		DashboardDelete = eActivity_DeleteDashboard
		eEnableUser = eActivity_EnableUser
		eDisableUser = eActivity_DisableUser
		eSetOtherUserPassword = eActivity_SetPassword
		Undefined_CreateExternalDataSource = eActivity_CreateExternalDataSource
		Undefined_UpdateExternalDataSource = eActivity_UpdateExternalDataSource
		Undefined_DeleteExternalDataSource = eActivity_DeleteExternalDataSource
		Undefined_CreateScheduledJob = eActivity_CreateScheduledJob
		Undefined_UpdateScheduledJob = eActivity_UpdateScheduledJob
		Undefined_DeleteScheduledJob = eActivity_DeleteScheduledJob
		eAddProfile = eActivity_CreateSecProfile
		eUpdateProfile = eActivity_UpdateSecProfile
		eDeleteProfile = eActivity_DeleteSecProfile
		Maintenance_ExtractDB_Create = eActivity_CreateExtractDatabase
	End Enum

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
	''' <exclude/>
	Public Shared Function GetActivityType(ByVal reMode As ActivityMode, ByVal rzCacheObject As CacheObject) As ActivityType
		Dim reActivityType As ActivityType

		' Select Case True takes the first TypeOf test that holds, so if any of these classes
		' derived from another, the derived class would have to come first. Classes that are not
		' listed throw an ArgumentException. A Nothing argument fails every test and reaches Case
		' Else, where the call to GetType raises a NullReferenceException.
		Select Case True
			Case TypeOf rzCacheObject Is Bucket
				reActivityType = ActivityType.eActivity_CreateBucket
			Case TypeOf rzCacheObject Is ItemType
				reActivityType = ActivityType.eActivity_CreateItemType
			Case TypeOf rzCacheObject Is Link
				reActivityType = ActivityType.eActivity_CreateLink
			Case TypeOf rzCacheObject Is ValidLink
				reActivityType = ActivityType.eActivity_CreateValidLink
			Case TypeOf rzCacheObject Is LifeCycle
				reActivityType = ActivityType.eActivity_CreateLifeCycle
			Case TypeOf rzCacheObject Is Status
				reActivityType = ActivityType.eActivity_CreateStatus
			Case TypeOf rzCacheObject Is User
				reActivityType = ActivityType.eActivity_CreateUser
			Case TypeOf rzCacheObject Is Group
				reActivityType = ActivityType.eActivity_CreateGroup
			Case TypeOf rzCacheObject Is Role
				reActivityType = ActivityType.eActivity_CreateRole
			Case Else
				Throw New ArgumentException("Invalid argument value: " & rzCacheObject.GetType.Name, "rzCacheObject")
		End Select


		' The mode picks an offset from the create code. For a Link (&H83, 131), eUpdate gives 132
		' (eActivity_UpdateLink) and eDelete gives 133 (eActivity_DeleteLink).
		Select Case reMode
			Case ActivityMode.eCreate
				Return reActivityType
			Case ActivityMode.eUpdate
				Return reActivityType + 1
			Case ActivityMode.eDelete
				Return reActivityType + 2
			Case Else
				' Any other ActivityMode value throws here, such as one cast from an integer
				' outside 1 to 3. The aliases Create, Update and Delete match the cases above
				' because they share the same values.
				Throw New ArgumentException("Invalid argument value: " & CStr(reMode), "reMode")
		End Select

	End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

	''' <summary>
	''' Set only by the constructors and exposed through ID, which ActivityCollection.Add also uses
	''' as the collection key.
	''' </summary>
	Private mstrActivityID As String
	''' <summary>
	''' Kept as a CimeraDateTime and converted to local time by the DateTime property on each read.
	''' </summary>
	Private mzDateTime As CimeraDateTime
	Private mstrSessionID As String
	Private mstrUserObjID As String
	Private meType As ActivityType
	''' <summary>
	''' Both primary-object fields stay Nothing after the first two constructors until
	''' SetPrimaryObject is called.
	''' </summary>
	Private mstrPrimaryObjID As String
	Private mstrPrimaryObjSpec As String
	''' <summary>
	''' Nothing when the three-argument constructor is used.
	''' </summary>
	Private mzReasonInfo As ReasonInfo
	''' <summary>
	''' Every constructor assigns a list here, so Actions does not return Nothing after
	''' construction.
	''' </summary>
	Private mzActions As ActionsList

	''' <summary>
	'''   Identifies a mode that a Cache Object is being acted upon.
	''' </summary>
	Public Enum ActivityMode
		''' <summary>
		''' eUpdate and eDelete take 2 and 3 implicitly, and the CI codes in ActivityType are
		''' defined from these values.
		''' </summary>
		eCreate = 1
		eUpdate
		eDelete
		Create = eCreate
		Update = eUpdate
		Delete = eDelete
	End Enum

	''' <exclude/>
	Public Sub New(ByVal rstrSessionID As String, ByVal rstrUserObjID As String, ByVal reType As ActivityType, ByVal rzReasonInfo As ReasonInfo)
		' A fresh uppercase GUID string gives each new Activity its own ID, and the timestamp is
		' the current local time.
		mstrActivityID = System.Guid.NewGuid.ToString.ToUpper
		mzDateTime = New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.eLocal)
		mstrSessionID = rstrSessionID
		mstrUserObjID = rstrUserObjID
		meType = reType
		mzReasonInfo = rzReasonInfo
		mzActions = New ActionsList
	End Sub

	''' <summary>
	''' An activity with no reason given.
	''' </summary>
	Public Sub New(ByVal rstrSessionID As String, ByVal rstrUserObjID As String, ByVal reType As ActivityType)
		' Passes Nothing as the reason, so the ReasonInfo property returns Nothing for an activity
		' built this way.
		Me.New(rstrSessionID, rstrUserObjID, reType, Nothing)
	End Sub

	''' <summary>
	''' Rebuilds an activity from stored text values. The user and primary object IDs are
	''' uppercased, so neither may be Nothing. The reason is built from its text, and the actions
	''' list starts empty.
	''' </summary>
	Public Sub New(ByVal rstrActivityID As String, ByVal rstrDateTime As String, ByVal rstrSessionID As String, ByVal rstrUserObjID As String, ByVal reType As ActivityType, ByVal rstrPrimaryObjID As String, ByVal rstrPrimaryObjSpec As String, ByVal rstrReasonText As String)
		mstrActivityID = rstrActivityID
		mzDateTime = New CimeraDateTime(rstrDateTime)
		mstrSessionID = rstrSessionID
		mstrUserObjID = rstrUserObjID.ToUpper
		meType = reType
		mstrPrimaryObjID = rstrPrimaryObjID.ToUpper
		mstrPrimaryObjSpec = rstrPrimaryObjSpec
		mzReasonInfo = New ReasonInfo(rstrReasonText)
		mzActions = New ActionsList

	End Sub

	''' <summary>
	''' Reads back the single string that GetObjectData stored under "BASE" and hands it to the
	''' SerializedObject constructor, so the key must match on both sides.
	''' </summary>
	Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
		Me.New(New SerializedObject(info.GetString("BASE")))
	End Sub

	Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
		' Stores the whole object as the text of its SerializedObject, so the formatter holds one
		' string value rather than the separate fields.
		info.AddValue("BASE", Me.SerializeObject.ToString, GetType(String))
	End Sub

	''' <summary>
	'''   Instantiates this Activity object.
	''' </summary>
	''' <param name="rzSO">The SerializedObject created by the SerializeObject method.</param>
	Public Sub New(ByVal rzSO As SerializedObject)

		' Slots are read by position and must follow the argument order in SerializeObject: 0 ID,
		' 1 date, 2 type, 3 session, 4 user, 5 primary spec, 6 reason, 7 primary ID, 8 actions.
		mstrActivityID = rzSO.GetString(0)
		mzDateTime = New CimeraDateTime(rzSO.GetString(1))
		' CType converts the text of slot 2 back into an ActivityType value.
		meType = CType(rzSO.GetString(2), ActivityType)
		mstrSessionID = rzSO.GetString(3)
		mstrUserObjID = rzSO.GetString(4)
		mstrPrimaryObjSpec = rzSO.GetString(5)
		' The reason and the actions are nested SerializedObjects, and each is rebuilt by its own
		' constructor.
		mzReasonInfo = New ReasonInfo(rzSO.GetSO(6))
		mstrPrimaryObjID = rzSO.GetString(7)
		mzActions = New ActionsList(rzSO.GetSO(8))

	End Sub

	''' <summary>
	'''   This method returns a SerializedObject of this object.
	''' </summary>
	Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject

		' After the type name and Nothing, the values follow the slot order that the
		' SerializedObject constructor reads, so changing one order without the other breaks the
		' round trip. The date is passed in its string form, and the reason and actions are passed
		' as objects.
		SerializeObject = New SerializedObject(Me.GetType.Name, Nothing, mstrActivityID, mzDateTime.ToString, meType, mstrSessionID, mstrUserObjID, mstrPrimaryObjSpec, mzReasonInfo, mstrPrimaryObjID, mzActions)

	End Function


	''' <exclude/>
	Public ReadOnly Property ID() As String
		Get
			ID = mstrActivityID
		End Get
	End Property

	''' <summary>
	'''   Identifies the date and time that the Activity occured.
	''' </summary>
	Public ReadOnly Property [DateTime]() As System.DateTime
		Get
			' Converts the stored time to local time on every read.
			[DateTime] = mzDateTime.ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal)
		End Get
	End Property

	''' <summary>
	'''   Identifies the session ID.
	''' </summary>
	Public ReadOnly Property SessionID() As String
		Get
			SessionID = mstrSessionID
		End Get
	End Property


	''' <summary>
	'''	  Identifies the User ID that performed the Activity.
	''' </summary>
	Public ReadOnly Property UserObjectID() As String
		Get
			UserObjectID = mstrUserObjID
		End Get
	End Property


	''' <summary>
	'''   Defines the type of Activity that occured.
	''' </summary>
	''' <remarks>
	''' <seealso cref="ActivityType">ActivityType</seealso>.
	''' </remarks>
	Public ReadOnly Property Type() As ActivityType
		Get
			Type = meType
		End Get
	End Property


	''' <exclude/>
	Public ReadOnly Property PrimaryObjectID() As String
		Get
			PrimaryObjectID = mstrPrimaryObjID
		End Get
	End Property

	''' <exclude/>
	Public ReadOnly Property PrimaryObjectSpec() As String
		Get
			PrimaryObjectSpec = mstrPrimaryObjSpec
		End Get
	End Property

	''' <exclude/>
	Public Sub SetPrimaryObject(ByVal rstrPrimaryObjID As String, ByVal rstrPrimaryObjSpec As String)
		' Uppercased in the same way as in the stored-text constructor, so passing Nothing for the
		' ID throws here.
		mstrPrimaryObjID = rstrPrimaryObjID.ToUpper
		mstrPrimaryObjSpec = rstrPrimaryObjSpec
	End Sub

	''' <summary>
	'''   Provides access to the reason info object that defines the language independant reason for the modification.
	''' </summary>
	Public ReadOnly Property ReasonInfo() As ReasonInfo
		Get
			ReasonInfo = mzReasonInfo
		End Get
	End Property


	''' <exclude/>
	Public ReadOnly Property Actions() As ActionsList
		Get
			Actions = mzActions
		End Get
	End Property


	''' <exclude/>
	Public Shared Function ActivityTypeToInteger(ByVal reActivityType As ActivityType) As Integer
		' Returns the underlying number, for example 112 for eActivity_UpdateBucket.
		Return CInt(reActivityType)
	End Function

	''' <exclude/>
	Public Shared Function [ToString](ByVal reActivityType As ActivityType) As String
		' Labels are chosen by value, so alias names get the same text as their primary names. The
		' CILink and Link groups share the labels "Create Link", "Update Link" and "Delete Link",
		' so the label alone does not tell them apart.
		Select Case reActivityType
			Case ActivityType.eActivity_CreateCI : Return "Create Item"
			Case ActivityType.eActivity_UpdateCI : Return "Update Item"
			Case ActivityType.eActivity_DeleteCI : Return "Delete Item"
			Case ActivityType.eActivity_PromoteCI : Return "Promote Item"

			Case ActivityType.eActivity_CreateCILink : Return "Create Link"
			Case ActivityType.eActivity_UpdateCILink : Return "Update Link"
			Case ActivityType.eActivity_DeleteCILink : Return "Delete Link"

			Case ActivityType.eActivity_Connect : Return "Connect"
			Case ActivityType.eActivity_Disconnect : Return "Disconnect"

			Case ActivityType.eActivity_CreateUserQuery : Return "Create Query"
			Case ActivityType.eActivity_UpdateUserQuery : Return "Update Query"
			Case ActivityType.eActivity_DeleteUserQuery : Return "Delete Query"

			Case ActivityType.eActivity_CreateDashboard : Return "Create Dashboard"
			Case ActivityType.eActivity_UpdateDashboard : Return "Update Dashboard"
			Case ActivityType.eActivity_DeleteDashboard : Return "Delete Dashboard"

			Case ActivityType.eActivity_CreateUser : Return "Create User"
			Case ActivityType.eActivity_UpdateUser : Return "Update User"
			Case ActivityType.eActivity_DeleteUser : Return "Delete User"
			Case ActivityType.eActivity_EnableUser : Return "Enable User"
			Case ActivityType.eActivity_DisableUser : Return "Disable User"
			Case ActivityType.eActivity_SetPassword : Return "Set Password"

			Case ActivityType.eActivity_CreateBucket : Return "Create Bucket"
			Case ActivityType.eActivity_UpdateBucket : Return "Update Bucket"
			Case ActivityType.eActivity_DeleteBucket : Return "Delete Bucket"

			Case ActivityType.eActivity_CreateItemType : Return "Create Item Type"
			Case ActivityType.eActivity_UpdateItemType : Return "Update Item Type"
			Case ActivityType.eActivity_DeleteItemType : Return "Delete Item Type"

			Case ActivityType.eActivity_CreateLink : Return "Create Link"
			Case ActivityType.eActivity_UpdateLink : Return "Update Link"
			Case ActivityType.eActivity_DeleteLink : Return "Delete Link"

			Case ActivityType.eActivity_CreateValidLink : Return "Create Valid Link"
			Case ActivityType.eActivity_UpdateValidLink : Return "Update Valid Link"
			Case ActivityType.eActivity_DeleteValidLink : Return "Delete Valid Link"

			Case ActivityType.eActivity_CreateLifeCycle : Return "Create Lifecycle"
			Case ActivityType.eActivity_UpdateLifeCycle : Return "Update Lifecycle"
			Case ActivityType.eActivity_DeleteLifeCycle : Return "Delete Lifecycle"

			Case ActivityType.eActivity_CreateStatus : Return "Create Status"
			Case ActivityType.eActivity_UpdateStatus : Return "Update Status"
			Case ActivityType.eActivity_DeleteStatus : Return "Delete Status"

			Case ActivityType.eActivity_CreateGroup : Return "Create Group"
			Case ActivityType.eActivity_UpdateGroup : Return "Update Group"
			Case ActivityType.eActivity_DeleteGroup : Return "Delete Group"

			Case ActivityType.eActivity_CreateRole : Return "Create Role"
			Case ActivityType.eActivity_UpdateRole : Return "Update Role"
			Case ActivityType.eActivity_DeleteRole : Return "Delete Role"

			Case ActivityType.eActivity_CreateExternalDataSource : Return "Create External Data Source"
			Case ActivityType.eActivity_UpdateExternalDataSource : Return "Update External Data Source"
			Case ActivityType.eActivity_DeleteExternalDataSource : Return "Delete External Data Source"

			Case ActivityType.eActivity_CreateScheduledJob : Return "Create Scheduled Job"
			Case ActivityType.eActivity_UpdateScheduledJob : Return "Update Scheduled Job"
			Case ActivityType.eActivity_DeleteScheduledJob : Return "Delete Scheduled Job"

			Case ActivityType.eActivity_CreateSecProfile : Return "Create Security Profile"
			Case ActivityType.eActivity_UpdateSecProfile : Return "Update Security Profile"
			Case ActivityType.eActivity_DeleteSecProfile : Return "Delete Security Profile"

			Case ActivityType.eActivity_CreateExtractDatabase : Return "Create Extract Database"

			Case Else
				' Any value not listed throws ArgumentOutOfRangeException, such as an integer cast
				' to ActivityType.
				Throw New System.ArgumentOutOfRangeException("reActivityType")
		End Select
	End Function


End Class
