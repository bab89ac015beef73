' Holds the outgoing transitions of a single from-status, keyed by each transition's target status
' id so that a target can be looked up directly. Members come in through Add or AddReplace, or
' through the NewMember overrides when the base class deserializes. The public removal methods all
' throw, so removal runs only through the Friend RemoveTransition, which
' LifeCycleTransitionSetCollection.Remove calls. FromStatusID reads the shared from-status back
' from a member.
Imports System.Runtime.Serialization

Public Class LifeCycleTransitionCollection
   Inherits XMLSerializableKeyedCollectionBase

   Public Sub New()
   End Sub

#Region " Mutators "

   ''' <summary>
   ''' Keys only by ToStatusObjectID, so a target appears at most once in one collection. The
   ''' from-status is not checked here; LifeCycleTransitionSetCollection does the grouping by it.
   ''' </summary>
   Public Overloads Sub Add(ByVal rzTransition As LifeCycleTransition)
      AddItem(rzTransition, rzTransition.ToStatusObjectID)
   End Sub
   Public Sub AddReplace(ByVal rzTransition As LifeCycleTransition)
      AddReplaceItem(rzTransition, rzTransition.ToStatusObjectID)
   End Sub

   ''' <summary>
   ''' Both Remove overloads and RemoveAll throw, so a transition is removed through the owning set,
   ''' which also drops the group once it is empty.
   ''' </summary>
   Public Overloads Sub Remove(ByVal DO_NOT_USE_ToDeleteATransitionUseTransitionSETCollection_Remove As String)
      Throw New InvalidOperationException("Do not use LifeCycleTransitionCollection.Remove to remove a Transition. Use LifeCycleTransitionSETCollection.Remove(myTransition)")
   End Sub
   Public Overloads Sub Remove(ByVal DO_NOT_USE_ToDeleteATransitionUseTransitionSETCollection_Remove As Integer)
      Throw New InvalidOperationException("Do not use LifeCycleTransitionCollection.Remove to remove a Transition. Use LifeCycleTransitionSETCollection.Remove(myTransition)")
   End Sub
   Public Sub RemoveAll()
      Throw New InvalidOperationException("Do not use LifeCycleTransitionCollection.RemoveAll to remove Transitions. Use LifeCycleTransitionSETCollection.Remove(myTransition)")
   End Sub
   ''' <summary>
   ''' Removes the stored member whose key matches this transition's target id.
   ''' </summary>
   Friend Sub RemoveTransition(ByVal rzTransition As LifeCycleTransition)
      MyBase.Remove(rzTransition.ToStatusObjectID)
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

   Public Overloads ReadOnly Property Item(rstrToStatusObjectID As String) As LifeCycleTransition
      Get
         Return DirectCast(MyBase.Item(rstrToStatusObjectID), LifeCycleTransition)
      End Get
   End Property

#End Region


   Public Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
      For Each rzTransition As LifeCycleTransition In Me
         rzTransition.CacheValidation(rzCache, rzCacheMsgs)
      Next
   End Sub

   ''' <summary>
   ''' Returns Nothing for an empty group. Otherwise it reads the from-status of the member at index
   ''' 1, which stands for the whole group when LifeCycleTransitionSetCollection filled it.
   ''' </summary>
   Public Function FromStatusID() As String

      If Count = 0 Then
         Return Nothing
      Else
         Return Me(1).FromStatusObjectID
      End If

   End Function
End Class
