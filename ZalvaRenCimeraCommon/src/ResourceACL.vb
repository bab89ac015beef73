' Keeps an ordered list of access entries, each identified by a group id and a user id with an
' access level, and compares the list against an earlier copy. Entries go in through the typed Add
' and come out through the typed Item. Persistence goes through SerializedObject, which the
' ISerializable members wrap as one string under the key BASE. GetAddedEntries and
' GetRemovedEntries do the comparison, and IsChanged combines them with a count check.
#Region " Imports "

Imports System
Imports System.Runtime.Serialization

#End Region

<Serializable()>
Public Class ResourceACL
	Inherits ArrayList
	Implements ICimeraSerializable, ISerializable

	Public Sub New()
		MyBase.New()
	End Sub

	Private Overloads Sub Add(ByVal obj As Object)

	End Sub

	Public Overloads Sub Add(ByVal rzACLEntry As ResourceACLEntry)
		MyBase.Add(rzACLEntry)
	End Sub

	Public ReadOnly Property Item(ByVal rintIndex As Integer) As ResourceACLEntry
		Get
			Return CType(MyBase.Item(rintIndex), ResourceACLEntry)
		End Get
	End Property

	''' <summary>
	''' Rebuilds the list from the single string stored by GetObjectData, going through the
	''' SerializedObject constructor below.
	''' </summary>
	Public Sub New(ByVal info As SerializationInfo,
				   ByVal context As StreamingContext)
		Me.New(New SerializedObject(info.GetString("BASE")))
	End Sub

	Public Overridable Sub GetObjectData(ByVal info As SerializationInfo,
										 ByVal context As StreamingContext) Implements ISerializable.GetObjectData

		info.AddValue("BASE", SerializeObject.ToString, GetType(String))

	End Sub

	''' <summary>
	''' Each child object becomes one entry, in stored order; an empty object gives an empty list.
	''' </summary>
	Public Sub New(ByVal rzSO As SerializedObject)
		Me.New()

		Dim zIterator As Integer

		If rzSO.Count <> 0 Then
			For zIterator = 0 To rzSO.Count - 1
				Me.Add(New ResourceACLEntry(rzSO.GetSO(zIterator)))
			Next
		End If
	End Sub


	Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
		Dim rzSO As New SerializedObject(Me.GetType.Name, Nothing)

		Dim zEntry As ResourceACLEntry
		Dim zIterator As IEnumerator

		zIterator = Me.GetEnumerator
		Do While zIterator.MoveNext
			zEntry = CType(zIterator.Current, ResourceACLEntry)
			rzSO.Add(zEntry)
		Loop

		Return rzSO

	End Function

	''' <summary>
	''' Removes only the first entry whose group and user ids both match. Returning at once keeps
	''' the loop from running past the shifted indexes. If nothing matches, the list is unchanged.
	''' </summary>
	Public Overloads Sub Remove(ByVal rstrGroupObjID As String,
								ByVal rstrUserObjID As String)
		Dim zACLEntry As ResourceACLEntry
		Dim zIterator As Integer

		For zIterator = 0 To Count - 1
			zACLEntry = Me.Item(zIterator)
			If zACLEntry.GroupObjectID = rstrGroupObjID AndAlso
			   zACLEntry.UserObjectID = rstrUserObjID Then
				Me.RemoveAt(zIterator)
				Return
			End If
		Next
	End Sub

	Public Function IsChanged(ByVal rzOriginalACL As ResourceACL) As Boolean
		If rzOriginalACL.Count <> Me.Count Then
			Return True
		End If
		If Me.GetAddedEntries(rzOriginalACL).Count > 0 Then
			Return True
		End If
		If Me.GetRemovedEntries(rzOriginalACL).Count > 0 Then
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' An entry counts as present only when the group, user and access level all match. Changing
	''' the level of one entry therefore reports the new entry here and the old one from
	''' GetRemovedEntries. Each entry is compared against the whole other list.
	''' </summary>
	Public Function GetAddedEntries(ByVal rzOriginalACL As ResourceACL) As ResourceACL
		Dim zAddedEntries As New ResourceACL
		For Each zACLEntry As ResourceACLEntry In Me
			Dim zFound As Boolean = False
			'loop through the original and compare each entry
			For Each zOriginalEntry As ResourceACLEntry In rzOriginalACL
				If zACLEntry.GroupObjectID = zOriginalEntry.GroupObjectID AndAlso
				   zACLEntry.UserObjectID = zOriginalEntry.UserObjectID AndAlso
				   zACLEntry.AccessLevel = zOriginalEntry.AccessLevel Then
					zFound = True
				End If
			Next
			'if we could not find the new entry add it
			If zFound = False Then
				zAddedEntries.Add(zACLEntry)
			End If
		Next
		Return zAddedEntries
	End Function

	Public Function GetRemovedEntries(ByVal rzOriginalACL As ResourceACL) As ResourceACL
		Dim zRemovedEntries As New ResourceACL
		For Each zOriginalEntry As ResourceACLEntry In rzOriginalACL
			Dim zFound As Boolean = False
			'loop through the new and compare each entry
			For Each zACLEntry As ResourceACLEntry In Me
				If zACLEntry.GroupObjectID = zOriginalEntry.GroupObjectID AndAlso
				   zACLEntry.UserObjectID = zOriginalEntry.UserObjectID AndAlso
				   zACLEntry.AccessLevel = zOriginalEntry.AccessLevel Then
					zFound = True
				End If
			Next
			'if we could not find the original entry it has been removed
			If zFound = False Then
				zRemovedEntries.Add(zOriginalEntry)
			End If
		Next
		Return zRemovedEntries
	End Function


End Class
