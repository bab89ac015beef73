Public Class FormDisplayItemCollection
    Inherits XMLSerializableKeyedCollectionBase

#Region "Creator and copiers"
    Public Sub New()
    End Sub
    Public Sub New(ByVal rDisplayItems1 As FormDisplayItemCollection, rDisplayItems2 As FormDisplayItemCollection)
        Me.New()
        Add(rDisplayItems1)
        Add(rDisplayItems2)
    End Sub
    Public Sub New(ByVal rCollections As List(Of FormDisplayItemCollection))
        MyBase.New()
        For Each lCol As FormDisplayItemCollection In rCollections
            Add(lCol)
        Next
    End Sub
    Public Function Clone() As FormDisplayItemCollection
        ' The copy is rebuilt through serialization, and NewMember creates new FormDisplayItem
        ' objects. Changing the copy's items does not touch this collection's items.
        Return New FormDisplayItemCollection(Me.SerializeObject)
    End Function
#End Region

#Region "Serialization routines for persisting the object"
#Region "XML Serialization"
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject)
    End Sub
#End Region
#End Region

#Region "Object specific code"
    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        Add(New FormDisplayItem(rzSO))
    End Sub
    Protected Overrides Sub NewMember(ByVal rzXMLSerializedObject As XMLSerializedObject)
        Add(New FormDisplayItem(rzXMLSerializedObject))
    End Sub
    Public Overloads Sub Add(ByVal rzFormDisplayItem As FormDisplayItem)
        ' Items are keyed by ObjectID, and that key is what the string indexer, Exists and the key
        ' lists use.
        AddItem(rzFormDisplayItem, rzFormDisplayItem.ObjectID)
    End Sub
    Public Overloads Sub Add(ByVal rCollection As FormDisplayItemCollection)
        For Each lFormDisplayItem As FormDisplayItem In rCollection
            Add(lFormDisplayItem)
        Next
    End Sub
    Public Sub AddReplace(ByVal rzFormDisplayItem As FormDisplayItem)
        AddReplaceItem(rzFormDisplayItem, rzFormDisplayItem.ObjectID)
    End Sub
    Public Sub AddAfter(ByVal rzFormDisplayItem As FormDisplayItem, rintIndex As Integer)
        AddItemAfter(rzFormDisplayItem, rzFormDisplayItem.ObjectID, rintIndex)
    End Sub

    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As FormDisplayItem
        Get
            Return CType(MyBase.Item(rintIndex), FormDisplayItem)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal rstrObjID As String) As FormDisplayItem
        Get
            Return CType(MyBase.Item(rstrObjID), FormDisplayItem)
        End Get
    End Property
    Public Function GetFieldLabelText(rstrFieldObjID As String) As String
        If Exists(rstrFieldObjID) Then
            Return Item(rstrFieldObjID).LabelText
        Else
            ' When the field is unknown, its ID is returned in place of a label, so callers always
            ' get a string.
            Return rstrFieldObjID
        End If
    End Function

    Public Function GetValidLinkIDs() As KeyList
        Dim lList As New KeyList
        For Each lDisplayItem As FormDisplayItem In Me
            If lDisplayItem.DisplaysAValidLink Then
                ' Several items can map to the same ValidLinkKey Id, so duplicates are dropped
                ' here. The key list below keeps one ObjectID per item instead.
                lList.AddIfNotPresent(New ValidLinkKey(lDisplayItem.ObjectID).Id)
            End If
        Next
        Return lList
    End Function
    Public Function GetValidLinkKeys() As KeyList
        Dim lList As New KeyList
        For Each lDisplayItem As FormDisplayItem In Me
            If lDisplayItem.DisplaysAValidLink Then

                lList.Add(lDisplayItem.ObjectID)
            End If
        Next
        Return lList
    End Function
    Public Function Find(rstrSectionID As String) As FormDisplayItemCollection
        Dim lFDIs As New FormDisplayItemCollection
        For Each lFDI As FormDisplayItem In Me
            If lFDI.SectionID = rstrSectionID Then
                lFDIs.Add(lFDI)
            End If
        Next
        Return lFDIs
    End Function
    Public Function ExcludeHideFromList() As FormDisplayItemCollection
        Dim lFDIs As New FormDisplayItemCollection
        For Each lFDI As FormDisplayItem In Me
            ' Only an explicit No is kept. Items set to Inherit or Yes are left out.
            If lFDI.HideFromLists = FormDisplayItem.InheritableBoolean.No Then
                lFDIs.Add(lFDI)
            End If
        Next
        Return lFDIs
    End Function

    Public Function ExcludeHideFromDisplayItem(rzEvaluator As ExpressionEvaluator, rzFieldDefs As FieldDefCollection, ByVal rzFieldValues As FieldDataCollection) As FormDisplayItemCollection
        Dim lFDIs As New FormDisplayItemCollection
        For Each lFDI As FormDisplayItem In Me
            If Not lFDI.IsHideFromForm(rzEvaluator, rzFieldDefs, rzFieldValues) Then
                lFDIs.Add(lFDI)
            End If
        Next
        Return lFDIs
    End Function
    Public Function Find(rPosition As PreferredPositionEnum) As FormDisplayItemCollection
        Dim lFDIs As New FormDisplayItemCollection
        For Each lFDI As FormDisplayItem In Me
            If lFDI.GetPreferredPosition = rPosition Then
                lFDIs.Add(lFDI)
            End If
        Next
        Return lFDIs
    End Function
    Public Function Find(rPosition As PreferredPositionEnum, rPositionNegotiation As PositionNegotiationEnum) As FormDisplayItemCollection
        Dim lFDIs As New FormDisplayItemCollection
        For Each lFDI As FormDisplayItem In Me
            ' Both the position and the negotiation must match. The single-argument overload
            ' ignores negotiation.
            If lFDI.GetPreferredPosition = rPosition AndAlso lFDI.GetPositionNegotiation = rPositionNegotiation Then
                lFDIs.Add(lFDI)
            End If
        Next
        Return lFDIs
    End Function

    Public Function GetSubset_VLKs() As FormDisplayItemCollection
        Dim lSubset As New FormDisplayItemCollection
        For Each lVLK As String In GetValidLinkKeys()
            ' The keys come from this collection, so every lookup finds its item.
            lSubset.Add(Item(lVLK))
        Next
        Return lSubset
    End Function
    Public Sub CacheValidation(ByVal rzCache As CacheBase, rzFieldDefs As FieldDefCollection, rzFormSections As FormSectionCollection, ByVal rzAllAncestors As KeyList, reCIVersionLink As ge_BasicObjectType, ByVal rstrHostObjectID As String, ByVal rzCacheMsgs As CacheValidationMessages)
        For Each lDisplayItem As FormDisplayItem In Me
            ' Each item is validated against the whole collection, so the order items were added
            ' does not limit what siblings it can see.
            lDisplayItem.CacheValidation(rzCache, rzFieldDefs, Me, rzFormSections, rzAllAncestors, reCIVersionLink, rstrHostObjectID, rzCacheMsgs)
        Next
    End Sub

    Public Function IsDisplayItemLabelUnique(rzDisplayItem As FormDisplayItem) As Boolean
        For Each lDisplayItem As FormDisplayItem In Me
            ' The item is skipped by ObjectID, so checking an item already in the collection does
            ' not match itself.
            If lDisplayItem.ObjectID <> rzDisplayItem.ObjectID Then
                If lDisplayItem.LabelText = rzDisplayItem.LabelText Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>Determines if two FormDisplayItemCollections are equal.</summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Not TypeOf obj Is FormDisplayItemCollection Then
            Return False
        End If

        ' The typed overload checks order, so untyped callers always get the ordered comparison.
        Return Me.Equals(CType(obj, FormDisplayItemCollection))
    End Function
    ''' <summary>Determines if two FormDisplayItemCollections are equal.</summary>
    Public Overloads Function Equals(other As FormDisplayItemCollection) As Boolean
        ' The default is the strict, ordered comparison.
        Return Equals(other, True)
    End Function
    ''' <summary>Determines if two FormDisplayItemCollections are equal.</summary>
    Public Overloads Function Equals(other As FormDisplayItemCollection, checkOrder As Boolean) As Boolean
        ' Check arg null.
        If other Is Nothing Then
            Return False
        End If

        ' Order doesn't matter. We can just use the Base class equality.
        If checkOrder = False Then
            ' Order-free comparison is left wholly to the base class. Counts and groups are not
            ' checked on this path.
            Return MyBase.Equals(other)
        End If

        ' Do a pre-check to see if the counts are different.
        If Me.Count <> other.Count Then
            Return False
        End If

        ' Placing the items into the "ordered groups" (which is Dictionary keyed off the Section ID and Pref Pos & Pos Neg combo)
        ' anyway improves performance. But it also has the side effect of working-around an issue where FormDisplayItems don't
        ' round trip [Read: When being written to and read back from XML] the same way they do when going into the DB and back.
        Dim thisFdisOrderedGroups As Dictionary(Of String, FormDisplayItemCollection) = GetFdisIntoOrderedGroups(Me)
        Dim otherFdisOrderedGroups As Dictionary(Of String, FormDisplayItemCollection) = GetFdisIntoOrderedGroups(other)

        ' Make sure the counts of the groupings are equal.
        If thisFdisOrderedGroups.Count <> otherFdisOrderedGroups.Count Then
            ' Together with the per-key lookups below, equal group counts mean both sides hold the
            ' same set of keys.
            Return False
        End If

        For Each lId As String In thisFdisOrderedGroups.Keys
            Dim thisGroup As FormDisplayItemCollection = thisFdisOrderedGroups(lId)

            ' First, make sure the group exists in the other collection.
            If otherFdisOrderedGroups.ContainsKey(lId) = False Then
                Return False
            End If
            Dim otherGroup As FormDisplayItemCollection = otherFdisOrderedGroups(lId)

            ' Check for equal counts for each group.
            If thisGroup.Count <> otherGroup.Count Then
                Return False
            End If

            ' Now, if this group is our "fallback group", we don't care about the order.
            If lId = $"#I-{PreferredPositionEnum.Inherit}-{PositionNegotiationEnum.Inherit}" Then
                ' We should call this function recursively, but indicate not to do the order check this time.
                ' If they are not equal, return false; otherwise, move on to the next group.
                If thisGroup.Equals(otherGroup, False) = False Then
                    ' Only the group keyed "#I-Inherit-Inherit" gets here. Passing False sends it
                    ' to the base-class equality, so order inside that group is ignored.
                    Return False
                Else
                    Continue For
                End If
            End If

            ' We now know that the group exists in both collections and has an equal count, so check 'em.
            ' Note we already checked the count.
            For i As Integer = 1 To thisGroup.Count
                ' Items are compared position by position, so the same items in a different order
                ' within one group make the collections unequal.
                If thisGroup(i).Equals(otherGroup(i)) = False Then
                    Return False
                End If
            Next
        Next

        ' We made it through everything, so they are equal.
        Return True
    End Function
    ''' <summary>Groups the specified FormDisplayItemCollection into
    ''' a Dictionary whose keys are "[Section ID]-[Preferred Position]-[Position Negotiation]".</summary>
    Private Function GetFdisIntoOrderedGroups(rFdis As FormDisplayItemCollection) As Dictionary(Of String, FormDisplayItemCollection)
        Dim lFdiOrderedGroups As New Dictionary(Of String, FormDisplayItemCollection)

        For Each lFdi As FormDisplayItem In rFdis
            ' Enums format by name, so SectionID "S1" with both positions Inherit gives
            ' "S1-Inherit-Inherit". The fallback key above must use the same format to match.
            Dim lKey As String = $"{lFdi.SectionID}-{lFdi.PreferredPosition}-{lFdi.PositionNegotiation}"
            Dim lFdiCol As FormDisplayItemCollection = Nothing
            If lFdiOrderedGroups.ContainsKey(lKey) Then
                lFdiCol = lFdiOrderedGroups(lKey)
            Else
                lFdiCol = New FormDisplayItemCollection
                lFdiOrderedGroups.Add(lKey, lFdiCol)
            End If
            ' Each group keeps the order the items had in the source collection; the ordered
            ' comparison relies on this.
            lFdiCol.Add(lFdi)
        Next

        Return lFdiOrderedGroups
    End Function
#End Region

End Class
