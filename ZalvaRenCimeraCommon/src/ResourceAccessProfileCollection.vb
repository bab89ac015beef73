#Region " Imports "

Imports System
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

#End Region

''' <summary> A strongly typed SerializableKeyedCollectionBase. </summary>
''' <remarks></remarks>
<Serializable()>
Public Class ResourceAccessProfileCollection
	Inherits SerializableKeyedCollectionBase

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(info As SerializationInfo, context As StreamingContext)
		MyBase.New(info, context)
	End Sub

	''' <summary>
	''' Called for each member when deserializing, to rebuild the profile from its
	''' SerializedObject.
	''' </summary>
	Protected Overrides Sub NewMember(rzSO As SerializedObject)
		Me.Add(New ResourceAccessProfile(rzSO))
	End Sub

	Public Sub New(ByVal rzSO As SerializedObject)
		MyBase.New(rzSO)
	End Sub

	''' <summary>
	''' Keyed by ObjectID, which the profile stores uppercased.
	''' </summary>
	Public Sub Add(ByVal rzProfile As ResourceAccessProfile)
		AddItem(rzProfile, rzProfile.ObjectID)
	End Sub

	Public Sub AddReplace(ByVal rzProfile As ResourceAccessProfile)
		AddReplaceItem(rzProfile, rzProfile.ObjectID)
	End Sub

	'  Return a Profile by index or objid
	'  NOTE:  In .NET, default indexed properties are the best way to expose
	'  dictionary-like objects that look up a value based on a key.
	Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As ResourceAccessProfile
		Get
			' Positional access through the underlying list, unlike the key lookup below.
			Return CType(List(rintIndex), ResourceAccessProfile)
		End Get
	End Property

	Default Public ReadOnly Property Item(ByVal rstrObjID As String) As ResourceAccessProfile
		Get
			Return CType(MyBase.Item(rstrObjID), ResourceAccessProfile)
		End Get
	End Property

End Class
