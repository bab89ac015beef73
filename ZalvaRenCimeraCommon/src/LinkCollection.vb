' Keeps Links keyed by ObjectID and builds the merged root-plus-own view of a link that validation
' works on. GetInheritedLink returns the root link itself; for any other link, it combines the
' root's members with the link's own through ItemType helpers. The remaining members are lookups
' by field or section ID, by name, or by a list of IDs.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class LinkCollection
	Inherits SerializableKeyedCollectionBase

	Public Sub New()
	End Sub

	Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		MyBase.New(info, context)
	End Sub

	''' <summary>
	''' Turns one serialized member into a Link and adds it under its ObjectID.
	''' </summary>
	Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
		Add(New Link(rzSO))
	End Sub

	Public Overloads Sub Add(ByVal rzLink As Link)
		AddItem(rzLink, rzLink.ObjectID)
	End Sub

	Public Sub AddReplace(ByVal rzLink As Link)
		AddReplaceItem(rzLink, rzLink.ObjectID)
	End Sub

	Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As Link
		Get
			Return MyBase.Item(rintIndex)
		End Get
	End Property

	Default Public Overloads ReadOnly Property Item(ByVal rstrObjID As String) As Link
		Get
			Return MyBase.Item(rstrObjID)
		End Get
	End Property

#Region "GetInheritedLink"

	Public Function GetInheritedLink(ByVal rstrLinkID As String) As Link
		Return GetInheritedLink(Me(rstrLinkID))
	End Function


	Public Function GetInheritedLink(ByVal rzLink As Link) As Link
		If rzLink.IsRoot Then
			Return rzLink
		Else

			' A non-root link needs "LNK:$ROOT" in this collection. Root fields come first, then
			' the link's own, and the merged fields go to InheritFieldRules along with both rule
			' sets.
			Dim redRootLink As Link = Me("LNK:$ROOT")

			Dim rzFields As New FieldDefCollection
			For Each rzFld As FieldDef In redRootLink.Fields : rzFields.Add(rzFld) : Next
			For Each rzFld As FieldDef In rzLink.Fields : rzFields.Add(rzFld) : Next

			Dim rzFieldRules As FieldRuleCollection = ItemType.InheritFieldRules(redRootLink.FieldRules, rzLink.FieldRules, rzFields)

			Dim rzSections As FormSectionCollection = ItemType.InheritFormSections(redRootLink.Sections, rzLink.Sections)

			Dim rzDisplayItems As FormDisplayItemCollection = ItemType.InheritDisplayItems(redRootLink.DisplayItems, rzLink.DisplayItems)

			' Returns a new Link that keeps this link's ObjectID and scalars and is not added to
			' the collection.
			Return New Link(rzLink, rzFields, rzFieldRules, rzSections, rzDisplayItems)
		End If
	End Function
#End Region

	Public Function GetLinkUsingFieldDefId(ByVal rstrFieldDefID As String, ByVal rzExcludeLinkIDs As KeyList) As Link
		' A Nothing exclusion list means no exclusions; the first link in collection order with a
		' field of that ID is returned, or Nothing if there is none.
		If rzExcludeLinkIDs Is Nothing Then rzExcludeLinkIDs = New KeyList
		For Each redLnk As Link In Me
			If Not rzExcludeLinkIDs.Contains(redLnk.ObjectID) Then
				For Each redFld As FieldDef In redLnk.Fields
					If redFld.ID = rstrFieldDefID Then Return redLnk
				Next
			End If
		Next
		Return Nothing
	End Function

	Public Function GetLinkUsingSectionId(ByVal rstrSectionID As String, ByVal rzExcludeLinkIDs As KeyList) As Link
		If rzExcludeLinkIDs Is Nothing Then rzExcludeLinkIDs = New KeyList
		For Each redLnk As Link In Me
			' Besides the excluded IDs, any link whose ObjectID starts with "LNK:$", such as the
			' root, is skipped.
			If Not rzExcludeLinkIDs.Contains(redLnk.ObjectID) AndAlso Not redLnk.ObjectID.StartsWith("LNK:$") Then
				For Each redSec As FormSection In redLnk.Sections
					If redSec.ID = rstrSectionID Then Return redLnk
				Next
			End If
		Next
		Return Nothing
	End Function

	Public Function GetFormSections_All() As KeyList
		Return GetFormSections_All(New KeyList)
	End Function

	''' <summary>
	''' Unlike the lookups above, this method does not replace a Nothing exclusion list; section
	''' keys from all the other links are merged without duplicates.
	''' </summary>
	Public Function GetFormSections_All(ByVal rzExcludeLinkIDs As KeyList) As KeyList
		Dim rzKeyList As New KeyList
		For Each redLink As Link In Me
			If Not rzExcludeLinkIDs.Contains(redLink.ObjectID) Then rzKeyList.AddIfNotPresent(redLink.Sections.KeyList)
		Next
		Return rzKeyList
	End Function

	Public Function GetLinksFromLinkIDs(ByVal rstrLinkIDs As KeyList) As LinkCollection
		Dim rzLinks As New LinkCollection
		For Each strLinkID As String In rstrLinkIDs
			rzLinks.Add(Me(strLinkID))
		Next
		Return rzLinks
	End Function

	''' <summary>
	''' Only the argument is trimmed, and matching is case-insensitive, so "  parent " finds a link
	''' named "Parent" but not one stored as "Parent ".
	''' </summary>
	Public Function FindByName(ByVal rstrLinkName As String) As Link
		For Each redLink As Link In Me
			If redLink.Name.ToUpper = rstrLinkName.Trim.ToUpper Then
				Return redLink
			End If
		Next
		Return Nothing
	End Function

End Class
