' Holds the definition of one field: its ID, type, name, description, range bounds, text length
' and flags. The definition can be built from arguments, from a positional SerializedObject or
' from an XML node, and it can be written back to either form, with Clone making a round trip
' through the positional form. The format is read from the letter at index 4 of the ID and must
' agree with the format that GetFieldFormatFromFieldType derives from the type. CacheValidation
' runs the shared Validate* checks over a whole definition and collects the messages.
' ValidateFieldValue and FormatValue check and render single values, reading ranges through the
' GetRange* helpers, where an empty bound means unbounded.
Option Explicit On
Option Strict On


''' <summary>
''' Both serialization forms carry the same twelve pieces of state, so a field added to one must be
''' added to the other and to both reading constructors.
''' </summary>
Public Class FieldDef : Implements ICimeraSerializable, ICimeraSerializableXML

	''' <summary>
	''' Each letter-based value is the character code of a letter, so GetFieldFormat and the Format
	''' property can cast the character at index 4 of an ID straight to this enum.
	''' </summary>
	Public Enum FieldFormat
		Alphanumeric = Asc("A")
		[Boolean] = Asc("B")
		Float = Asc("F")
		[Integer] = Asc("I")
		History = Asc("H")
		Text = Asc("T")
		Attachments = Asc("X")
		CimeraObject = Asc("O")
		''' <summary>
		''' Aliases share the value of the member they name, so a Case on any alias also matches its
		''' base member and every other alias of it.
		''' </summary>
		[Option] = CimeraObject
		BoolList = [Boolean]
		Number = [Integer]
		HTML = History
		Attachment = History
		FileAttachment = Attachments
		User = CimeraObject
		UserOpt = CimeraObject
		Group_Option = CimeraObject
		[Object] = CimeraObject
		ObjectReference = CimeraObject
		MultipleAttachment = Attachments
		[Date] = 2
	End Enum

	''' <summary>
	''' The numbers are written out by both serializers and read back with CType, so changing an
	''' existing number would make stored definitions load as a different type.
	''' </summary>
	Public Enum FieldType
		<System.ComponentModel.Description("Alphanumeric (max 255 chars)")> Alphanumeric = 1
		<System.ComponentModel.Description("Integer")> [Integer] = 2
		<System.ComponentModel.Description("Float")> Float = 5
		<System.ComponentModel.Description("Hexadecimal")> Hexadecimal = 7
		<System.ComponentModel.Description("Binary")> Binary = 8
		<System.ComponentModel.Description("Date")> [Date] = 9
		<System.ComponentModel.Description("Time")> Time = 10
		<System.ComponentModel.Description("Date & Time")> DateTime = 11
		<System.ComponentModel.Description("Selection List (restricted)")> SelectionListRestricted = 12
		<System.ComponentModel.Description("Item reference")> CIObject = 13
		<System.ComponentModel.Description("Yes / No")> YesNo = 14
		<System.ComponentModel.Description("Long Text")> Text = 15
		<System.ComponentModel.Description("History")> History = 16
		<System.ComponentModel.Description("Group")> Group = 17
		<System.ComponentModel.Description("User")> User = 18
		<System.ComponentModel.Description("Group & User")> Group_User = 19
		<System.ComponentModel.Description("Group & (optional) User")> Group_OptUser = 20
		<System.ComponentModel.Description("Selection List (unrestricted)")> SelectionListUnrestricted = 21
		<System.ComponentModel.Description("File Attachments")> Attachments = 22
		<System.ComponentModel.Description("Item Type")> CIType = 23
		<System.ComponentModel.Description("Bucket")> CIBucket = 24
		<System.ComponentModel.Description("Status")> CIStatus = 25
		' If new types are added, look for "Add New FieldType" to find places the code needs changing
		' The part of the code that is responsible for resolving object references assumes that
		' all of the object reference field types are grouped together with no other field types
		' interspersed. In the FieldType Enum the object reference field types are:
		'   Group, User, Group_User, Group_OptUser, CIType, CIBucket, CIStatus
		' DO NOT INTERSPERSE ANY NEW FIELD TYPES HERE IN BETWEEN THOSE FIELD TYPES
		' Aliases are ordered so that ToString still returns the original member names under Mono.
		Financial = Float
		''' <summary>
		''' Aliases from here on take the value of an earlier member, so they behave exactly like
		''' that member in every Select Case in this class.
		''' </summary>
		ItemType = CIType
		GROUP_TYPE = Group
		WorkflowDestination = Group_User
		GroupUser = Group_User
		TITLED_USER_TYPE = Group_User
		''' <summary>
		''' Members with numbers of their own, from here down, have no case in
		''' GetFieldFormatFromFieldType, so they get format 0, for which GetFieldFormatCharacter
		''' throws.
		''' </summary>
		ParentChild = 26
		ParentChildX = 27
		Employee = 28
		CodeSamples = 29
		Colour = 30
		ValidLink = CIObject
		Hyperlink = 32
		Cache = 33
		Citext = 34
		TimestampUTC = 35
		FormLayout = 36
		FileDropbox = 37
		RichText = 38
		Counter = [Integer]
		Alpha = Alphanumeric
		TITLED_GROUP_TYPE = Group_OptUser
		WorkflowOrigin = Group_OptUser
		Timestamp = DateTime
		Bucket = CIBucket
		Status = CIStatus
		SelectionList = SelectionListUnrestricted
		SelectionListExtensible = SelectionListUnrestricted
		Logic = YesNo
		Userid = User
		USER_TYPE = User
	End Enum


	Public Const MAX_FIELD_NAME_LENGTH As Integer = 50
	Public Const MAX_FIELD_DESC_LENGTH As Integer = 250
	''' <summary>
	''' Only upper-case letters are listed, because ValidateName upper-cases a name before checking
	''' it, so lower-case letters in a name pass.
	''' </summary>
	Public Const VALID_FIELD_NAME_CHARS As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789$@_#- " 'NOTE THIS CONST IS USED IN ITEMS ALSO
	''' <summary>
	''' The same set as VALID_FIELD_NAME_CHARS, worded for error messages; keep the two in step.
	''' </summary>
	Public Const VALID_FIELD_NAME_CHARS_USER As String = "A-Z, 0-9, space, $@_#-"
	''' <summary>
	''' ValidateId checks the literal "FLD:" rather than this constant.
	''' </summary>
	Public Const OBJECTID_PREFIX As String = "FLD"

#Region " Instance & Class Properties "

	''' <summary>
	''' The character at index 4 is the format letter, e.g. "FLD:A$COLOUR" gives 'A'; the Format
	''' property reads it without upper-casing.
	''' </summary>
	Private mstrObjID As String
	Private meFieldType As FieldDef.FieldType
	Private mstrName As String
	Private mstrDesc As String
	Private mblnAudit As Boolean
	Private mblnIsAggregate As Boolean
	''' <summary>
	''' A lower bound for numeric, date and time types, or the comma-separated valid values for
	''' selection lists; empty means no bound.
	''' </summary>
	Private mstrRangeLow As String
	''' <summary>
	''' An upper bound for numeric, date and time types only; selection lists ignore it.
	''' </summary>
	Private mstrRangeHigh As String
	''' <summary>
	''' ValidateTextLength accepts -2 (default), 0 (no limit) or any positive length.
	''' </summary>
	Private mintTextLength As Integer
	Private mstrComments As String
	''' <summary>
	''' False for History fields; the CopyOnClone setter refuses to change it for fields that
	''' IsClonable rejects.
	''' </summary>
	Private mCopyOnClone As Boolean = True
	Public StoreInReportingDb As Boolean = True

#End Region

#Region " Constructors "

	''' <summary>
	''' Only this constructor normalises a selection list's valid values; the serializing
	''' constructors and the RangeLow setter store the text as given.
	''' </summary>
	Public Sub New(rstrObjID As String, reFieldType As FieldDef.FieldType, rstrName As String,
					rstrDesc As String, rblnAudit As Boolean, rblnIsAggregate As Boolean, rblnStoreInReportingDb As Boolean, rstrRangeLow As String, rstrRangeHigh As String,
					rintLength As Integer, rstrComments As String, rCopyOnClone As Boolean)

		' ToUpper throws if the ID is Nothing, so callers must pass an ID.
		mstrObjID = rstrObjID.ToUpper()
		meFieldType = reFieldType
		mstrName = rstrName
		mstrDesc = rstrDesc
		mblnAudit = rblnAudit
		mblnIsAggregate = rblnIsAggregate
		StoreInReportingDb = rblnStoreInReportingDb
		mCopyOnClone = rCopyOnClone

		' IsRangeLowAValidValuesList reads Type, so meFieldType must be assigned before this
		' check, as it is above.
		If Me.IsRangeLowAValidValuesList() Then
			Dim strsList As Strings = New Strings
			' Each item yielded by the Strings constructor is trimmed, and the list is joined
			' again with commas, so stray spaces around values are not stored.
			For Each x As String In New Strings(rstrRangeLow)
				strsList.Add(x.Trim)
			Next
			mstrRangeLow = strsList.ToString(",")
		Else
			mstrRangeLow = rstrRangeLow
		End If

		mstrRangeHigh = rstrRangeHigh
		mintTextLength = rintLength
		mstrComments = rstrComments


	End Sub

	''' <summary>
	''' Defaults for a new field: Text and History are not audited, History is not copied on clone,
	''' ranges are empty and the text length is 0.
	''' </summary>
	Public Sub New(rstrObjID As String, reFieldType As FieldDef.FieldType, rstrName As String)

		mstrObjID = rstrObjID.ToUpper
		meFieldType = reFieldType
		mstrName = rstrName
		mstrDesc = ""
		Select Case reFieldType
			Case FieldDef.FieldType.Text, FieldDef.FieldType.History
				mblnAudit = False
			Case Else
				mblnAudit = True
		End Select
		mblnIsAggregate = False
		StoreInReportingDb = True
		mstrRangeLow = ""
		mstrRangeHigh = ""
		mintTextLength = 0
		mstrComments = ""
		mCopyOnClone = reFieldType <> FieldType.History

	End Sub

	''' <summary>
	''' Copies by writing to and reading from the positional form, so every value SerializeObject
	''' carries is copied; the ID is not upper-cased again.
	''' </summary>
	Public Function Clone() As FieldDef
		Return New FieldDef(SerializeObject)
	End Function

	''' <summary>
	''' Positional form: indices 0 to 9 are required; 10 and 11 are read only when present, so
	''' shorter records still load.
	''' </summary>
	Public Sub New(rzSO As SerializedObject)

		mstrObjID = rzSO.GetString(0)
		' CType from String goes through a numeric conversion, so the stored text must be the
		' type's number, not its name.
		meFieldType = CType(rzSO.GetString(1), FieldType)
		mstrName = rzSO.GetString(2)
		mstrDesc = rzSO.GetString(3)
		mblnAudit = CBool(rzSO.GetString(4))
		mblnIsAggregate = CBool(rzSO.GetString(5))
		mstrRangeLow = rzSO.GetString(6)
		mstrRangeHigh = rzSO.GetString(7)
		mintTextLength = CInt(rzSO.GetString(8))
		mstrComments = rzSO.GetString(9)
		If rzSO.Count > 10 Then StoreInReportingDb = CBool(rzSO.GetString(10))
		If rzSO.Count > 11 Then
			mCopyOnClone = CBool(rzSO.GetString(11))
		Else
			' With no stored value, History fields are not copied on clone and every other type
			' is.
			mCopyOnClone = meFieldType <> FieldType.History
		End If

	End Sub

	''' <summary>
	''' The argument order sets the indices that the SerializedObject constructor reads, so new
	''' values must be appended after mCopyOnClone and read with a Count guard.
	''' </summary>
	Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
		Return New SerializedObject(Me.GetType.Name, Nothing, mstrObjID, meFieldType, mstrName, mstrDesc, mblnAudit,
								mblnIsAggregate, mstrRangeLow, mstrRangeHigh, mintTextLength, mstrComments,
								StoreInReportingDb, mCopyOnClone)

	End Function

	''' <summary>
	''' Elements that are absent fall back to defaults only where a default is passed; ObjID, Type,
	''' Audit, RangeLow, RangeHigh and TextLength have none.
	''' </summary>
	Public Sub New(rzXMLSerializedObject As XMLSerializedObject)

		mstrObjID = rzXMLSerializedObject.GetValue("ObjID").ToUpper
		meFieldType = CType(rzXMLSerializedObject.GetValue("Type"), FieldDef.FieldType)
		' The default is evaluated before GetValue runs, so an ID shorter than 6 characters throws
		' even when Name is present; "FLD:A$COLOUR" gives "colour".
		mstrName = rzXMLSerializedObject.GetValue("Name", mstrObjID.Substring(6).ToLower)
		mstrDesc = rzXMLSerializedObject.GetValue("Desc", "")
		mblnAudit = CBool(rzXMLSerializedObject.GetValue("Audit"))
		mblnIsAggregate = CBool(rzXMLSerializedObject.GetValue("IsAggregate", "False"))
		mstrRangeLow = rzXMLSerializedObject.GetValue("RangeLow")
		mstrRangeHigh = rzXMLSerializedObject.GetValue("RangeHigh")
		' Date bounds stored in day/month/year text are rewritten into the CimeraDate or
		' CimeraDateTime string form that the GetRange*Date helpers parse.
		If meFieldType = FieldType.Date OrElse meFieldType = FieldType.DateTime Then
			mstrRangeLow = ConvertUkDatesToInternationalFormat(mstrRangeLow)
			mstrRangeHigh = ConvertUkDatesToInternationalFormat(mstrRangeHigh)
		End If
		mintTextLength = CInt(rzXMLSerializedObject.GetValue("TextLength"))
		mstrComments = rzXMLSerializedObject.GetValue("Comments", "")
		StoreInReportingDb = CBool(rzXMLSerializedObject.GetValue("StoreInReportingDb", "True"))
		' Without a CopyOnClone element, the default is "True" for every type except History, as
		' in the SerializedObject constructor.
		mCopyOnClone = CBool(rzXMLSerializedObject.GetValue("CopyOnClone", CStr(meFieldType <> FieldType.History)))
	End Sub


	''' <summary>
	''' Day comes before month in both patterns; text that matches neither is returned unchanged, so
	''' values already in the new form pass through untouched.
	''' </summary>
	Public Function ConvertUkDatesToInternationalFormat(rDateString As String) As String
		' A bare midnight time is treated as no bound.
		If rDateString = "00:00:00" Then Return ""

		Dim tDt As DateTime = DateTime.MinValue
		Dim DateFormatsWithTime As String() = New String() {"d/M/yyyy HH:mm", "d/M/yyyy HH:mm:ss"}
		' Patterns with a time are tried first; the parsed time is taken as UTC, not local time.
		If DateTime.TryParseExact(rDateString, DateFormatsWithTime, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, tDt) Then
			Return (New CimeraDateTime(tDt, CimeraDateTime.TimeZoneMode.eUTC)).ToString()

		Else
			If DateTime.TryParseExact(rDateString, "d/M/yyyy", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, tDt) Then
				Return (New CimeraDate(tDt)).ToString()
			End If
		End If

		Return rDateString
	End Function

	''' <summary>
	''' The element names must match the keys that the XML constructor passes to GetValue; the type
	''' is written as its number through CStr.
	''' </summary>
	Public Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
		Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing,
					rzXMLSerializer.CreateNode("ObjID", mstrObjID),
					rzXMLSerializer.CreateNode("Type", CStr(meFieldType)),
					rzXMLSerializer.CreateNode("Name", mstrName),
					rzXMLSerializer.CreateNode("Desc", mstrDesc),
					rzXMLSerializer.CreateNode("Audit", CStr(mblnAudit)),
					rzXMLSerializer.CreateNode("IsAggregate", CStr(mblnIsAggregate)),
					rzXMLSerializer.CreateNode("RangeLow", mstrRangeLow),
					rzXMLSerializer.CreateNode("RangeHigh", mstrRangeHigh),
					rzXMLSerializer.CreateNode("TextLength", CStr(mintTextLength)),
					rzXMLSerializer.CreateNode("Comments", mstrComments),
					rzXMLSerializer.CreateNode("StoreInReportingDb", CStr(Me.StoreInReportingDb)),
					rzXMLSerializer.CreateNode("CopyOnClone", CStr(mCopyOnClone)))

	End Function

	Public Function GetXMLFormattedString() As String
		Return CimeraXMLSerializer.GetXMLFormattedString(Me)
	End Function

#End Region

#Region " Instance Methods "

	''' <summary>
	''' Runs every check and adds each failure to rzCacheMsgs instead of stopping at the first, so
	''' one field can report several errors.
	''' </summary>
	Public Sub CacheValidation(rzBuiltFieldDefs As FieldDefCollection, rzCache As CacheBase,
								reCIVersionLink As ge_BasicObjectType, rzCacheMsgs As CacheValidationMessages)
		Dim strErrorMsg As String = ""
		' An empty ID is not checked, but it still appears in the message prefix.
		If ID <> "" Then
			strErrorMsg = ValidateId(ID)
			If strErrorMsg <> "" Then rzCacheMsgs.AddError(strErrorMsg)
		End If

		Dim strPrefix As String = "Field '" & ID & "' "
		strErrorMsg = ValidateName(Name)
		If strErrorMsg <> "" Then rzCacheMsgs.AddError(strPrefix & " has invalid name. " & strErrorMsg)

		strErrorMsg = ValidateDescription(Description)
		If strErrorMsg <> "" Then rzCacheMsgs.AddError(strPrefix & " has invalid description. " & strErrorMsg)

		If Not IsNameUnique(rzBuiltFieldDefs) Then rzCacheMsgs.AddError(
						strPrefix & " has a non-unique name '" & Name & "'. Name must be unique within the collection of Fields")

		' Once the name has been checked, later messages name the field as well as its ID.
		strPrefix = "Field '" & Name & "' (" & ID & ")"

		strErrorMsg = ValidateFormatAndType(Format, Type)
		If strErrorMsg <> "" Then
			rzCacheMsgs.AddError(strPrefix & ". " & strErrorMsg & ". Format='" & Format.ToString() & "'  Type='" & Type.ToString() & "'")
		End If

		' ValidateRangeLowAndHigh returns "" when either bound is malformed, so a bad bound is
		' reported once, by its own check here.
		strErrorMsg = ValidateRangeLow(RangeLow, Type)
		If strErrorMsg <> "" Then rzCacheMsgs.AddError(strPrefix & ". " & strErrorMsg)

		strErrorMsg = ValidateRangeHigh(RangeHigh, Type)
		If strErrorMsg <> "" Then rzCacheMsgs.AddError(strPrefix & ". " & strErrorMsg)

		strErrorMsg = ValidateRangeLowAndHigh(RangeLow, RangeHigh, Type)
		If strErrorMsg <> "" Then rzCacheMsgs.AddError(strPrefix & ". " & strErrorMsg)

		' The same set of types as IsTextLengthRelevant.
		Select Case Type
			Case FieldType.Alphanumeric, FieldType.Text, FieldType.SelectionListUnrestricted

				strErrorMsg = ValidateTextLength(TextLength)
				If strErrorMsg <> "" Then rzCacheMsgs.AddError(strPrefix & ". " & strErrorMsg)
		End Select

		If Type = FieldType.SelectionListUnrestricted OrElse Type = FieldType.SelectionListRestricted Then
			strErrorMsg = ValidateSelectionListTextLength(TextLength, RangeLow)
			If strErrorMsg <> "" Then rzCacheMsgs.AddError(strPrefix & ". " & strErrorMsg)
		End If

	End Sub

	''' <summary>
	''' Checks run in order and the first failure wins: prefix (any case), then length, then the
	''' general object ID format.
	''' </summary>
	Public Shared Function ValidateId(rstrId As String) As String
		If Not rstrId.ToUpper.StartsWith("FLD:") Then Return "Field Id, '" & rstrId & "', does not begin with FLD:"
		If rstrId.Length < 6 Then Return "Field Id, '" & rstrId & "', must be at least 6 characters long."
		If Not rstrId.IsValidCimeraObjectId Then Return "Field Id '" & rstrId & "' is invalid format or exceeds " & CimeraObject.MAX_OBJECT_ID_LENGTH & " characters"
		Return ""
	End Function

	''' <summary>
	''' Example: "Due Date" upper-cases to "DUE DATE", whose characters are all in the allowed set,
	''' so it returns ""; "Cost %" fails on '%'.
	''' </summary>
	Public Shared Function ValidateName(rstrName As String) As String
		If rstrName = "" Then Return "No name specified"
		If rstrName.Length > MAX_FIELD_NAME_LENGTH Then Return "Name '" & rstrName & "' exceeds " & MAX_FIELD_NAME_LENGTH & " characters."
		For Each chTest As Char In rstrName.ToUpper.ToCharArray
			If Not VALID_FIELD_NAME_CHARS.Contains(chTest) Then Return "Name '" & rstrName & "' contains illegal characters. Allowed characters are " & VALID_FIELD_NAME_CHARS_USER
		Next
		Return ""
	End Function

	''' <summary>
	''' Only the length is checked; an empty description is allowed.
	''' </summary>
	Public Shared Function ValidateDescription(rstrDesc As String) As String
		If rstrDesc.Length > MAX_FIELD_DESC_LENGTH Then Return "Description '" & rstrDesc & "' exceeds " & MAX_FIELD_DESC_LENGTH & " characters."
		Return ""
	End Function

	''' <summary>
	''' Example: an ID "FLD:I..." with type Float gives format Integer from the ID but Float from
	''' the type, so the pair is rejected.
	''' </summary>
	Public Shared Function ValidateFormatAndType(rzFieldFormat As FieldFormat, rzFieldType As FieldType) As String
		If GetFieldFormatFromFieldType(rzFieldType) <> rzFieldFormat Then Return "Invalid combination of format and type"
		Return ""
	End Function

	''' <summary>
	''' Returns "" unless both bounds parse and are non-empty; equal bounds pass, and only a low
	''' bound greater than the high bound fails, e.g. Integer "10" and "5".
	''' </summary>
	Public Shared Function ValidateRangeLowAndHigh(rstrRangeLow As String, rstrRangeHigh As String, rType As FieldType) As String

		If ValidateRangeLow(rstrRangeLow, rType) <> "" Then Return "" ' Faulty values are covered by other validations
		If ValidateRangeHigh(rstrRangeHigh, rType) <> "" Then Return "" ' Faulty values are covered by other validations

		If rstrRangeLow = "" Then Return "" ' No range low means no valid values means range high is irrelevant
		If rstrRangeHigh = "" Then Return "" ' No range high means no valid values means range low is irrelevant

		Dim blnOK As Boolean = True
		Select Case rType
			Case FieldType.DateTime, FieldType.Date
				' Compares the string forms, not the values, so the result follows the ordering of
				' CimeraDateTime.ToString text.
				If GetRangeLowDate(rstrRangeLow).ToString > GetRangeHighDate(rstrRangeHigh).ToString Then
					blnOK = False
				End If
			Case FieldType.Time
				If GetRangeLowTime(rstrRangeLow).ToString > GetRangeHighTime(rstrRangeHigh).ToString Then
					blnOK = False
				End If
			Case FieldType.Integer, FieldType.Hexadecimal, FieldType.Binary
				If GetRangeLowInteger(rstrRangeLow) > GetRangeHighInteger(rstrRangeHigh) Then
					blnOK = False
				End If
			Case FieldType.Float
				If GetRangeLowFloat(rstrRangeLow) > GetRangeHighFloat(rstrRangeHigh) Then
					blnOK = False
				End If
		End Select

		If Not blnOK Then Return "Range High must be greater than Range Low"

		Return ""
	End Function

	''' <summary>
	''' Each getter is called only to see whether it throws; its result is discarded, and any
	''' exception becomes the "invalid format" message.
	''' </summary>
	Public Shared Function ValidateRangeLow(rstrRangeLow As String, rType As FieldType) As String
		Try
			If IsRangeLowRelevant(rType) Then
				Select Case rType
					Case FieldType.Integer, FieldType.Hexadecimal, FieldType.Binary
						GetRangeLowInteger(rstrRangeLow)
					Case FieldType.Float
						GetRangeLowFloat(rstrRangeLow)
					Case FieldType.DateTime, FieldType.Date
						GetRangeLowDate(rstrRangeLow)
					Case FieldType.Time
						GetRangeLowTime(rstrRangeLow)
					Case FieldType.SelectionListRestricted, FieldType.SelectionListUnrestricted
						' For selection lists the check is for repeated values, e.g.
						' "Red,Blue,Red" reports "Red".
						Dim lzDuplicates = GetRangeSelectionList(rstrRangeLow).GetDuplicates()
						If lzDuplicates.Count > 0 Then Return "Duplicate value(s) in list: " & String.Join(",", lzDuplicates)
				End Select
			End If
		Catch ex As Exception
			Return "Range Low has invalid format / content '" & rstrRangeLow & "'"
		End Try
		Return ""
	End Function

	Public Shared Function ValidateRangeHigh(rstrRangeHigh As String, rType As FieldType) As String
		Try
			' Selection lists are not listed here, so their RangeHigh is never checked.
			If IsRangeHighRelevant(rType) Then
				Select Case rType
					Case FieldType.Integer, FieldType.Hexadecimal, FieldType.Binary
						GetRangeHighInteger(rstrRangeHigh)
					Case FieldType.Float
						GetRangeHighFloat(rstrRangeHigh)
					Case FieldType.DateTime, FieldType.Date
						GetRangeHighDate(rstrRangeHigh)
					Case FieldType.Time
						GetRangeHighTime(rstrRangeHigh)
				End Select
			End If
		Catch ex As Exception
			Return "Range High has invalid format / content '" & rstrRangeHigh & "'"
		End Try
		Return ""
	End Function

	''' <summary>
	''' Example: -1 is rejected, while -2, 0 and 40 pass.
	''' </summary>
	Public Shared Function ValidateTextLength(rintLength As Integer) As String

		If rintLength <> -2 AndAlso rintLength < 0 Then
			Return "Invalid Text Length " & rintLength & ". Must be -2 (default), 0 (no limit) or above"
		End If

		Return ""
	End Function

	''' <summary>
	''' 0 and -2 skip the check; with a limit of 3 and values "Red,Green", "Green" is the first too
	''' long and is reported.
	''' </summary>
	Public Shared Function ValidateSelectionListTextLength(rMaxTextLength As Integer, rSelectionListValues As String) As String
		If rMaxTextLength = 0 OrElse rMaxTextLength = -2 Then Return ""
		For Each Value As String In GetRangeSelectionList(rSelectionListValues)
			If Value.Length > rMaxTextLength Then Return $"Value {Value} is longer than max text length {rMaxTextLength}"
		Next
		Return ""
	End Function

	''' <summary>
	''' Names match without regard to case, and an entry with this field's own ID is skipped, so the
	''' collection may already hold this field.
	''' </summary>
	Public Function IsNameUnique(rzFieldDefs As FieldDefCollection) As Boolean
		For Each zFieldDef As FieldDef In rzFieldDefs
			If zFieldDef.ID <> ID AndAlso zFieldDef.Name.ToUpper = Name.ToUpper Then
				Return False
			End If
		Next
		Return True
	End Function

	''' <summary>
	''' Date, Time and DateTime values are stored as text, so they map to the Alphanumeric format;
	''' any type without a case gets format 0.
	''' </summary>
	Public Shared Function GetFieldFormatFromFieldType(rzFieldType As FieldDef.FieldType) As FieldFormat
		Select Case rzFieldType
			Case FieldType.Alphanumeric, FieldType.Date, FieldType.Time, FieldType.DateTime, FieldType.SelectionListRestricted, FieldType.CIObject, FieldType.SelectionListUnrestricted
				Return FieldFormat.Alphanumeric
			Case FieldType.Attachments
				Return FieldFormat.Attachments
			Case FieldType.YesNo
				Return FieldFormat.Boolean
			Case FieldType.Group, FieldType.User, FieldType.Group_User, FieldType.Group_OptUser, FieldType.CIType, FieldType.CIBucket, FieldType.CIStatus
				Return FieldFormat.CimeraObject
			Case FieldType.Float
				Return FieldFormat.Float
			Case FieldType.History
				Return FieldFormat.History
			Case FieldType.Integer, FieldType.Hexadecimal, FieldType.Binary
				Return FieldFormat.Integer
			Case FieldType.Text
				Return FieldFormat.Text
			Case Else
				Return CType(0, FieldFormat)

				' If new types are added, have a look at all the other places that use FieldType in "Add New FieldType" comment to
				' find places other code changes are required 

		End Select
	End Function

	''' <summary>
	''' Any value without a case throws, including the 0 that GetFieldFormatFromFieldType returns
	''' for unmatched types.
	''' </summary>
	Public Shared Function GetFieldFormatCharacter(rzFieldFormat As FieldDef.FieldFormat) As String
		Select Case rzFieldFormat
			Case FieldFormat.Alphanumeric
				Return "A"
			Case FieldFormat.Attachments
				Return "X"
			Case FieldFormat.Boolean
				Return "B"
			Case FieldFormat.CimeraObject
				Return "O"
			Case FieldFormat.Float
				Return "F"
			Case FieldFormat.History
				Return "H"
			Case FieldFormat.Integer
				Return "I"
			Case FieldFormat.Text
				Return "T"
			Case Else
				Throw New ArgumentException("Invalid argument value: " & CInt(rzFieldFormat), "rzFieldFormat")
		End Select
	End Function

	''' <summary>
	''' Example: Hexadecimal maps to format Integer and so to "I"; a type that maps to 0 throws.
	''' </summary>
	Public Shared Function GetFieldFormatCharFromFieldType(rzFieldType As FieldType) As String
		Return GetFieldFormatCharacter(GetFieldFormatFromFieldType(rzFieldType))
	End Function

	Public Shared Function IsSystemField(rstrFieldID As String) As Boolean
		Return rstrFieldID.IsCimeraSystemObjectId()
	End Function

	''' <summary>
	''' Selection lists count here because their RangeLow holds the valid values.
	''' </summary>
	Public Shared Function IsRangeLowRelevant(rzFieldType As FieldType) As Boolean
		Select Case rzFieldType
			Case FieldType.Date, FieldType.DateTime, FieldType.Time, FieldType.SelectionListRestricted, FieldType.SelectionListUnrestricted, FieldType.Binary, FieldType.Float, FieldType.Integer, FieldType.Hexadecimal
				Return True
			Case Else
				Return False
		End Select
	End Function

	Public Function IsRangeLowAValidValuesList() As Boolean
		Return IsRangeLowAValidValuesList(Type)
	End Function

	Public Shared Function IsRangeLowAValidValuesList(rzFieldType As FieldType) As Boolean
		If rzFieldType = FieldType.SelectionListRestricted OrElse rzFieldType = FieldType.SelectionListUnrestricted Then Return True
		Return False
	End Function

	''' <summary>
	''' Unlike IsRangeLowRelevant, this leaves out selection lists.
	''' </summary>
	Public Shared Function IsRangeHighRelevant(rzFieldType As FieldType) As Boolean
		Select Case rzFieldType
			Case FieldType.Date, FieldType.DateTime, FieldType.Time, FieldType.Binary, FieldType.Float, FieldType.Integer, FieldType.Hexadecimal
				Return True
			Case Else
				Return False
		End Select
	End Function

	Public Function IsTextLengthRelevant() As Boolean
		Return IsTextLengthRelevant(Type)
	End Function

	Public Shared Function IsTextLengthRelevant(rzFieldType As FieldType) As Boolean
		Select Case rzFieldType
			Case FieldType.Alphanumeric, FieldType.Text, FieldType.SelectionListUnrestricted
				Return True
			Case Else
				Return False
		End Select
	End Function

	''' <summary>
	''' Takes the character at index 4, upper-cased, as a character code, so "fld:a$x" gives
	''' Alphanumeric; an ID shorter than 5 characters throws, and a letter with no member gives an
	''' unnamed value without an error.
	''' </summary>
	Public Shared Function GetFieldFormat(rstrFieldObjID As String) As FieldFormat
		Return CType(Asc(rstrFieldObjID.Substring(4, 1).ToUpper), FieldFormat)
	End Function

	''' <summary>
	''' The first option chooses the mode; for the types with cases, an empty options array throws
	''' on index 0. Any mode not matched falls through to return the value unchanged.
	''' </summary>
	Public Function FormatValue(rzCache As CacheBase, rstrValue As String, rstrFormattingOptions() As String) As String

		Select Case Me.Type
			Case FieldType.Alphanumeric, FieldType.Text, FieldType.History
				Select Case rstrFormattingOptions(0).ToUpper
					Case "WORD"
						Dim strWords() As String 'Split field by word
						' Consecutive separators leave empty entries, so "a, b" splits into "a",
						' "" and "b", and word 2 is "".
						strWords = rstrValue.Trim.Split(" .,;:".ToCharArray)
						Dim strWord As String 'Extract requested word
						' Word number and start position are 1-based: value "alpha beta" with
						' options WORD, 2, 2, 3 picks "beta" and returns "eta".
						strWord = strWords(CInt(rstrFormattingOptions(1))-1)

						If rstrFormattingOptions.Length > 2 Then
							Dim StartPos As Integer = CInt(rstrFormattingOptions(2))-1
							If rstrFormattingOptions.Length > 3 Then
								Return strWord.Substring(StartPos, CInt(rstrFormattingOptions(3)))
							Else
								Return strWord.Substring(StartPos)
							End If

						Else
							Return strWords(CInt(rstrFormattingOptions(1)) - 1)
						End If

					Case "CHARS"
						' CHARS is 1-based as well: options CHARS, 3, 2 on "abcdef" give "cd".
						Dim StartPos As Integer = CInt(rstrFormattingOptions(1))-1
						If rstrFormattingOptions.Length > 2 Then
							Return rstrValue.Substring(StartPos, CInt(rstrFormattingOptions(2)))
						Else
							Return rstrValue.Substring(StartPos)
						End If

					Case "REGEXP"
						Return System.Text.RegularExpressions.Regex.Replace(rstrValue, rstrFormattingOptions(1), rstrFormattingOptions(2))

				End Select

			Case FieldType.Integer, FieldType.Float, FieldType.Hexadecimal, FieldType.Binary
				If rstrFormattingOptions(0).ToUpper = "STANDARD" Then
					Select Case Me.Type
						Case FieldType.Hexadecimal
							' Example: Hexadecimal "255" with STANDARD gives "0xFF".
							Return "0x" & Convert.ToInt64(rstrValue).ToString("X")
						Case FieldType.Integer
							Return Convert.ToInt64(rstrValue).ToString("n")
						Case FieldType.Float
							Return CDbl(rstrValue).ToString("n")
						Case FieldType.Binary
							Return rstrValue
					End Select
				Else
					' Any mode other than STANDARD is used directly as a .NET numeric format
					' string.
					Select Case Me.Type
						Case FieldType.Integer, FieldType.Hexadecimal, FieldType.Binary
							Return Convert.ToInt64(rstrValue).ToString(rstrFormattingOptions(0))
						Case FieldType.Float
							Return CDbl(rstrValue).ToString(rstrFormattingOptions(0))
					End Select
				End If
			Case FieldType.Date
				Dim dtFormatMe As DateTime = (New CimeraDate(rstrValue)).ToDate
				If rstrFormattingOptions(0).ToUpper = "STANDARD" Then Return dtFormatMe.ToString("d") Else Return dtFormatMe.ToString(rstrFormattingOptions(0))

			Case FieldType.DateTime
				' Stored date-times are turned into local time before formatting.
				Dim dtFormatMe As DateTime = (New CimeraDateTime(rstrValue)).ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal)
				If rstrFormattingOptions(0).ToUpper = "STANDARD" Then Return dtFormatMe.ToString("G") Else Return dtFormatMe.ToString(rstrFormattingOptions(0))

			Case FieldType.Time
				Dim dtFormatMe As DateTime = CDate(rstrValue)
				If rstrFormattingOptions(0).ToUpper = "STANDARD" Then Return dtFormatMe.ToString("T") Else Return dtFormatMe.ToString(rstrFormattingOptions(0))

			Case FieldType.Group, FieldType.User, FieldType.Group_User, FieldType.Group_OptUser, FieldType.CIType, FieldType.CIBucket, FieldType.CIStatus
				If rstrFormattingOptions(0).ToUpper = "RESOLVE" Then
					Return rzCache.ResolveObjectReferences(rstrValue)
				Else
					Return rstrValue
				End If

			Case FieldType.YesNo
				' Needs three options (text for true, for false and for empty); any other value
				' falls through unchanged.
				If rstrFormattingOptions.Length < 3 Then Return rstrValue
				Select Case True
					Case rstrValue.ToUpper = "TRUE"
						Return rstrFormattingOptions(0)
					Case rstrValue.ToUpper = "FALSE"
						Return rstrFormattingOptions(1)
					Case rstrValue = ""
						Return rstrFormattingOptions(2)
				End Select

				'			Add New FieldType
				'			If new types are added, have a look at all the other places that use FieldType in "Add New FieldType" comment to
				'			find places other code changes are required 

		End Select

		Return rstrValue

	End Function

	Public Function GetRangeLowInteger() As Long

		Return GetRangeLowInteger(RangeLow)

	End Function

	''' <summary>
	''' An empty bound gives Long.MinValue so it never limits; CLng throws on non-numeric text and
	''' rounds fractional text half to even, e.g. "2.5" gives 2.
	''' </summary>
	Public Shared Function GetRangeLowInteger(rstrRangeLow As String) As Long

		If rstrRangeLow = "" Then
			Return Long.MinValue
		Else
			Return CLng(rstrRangeLow)
		End If

	End Function

	Public Function GetRangeHighInteger() As Long

		Return GetRangeHighInteger(RangeHigh)

	End Function

	''' <summary>
	''' An empty bound gives Long.MaxValue, so an unset upper bound accepts every Long.
	''' </summary>
	Public Shared Function GetRangeHighInteger(rstrRangeHigh As String) As Long

		If rstrRangeHigh = "" Then
			Return Long.MaxValue
		Else
			Return Math.Min(CLng(rstrRangeHigh), Long.MaxValue)
		End If

	End Function

	Public Function GetRangeLowFloat() As Double

		Return GetRangeLowFloat(RangeLow)

	End Function

	''' <summary>
	''' An empty bound gives Double.MinValue, the most negative Double, not the smallest positive
	''' one.
	''' </summary>
	Public Shared Function GetRangeLowFloat(rstrRangeLow As String) As Double

		If rstrRangeLow = "" Then
			Return Double.MinValue
		Else
			Return CDbl(rstrRangeLow)
		End If

	End Function

	Public Function GetRangeHighFloat() As Double

		Return GetRangeHighFloat(RangeHigh)

	End Function

	Public Shared Function GetRangeHighFloat(rstrRangeHigh As String) As Double

		If rstrRangeHigh = "" Then
			Return Double.MaxValue
		Else
			Return CDbl(rstrRangeHigh)
		End If

	End Function

	Public Function GetRangeLowDate() As CimeraDateTime

		Return GetRangeLowDate(RangeLow)

	End Function

	''' <summary>
	''' An empty bound becomes DateTime.MinValue in UTC, so an unset lower date never limits.
	''' </summary>
	Public Shared Function GetRangeLowDate(rstrRangeLow As String) As CimeraDateTime

		If rstrRangeLow = "" Then
			Return New CimeraDateTime(DateTime.MinValue, CimeraDateTime.TimeZoneMode.eUTC)
		Else
			Return New CimeraDateTime(rstrRangeLow)
		End If

	End Function

	Public Function GetRangeHighDate() As CimeraDateTime

		Return GetRangeHighDate(RangeHigh)

	End Function

	''' <summary>
	''' An empty bound becomes DateTime.MaxValue in UTC.
	''' </summary>
	Public Shared Function GetRangeHighDate(rstrRangeHigh As String) As CimeraDateTime

		If rstrRangeHigh = "" Then
			Return New CimeraDateTime(DateTime.MaxValue, CimeraDateTime.TimeZoneMode.eUTC)
		Else
			Return New CimeraDateTime(rstrRangeHigh)
		End If

	End Function

	Public Function GetRangeLowTime() As CimeraTime

		Return GetRangeLowTime(RangeLow)

	End Function

	''' <summary>
	''' An empty bound gives CimeraTime.MinTime; text goes to the CimeraTime constructor, whose
	''' exceptions ValidateRangeLow catches.
	''' </summary>
	Public Shared Function GetRangeLowTime(rstrRangeLow As String) As CimeraTime

		If rstrRangeLow = "" Then
			Return CimeraTime.MinTime
		Else
			Return New CimeraTime(rstrRangeLow)
		End If

	End Function

	Public Function GetRangeHighTime() As CimeraTime

		Return GetRangeHighTime(RangeHigh)

	End Function

	Public Shared Function GetRangeHighTime(rstrRangeHigh As String) As CimeraTime

		If rstrRangeHigh = "" Then
			Return CimeraTime.MaxTime
		Else
			Return New CimeraTime(rstrRangeHigh)
		End If

	End Function

	Public Function GetRangeSelectionList() As Strings
		Return GetRangeSelectionList(RangeLow)
	End Function

	''' <summary>
	''' Line breaks become commas first, so values entered one per line give the same list as a
	''' comma-separated list.
	''' </summary>
	Public Shared Function GetRangeSelectionList(rstrRangeLow As String) As Strings
		Return New Strings(rstrRangeLow.Replace(vbCrLf, ","), True)
	End Function
#End Region

#Region " Constants "

	Public ReadOnly Property ID() As String
		Get
			Return mstrObjID
		End Get
	End Property
	''' <summary>
	''' Read-only: the type is fixed at construction, which keeps the type-dependent defaults and
	''' the format check consistent.
	''' </summary>
	Public ReadOnly Property Type() As FieldType
		Get
			Return meFieldType
		End Get
	End Property
	Public ReadOnly Property Format() As FieldFormat
		Get
			' Relies on the ID already being upper case; the SerializedObject constructor stores
			' it as read.
			Return CType(Asc(mstrObjID(4)), FieldFormat)
		End Get
	End Property

#End Region

#Region " Accessors "

	Public Property Name() As String
		Get
			Return mstrName
		End Get
		Set(rstrName As String)
			mstrName = rstrName
		End Set
	End Property

	Public Property Description() As String
		Get
			Return mstrDesc
		End Get
		Set(rstrDesc As String)
			mstrDesc = rstrDesc
		End Set
	End Property

	Public Property IsAudited() As Boolean
		Get
			Return mblnAudit
		End Get
		Set(rblnAudit As Boolean)
			mblnAudit = rblnAudit
		End Set
	End Property
	Public Property IsAggregate() As Boolean
		Get
			Return mblnIsAggregate
		End Get
		Set(ByVal value As Boolean)
			mblnIsAggregate = value
		End Set
	End Property
	Public Property RangeLow() As String
		Get
			Return mstrRangeLow
		End Get
		Set(rstrLow As String)
			mstrRangeLow = rstrLow
		End Set
	End Property

	Public Property RangeHigh() As String
		Get
			Return mstrRangeHigh
		End Get
		Set(rstrHigh As String)
			mstrRangeHigh = rstrHigh
		End Set
	End Property

	Public Property TextLength() As Integer
		Get
			Return mintTextLength
		End Get
		Set(rintLength As Integer)
			mintTextLength = rintLength
		End Set
	End Property

	Public ReadOnly Property TextLength_ToString() As String
		Get
			' Both -2 and 0 show as blank.
			If mintTextLength > 0 Then Return mintTextLength.ToString Else Return ""
		End Get
	End Property

	Public Property Comments() As String
		Get
			Return mstrComments
		End Get
		Set(rstrCommments As String)
			mstrComments = rstrCommments
		End Set
	End Property

	''' <summary>
	''' The serializing constructors set the stored value without consulting IsClonable; only this
	''' setter enforces it.
	''' </summary>
	Public Property CopyOnClone As Boolean
		Get
			Return mCopyOnClone
		End Get
		Set(value As Boolean)
			If IsClonable(mstrObjID, meFieldType) Then
				mCopyOnClone = value
			Else
				' Throws rather than ignoring the value, so callers must check IsClonable before
				' setting.
				Throw New ArgumentException($"Cannot set CopyOnClone for a field of this id ({mstrObjID}) or type ({meFieldType.ToString})")
			End If
		End Set
	End Property

	Public Shared Function IsClonable(rId As String, rType As FieldType) As Boolean
		' History fields are never cloned; the listed system IDs are excluded whatever their type.
		If rType = FieldType.History Then Return False
		Select Case rId
			Case "FLD:A$CIOBJID", "FLD:O$CITYPE", "FLD:O$CIBUCKET", "FLD:O$CISTATUS", "FLD:A$CICREATED", "FLD:A$CIUPDATED"
				Return False
			Case "FLD:A$LKOBJID", "FLD:O$LKVALIDLINK", "FLD:A$LKDIR", "FLD:A$LKSOURCEOBJID", "FLD:A$LKTARGETOBJID", "FLD:A$LKCREATED", "FLD:A$LKUPDATED"
				Return False
			Case Else
				Return True
		End Select
	End Function

#End Region

#Region " Methods "

	''' <summary>
	''' Empty is always valid; any parse exception inside the cases becomes "Value has an invalid
	''' format", and types without a case pass.
	''' </summary>
	Public Function ValidateFieldValue(rstrValue As String, rzCache As CacheBase) As String
		If rstrValue = "" Then Return "" ' all empty values are valid
		Try
			Select Case Type
				Case FieldType.Alphanumeric
					Dim intMaxLength = 255
					' A TextLength of 0 or -2 leaves the limit at 255.
					If TextLength > 0 Then intMaxLength = TextLength
					If rstrValue.Length > intMaxLength Then Return $"Value is longer than maximum length of {intMaxLength}"
				Case FieldType.SelectionListUnrestricted
					Dim intMaxLength = 255
					If TextLength > 0 Then intMaxLength = TextLength
					If rstrValue.Length > intMaxLength Then Return $"Value is longer than maximum length of {intMaxLength}"
				Case FieldType.SelectionListRestricted
					If Not GetRangeSelectionList().Contains(rstrValue) Then Return $"Value is not in the list of valid values"
				Case FieldType.Integer
					' Long.Parse rejects fractional text such as "1.5", where the CLng used for
					' bounds would round it.
					Dim lngValue = Long.Parse(rstrValue)
					If lngValue < GetRangeLowInteger() Then Return $"Value is less than minimum integer value of {GetRangeLowInteger()}"
					If lngValue > GetRangeHighInteger() Then Return $"Value is greater than maximum integer value of {GetRangeHighInteger()}"
				Case FieldType.Hexadecimal
					Dim lngValue = Long.Parse(rstrValue)
					If lngValue < GetRangeLowInteger() Then Return $"Value is less than minimum hex value of {GetRangeLowInteger().ToString("X")}"
					If lngValue > GetRangeHighInteger() Then Return $"Value is greater than maximum hex value of {GetRangeHighInteger().ToString("X")}"
				Case FieldType.Binary
					Dim lngValue = Long.Parse(rstrValue)
					If lngValue < GetRangeLowInteger() Then Return $"Value is less than minimum binary value of {Convert.ToString(GetRangeLowInteger(), 2)}"
					If lngValue > GetRangeHighInteger() Then Return $"Value is greater than maximum binary value of {Convert.ToString(GetRangeHighInteger(), 2)}"
				Case FieldType.Float
					Dim dblValue = Double.Parse(rstrValue)
					If dblValue < GetRangeLowFloat() Then Return $"Value is less than minimum integer value of {GetRangeLowFloat()}"
					If dblValue > GetRangeHighFloat() Then Return $"Value is greater than maximum integer value of {GetRangeHighFloat()}"
				Case FieldType.Date
					Dim [cDate] As New CimeraDate(rstrValue)
					' Compares string forms, as ValidateRangeLowAndHigh does; the date bounds are
					' read through the same helpers.
					If [cDate].ToString < GetRangeLowDate.ToString Then Return $"Value is less than minimum date of {GetRangeLowDate.ToDateAndTime(CimeraDateTime.TimeZoneMode.eUTC).ToShortDateString}"
					If [cDate].ToString > GetRangeHighDate.ToString Then Return $"Value is greater than maximum date of {GetRangeHighDate.ToDateAndTime(CimeraDateTime.TimeZoneMode.eUTC).ToShortDateString}"
				Case FieldType.Time
					Dim cTime As New CimeraTime(rstrValue)
					If cTime < GetRangeLowTime() Then Return $"Value is less than minimum time of {GetRangeLowTime.ToString}"
					If cTime > GetRangeHighTime() Then Return $"Value is greater than maximum time of {GetRangeHighTime.ToString}"
				Case FieldType.DateTime
					Dim cDateTime As New CimeraDateTime(rstrValue)
					If cDateTime.ToString < GetRangeLowDate.ToString Then Return $"Value is less than minimum datetime of {GetRangeLowDate.ToString("G")} UTC"
					If cDateTime.ToString > GetRangeHighDate.ToString Then Return $"Value is greater than maximum time of {GetRangeHighDate.ToString("G")} UTC"
				Case FieldType.CIObject
					If rstrValue.Length > 255 Then Return "Value is greater than maximum length of 255 characters"
					' The length is checked first, then the ID must parse as one of the three item
					' object kinds.
					Select Case CIObject.GetCIObjType(rstrValue)
						Case CIObject.CIObjectType.VersionableCIStem, CIObject.CIObjectType.NonVersionableCI, CIObject.CIObjectType.CIVersion
							Return ""
						Case Else
							Return $"Value does not contain a valid Item object id"
					End Select
				Case FieldType.YesNo
					' CBool is called only so that text such as "maybe" throws; the result is not
					' used.
					Dim blnTemp = CBool(rstrValue)
				Case FieldType.Group
					If Not rzCache.Groups.Exists(rstrValue) Then Return $"Group with object id {rstrValue} does not exist"
				Case FieldType.User
					If Not rzCache.Users.Exists(rstrValue) Then Return $"User with object id {rstrValue} does not exist"
				Case FieldType.Group_User
					' Exactly one slash is expected, as in "group-id/user-id"; the messages below
					' quote the whole value, not the failing part.
					Dim strSplit = rstrValue.Split("/"c)
					If strSplit.Length <> 2 Then Return "Value does not contain a Group & User"
					If Not rzCache.Groups.Exists(strSplit(0)) Then Return $"Group with object id {rstrValue} does not exist"
					If Not rzCache.Users.Exists(strSplit(1)) Then Return $"User with object id {rstrValue} does not exist"
				Case FieldType.Group_OptUser
					Dim strSplit = rstrValue.Split("/"c)
					If strSplit.Length <> 2 Then Return "Value does not contain a Group or Group & User (note if no user specified then format is 'group-id/')"
					If Not rzCache.Groups.Exists(strSplit(0)) Then Return $"Group with object id {rstrValue} does not exist"
					' An empty part after the slash, as in "group-id/", means no user and skips
					' the user lookup.
					If strSplit(1) <> "" Then
						If Not rzCache.Users.Exists(strSplit(1)) Then Return $"User with object id {rstrValue} does not exist"
					End If
				Case FieldType.Attachments
					' The collection is built only to see whether the serialized text parses; it
					' is then discarded.
					Dim tAttachments As FileAttachmentCollection = New FileAttachmentCollection(New SerializedData(rstrValue))
				Case FieldType.CIType
					If Not rzCache.CITypes.Exists(rstrValue) Then Return $"Item Type with object id {rstrValue} does not exist"
				Case FieldType.CIBucket
					If Not rzCache.Buckets.Exists(rstrValue) Then Return $"Bucket with object id {rstrValue} does not exist"
				Case FieldType.CIStatus
					If Not rzCache.Statuses.Exists(rstrValue) Then Return $"Status with object id {rstrValue} does not exist"
			End Select
		Catch ex As Exception
			Return "Value has an invalid format"
		End Try

		Return ""
	End Function

	''' <summary>
	''' The format override that renders a value of this type as text the database takes for its
	''' column (see ItemTypes.GetDBSchemaForExtractedDB): plain numbers, ISO dates and times, and
	''' 1/0 for Yes/No. Other types keep their usual formatting ("").
	''' </summary>
	Public Shared Sub GetDBStringFormatFromFieldType(ByVal reFieldType As FieldType, ByVal reDBType As DbInfo.DBSystemType, ByRef rstrFormat As String)
		' The format is returned through rstrFormat. Binary shares the Integer format in
		' GetFieldFormatFromFieldType but falls to Case Else here, and "R" is the round-trip
		' format, so a stored Double parses back to the same value.
		Select Case reFieldType
			Case FieldType.Integer, FieldType.Hexadecimal
				rstrFormat = "0"
			Case FieldType.Float
				rstrFormat = "R"
			Case FieldType.Date
				rstrFormat = "yyyy-MM-dd"
			Case FieldType.DateTime
				rstrFormat = "yyyy-MM-dd HH:mm:ss"
			Case FieldType.Time
				rstrFormat = "HH:mm:ss"
			Case FieldType.YesNo
				rstrFormat = "1,0"
			Case Else
				rstrFormat = ""
		End Select
	End Sub

#End Region

End Class
