' Defines the cached User and Role entities and a keyed collection of roles. Each entity
' round-trips in two forms: a positional SerializedObject, whose index order must match between
' the SerializedObject constructor and SerializeObject, and named XML nodes read back by name. The
' ISerializable constructor unwraps the string stored under "BASE" into the positional form. The
' cache layer calls CacheValidation to collect messages and the GetAuditDetailsFor methods for
' old/new field pairs, and uses IsChanged against an earlier copy, such as one from Clone.
' Uniqueness checks scan the cache's Users or Roles, skipping the entity's own ObjectID.
Imports System
Imports System.ComponentModel
Imports System.Net.Mail
Imports System.Runtime.Serialization
Imports System.Xml
Imports ZalvaRen.CimeraDB
Imports ZalvaRen.Utilities
Imports AppShared = ZalvaRen.Cimera.Common.Shared

''' <summary>
''' A cached account record. After construction only IsEnabled can be changed, so every other edit
''' means building a new User.
''' </summary>
<Serializable()> Public Class User
	Inherits CacheObject
	' User
	Public Enum eAccessLevel
		''' <summary>
		''' NoLogon is 0, so an undefined or default AccessLevel value behaves as NoLogon.
		''' </summary>
		NoLogon = 0
		[ReadOnly] = 1
		Standard = 2
		''' <summary>
		''' External shares the value 0 with NoLogon and LIMITED_ACCESS shares 1 with ReadOnly.
		''' Enum.ToString on a shared value may return either name, and the audit text uses that
		''' result.
		''' </summary>
		External = NoLogon
		LIMITED_ACCESS = [ReadOnly]
		''' <summary>
		''' PSUser is 3, above Standard, but nothing in this class orders levels numerically. The
		''' values are only stored, compared for equality and written out.
		''' </summary>
		PSUser = 3
	End Enum

	''' <summary>
	''' Prefix returned by GetObjectIdPrefix, which identifies User object IDs to the cache layer.
	''' </summary>
	Public Const OBJECTID_PREFIX As String = "USR"

	''' <summary>
	''' CacheValidation reports an overridable error when this is exceeded, while the name limits
	''' below give hard errors.
	''' </summary>
	Public Const MAX_LENGTH_USERID As Integer = 30

	Public Const MAX_LENGTH_FIRSTNAME As Integer = 35
	Public Const MAX_LENGTH_SURNAME As Integer = 35
	Public Const MAX_LENGTH_EMAIL As Integer = 100
	Public Const MAX_LENGTH_COMPANY As Integer = 50

	''' <summary>
	''' Phone1, Phone2 and Phone3 share this single limit.
	''' </summary>
	Public Const MAX_LENGTH_PHONE As Integer = 35

	Public Const MAX_LENGTH_ADDRESS As Integer = 255
	Public Const MAX_LENGTH_DEPT As Integer = 50
	Public Const MAX_LENGTH_JOBTITLE As Integer = 50
	''' <summary>
	''' Notes has the largest limit. Like the other optional fields, it is checked in
	''' CacheValidation only by length.
	''' </summary>
	Public Const MAX_LENGTH_NOTES As Integer = 4096

	' Standard Properties
	Private mstrUserid As String
	Private mstrFirstname As String
	Private mstrSurname As String
	Private mstrEmail As String
	Private mblnAdministrator As Boolean
	Private mblnEnabled As Boolean
	''' <summary>
	''' Stored as the enum but written out as its integer value, both positionally and in the XML
	''' AccessLevel node.
	''' </summary>
	Private meAccessLevel As eAccessLevel

	Private mstrCompany As String
	Private mstrPhone1 As String
	Private mstrPhone2 As String
	Private mstrPhone3 As String
	Private mstrAddress As String
	Private mstrDept As String
	Private mstrJobTitle As String
	Private mstrNotes As String

	''' <summary>
	''' Takes every field directly. The object ID and cache update level go to CacheObject, and the
	''' remaining arguments are stored unchanged, with no validation.
	''' </summary>
	Public Sub New(ByVal rstrObjID As String, ByVal rstrUserid As String, ByVal rstrFirstname As String, ByVal rstrSurname As String, ByVal rstrEmail As String, ByVal rstrCompany As String, ByVal rstrPhone1 As String, ByVal rstrPhone2 As String, ByVal rstrPhone3 As String, ByVal rstrAddress As String, ByVal rstrDept As String, ByVal rstrJobTitle As String, ByVal rstrNotes As String, ByVal rblnAdministrator As Boolean, ByVal rblnEnabled As Boolean, ByVal reAccessLevel As eAccessLevel, ByVal rintLastCacheUpdateLevel As Integer)
		MyBase.New(rstrObjID, rintLastCacheUpdateLevel)
		mstrUserid = rstrUserid
		mstrFirstname = rstrFirstname
		mstrSurname = rstrSurname
		mstrEmail = rstrEmail
		mstrCompany = rstrCompany
		mstrPhone1 = rstrPhone1
		mstrPhone2 = rstrPhone2
		mstrPhone3 = rstrPhone3
		mstrAddress = rstrAddress
		mstrDept = rstrDept
		mstrJobTitle = rstrJobTitle
		mstrNotes = rstrNotes
		mblnAdministrator = rblnAdministrator
		mblnEnabled = rblnEnabled
		meAccessLevel = reAccessLevel
	End Sub


	''' <summary>
	''' Runtime deserialization entry point. It expects the whole state as one string under the key
	''' "BASE", which it rebuilds into a SerializedObject and passes to the positional constructor.
	''' </summary>
	Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		Me.New(New SerializedObject(info.GetString("BASE")))
	End Sub


	''' <summary>
	''' Reads fields by position and must mirror the array in SerializeObject: 0 ObjID, 1
	''' CacheUpdateLevel, 2 Userid, 3 to 13 the text fields, 14 Administrator, 15 Enabled, 16
	''' AccessLevel. Inserting a field anywhere but the end shifts every later index.
	''' </summary>
	Public Sub New(ByVal rzSO As SerializedObject)
		MyBase.New(rzSO.GetString(0), Convert.ToInt32(rzSO.GetString(1)))
		mstrUserid = rzSO.GetString(2)
		mstrFirstname = rzSO.GetString(3)
		mstrSurname = rzSO.GetString(4)
		mstrEmail = rzSO.GetString(5)
		mstrCompany = rzSO.GetString(6)
		mstrPhone1 = rzSO.GetString(7)
		mstrPhone2 = rzSO.GetString(8)
		mstrPhone3 = rzSO.GetString(9)
		mstrAddress = rzSO.GetString(10)
		mstrDept = rzSO.GetString(11)
		mstrJobTitle = rzSO.GetString(12)
		mstrNotes = rzSO.GetString(13)
		' CBool accepts the "True"/"False" text produced when the Boolean was stored. Text that
		' cannot convert throws InvalidCastException.
		mblnAdministrator = CBool(rzSO.GetString(14))
		mblnEnabled = CBool(rzSO.GetString(15))
		' The integer text is cast without a range check, so a value such as 7 yields an
		' eAccessLevel with no named member.
		meAccessLevel = CType(CInt(rzSO.GetString(16)), eAccessLevel)
	End Sub


	''' <summary>
	''' Builds the positional form from the type name and an object array in the exact order the
	''' SerializedObject constructor reads. Clone depends on this round trip.
	''' </summary>
	Public Overrides Function SerializeObject() As SerializedObject
		Return New SerializedObject(Me.GetType.Name, Nothing, New Object() {mstrObjID, CacheUpdateLevel, mstrUserid, mstrFirstname, mstrSurname, mstrEmail, mstrCompany, mstrPhone1, mstrPhone2, mstrPhone3, mstrAddress, mstrDept, mstrJobTitle, mstrNotes, mblnAdministrator, mblnEnabled, meAccessLevel})
	End Function

	''' <summary>
	''' Reads XML nodes by name, so node order does not matter. ObjID, CacheUpdateLevel, Userid,
	''' Firstname, Surname, Email and Administrator are read with no default, while the remaining
	''' nodes fall back to defaults when missing.
	''' </summary>
	Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
		' OK it not really serialized but leave call anyway
		MyBase.New(rzXMLSerializedObject.GetValue("ObjID"), Convert.ToInt32(rzXMLSerializedObject.GetValue("CacheUpdateLevel")))
		mstrUserid = rzXMLSerializedObject.GetValue("Userid")
		mstrFirstname = rzXMLSerializedObject.GetValue("Firstname")
		mstrSurname = rzXMLSerializedObject.GetValue("Surname")
		mstrEmail = rzXMLSerializedObject.GetValue("Email")
		' The optional contact fields default to an empty string when absent.
		mstrCompany = rzXMLSerializedObject.GetValue("Company", "")
		mstrPhone1 = rzXMLSerializedObject.GetValue("Phone1", "")
		mstrPhone2 = rzXMLSerializedObject.GetValue("Phone2", "")
		mstrPhone3 = rzXMLSerializedObject.GetValue("Phone3", "")
		mstrAddress = rzXMLSerializedObject.GetValue("Address", "")
		mstrDept = rzXMLSerializedObject.GetValue("Dept", "")
		mstrJobTitle = rzXMLSerializedObject.GetValue("JobTitle", "")
		mstrNotes = rzXMLSerializedObject.GetValue("Notes", "")
		mblnAdministrator = CBool(rzXMLSerializedObject.GetValue("Administrator"))
		' A missing Enabled node makes the user enabled.
		mblnEnabled = CBool(rzXMLSerializedObject.GetValue("Enabled", "true"))
		' A missing AccessLevel node gives "2", which is Standard.
		meAccessLevel = CType(CInt(rzXMLSerializedObject.GetValue("AccessLevel", "2")), eAccessLevel)
	End Sub

	''' <summary>
	''' Writes one child node per field. AccessLevel is written as integer text and the Booleans as
	''' CStr text, the forms the XML constructor's CInt and CBool expect.
	''' </summary>
	Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As XmlNode
		Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, {rzXMLSerializer.CreateNode("ObjID", mstrObjID), _
																																	rzXMLSerializer.CreateNode("Userid", mstrUserid), _
																																	rzXMLSerializer.CreateNode("Firstname", mstrFirstname), _
																																	rzXMLSerializer.CreateNode("Surname", mstrSurname), _
																																	rzXMLSerializer.CreateNode("Email", mstrEmail), _
																																	rzXMLSerializer.CreateNode("Company", mstrCompany), _
																																	rzXMLSerializer.CreateNode("Phone1", mstrPhone1), _
																																	rzXMLSerializer.CreateNode("Phone2", mstrPhone2), _
																																	rzXMLSerializer.CreateNode("Phone3", mstrPhone3), _
																																	rzXMLSerializer.CreateNode("Address", mstrAddress), _
																																	rzXMLSerializer.CreateNode("Dept", mstrDept), _
																																	rzXMLSerializer.CreateNode("JobTitle", mstrJobTitle), _
																																	rzXMLSerializer.CreateNode("Notes", mstrNotes), _
																																	rzXMLSerializer.CreateNode("Administrator", CStr(mblnAdministrator)), _
																																	rzXMLSerializer.CreateNode("Enabled", CStr(mblnEnabled)), _
																																	rzXMLSerializer.CreateNode("AccessLevel", CStr(CInt(meAccessLevel))), _
																																	rzXMLSerializer.CreateNode("CacheUpdateLevel", CStr(CacheUpdateLevel))})
	End Function

	Public Overrides Function GetObjectIdPrefix() As String
		Return User.OBJECTID_PREFIX
	End Function

	''' <summary>
	''' Makes an independent copy by serializing and rebuilding. Changing IsEnabled on the copy
	''' leaves the original alone, which keeps an earlier copy usable as the baseline for IsChanged.
	''' </summary>
	Public Function Clone() As User

		Return New User(SerializeObject)
	End Function

	Public Overrides Function CacheType() As String

		Return "User"
	End Function

	''' <summary>
	''' The Userid is the name the cache layer shows for this object.
	''' </summary>
	Public Overrides Function CacheObjectName() As String

		Return Userid
	End Function


	''' <summary>
	''' Returns True only when the upper-cased FullName exactly equals one of two fixed names.
	''' Spacing must match exactly, because FullName joins first name and surname with a single
	''' space.
	''' </summary>
	Public Function IsZalvaRen() As Boolean

		If FullName.ToUpper = "JANE EXAMPLE" Then
			IsZalvaRen = True
		ElseIf FullName.ToUpper = "JOHN SAMPLE" Then
			IsZalvaRen = True
		Else
			IsZalvaRen = False
		End If
	End Function

	''' <summary>
	''' A create records every field with an empty old value and the current value as the new one.
	''' </summary>
	Public Overrides Function GetAuditDetailsForCreate(ByVal rzCache As CacheBase) As FieldActionsList
		Dim zFieldActions As New FieldActionsList
		' Changes to ObjectID excluded; cannot be changed
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Userid", "", Userid)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "First Name", "", FirstName)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Surname", "", Surname)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Email Address", "", EmailAddress)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Company", "", Company)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Phone 1", "", Phone1)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Phone 2", "", Phone2)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Phone 3", "", Phone3)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Address", "", Address)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Department", "", Department)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Job Title", "", JobTitle)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Notes", "", Notes)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Is Administrator", "", IsAdministrator.ToString)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Is Enabled", "", IsEnabled.ToString)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "AccessLevel", "", AccessLevel.ToString)

		Return zFieldActions
	End Function

	''' <summary>
	''' The mirror image of the create case: every current value becomes the old value and the new
	''' value is empty.
	''' </summary>
	Public Overrides Function GetAuditDetailsForDelete(ByVal rzCache As CacheBase) As FieldActionsList
		Dim zFieldActions As New FieldActionsList
		' Changes to ObjectID excluded; cannot be changed
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Userid", Userid, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "First Name", FirstName, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Surname", Surname, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Email Address", EmailAddress, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Company", Company, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Phone 1", Phone1, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Phone 2", Phone2, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Phone 3", Phone3, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Address", Address, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Department", Department, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Job Title", JobTitle, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Notes", Notes, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Is Administrator", IsAdministrator.ToString, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Is Enabled", IsEnabled.ToString, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "AccessLevel", AccessLevel.ToString, "")

		Return zFieldActions
	End Function
	''' <summary>
	''' Pairs each field's value on the original with the current value. Every field is added
	''' whether or not it differs.
	''' </summary>
	Public Overrides Function GetAuditDetailsForUpdate(rzCache As CacheBase, rzOriginalObject As CacheObject) As FieldActionsList
		Dim zFieldActions As New FieldActionsList
		' Throws InvalidCastException if the cache passes an original that is not a User.
		Dim zOriginalUser As User = CType(rzOriginalObject, User)

		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Userid", zOriginalUser.Userid, Userid)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "First Name", zOriginalUser.FirstName, FirstName)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Surname", zOriginalUser.Surname, Surname)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Email Address", zOriginalUser.EmailAddress, EmailAddress)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Company", zOriginalUser.Company, Company)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Phone 1", zOriginalUser.Phone1, Phone1)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Phone 2", zOriginalUser.Phone2, Phone2)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Phone 3", zOriginalUser.Phone3, Phone3)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Address", zOriginalUser.Address, Address)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Department", zOriginalUser.Department, Department)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Job Title", zOriginalUser.JobTitle, JobTitle)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Notes", zOriginalUser.Notes, Notes)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Is Administrator", zOriginalUser.IsAdministrator.ToString, IsAdministrator.ToString)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Is Enabled", zOriginalUser.IsEnabled.ToString, IsEnabled.ToString)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "AccessLevel", zOriginalUser.AccessLevel.ToString, AccessLevel.ToString)

		Return zFieldActions
	End Function
	''' <summary>
	''' Compares every field and returns True at the first difference, so fields are checked in this
	''' order. In VB a string compared with &lt;&gt; treats Nothing and an empty string as equal.
	''' </summary>
	Public Function IsChanged(rzOriginalUser As User) As Boolean

		If Me.ObjectID <> rzOriginalUser.ObjectID Then IsChanged = True : Return True
		If Me.Userid <> rzOriginalUser.Userid Then IsChanged = True : Return True
		If Me.FirstName <> rzOriginalUser.FirstName Then IsChanged = True : Return True
		If Me.Surname <> rzOriginalUser.Surname Then IsChanged = True : Return True
		If Me.EmailAddress <> rzOriginalUser.EmailAddress Then IsChanged = True : Return True
		If Me.Company <> rzOriginalUser.Company Then IsChanged = True : Return True
		If Me.Phone1 <> rzOriginalUser.Phone1 Then IsChanged = True : Return True
		If Me.Phone2 <> rzOriginalUser.Phone2 Then IsChanged = True : Return True
		If Me.Phone3 <> rzOriginalUser.Phone3 Then IsChanged = True : Return True
		If Me.Address <> rzOriginalUser.Address Then IsChanged = True : Return True
		If Me.Department <> rzOriginalUser.Department Then IsChanged = True : Return True
		If Me.JobTitle <> rzOriginalUser.JobTitle Then IsChanged = True : Return True
		If Me.Notes <> rzOriginalUser.Notes Then IsChanged = True : Return True
		If Me.IsEnabled <> rzOriginalUser.IsEnabled Then IsChanged = True : Return True
		If Me.AccessLevel <> rzOriginalUser.AccessLevel Then IsChanged = True : Return True
		If Me.IsAdministrator <> rzOriginalUser.IsAdministrator Then IsChanged = True : Return True

		Return False
	End Function

	''' <summary>
	''' Checks only identity, names, company, enabled, access level and the administrator flag. A
	''' change only to email, phones, address, department, job title or notes returns False.
	''' </summary>
	Public Function IsAdministrativelyChanged(rzOriginalUser As User) As Boolean

		' This version represents the 'normal changes' a normal Admin may make

		If Me.ObjectID <> rzOriginalUser.ObjectID Then IsAdministrativelyChanged = True : Return True
		If Me.Userid <> rzOriginalUser.Userid Then IsAdministrativelyChanged = True : Return True
		If Me.FirstName <> rzOriginalUser.FirstName Then IsAdministrativelyChanged = True : Return True
		If Me.Surname <> rzOriginalUser.Surname Then IsAdministrativelyChanged = True : Return True
		If Me.Company <> rzOriginalUser.Company Then IsAdministrativelyChanged = True : Return True
		If Me.IsEnabled <> rzOriginalUser.IsEnabled Then IsAdministrativelyChanged = True : Return True
		If Me.AccessLevel <> rzOriginalUser.AccessLevel Then IsAdministrativelyChanged = True : Return True
		If Me.IsAdministrator <> rzOriginalUser.IsAdministrator Then IsAdministrativelyChanged = True : Return True

		Return False
	End Function

	''' <summary>
	''' Adds the member-privilege comparison to the field comparison. OrElse skips the privilege
	''' check once a field difference is found, and IsChanged is called on the original privileges
	''' with the updated ones as argument.
	''' </summary>
	Public Function IsChanged(rzOriginalUser As User, rzOriginalMemberPrivileges As MemberPrivileges, rzUpdatedMemberPrivileges As MemberPrivileges) As Boolean
		Return Me.IsChanged(rzOriginalUser) OrElse rzOriginalMemberPrivileges.IsChanged(rzUpdatedMemberPrivileges)
	End Function

	''' <summary>
	''' Same privilege handling as the IsChanged overload, but combined with the narrower
	''' administrative field check.
	''' </summary>
	Public Function IsAdministrativelyChanged(rzOriginalUser As User, rzOriginalMemberPrivileges As MemberPrivileges, rzUpdatedMemberPrivileges As MemberPrivileges) As Boolean
		Return Me.IsAdministrativelyChanged(rzOriginalUser) OrElse rzOriginalMemberPrivileges.IsChanged(rzUpdatedMemberPrivileges)
	End Function

	''' <summary>
	''' Runs every check without stopping early, so one call can collect several messages. Each
	''' string property is read with Length or IndexOf directly, so all text fields must be non-null
	''' when this runs.
	''' </summary>
	Public Overrides Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)

		' A Userid of "a b" gets the spaces error, and one of 31 characters gets the overridable
		' length error.
		If Userid = "" Then rzCacheMsgs.AddError("Userid must be supplied")
		If Userid.IndexOf(" "c) <> -1 Then rzCacheMsgs.AddError("Userid may not include spaces")
		' Only the Userid and email length limits use AddOverridableError. Every other failure
		' here is added with AddError.
		If Userid.Length > MAX_LENGTH_USERID Then rzCacheMsgs.AddOverridableError(String.Format("Userid is greater than {0} characters", MAX_LENGTH_USERID))
		' Uniqueness is checked even when earlier Userid checks failed, so a blank Userid that
		' duplicates another user's produces two errors.
		If Me.IsUseridUnique(rzCache) = False Then rzCacheMsgs.AddError(String.Format("Userid must be unique. There is another user with the Userid '{0}'", Userid))

		If FirstName = "" Then rzCacheMsgs.AddError("First Name must be supplied")
		If FirstName.Length > MAX_LENGTH_FIRSTNAME Then rzCacheMsgs.AddError(String.Format("First Name is greater than {0} characters", MAX_LENGTH_FIRSTNAME))

		If Surname = "" Then rzCacheMsgs.AddError("Surname must be supplied")
		If Surname.Length > MAX_LENGTH_SURNAME Then rzCacheMsgs.AddError(String.Format("Surname is greater than {0} characters", MAX_LENGTH_SURNAME))

		' This length check runs before the format check, so an over-long invalid address produces
		' both messages.
		If EmailAddress.Length > MAX_LENGTH_EMAIL Then rzCacheMsgs.AddOverridableError(String.Format("Email Address is greater than {0} characters", MAX_LENGTH_EMAIL))

		' Blank or whitespace-only addresses skip the format check, which keeps email optional.
		If EmailAddress.Trim <> "" Then
			Try
				Dim zTestMailAddress = New MailAddress(EmailAddress)
			Catch ex As FormatException
				rzCacheMsgs.AddError(String.Format("Email Address is invalid: {0}", EmailAddress))
			End Try
		End If

		' The remaining optional fields are checked only against their length limits.
		If Company.Length > MAX_LENGTH_COMPANY Then rzCacheMsgs.AddError(String.Format("Company is greater than {0} characters", MAX_LENGTH_COMPANY))

		If Phone1.Length > MAX_LENGTH_PHONE Then rzCacheMsgs.AddError(String.Format("Phone 1 is greater than {0} characters", MAX_LENGTH_PHONE))
		If Phone2.Length > MAX_LENGTH_PHONE Then rzCacheMsgs.AddError(String.Format("Phone 2 is greater than {0} characters", MAX_LENGTH_PHONE))
		If Phone3.Length > MAX_LENGTH_PHONE Then rzCacheMsgs.AddError(String.Format("Phone 3 is greater than {0} characters", MAX_LENGTH_PHONE))

		If Address.Length > MAX_LENGTH_ADDRESS Then rzCacheMsgs.AddError(String.Format("Address is greater than {0} characters", MAX_LENGTH_ADDRESS))
		If Department.Length > MAX_LENGTH_DEPT Then rzCacheMsgs.AddError(String.Format("Department is greater than {0} characters", MAX_LENGTH_DEPT))
		If JobTitle.Length > MAX_LENGTH_JOBTITLE Then rzCacheMsgs.AddError(String.Format("Job Title is greater than {0} characters", MAX_LENGTH_JOBTITLE))
		If Notes.Length > MAX_LENGTH_NOTES Then rzCacheMsgs.AddError(String.Format("Notes is greater than {0} characters", MAX_LENGTH_NOTES))
	End Sub

	''' <summary>
	''' Compares against every user in the cache except the one with this ObjectID, so
	''' re-validating an edited user does not match itself. An empty cache gives True. Userids
	''' are compared ignoring case, as Role names are.
	''' </summary>
	Public Function IsUseridUnique(ByVal rzCache As CacheBase) As Boolean

		For Each zUser As User In rzCache.Users
			If zUser.ObjectID <> Me.ObjectID AndAlso zUser.Userid.ToUpper = Userid.ToUpper Then Return False
		Next

		Return True
	End Function

	''' <summary>
	''' Produces "First Surname (userid)". DisplayName and FullName give the same text without the
	''' userid.
	''' </summary>
	Public Overrides Function ToString() As String

		Return mstrFirstname & " " & mstrSurname & " (" & mstrUserid & ")"
	End Function

	Public Function DisplayName() As String

		Return mstrFirstname & " " & mstrSurname
	End Function

	Public Overrides ReadOnly Property ObjectID() As String
		Get
			Return mstrObjID
		End Get
	End Property

	Public ReadOnly Property Userid() As String
		Get
			Return mstrUserid
		End Get
	End Property

	Public ReadOnly Property FullName() As String
		Get
			Return mstrFirstname & " " & mstrSurname
		End Get
	End Property

	Public ReadOnly Property FirstName() As String
		Get
			Return mstrFirstname
		End Get
	End Property

	Public ReadOnly Property Surname() As String
		Get
			Return mstrSurname
		End Get
	End Property

	Public ReadOnly Property Company() As String
		Get
			Return mstrCompany
		End Get
	End Property

	Public ReadOnly Property EmailAddress() As String
		Get
			Return mstrEmail
		End Get
	End Property

	Public ReadOnly Property Phone1 As String
		Get
			Return mstrPhone1
		End Get
	End Property

	Public ReadOnly Property Phone2 As String
		Get
			Return mstrPhone2
		End Get
	End Property

	Public ReadOnly Property Phone3 As String
		Get
			Return mstrPhone3
		End Get
	End Property

	Public ReadOnly Property Address As String
		Get
			Return mstrAddress
		End Get
	End Property

	Public ReadOnly Property Department As String
		Get
			Return mstrDept
		End Get
	End Property

	Public ReadOnly Property JobTitle As String
		Get
			Return mstrJobTitle
		End Get
	End Property


	Public ReadOnly Property Notes As String
		Get
			Return mstrNotes
		End Get
	End Property

	Public ReadOnly Property IsAdministrator() As Boolean
		Get
			Return mblnAdministrator
		End Get
	End Property

	''' <summary>
	''' True only when the object ID equals one fixed value exactly, whatever the IsAdministrator
	''' flag says.
	''' </summary>
	Public ReadOnly Property IsAdminUser As Boolean
		Get
			Return mstrObjID = "USR:$ADMIN"
		End Get
	End Property

	''' <summary>
	''' Like IsAdminUser, this is an exact, case-sensitive match on a fixed object ID.
	''' </summary>
	Public ReadOnly Property IsSystemUser As Boolean
		Get
			Return mstrObjID = "USR:$SYSTEM"
		End Get
	End Property

	''' <summary>
	''' The only settable member. Setting it changes this cached instance in place, so code that
	''' needs a before/after comparison must Clone first.
	''' </summary>
	Public Property IsEnabled As Boolean
		Get
			Return mblnEnabled
		End Get
		Set(value As Boolean)
			mblnEnabled = value
		End Set
	End Property

	Public ReadOnly Property AccessLevel As eAccessLevel
		Get
			Return meAccessLevel
		End Get
	End Property


End Class

''' <summary>
''' Holds Role objects keyed by ObjectID, using the base keyed collection for storage and
''' serialization.
''' </summary>
<Serializable()> Public Class RoleCollection
	Inherits SerializableKeyedCollectionBase
	Sub New()

		MyBase.New()
	End Sub

	Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		MyBase.New(info, context)
	End Sub

	''' <summary>
	''' Called by the base class while deserializing, to turn each stored member back into a Role
	''' and add it under its ObjectID.
	''' </summary>
	Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)

		Me.Add(New Role(rzSO))
	End Sub

	''' <summary>
	''' The key is always the role's ObjectID, so name lookups must use FindByName.
	''' </summary>
	Public Overloads Sub Add(ByVal rzRole As Role)

		Me.AddItem(rzRole, rzRole.ObjectID)
	End Sub

	''' <summary>
	''' Uses AddReplaceItem rather than AddItem, keyed the same way as Add.
	''' </summary>
	Public Overloads Sub AddReplace(ByVal rzRole As Role)

		Me.AddReplaceItem(rzRole, rzRole.ObjectID)
	End Sub

	''' <summary>
	''' Positional access, shadowed to return the element typed as Role.
	''' </summary>
	Default Public Shadows ReadOnly Property Item(ByVal rintIndex As Integer) As Role
		Get
			Return CType(MyBase.Item(rintIndex), Role)
		End Get
	End Property

	''' <summary>
	''' Looks up by ObjectID key rather than by role name.
	''' </summary>
	Default Public Shadows ReadOnly Property Item(ByVal rstrRoleID As String) As Role
		Get
			Return CType(MyBase.Item(rstrRoleID), Role)
		End Get
	End Property

	''' <summary>
	''' An exact key match on ObjectID wins. Only when no key matches does it search by name.
	''' Example: "  Managers " is trimmed to "Managers"; if that is not a key, a role named
	''' "MANAGERS" is returned.
	''' </summary>
	Public Function FindByNameOrId(rNameOrId As String) As Role
		' Trim on the argument means a null input throws NullReferenceException.
		rNameOrId = rNameOrId.Trim
		If Me.Exists(rNameOrId) Then
			Return Item(rNameOrId)
		Else
			Return FindByName(rNameOrId)
		End If
	End Function

	''' <summary>
	''' A linear scan that returns the first match in collection order, or Nothing when no role
	''' matches.
	''' </summary>
	Public Function FindByName(rName As String) As Role
		rName = rName.Trim
		For Each zRole As Role In Me
			' Ordinal, case-insensitive comparison. Only the argument is trimmed, so a stored name
			' with surrounding spaces does not match.
			If zRole.Name.Equals(rName, StringComparison.OrdinalIgnoreCase) Then
				Return zRole
			End If
		Next
		Return Nothing
	End Function

End Class


''' <summary>
''' A named cached role with a description. Unlike User, its audit details include the ObjectID.
''' </summary>
<Serializable()> Public Class Role
	Inherits CacheObject
	' Role

	Public Const OBJECTID_PREFIX As String = "ROL"

	Private mstrName As String
	Private mstrDesc As String

	Public Sub New(ByVal rstrObjID As String, ByVal rstrName As String, ByVal rstrDesc As String, ByVal rintLastCacheUpdateLevel As Integer)
		MyBase.New(rstrObjID, rintLastCacheUpdateLevel)
		mstrName = rstrName
		mstrDesc = rstrDesc
	End Sub

	Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		Me.New(New SerializedObject(info.GetString("BASE")))
	End Sub

	''' <summary>
	''' Positional layout: 0 ObjID, 1 CacheUpdateLevel, 2 Name, 3 Description. It must stay in step
	''' with SerializeObject.
	''' </summary>
	Public Sub New(ByVal rzSO As SerializedObject)
		MyBase.New(rzSO.GetString(0), Convert.ToInt32(rzSO.GetString(1)))
		mstrName = rzSO.GetString(2)
		mstrDesc = rzSO.GetString(3)
	End Sub
	''' <summary>
	''' Array order here is the index order the SerializedObject constructor reads, and Clone relies
	''' on it.
	''' </summary>
	Public Overrides Function SerializeObject() As SerializedObject
		Return New SerializedObject(Me.GetType.Name, Nothing, New Object() {mstrObjID, CacheUpdateLevel, mstrName, mstrDesc})
	End Function

	''' <summary>
	''' Name and Description have no defaults, unlike User's optional fields.
	''' </summary>
	Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
		' OK It's not really serialized but leave call anyway
		MyBase.New(rzXMLSerializedObject.GetValue("ObjID"), Convert.ToInt32(rzXMLSerializedObject.GetValue("CacheUpdateLevel")))
		mstrName = rzXMLSerializedObject.GetValue("Name")
		mstrDesc = rzXMLSerializedObject.GetValue("Description")
	End Sub

	Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As XmlNode
		Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, {rzXMLSerializer.CreateNode("ObjID", mstrObjID), _
																															 rzXMLSerializer.CreateNode("Name", mstrName), _
																															 rzXMLSerializer.CreateNode("Description", mstrDesc), _
																															 rzXMLSerializer.CreateNode("CacheUpdateLevel", CStr(CacheUpdateLevel))})
	End Function

	Public Overrides Function GetObjectIdPrefix() As String
		Return Role.OBJECTID_PREFIX
	End Function

	Public Function Clone() As Role

		Return New Role(SerializeObject)
	End Function

	Public Overrides Function CacheType() As String

		Return "Role"
	End Function

	Public Overrides Function CacheObjectName() As String

		Return Name
	End Function

	''' <summary>
	''' Records the ObjectID along with Name and Description, each with an empty old value.
	''' </summary>
	Public Overrides Function GetAuditDetailsForCreate(ByVal rzCache As CacheBase) As FieldActionsList
		Dim zFieldActions As New FieldActionsList
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "ObjectID", "", ObjectID)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Name", "", Name)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Description", "", Description)

		Return zFieldActions
	End Function

	Public Overrides Function GetAuditDetailsForDelete(ByVal rzCache As CacheBase) As FieldActionsList
		Dim zFieldActions As New FieldActionsList
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "ObjectID", ObjectID, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Name", Name, "")
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Description", Description, "")

		Return zFieldActions
	End Function
	''' <summary>
	''' Throws InvalidCastException if the original is not a Role. All three fields are added
	''' whether changed or not.
	''' </summary>
	Public Overrides Function GetAuditDetailsForUpdate(rzCache As CacheBase, rzOriginalObject As CacheObject) As FieldActionsList
		Dim zFieldActions As New FieldActionsList
		Dim zOriginalRole As Role = CType(rzOriginalObject, Role)

		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "ObjectID", zOriginalRole.ObjectID, ObjectID)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Name", zOriginalRole.Name, Name)
		zFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Description", zOriginalRole.Description, Description)

		Return zFieldActions
	End Function
	''' <summary>
	''' True when any of the three fields differs from the original, with Nothing and "" counting as
	''' equal under VB string comparison.
	''' </summary>
	Public Function IsChanged(rzOriginalRole As Role) As Boolean

		If Me.ObjectID <> rzOriginalRole.ObjectID _
		 OrElse Me.Name <> rzOriginalRole.Name _
		 OrElse Me.Description <> rzOriginalRole.Description Then

			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' Each validator returns an empty string on success and a message otherwise. Only non-empty
	''' results become errors, and every check runs.
	''' </summary>
	Public Overrides Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
		Dim rstrMsg As String

		' The shared overload below supplies the Role prefix to the base ID check.
		rstrMsg = ValidateObjectId(Me.ObjectID)
		If rstrMsg <> "" Then rzCacheMsgs.AddError(rstrMsg)

		rstrMsg = ValidateName(Me.Name)
		If rstrMsg <> "" Then rzCacheMsgs.AddError(rstrMsg)
		' Checked even when the name itself failed validation, so a bad duplicate name can give
		' two errors.
		If Me.IsNameUnique(rzCache) = False Then rzCacheMsgs.AddError("Name must be unique. There is another Role with the name " & Name)
		rstrMsg = ValidateDescription(Me.Description)
		If rstrMsg <> "" Then rzCacheMsgs.AddError(rstrMsg)
	End Sub

	''' <summary>
	''' Shadows the base two-argument check with a one-argument form fixed to the Role prefix.
	''' </summary>
	Public Shared Overloads Function ValidateObjectId(ByVal rstrObjId As String) As String

		Return CacheObject.ValidateObjectId(rstrObjId, Role.OBJECTID_PREFIX)
	End Function

	''' <summary>
	''' Shared so a proposed name can be checked before a Role object exists. Passing the role's own
	''' ObjectID keeps it from matching itself, and an empty cache gives True.
	''' </summary>
	Public Shared Function IsNameUnique(ByVal rstrName As String, ByVal rstrObjId As String, ByVal rzCache As CacheBase) As Boolean

		For Each zRole As Role In rzCache.Roles
			' Compares upper-cased names, while FindByName uses OrdinalIgnoreCase. Both treat
			' "Admin" and "ADMIN" as the same name.
			If zRole.ObjectID <> rstrObjId AndAlso zRole.Name.ToUpper = rstrName.ToUpper Then Return False
		Next

		Return True
	End Function

	''' <summary>
	''' Delegates to the shared check with this role's own name and ObjectID.
	''' </summary>
	Public Function IsNameUnique(ByVal rzCache As CacheBase) As Boolean

		Return IsNameUnique(Name, Me.ObjectID, rzCache)
	End Function

	''' <summary>
	''' Returns the bare name, the same text as CacheObjectName.
	''' </summary>
	Public Overrides Function ToString() As String

		Return mstrName
	End Function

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


End Class
