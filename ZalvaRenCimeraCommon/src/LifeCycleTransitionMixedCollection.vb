' Gathers transitions from any number of from-statuses into one flat collection, keyed by the
' from-status id followed directly by the to-status id.
' LifeCycleTransitionSetCollection.GetTransitionsAll fills it, and set equality rests on its
' Equals. Members come in through Add, AddReplace or the NewMember overrides during
' deserialization.
Imports System.Runtime.Serialization
Imports System.Xml

Public Class LifeCycleTransitionMixedCollection
   Inherits XMLSerializableKeyedCollectionBase
   Implements IEquatable(Of LifeCycleTransitionMixedCollection)

   Public Sub New()
   End Sub


#Region " Mutators "

   Public Overloads Sub Add(ByVal rzTransition As LifeCycleTransition)
      ' Key example: from 'STA1' to 'STA2' gives 'STA1STA2'. The string indexer expects this same
      ' concatenation, with no separator.
      AddItem(rzTransition, rzTransition.FromStatusObjectID & rzTransition.ToStatusObjectID)
   End Sub
   Public Sub AddReplace(ByVal rzTransition As LifeCycleTransition)
      AddReplaceItem(rzTransition, rzTransition.FromStatusObjectID & rzTransition.ToStatusObjectID)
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

   Public Overloads ReadOnly Property Item(rstrFromStatusIDToStatusID As String) As LifeCycleTransition
      Get
         Return DirectCast(MyBase.Item(rstrFromStatusIDToStatusID), LifeCycleTransition)
      End Get
   End Property

#End Region

#Region " Equality "

   Public Overrides Function Equals(obj As Object) As Boolean
      If Not TypeOf obj Is LifeCycleTransitionMixedCollection Then Return False
      Return Equals(DirectCast(obj, LifeCycleTransitionMixedCollection))
   End Function

   ''' <summary>
   ''' The comparison ignores order. Each member of this collection is serialized to a string, and
   ''' each string from the other collection must match and use up one remaining string here.
   ''' Example: this holds X,Y and other holds Y,X; Y removes Y, X removes X, the list ends empty
   ''' and the result is True.
   ''' </summary>
   Public Overloads Function Equals(ByVal other As LifeCycleTransitionMixedCollection) _
      As Boolean Implements IEquatable(Of LifeCycleTransitionMixedCollection).Equals

      If other Is Nothing Then Return False

      ' Exits early on a count mismatch. With equal counts, a match for every string from the
      ' other collection also leaves the list empty.
      If Count <> other.Count Then Return False

      ' serialize to strings and compare these (if the collections hold the same transitions then they will be equal)
      Dim rzListMe As List(Of String) = New List(Of String)
      For Each rzMe As LifeCycleTransition In Me
         rzListMe.Add(rzMe.SerializeObject().ToString())
      Next
      For Each rzOther As LifeCycleTransition In other
         With rzOther.SerializeObject().ToString()
            If Not rzListMe.Contains(.ToString()) Then
               Return False
            Else
               rzListMe.Remove(.ToString())
            End If
         End With
      Next
      Return rzListMe.Count = 0

   End Function

#End Region


End Class
