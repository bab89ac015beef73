''' <summary>
''' Groups a life cycle's transitions by from-status: each member is a
''' LifeCycleTransitionCollection, keyed by the status its transitions leave. Add and AddReplace
''' route a single transition to its group and create the group on first use; Remove deletes the
''' transition and drops a group once it empties. GetTransitionsAll, GetAllStatusIDs and
''' GetTransitionsForToStatus flatten the groups for queries. CacheValidation uses them to check the
''' graph against the cache's statuses, and both Equals and Clone go through serialization.
''' </summary>
<Serializable()>
Public Class LifeCycleTransitionSetCollection
   Inherits XMLSerializableKeyedCollectionBase
   Implements IEquatable(Of LifeCycleTransitionSetCollection)

   Public Sub New()
   End Sub

   ''' <summary>
   ''' Makes a deep copy by round trip: the output of SerializeObject goes to the SerializedObject
   ''' constructor, which rebuilds each group through NewMember.
   ''' </summary>
   Public Function Clone() As LifeCycleTransitionSetCollection
      Return New LifeCycleTransitionSetCollection(Me.SerializeObject())
   End Function

#Region " Serialization Methods "

   Public Sub New(ByVal rzSO As SerializedObject)
      MyBase.New(rzSO)
   End Sub

#End Region

#Region " XML Serialization Methods "

   Public Sub New(rzXMLSerializedObject As XMLSerializedObject)
      MyBase.New(rzXMLSerializedObject)
   End Sub

   Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
      Add(New LifeCycleTransitionCollection(rzSO))
   End Sub

   Protected Overrides Sub NewMember(ByVal rzXMLSerializedObject As XMLSerializedObject)
      Add(New LifeCycleTransitionCollection(rzXMLSerializedObject))
   End Sub

#End Region

#Region " Mutators "

   ''' <summary>
   ''' Used when groups are rebuilt from serialized data. The key comes from the member at index 1,
   ''' so it relies on each group having that member and on all members sharing its from-status.
   ''' </summary>
   Private Overloads Sub Add(rzTransitionSet As LifeCycleTransitionCollection)
      AddItem(rzTransitionSet, rzTransitionSet.Item(1).FromStatusObjectID)
   End Sub

   ''' <summary>
   ''' The caller supplies the key. It must equal the from-status of the transitions in the set,
   ''' because Add(transition) and Remove look groups up by that id.
   ''' </summary>
   Public Overloads Sub Add(rstrFromStatusObjId As String, rzTransitionSet As LifeCycleTransitionCollection)
      AddItem(rzTransitionSet, rstrFromStatusObjId)
   End Sub

   Public Overloads Sub Add(ByVal rzTransition As LifeCycleTransition)
      Add(rzTransition, False)
   End Sub
   Public Sub AddReplace(ByVal rzTransition As LifeCycleTransition)
      Add(rzTransition, True)
   End Sub

   ''' <summary>
   ''' Finds the group for the transition's from-status, or creates and registers an empty one, then
   ''' adds the transition keyed by its target. Example: adding A→B to an empty set creates group
   ''' 'A' holding key 'B'; adding A→C then reuses group 'A' and adds key 'C'.
   ''' </summary>
   Private Overloads Sub Add(ByVal rzTransition As LifeCycleTransition, rblnReplace As Boolean)
      Dim rstrFromStatusId As String = rzTransition.FromStatusObjectID
      Dim rzTransitionSet As LifeCycleTransitionCollection

      If Exists(rstrFromStatusId) Then
         rzTransitionSet = Me(rstrFromStatusId)
      Else
         rzTransitionSet = New LifeCycleTransitionCollection
         AddItem(rzTransitionSet, rstrFromStatusId)
      End If

      If rblnReplace Then
         rzTransitionSet.AddReplace(rzTransition)
      Else
         rzTransitionSet.Add(rzTransition)
      End If
   End Sub

   ''' <summary>
   ''' Removes the transition from its group by target id, then drops the group if it is now empty,
   ''' so no empty group stays in the set. The group must already exist under the from-status key.
   ''' </summary>
   Public Overloads Sub Remove(ByVal rzTransition As LifeCycleTransition)
      Me(rzTransition.FromStatusObjectID).RemoveTransition(rzTransition)
      If Me(rzTransition.FromStatusObjectID).Count = 0 Then
         Remove(rzTransition.FromStatusObjectID)
      End If
   End Sub

#End Region

#Region " Public Methods And Functions (Many Overridable) "

   ''' <summary>
   ''' Works in two stages. First, every status id at either end of a transition is checked against
   ''' rzCache.Statuses. If any is missing, one error lists them all and the other checks are
   ''' skipped, because those later steps look statuses up by id in the cache.
   ''' </summary>
   Public Sub CacheValidation(ByVal rzLifeCycle As LifeCycle, ByVal rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
      Dim rzNotDefinedStatusIDs As New KeyList
      For Each rzTransition As LifeCycleTransition In GetTransitionsAll()
         If Not rzCache.Statuses.Exists(rzTransition.ToStatusObjectID) Then
            rzNotDefinedStatusIDs.AddIfNotPresent(rzTransition.ToStatusObjectID)
         End If
         If Not rzCache.Statuses.Exists(rzTransition.FromStatusObjectID) Then
            rzNotDefinedStatusIDs.AddIfNotPresent(rzTransition.FromStatusObjectID)
         End If
      Next
      If rzNotDefinedStatusIDs.Count > 0 Then
         rzCacheMsgs.AddError("The following Statuses are referenced but have not been defined: " & rzNotDefinedStatusIDs.ToString)
      Else
         For Each rzTransitionCollection As LifeCycleTransitionCollection In Me
            rzTransitionCollection.CacheValidation(rzCache, rzCacheMsgs)
         Next

         ' The initial status must exist in the cache for its name to be looked up in this
         ' message.
         ' An initial status missing from the cache is reported by LifeCycle.CacheValidation.
         If GetTransitionsAll().Count > 0 AndAlso Not Exists(rzLifeCycle.InitialStatusObjectId) AndAlso rzCache.Statuses.Exists(rzLifeCycle.InitialStatusObjectId) Then
            rzCacheMsgs.AddWarning("There are no Transitions from the Initial Status '" & rzCache.Statuses.Item(rzLifeCycle.InitialStatusObjectId).Name & "'")
         End If

         ' A non-initial status with outgoing transitions but no transition leading into it is
         ' reported as an orphan. lblnIsOrphan stays True only when nothing targets it.
         For Each rzTransitionCollection As LifeCycleTransitionCollection In Me
            ' Example: initial status A with transitions A→B and C→B. Group C is not the initial
            ' status and no transition targets C, so C gets the orphan warning.
            Dim rstrStatusId As String = rzTransitionCollection.FromStatusID
            If rstrStatusId <> rzLifeCycle.InitialStatusObjectId Then
               Dim lblnIsOrphan As Boolean = True
               For Each rzTransitionFindCollection As LifeCycleTransitionCollection In Me
                  For Each rzTransition As LifeCycleTransition In rzTransitionFindCollection
                     If rzTransition.ToStatusObjectID = rstrStatusId Then
                        lblnIsOrphan = False
                     End If
                  Next
               Next

               If lblnIsOrphan Then
                  rzCacheMsgs.AddWarning("Status '" & rzCache.Statuses.Item(rstrStatusId).Name & "' is an orphan, there is no preceeding status in the lifecycle")
               End If
            End If
         Next

         ' A target with no group of its own has no outgoing transitions, so it must be Final or a
         ' warning is added. The check runs once per transition, so a target reached from two
         ' statuses is reported twice.
         For Each rzTransition As LifeCycleTransition In GetTransitionsAll()
            Dim rzStatus As Status = rzCache.Statuses.Item(rzTransition.ToStatusObjectID)
            If Not Me.Exists(rzStatus.ObjectID) Then
               If Not rzStatus.IsFinal Then
                  rzCacheMsgs.AddWarning("Status '" & rzStatus.Name & "' is a terminating state but is not marked as 'Final'")
               End If
            End If
         Next
      End If
   End Sub

   ''' <summary>
   ''' Lists each group's from-status followed by its targets, in collection order, with each id
   ''' appearing once.
   ''' </summary>
   Public Function GetAllStatusIDs() As KeyList
      Dim rzStatusIDs As New KeyList

      For Each rzTransitionCollection As LifeCycleTransitionCollection In Me
         rzStatusIDs.AddIfNotPresent(rzTransitionCollection.FromStatusID)
         For Each rzTransition As LifeCycleTransition In rzTransitionCollection
            rzStatusIDs.AddIfNotPresent(rzTransition.ToStatusObjectID)
         Next
      Next

      Return rzStatusIDs
   End Function

   ''' <summary>
   ''' Scans every group for transitions into rstrToStatusID. The result is keyed by from-status,
   ''' and since a group holds each target only once, no from-status repeats in it.
   ''' </summary>
   Public Function GetTransitionsForToStatus(ByVal rstrToStatusID As String) As LifeCycleTransitionToCollection
      Dim rzTransitions As New LifeCycleTransitionToCollection

      For Each rzTransitionCollection As LifeCycleTransitionCollection In Me
         For Each rzTransition As LifeCycleTransition In rzTransitionCollection
            If rzTransition.ToStatusObjectID = rstrToStatusID Then
               rzTransitions.Add(rzTransition)
            End If
         Next
      Next

      Return rzTransitions
   End Function

   ''' <summary>
   ''' Flattens all groups into one new collection keyed by from-id plus to-id. CacheValidation and
   ''' Equals both build on it.
   ''' </summary>
   Public Function GetTransitionsAll() As LifeCycleTransitionMixedCollection
      Dim rzTransitions As New LifeCycleTransitionMixedCollection

      For Each rzTransitionCollection As LifeCycleTransitionCollection In Me
         For Each rzTransition As LifeCycleTransition In rzTransitionCollection
            rzTransitions.Add(rzTransition)
         Next
      Next

      Return rzTransitions
   End Function

#End Region

#Region " Indexers "

   Public Overloads ReadOnly Property Item(rintIndex As Integer) As LifeCycleTransitionCollection
      Get
         Return DirectCast(MyBase.Item(rintIndex), LifeCycleTransitionCollection)
      End Get
   End Property

   Public Overloads ReadOnly Property Item(rstrFromStatusObjectID As String) As LifeCycleTransitionCollection
      Get
         Return DirectCast(MyBase.Item(rstrFromStatusObjectID), LifeCycleTransitionCollection)
      End Get
   End Property

#End Region

#Region " Equality "

   Public Overrides Function Equals(obj As Object) As Boolean
      If Not TypeOf obj Is LifeCycleTransitionSetCollection Then Return False
      Return Equals(DirectCast(obj, LifeCycleTransitionSetCollection))
   End Function

   ''' <summary>
   ''' Compares group counts first, then compares the flattened transitions through
   ''' LifeCycleTransitionMixedCollection.Equals, which ignores order.
   ''' </summary>
   Public Overloads Function Equals(ByVal other As LifeCycleTransitionSetCollection) _
      As Boolean Implements IEquatable(Of LifeCycleTransitionSetCollection).Equals

      If other Is Nothing Then Return False

      If Count <> other.Count Then Return False

      Return GetTransitionsAll.Equals(other.GetTransitionsAll)
   End Function

#End Region

End Class
