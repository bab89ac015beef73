' Holds the transitions that lead into one target status, keyed by each transition's from-status
' id; LifeCycleTransitionSetCollection.GetTransitionsForToStatus fills it. ToStatusID reads the
' shared target back from a member.
Imports System.Runtime.Serialization

Public Class LifeCycleTransitionToCollection
   Inherits XMLSerializableKeyedCollectionBase

   Public Sub New()
   End Sub

#Region " Mutators "

   ''' <summary>
   ''' Keys by FromStatusObjectID, so the string indexer takes a from-status id. The target is not
   ''' checked when a transition is added.
   ''' </summary>
   Public Overloads Sub Add(ByVal rzTransition As LifeCycleTransition)
      AddItem(rzTransition, rzTransition.FromStatusObjectID)
   End Sub
   Public Sub AddReplace(ByVal rzTransition As LifeCycleTransition)
      AddReplaceItem(rzTransition, rzTransition.FromStatusObjectID)
   End Sub

#End Region

#Region " Serialization Methods "

   Public Sub New(info As SerializationInfo, context As StreamingContext)
      MyBase.New(info, context)
   End Sub

   Public Sub New(ByVal rzSO As SerializedObject)
      MyBase.New(rzSO)
   End Sub

#End Region

#Region " XML Serialization Methods "

   Public Sub New(rzXMLSerializedObject As XMLSerializedObject)
      MyBase.New(rzXMLSerializedObject)
   End Sub

   Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
      Add(New LifeCycleTransition(rzSO))
   End Sub

   Protected Overrides Sub NewMember(ByVal rzXMLSerializedObject As XMLSerializedObject)
      Add(New LifeCycleTransition(rzXMLSerializedObject))
   End Sub

#End Region

#Region " Indexers "

   Public Overloads ReadOnly Property Item(rintIndex As Integer) As LifeCycleTransition
      Get
         Return DirectCast(MyBase.Item(rintIndex), LifeCycleTransition)
      End Get
   End Property

   Public Overloads ReadOnly Property Item(rstrFromStatusObjectID As String) As LifeCycleTransition
      Get
         Return DirectCast(MyBase.Item(rstrFromStatusObjectID), LifeCycleTransition)
      End Get
   End Property

#End Region

   ''' <summary>
   ''' Returns Nothing when the collection is empty. Otherwise it returns the target of the member
   ''' at index 1, which all members share when GetTransitionsForToStatus filled the collection.
   ''' </summary>
   Public Function ToStatusID() As String
      If Count = 0 Then
         Return Nothing
      Else
         Return Me(1).ToStatusObjectID
      End If
   End Function

End Class
