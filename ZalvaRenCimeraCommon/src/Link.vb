' Defines a Link, a cached object with a name, forward and backward text, a LinkType, and its own
' fields, field rules, form sections and display items. The link whose ObjectID is "LNK:$ROOT" is
' the root. Other links are validated through the merged view that LinkCollection.GetInheritedLink
' builds from the root's members and their own. Links are restored from a SerializedObject by
' position or from XML by node name, and both readers then give every field a FieldRule. Audit
' helpers turn create, delete and update into lists of field name, old value and new value.
Imports System.ComponentModel
Imports System.Runtime.Serialization

<Serializable()> _
Public Class Link : Inherits CacheObject : Implements IEquatable(Of Link)

	''' <summary>
	''' ObjectIDs take this prefix plus a colon, as in "LNK:$ROOT"; ValidateObjectId checks against
	''' it, and the XML constructor strips the first four characters to derive a default Name.
	''' </summary>
	Public Const OBJECTID_PREFIX As String = "LNK"

	Public Name As String
	Public Description As String
	Public ForwardText As String
	Public BackwardText As String
	Public Type As LinkType

	''' <summary>
	''' These four collections belong to this link alone; in a non-root link they hold only what it
	''' adds to or overrides from the root link.
	''' </summary>
	Private mzFields As FieldDefCollection
	Private mzFieldRules As FieldRuleCollection
	Private mzSections As FormSectionCollection
	Private mzDisplayItems As FormDisplayItemCollection

    ''' <summary>
    ''' The values are powers of two, but Type holds a single value and is written as its number,
    ''' e.g. "2" for Peer.
    ''' </summary>
    Public Enum LinkType
        <Description("Parent-Child")> ParentChild = 1
        <Description("Peer-Peer")> Peer = 2
        <Description("Revision History")> Revision = 4
    End Enum

	''' <summary>
	''' Forward and backward text may be 1 to 255 characters; see ValidateForwardText and
	''' ValidateBackwardText.
	''' </summary>
	Public Const MAX_FORWARDTEXT_LENGTH As Integer = 255
	Public Const MAX_BACKWARDTEXT_LENGTH As Integer = 255
	Public Const DEFAULT_LINK_TYPE As LinkType = LinkType.ParentChild

	Public Sub New(ByVal rstrObjID As String, ByVal rstrName As String, ByVal rstrDesc As String, ByVal rstrForwardText As String, ByVal rstrBackwardText As String, ByVal reLinkType As LinkType, ByVal rintLastCacheUpdateLevel As Integer)
		MyBase.New(rstrObjID, rintLastCacheUpdateLevel)
		Name = rstrName
		Description = rstrDesc
		ForwardText = rstrForwardText
		BackwardText = rstrBackwardText
		Type = reLinkType

		mzFields = New FieldDefCollection
		mzFieldRules = New FieldRuleCollection
		mzSections = New FormSectionCollection
		mzDisplayItems = New FormDisplayItemCollection
	End Sub

#Region " Clone "

	''' <summary>
	''' Builds the merged view: the given collections are stored by reference, not copied, so the
	''' result shares them with the caller that built them.
	''' </summary>
	Friend Sub New(ByVal rzLink As Link, ByVal rzFields As FieldDefCollection, ByVal rzFieldRules As FieldRuleCollection, ByVal rzSections As FormSectionCollection, ByVal rzDisplayItems As FormDisplayItemCollection)
		MyBase.New(rzLink.ObjectID, rzLink.CacheUpdateLevel)
		Name = rzLink.Name
		Description = rzLink.Description
		ForwardText = rzLink.ForwardText
		BackwardText = rzLink.BackwardText
		Type = rzLink.Type

		mzFields = rzFields
		mzFieldRules = rzFieldRules
		mzSections = rzSections
		mzDisplayItems = rzDisplayItems
	End Sub

#End Region

#Region "ISerializable"
	Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		Me.New(New SerializedObject(info.GetString("BASE")))
	End Sub
#End Region

#Region "Serialization"
	''' <summary>
	''' Reads by position (0 ObjectID, 1 CacheUpdateLevel, 2-6 scalars, 7-10 collections), so it
	''' must change together with SerializeObject's array.
	''' </summary>
	Public Sub New(ByVal rzSO As SerializedObject)
		MyBase.New(rzSO.GetString(0), Convert.ToInt32(rzSO.GetString(1)))
		Name = rzSO.GetString(2)
		Description = rzSO.GetString(3)
		ForwardText = rzSO.GetString(4)
		BackwardText = rzSO.GetString(5)
		Type = CType(rzSO.GetString(6), LinkType)
		mzFields = New FieldDefCollection(rzSO.GetSO(7))
		mzFieldRules = New FieldRuleCollection(rzSO.GetSO(8))
		mzSections = New FormSectionCollection(rzSO.GetSO(9))
		mzDisplayItems = New FormDisplayItemCollection(rzSO.GetSO(10))
		EnsureEveryFieldHasARuleFor43()
	End Sub

	Public Overrides Function SerializeObject() As SerializedObject
		Return New SerializedObject(Me.GetType.Name, Nothing, _
		 New Object() {mstrObjID, _
						CacheUpdateLevel, _
						Name, _
						Description, _
						ForwardText, _
						BackwardText, _
						Type, _
						mzFields, _
						mzFieldRules, _
						mzSections, _
						mzDisplayItems})
	End Function

	Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
		' Name and Desc have defaults, so XML without them still loads; the default Name drops the
		' four-character prefix, lower-cases the rest and removes "@", so "LNK:@ORDERS" gives
		' "orders".
		MyBase.New(rzXMLSerializedObject.GetValue("ObjID"), Convert.ToInt32(rzXMLSerializedObject.GetValue("CacheUpdateLevel")))
		Name = rzXMLSerializedObject.GetValue("Name", MyBase.ObjectID.Substring(4).ToLower.Replace("@", ""))
		Description = rzXMLSerializedObject.GetValue("Desc", "")
		ForwardText = rzXMLSerializedObject.GetValue("ForwardText")
		BackwardText = rzXMLSerializedObject.GetValue("BackwardText")
		' LinkType holds the number that XMLSerializeObject wrote with CStr(Type), e.g. "1" for
		' ParentChild.
		Type = CType(rzXMLSerializedObject.GetValue("LinkType"), LinkType)
		mzFields = New FieldDefCollection(rzXMLSerializedObject.GetSerializedObject("Fields"))
		mzFieldRules = New FieldRuleCollection(rzXMLSerializedObject.GetSerializedObject("FieldRules"))
		mzSections = New FormSectionCollection(rzXMLSerializedObject.GetSerializedObject("Sections"))
		mzDisplayItems = New FormDisplayItemCollection(rzXMLSerializedObject.GetSerializedObject("DisplayItems"))
		EnsureEveryFieldHasARuleFor43()
	End Sub

	''' <summary>
	''' Both deserializing constructors call this last because it needs mzFields and mzFieldRules
	''' loaded; fields that already have a rule keep it, and the others get FieldRule.NewSkeleton.
	''' </summary>
	Private Sub EnsureEveryFieldHasARuleFor43()
		' 4.3 introduces explicit rules for every field on a Link (root rules always existed but linked item rules were new)
		' So we need to EnsureEveryFieldHasARule
		For Each redFld As FieldDef In mzFields
			If Not mzFieldRules.Exists(redFld.ID) Then
				mzFieldRules.Add(FieldRule.NewSkeleton(redFld.ID))
			End If
		Next
	End Sub


	''' <summary>
	''' Node names must match the keys the XML constructor reads; CacheUpdateLevel is written last,
	''' but readers look it up by name.
	''' </summary>
	Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As Xml.XmlNode
		Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, _
		 New Xml.XmlNode() {rzXMLSerializer.CreateNode("ObjID", Me.mstrObjID), _
							 rzXMLSerializer.CreateNode("Name", Me.Name), _
							 rzXMLSerializer.CreateNode("Desc", Description), _
							 rzXMLSerializer.CreateNode("ForwardText", ForwardText), _
							 rzXMLSerializer.CreateNode("BackwardText", BackwardText), _
							 rzXMLSerializer.CreateNode("LinkType", CStr(Type)), _
							 rzXMLSerializer.CreateNode("Fields", mzFields), _
							 rzXMLSerializer.CreateNode("FieldRules", mzFieldRules), _
							 rzXMLSerializer.CreateNode("Sections", mzSections), _
							 rzXMLSerializer.CreateNode("DisplayItems", mzDisplayItems), _
							 rzXMLSerializer.CreateNode("CacheUpdateLevel", CStr(CacheUpdateLevel))})
	End Function

	Public Overrides Function GetObjectIdPrefix() As String
		Return OBJECTID_PREFIX
	End Function
#End Region

#Region " Cache Methods and Properties "
	''' <summary>
	''' Copies through a serialization round trip, so the clone gets new collection objects and also
	''' passes through EnsureEveryFieldHasARuleFor43.
	''' </summary>
	Public Function Clone() As Link
		Return New Link(Me.SerializeObject)
	End Function

	''' <summary>
	''' Unlike Clone, keeps only the scalar properties: ObjectID is blank, CacheUpdateLevel is 0 and
	''' all four collections start empty.
	''' </summary>
	Public Function CreateClone() As Link
		Return New Link("", Me.Name, Me.Description, Me.ForwardText, Me.BackwardText, Me.Type, 0)
	End Function

    Public Overrides Function CacheType() As String
        Return "Link"
    End Function

    Public Overrides Function CacheObjectName() As String
        Return Name
    End Function

    ''' <summary>
    ''' Each entry is field name, old value, new value; creation records every value against an
    ''' empty old value, and records Link Type as its number.
    ''' </summary>
    Public Overrides Function GetAuditDetailsForCreate(ByVal rzCache As CacheBase) As FieldActionsList
        Dim rzFieldActions As New FieldActionsList
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "ObjectID", "", ObjectID)
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Name", "", Name)
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Description", "", Description)
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Forward Text", "", ForwardText)
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Backward Text", "", BackwardText)
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Link Type", "", CStr(Type))
        Return rzFieldActions
    End Function

    ''' <summary>
    ''' Mirrors the create list: the old values are the current ones and the new values are empty.
    ''' </summary>
    Public Overrides Function GetAuditDetailsForDelete(ByVal rzCache As CacheBase) As FieldActionsList
        Dim rzFieldActions As New FieldActionsList
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "ObjectID", ObjectID, "")
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Name", Name, "")
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Description", Description, "")
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Forward Text", ForwardText, "")
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Backward Text", BackwardText, "")
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Link Type", CStr(Type), "")
        Return rzFieldActions
    End Function

    ''' <summary>
    ''' Records all six values whether or not they changed, and records no collection changes; the
    ''' original must be a Link, or DirectCast throws InvalidCastException.
    ''' </summary>
    Public Overrides Function GetAuditDetailsForUpdate(ByVal rzCache As CacheBase, ByVal rzOriginalObject As CacheObject) As FieldActionsList
        Dim redOrigLink As Link = DirectCast(rzOriginalObject, Link)
        Dim rzFieldActions As New FieldActionsList
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "ObjectID", redOrigLink.ObjectID, ObjectID)
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Name", redOrigLink.Name, Name)
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Description", redOrigLink.Description, Description)
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Forward Text", redOrigLink.ForwardText, ForwardText)
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Backward Text", redOrigLink.BackwardText, BackwardText)
        rzFieldActions.Add(FieldAction.FieldChangeType.eNormal, "Link Type", CStr(redOrigLink.Type), CStr(Type))
        Return rzFieldActions
    End Function

	Public Overrides Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
		' Scalar and collection checks run on the merged view from GetInheritedLink, which for the
		' root is Me itself. The override checks below use Me's own collections, so overrides left
		' behind after the root changes show up as warnings.
		Dim redNonInheritedLink As Link = Me
		Dim redLink As Link = rzCache.Links.GetInheritedLink(Me)

		Dim strError As String
		strError = ValidateObjectId(ObjectID)
		If strError <> "" Then rzCacheMsgs.AddError(strError)

		strError = Link.ValidateName(redLink.Name)
		If strError <> "" Then rzCacheMsgs.AddError(strError)
		If Not Me.IsNameUnique(rzCache) Then rzCacheMsgs.AddError("Name must be unique. There is another Link with the name '" & Me.Name & "'")

		strError = Link.ValidateDescription(redLink.Description)
		If strError <> "" Then rzCacheMsgs.AddError(strError)

		strError = ValidateForwardText(redLink.ForwardText)
		If strError <> "" Then rzCacheMsgs.AddError(strError)

		strError = ValidateBackwardText(redLink.BackwardText)
		If strError <> "" Then rzCacheMsgs.AddError(strError)

		redLink.Fields.CacheValidation(rzCache, redNonInheritedLink.Fields, ge_BasicObjectType.LINK, Nothing, Me, rzCacheMsgs)
		redLink.FieldRules.CacheValidation(rzCache, redLink.Fields, redLink.ObjectID, rzCacheMsgs)

		' Display items may belong to a section of this link or of the root; the key list holds
		' this link's ObjectID and "LNK:$ROOT", with the root added only once when this link is
		' the root.
		Dim rzIncludeSection As New KeyList(redLink.ObjectID)
		rzIncludeSection.AddIfNotPresent("LNK:$ROOT")
		redLink.DisplayItems.CacheValidation(rzCache, redLink.Fields, redLink.Sections, rzIncludeSection, ge_BasicObjectType.LINK, redLink.ObjectID, rzCacheMsgs)
		redLink.Sections.CacheValidation(rzCache, redNonInheritedLink.Sections, redLink.Fields, ge_BasicObjectType.LINK, Nothing, Me, rzCacheMsgs)
		' The lists are walked backwards from Count to 1, using 1-based indexes; nothing is
		' removed here, and only warnings are added.
		For inx As Integer = redNonInheritedLink.FieldRules.Count To 1 Step -1
			Dim redRule As FieldRule = redNonInheritedLink.FieldRules(inx)
			If Not redLink.Fields.Exists(redRule.FieldID) Then
				rzCacheMsgs.AddWarning(String.Format("There is a field rule for Field '{0}' but it does not exist. The field has probably been removed from the 'root' Link. Hint: Updating the Link will automatically remove this", redRule.FieldID))
			End If
		Next
		' Only sections and display items set to PreferredPositionEnum.Inherit override a root
		' member, so only they must still exist in the merged view.
		For inx As Integer = redNonInheritedLink.Sections.Count To 1 Step -1
			Dim redSec As FormSection = redNonInheritedLink.Sections(inx)
			If redSec.PreferredPosition = PreferredPositionEnum.Inherit Then
				If Not redLink.Sections.Exists(redSec.ID) Then
					rzCacheMsgs.AddWarning(String.Format("There is a section override for Section '{0}' but it does not exist. The section has probably been removed from the 'root' Link. Hint: Updating the Link will automatically remove this", redSec.ID))
				End If
			End If
		Next
		For inx As Integer = redNonInheritedLink.DisplayItems.Count To 1 Step -1
			Dim redFDI As FormDisplayItem = redNonInheritedLink.DisplayItems(inx)
			If redFDI.PreferredPosition = PreferredPositionEnum.Inherit Then
				If Not redLink.DisplayItems.Exists(redFDI.ObjectID) Then
					rzCacheMsgs.AddWarning(String.Format("There is a display item override for Field '{0}' but it does not exist. The field has probably been removed from the 'root' Link. Hint: Updating the Link will automatically remove this", redFDI.ObjectID))
				End If
			End If
		Next

	End Sub

	Public Shared Function ValidateObjectId(ByVal rstrObjId As String) As String
		Return CacheObject.ValidateObjectId(rstrObjId, Link.OBJECTID_PREFIX)
	End Function

	''' <summary>
	''' VB treats Nothing as equal to "", so a Nothing text gets the blank message rather than
	''' failing on Length; 255 characters pass, and 256 fail.
	''' </summary>
	Public Shared Function ValidateForwardText(ByVal rstrForwardText As String) As String
		If rstrForwardText = "" Then
			Return "Forward Text may not be blank"
		ElseIf rstrForwardText.Length > MAX_FORWARDTEXT_LENGTH Then
			Return "Forward Text must not be longer than " & Link.MAX_FORWARDTEXT_LENGTH & " characters"
		Else
			Return ""
		End If
	End Function

	Public Shared Function ValidateBackwardText(ByVal rstrBackwardText As String) As String
		If rstrBackwardText = "" Then
			Return "Backward Text may not be blank"
		ElseIf rstrBackwardText.Length > MAX_BACKWARDTEXT_LENGTH Then
			Return "Backward Text must not be longer than " & Link.MAX_BACKWARDTEXT_LENGTH & " characters"
		Else
			Return ""
		End If
	End Function

	''' <summary>
	''' Compares names case-insensitively and skips the link with the given ObjectID, so a link
	''' never clashes with itself; for example, "Parent" clashes with another link named "PARENT".
	''' </summary>
	Public Shared Function IsNameUnique(ByVal rstrName As String, ByVal rstrObjId As String, ByVal rzCache As CacheBase) As Boolean
		For Each redLink As Link In rzCache.Links
			If redLink.ObjectID <> rstrObjId AndAlso redLink.Name.ToUpper = rstrName.ToUpper Then Return False
		Next
		Return True
	End Function

	Public Function IsNameUnique(ByVal rzCache As CacheBase) As Boolean
		Return Link.IsNameUnique(Me.Name, Me.ObjectID, rzCache)
	End Function

	''' <summary>
	''' Root status rests on the exact, case-sensitive ObjectID "LNK:$ROOT".
	''' </summary>
	Public ReadOnly Property IsRoot() As Boolean
		Get
			Return ObjectID = "LNK:$ROOT"
		End Get
	End Property

	Public ReadOnly Property Fields() As FieldDefCollection
		Get
			Return mzFields
		End Get
	End Property

	Public ReadOnly Property FieldRules() As FieldRuleCollection
		Get
			Return mzFieldRules
		End Get
	End Property

	Public ReadOnly Property Sections() As FormSectionCollection
		Get
			Return mzSections
		End Get
	End Property

	Public ReadOnly Property DisplayItems() As FormDisplayItemCollection
		Get
			Return mzDisplayItems
		End Get
	End Property

	''' <summary>
	''' For Name "Contains", ForwardText "contains" and BackwardText "is part of", this gives
	''' "Contains (contains/is part of)".
	''' </summary>
	Public Overrides Function ToString() As String
		Return Name & " (" & ForwardText & "/" & BackwardText & ")"
	End Function

	''' <summary>
	''' Direction R gives the backward text; every other direction gives the forward text.
	''' </summary>
	Public Function GetLinkText(ByVal rzDir As ValidLink.Direction) As String
		If rzDir = ValidLink.Direction.R Then
			Return BackwardText
		Else
			Return ForwardText
		End If
	End Function

	''' <summary>
	''' Anything that is not a Link, including Nothing, is unequal; otherwise the typed overload
	''' below decides.
	''' </summary>
	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		If Not TypeOf obj Is Link Then
			Return False
		End If
		Return Equals(CType(obj, Link))
	End Function

	Public Overloads Function Equals(ByVal other As Link) As Boolean Implements IEquatable(Of Link).Equals
		'Compares everything except 'CacheUpdateLevel'
		If other Is Nothing Then Return False
		If Me.ObjectID <> other.ObjectID Then Return False
		If Me.Name <> other.Name Then Return False
		If Me.Description <> other.Description Then Return False
		If Me.ForwardText <> other.ForwardText Then Return False
		If Me.BackwardText <> other.BackwardText Then Return False
		If Me.Type <> other.Type Then Return False

		If Not Me.Fields.Equals(other.Fields) Then Return False
		If Not Me.FieldRules.Equals(other.FieldRules) Then Return False
		If Not Me.Sections.Equals(other.Sections) Then Return False
		If Not Me.DisplayItems.Equals(other.DisplayItems) Then Return False

		Return True
	End Function
#End Region

End Class
