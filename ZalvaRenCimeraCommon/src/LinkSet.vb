' Groups CILinkData entries into LinkSets, keyed by the text form of their ValidLinkKey, with each
' LinkSet owning one CILinkDataCollection. Links loaded from the database enter through AddLink
' with blnAsOriginal True and stay NoChange. New links enter through AddLink with False or through
' CreateLink, and CILinkDataCollection.Add then marks them Added or undeletes a matching deleted
' entry. Most read queries skip Deleted entries, while IsChanged and GetKeysOfChangedLinkSets find
' pending work. After a save, ApplyChanges drops deleted entries and resets the others. LinkSet
' serializes positionally in the same way as CILinkData.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Text

''' <summary>
''' Various access to link sets/link set collections.
''' Also LinkSet collections
''' </summary>
''' <remarks></remarks>
#Region "--LinkSetCollection--"
<Serializable()> _
Public Class LinkSetCollection
    Inherits SerializableKeyedCollectionBase
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.new(rzSO)
    End Sub

    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        Me.Add(New LinkSet(rzSO))
    End Sub
    Public Sub Add(ByVal rzLinkSet As LinkSet)
        ' Every string-keyed lookup in this class relies on this key form (ValidLinkKey.ToString),
        ' so Exists(ValidLinkKey), Item(ValidLinkKey) and the string overloads all find the same
        ' set.
        MyBase.AddItem(rzLinkSet, rzLinkSet.ValidLinkKey.ToString)
    End Sub
    Public Sub Replace(ByVal rzNewLinkSet As LinkSet)
        ' The incoming set takes the place of the stored one with the same key, and the old set's
        ' link states go with it.
        MyBase.Remove(rzNewLinkSet.ValidLinkKey.ToString)
        Me.Add(rzNewLinkSet)
    End Sub
    Public Sub AddReplace(ByVal rzNewLinkSet As LinkSet)
        AddReplaceItem(rzNewLinkSet, rzNewLinkSet.ValidLinkKey.ToString)
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As LinkSet
        Get
            Return MyBase.Item(rintIndex)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal rstrValidLinkKey As String) As LinkSet
        Get
            Return MyBase.Item(rstrValidLinkKey)
        End Get
    End Property
    Default Public Overloads ReadOnly Property Item(ByVal rzValidLinkKey As ValidLinkKey) As LinkSet
        Get
            ' Converts the key to the same text that Add uses and then looks it up through the
            ' string overload.
            Return Me.Item(rzValidLinkKey.ToString)
        End Get
    End Property

    Public Overloads Function Exists(ByVal rzVlk As ValidLinkKey) As Boolean
        Return MyBase.Exists(rzVlk.ToString)
    End Function

    ''' <summary>
    ''' Track an original link retrieved from the database. Record the details in the LinkSet collection.
    ''' </summary>
    ''' <param name="rzCILink">Original link details retrieved from Cimera DB.</param>
    ''' <remarks>
    ''' 1. If the Link set hasn't been added to our list yet, we do it now.
    ''' 2. If the link itself doesn't currently belong to the linkset, add it.
    ''' </remarks>
    Public Sub AddLink(ByVal rzCILink As CILink,
                       ByVal blnAsOriginal As Boolean)
        '01 If the Link set hasn't been added to our list yet, we add it now... with no links.
        Dim lzVlk As ValidLinkKey = rzCILink.ValidLinkKey
        Dim lzLinkSet As LinkSet

        ' An existing set is reused. Otherwise a set is built from the link's ValidLinkObjectID
        ' and Direction, with Read access and NoItemsInFinalState False.
        If Me.Exists(lzVlk.ToString) Then
            '02 Set variable to the linkset in the collection
            lzLinkSet = Me.Item(lzVlk.ToString)
        Else
            '01 NEW: Create the missing link set and add it to our collection.
            lzLinkSet = New LinkSet(rzCILink.ValidLinkObjectID, rzCILink.Direction)
            Me.Add(lzLinkSet)
        End If

        '03 If the link itself doesn't currently belong to the linkset, add it.
        If blnAsOriginal Then
            ' AddOriginal leaves the entry as NoChange. Add either marks it Added or, if it
            ' duplicates an entry flagged Deleted, undeletes that entry and does not store the new
            ' one.
            lzLinkSet.CILinks.AddOriginal(rzCILink)
        Else
            lzLinkSet.CILinks.Add(rzCILink)
        End If
    End Sub
    Public Function CreateLink(ByVal rValidLinkKey As ValidLinkKey, ByVal rTargetObjectId As String) As CILink
        Dim lValidLinkKeyString As String = rValidLinkKey.ToString
        Dim lLinkSet As LinkSet = Nothing

        If Me.Exists(lValidLinkKeyString) Then
            lLinkSet = Me.Item(lValidLinkKeyString)
        Else
            lLinkSet = New LinkSet(rValidLinkKey)
            Me.Add(lLinkSet)
        End If

        ' If CILinks.Add matches a deleted duplicate, the CILink returned here is not the object
        ' held in the collection; the earlier entry is undeleted in its place.
        Return lLinkSet.CreateLink(rTargetObjectId)
    End Function
    Public Function CreateLink(ByVal rValidLinkKey As String, ByVal rTargetObjectId As String) As CILink
        Return Me.CreateLink(New ValidLinkKey(rValidLinkKey), rTargetObjectId)
    End Function
    ''' <summary>
    ''' Returns Nothing when the set is absent. Otherwise it does a case-insensitive match on the
    ''' target ID, which can return an entry flagged Deleted.
    ''' </summary>
    Public Function FindLink(ByVal rValidLinkKey As String, ByVal rTargetObjectId As String) As CILinkData
        If Not Me.Exists(rValidLinkKey) Then
            Return Nothing
        End If

        Return Me.Item(rValidLinkKey).FindLink(rTargetObjectId)
    End Function
    ''' <summary>
    ''' Gives the first non-deleted link in collection order. It returns Nothing both when the set
    ''' is absent and when every link in the set is deleted.
    ''' </summary>
    Public Function GetFirstLink(ByVal rstrValidLinkKey As String) As CILink
        Dim lzCILink As CILink = Nothing

        If Not Me.Exists(rstrValidLinkKey) Then
            Return Nothing
        End If

        Dim lzCILinkDataCollection As CILinkDataCollection = Me.Item(rstrValidLinkKey).CILinks
        For lintCounter As Integer = 1 To lzCILinkDataCollection.Count
            If lzCILinkDataCollection.Item(lintCounter).ChangeType <> CILinkData.LinkChange.Deleted Then
                lzCILink = lzCILinkDataCollection.Item(lintCounter).CILink
                Exit For
            End If
        Next lintCounter

        Return lzCILink
    End Function
    ''' <summary>
    ''' Merges the non-deleted targets of each key with AddIfNotPresent. A key that has no set adds
    ''' nothing.
    ''' </summary>
    Public Function GetLinkTargets(ByVal rzValidLinkKeys As KeyList) As KeyList
        Dim lzKeyList As New KeyList

        For Each lstrValidLinkKey As String In rzValidLinkKeys
            lzKeyList.AddIfNotPresent(Me.GetLinkTargets(lstrValidLinkKey))
        Next
        Return lzKeyList
    End Function

    Public Function GetLinkTargets(ByVal rstrValidLinkKey As String) As KeyList
        Dim lzKeyList As New KeyList

        ' A missing key yields an empty list rather than Nothing. Only entries not flagged Deleted
        ' contribute targets.
        If MyBase.Exists(rstrValidLinkKey) Then
            Dim lzOldCILinkDataCollection As CILinkDataCollection = Me.Item(rstrValidLinkKey).CILinks

            For lintCounter As Integer = 1 To lzOldCILinkDataCollection.Count
                If lzOldCILinkDataCollection.Item(lintCounter).ChangeType <> CILinkData.LinkChange.Deleted Then
                    lzKeyList.Add(lzOldCILinkDataCollection.Item(lintCounter).CILink.TargetObjectID)
                End If
            Next lintCounter
        End If
        Return lzKeyList
    End Function

    ''' <summary>
    ''' Stops at the first entry that reports anything other than NoChange. Because Updated comes
    ''' from CILink.IsChanged, a field edit alone makes this True.
    ''' </summary>
    Public Function IsChanged() As Boolean
        For Each lzLinkSet As LinkSet In Me
            For Each lzCilinkData As CILinkData In lzLinkSet.CILinks
                If Not lzCilinkData.ChangeType = CILinkData.LinkChange.NoChange Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' The inner loop stops at the first changed entry, so each changed set's key is added exactly
    ''' once.
    ''' </summary>
    Public Function GetKeysOfChangedLinkSets() As KeyList
        Dim lzKeylist As New KeyList
        For Each lzLinkSet As LinkSet In Me
            Dim lblnHasChanges As Boolean = False
            For Each lzCilinkData As CILinkData In lzLinkSet.CILinks
                If Not lzCilinkData.ChangeType = CILinkData.LinkChange.NoChange Then
                    lblnHasChanges = True
                    Exit For
                End If
            Next
            If lblnHasChanges Then
                lzKeylist.Add(lzLinkSet.ValidLinkKey.ToString)
            End If
        Next
        Return lzKeylist
    End Function

    Friend Sub ApplyChanges()
        For Each lzLinkSet As LinkSet In Me
            lzLinkSet.ApplyChanges()
        Next
    End Sub

#Region " Debug "
    ''' <summary>
    ''' Writes one "Linkset: key" line per set, followed by one "-- state target objectid" line per
    ''' entry, deleted entries included.
    ''' </summary>
    Friend Function Debug_List_Linksets() As String
        Dim lzSB As New StringBuilder
        For Each lzLinkSet As LinkSet In Me
            lzSB.AppendLine(String.Format("Linkset: {0}", lzLinkSet.ValidLinkKey.ToString))
            For Each lzCiLD As CILinkData In lzLinkSet.CILinks
                lzSB.AppendLine(String.Format("-- {0} {1} {2}", lzCiLD.ChangeType, lzCiLD.CILink.TargetObjectID, lzCiLD.CILink.ObjectID))
            Next lzCiLD
        Next lzLinkSet
        Return lzSB.ToString
    End Function
#End Region
End Class
#End Region

#Region "--LinkSet--"
''' <summary>
''' For Link Properties, this should contain a list of link targets of valid 
''' links whose targets are business objects of a type allowed by the property.
''' In other words, even the constraints will be enforced.
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class LinkSet
    Implements ICimeraSerializable

#Region " Members "
    Private mzValidLinkKey As ValidLinkKey
    ''' <summary>
    ''' Stored, exposed and serialized here, but no logic in this file reads it.
    ''' </summary>
    Private meAccessLevel As ge_AccessLevel
    Private mzCILinkDataCollection As CILinkDataCollection
    ''' <summary>
    ''' Like the access level, this is only carried and serialized; nothing in this file branches on
    ''' it.
    ''' </summary>
    Private mblnNoItemsInFinalState As Boolean
#End Region

#Region " Constructors "
    '------------------------------------------
    Public Sub New(ByVal rstrValidLinkObjID As String,
                   ByVal reValidLinkDir As ValidLink.Direction,
                   Optional ByVal reAccessLevel As ge_AccessLevel = ge_AccessLevel.Read,
                   Optional ByVal rblnNoItemsInFinalState As Boolean = False)
        Me.New(New ValidLinkKey(rstrValidLinkObjID, reValidLinkDir), reAccessLevel, rblnNoItemsInFinalState)

    End Sub
    Public Sub New(ByVal rzValidLinkKey As ValidLinkKey,
                   Optional ByVal reAccessLevel As ge_AccessLevel = ge_AccessLevel.Read,
                   Optional ByVal rblnNoItemsInFinalState As Boolean = False)
        mzValidLinkKey = rzValidLinkKey
        meAccessLevel = reAccessLevel
        mblnNoItemsInFinalState = rblnNoItemsInFinalState
        ' Each set owns a fresh, empty collection, so sets never share entries unless
        ' ApplyLinksetChanges copies them in.
        mzCILinkDataCollection = New CILinkDataCollection
    End Sub
    '------------------------------------------
#End Region

#Region " Serialization "
    Public Sub New(ByVal rzSO As SerializedObject)
        ' Positions 0 to 4 must match the argument order in SerializeObject: key Id, Direction,
        ' access level, links, then the flag. The enums come back as integer text through CInt,
        ' and the flag comes back through CBool.
        mzValidLinkKey = New ValidLinkKey(rzSO.GetString(0), CType(CInt(rzSO.GetString(1)), ValidLink.Direction))
        meAccessLevel = CType(CInt(rzSO.GetString(2)), ge_AccessLevel)
        mzCILinkDataCollection = New CILinkDataCollection(rzSO.GetSO(3))
        mblnNoItemsInFinalState = CBool(rzSO.GetString(4))
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(Me.GetType.Name, Nothing,
                                    mzValidLinkKey.Id, mzValidLinkKey.Direction, meAccessLevel, mzCILinkDataCollection, mblnNoItemsInFinalState)
    End Function

    ''' <summary>
    ''' Support LinkInfo classes serialization. To a stream.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overridable Shadows Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        info.AddValue("BASE", Me.SerializeObject.ToString, GetType(String))
    End Sub
    '------------------------------------------
#End Region

#Region " Properties "
    '-------------------------------------------------
    Public ReadOnly Property ValidLinkKey() As ValidLinkKey
        Get
            Return mzValidLinkKey
        End Get
    End Property
    '-----------------------------------------------------
    Public Property AccessLevel() As ge_AccessLevel
        Get
            Return meAccessLevel
        End Get
        Set(ByVal value As ge_AccessLevel)
            meAccessLevel = value
        End Set
    End Property
    '-----------------------------------------------------
    Public Property NoItemsInFinalState() As Boolean
        Get
            Return mblnNoItemsInFinalState
        End Get
        Set(ByVal value As Boolean)
            mblnNoItemsInFinalState = value
        End Set
    End Property
    '-----------------------------------------------------
    Public ReadOnly Property CILinks() As CILinkDataCollection
        Get
            Return mzCILinkDataCollection
        End Get
    End Property
    '-----------------------------------------------------
#End Region

#Region " Static Functions "
    ''' <summary>
    ''' Each incoming entry replaces any entry here that has the same ObjectID, keeping its own
    ''' change state, and the CILinkData objects end up shared by both sets. Entries that exist only
    ''' in this set are left untouched.
    ''' </summary>
    Public Sub ApplyLinksetChanges(ByVal rzChangedLinkset As LinkSet)
        For Each lzCILinkData As CILinkData In rzChangedLinkset.CILinks
            Me.CILinks.ApplyChange(lzCILinkData)
        Next
    End Sub

    Public Function GetLinkedItemsList(ByVal rzCache As CacheBase,
                                       ByVal rzObjectBucket As ObjectSpecs,
                                       ByVal rintTruncateValueAtLength As Integer) As GeneralCimeraFunctions.ValueAndLinkTargets
        Dim lstrValue As String
        ' With no links, only Value is set to an empty string; LinkTargetList is left unassigned.
        If Me.CILinks.Count = 0 Then
            Return New GeneralCimeraFunctions.ValueAndLinkTargets With {.Value = ""}
        End If

        '1. Get a list of the target descriptions for all non-deleted links
        Dim lzTargetDESCs As New Strings
        Dim lzTargetObjectIDs As New KeyList
        For Each lzCildata As CILinkData In Me.CILinks
            If lzCildata.ChangeType <> CILinkData.LinkChange.Deleted Then
                ' Each description comes from the bucket item for the target, passed through the
                ' cache's reference resolver. The bucket must hold an item for every non-deleted
                ' target.
                lzTargetDESCs.Add(rzCache.ResolveObjectReferences(rzObjectBucket.Item(lzCildata.CILink.TargetObjectID).ToString))
                lzTargetObjectIDs.Add(lzCildata.CILink.TargetObjectID)
            End If
        Next

        '2. Sort it all
        lzTargetDESCs.Sort()

        '3. Finally, create the string
        lstrValue = lzTargetDESCs.ToString
        ' Descriptions are sorted, but the ID list keeps collection order, so the two lists are
        ' not aligned position for position. Truncation applies to the joined string as a whole.
        lstrValue = FormDisplayItem.TruncateString(lstrValue, rintTruncateValueAtLength)

        '4. Finally, create the return package
        Return New GeneralCimeraFunctions.ValueAndLinkTargets With {.Value = lstrValue, .LinkTargetList = lzTargetObjectIDs}

    End Function

    ''' <summary>
    ''' Unlike GetLinkedItemsList and GetLinkTargets, this includes targets of links flagged
    ''' Deleted.
    ''' </summary>
    Public Function GetTargetIds() As KeyList
        Dim lzTargetObjectIDs As New KeyList
        For Each lzCildata As CILinkData In CILinks
            lzTargetObjectIDs.Add(lzCildata.CILink.TargetObjectID)
        Next
        Return lzTargetObjectIDs
    End Function

    ''' <summary>
    ''' Once the changes are saved: deleted links go, the others become unchanged with their new
    ''' field values applied.
    ''' </summary>
    Friend Sub ApplyChanges()
        ' GetChangedLinks returns a separate collection, so removing entries from
        ' mzCILinkDataCollection does not disturb this loop. Deletes run first so that removed
        ' links never get field changes applied.
        For Each lzCILinkData As CILinkData In mzCILinkDataCollection.GetChangedLinks(CILinkData.LinkChange.Deleted)
            mzCILinkDataCollection.Remove(lzCILinkData.ObjectID)
        Next
        For Each lzCILinkData As CILinkData In mzCILinkDataCollection
            ' Resets Added entries to NoChange, and Fields.ApplyChanges commits each link's field
            ' values.
            lzCILinkData.MarkAsUnDeleted()
            lzCILinkData.CILink.Fields.ApplyChanges()
        Next
    End Sub

#End Region

#Region " Member Functions "
    '-----------------------------------------------------
    Public Function CreateLink(ByVal rTargetObjectId As String) As CILink
        ' The link uses eUserData and this set's key. Adding it through CILinks.Add marks it Added
        ' or undeletes a matching deleted entry.
        Dim lCILink As New CILink("",
                                 ge_CILinkDetail.eUserData,
                                 mzValidLinkKey,
                                 "",
                                 rTargetObjectId,
                                 "",
                                 "")
        Me.CILinks.Add(lCILink)
        Return lCILink
    End Function
    '-----------------------------------------------------
    Public Function FindLink(ByVal rTargetObjectId As String) As CILinkData
        For Each lzCiLinkData As CILinkData In Me.CILinks
            ' Matching ignores case and returns the first hit, which may be an entry flagged
            ' Deleted.
            If lzCiLinkData.CILink.TargetObjectID.Equals(rTargetObjectId, StringComparison.OrdinalIgnoreCase) Then
                Return lzCiLinkData
            End If
        Next

        Return Nothing
    End Function

#End Region

End Class
#End Region
