' RelatedQueryParameters holds the settings for one related-items query: its own ID, the ID of the
' query whose items it relates to, detail levels, restrictions by link key, item type, bucket and
' status, and the results gathered for it. An instance starts from the short constructor's
' defaults, then takes the longer constructor's values or property setters. It can also be rebuilt
' from a SerializedObject whose slots 0 to 13 must follow the array order written by
' SerializeObject, and .NET serialization wraps that same form under the single key "BASE". The
' two final-state status conditions take a cache and derive the status ID list from the item
' types, or else from the link keys' target item types, so the restrictions set before those calls
' decide the list. A small message-only exception for parser errors closes the file.
Imports System.Runtime.Serialization

<Serializable()>
Public Class RelatedQueryParameters
  Implements ISerializable
  Implements ICimeraSerializable

  ''' <summary>
  ''' The constructors store this upper-cased, but the RelatedQueryID setter stores its value as
  ''' given.
  ''' </summary>
  Private mstrRelatedQueryID As String
  Private meCIObjType As CIObject.CIObjectType
  Private meCIDetail As ge_CIDetail
  Private meCIVersionDetail As ge_CIDetail
  Private meCIVersionStemDetail As ge_CIDetail

  Private mstrSelectItemsRelatedTo_RelatedQueryID As String

  Private mblnIsIntermediary_DoNotReturnResults As Boolean = False
  Private mblnBaseQueryResultsAreIntermediary_DoNotReturnResults As Boolean = False
  Private mzGetItemsRelatedByValidLinkKeys As KeyList
  Private mzRestrictToItemsOfItemTypes As KeyList
  Private mzRestrictToItemsInBuckets As KeyList

  ''' <summary>
  ''' Initialised at declaration, so the short constructors keep an empty LiveObjects, while the
  ''' SerializedObject constructor replaces it from slot 13.
  ''' </summary>
  Private mzRelatedQueryResults As LiveObjects = New LiveObjects

  'Restrict by Status
  Public Enum eRestrictToStatusesCondition
    ''' <summary>
    ''' Members take the values 0 to 4 in order, and the condition is serialized as that number, so
    ''' reordering them changes how stored instances read back.
    ''' </summary>
    AnyStatuses
    InFinalState
    NotInFinalState
    StatusInList
    StatusNotInList
    ''' <summary>
    ''' These three are aliases with the same values as AnyStatuses, StatusNotInList and
    ''' NotInFinalState, so a comparison against an alias also matches its twin.
    ''' </summary>
    NoRestrictions = AnyStatuses
    DoNotIncludeItemsWithTheseStatuses = StatusNotInList
    OnlyIncludeItemsInTheseBuckets = NotInFinalState
  End Enum

  ''' <summary>
  ''' Filled either by the caller through RestrictToStatusIDsList or by
  ''' SetRestrictToStatusIDsListFromTYPandVLK for the final-state conditions.
  ''' </summary>
  Private mzRestrictToStatusIDsList As KeyList
  Private meRestrictToStatusesCondition As eRestrictToStatusesCondition
  ''' <summary>
  ''' Set only by the two final-state condition methods and not serialized, so a rebuilt instance
  ''' holds Nothing here and never recomputes the status list.
  ''' </summary>
  Private mzCache As CacheBase

  '****************************************************************************************************
  'Constructors
  '****************************************************************************************************

  Public Sub New(ByVal rstrRelatedQueryID As String)
    MyBase.New()
    ' A Nothing ID fails here with a NullReferenceException from ToUpper.
    mstrRelatedQueryID = rstrRelatedQueryID.ToUpper
    meCIObjType = CIObject.CIObjectType.Undefined
    meCIDetail = ge_CIDetail.eFullLinks
    meCIVersionDetail = ge_CIDetail.eFullLinks
    meCIVersionStemDetail = ge_CIDetail.eFullLinks

    mstrSelectItemsRelatedTo_RelatedQueryID = ""

    mblnBaseQueryResultsAreIntermediary_DoNotReturnResults = False
    mblnIsIntermediary_DoNotReturnResults = False
    ' All lists start empty rather than Nothing, so the Count checks in
    ' SetRestrictToStatusIDsListFromTYPandVLK need no null tests.
    mzGetItemsRelatedByValidLinkKeys = New KeyList
    mzRestrictToItemsOfItemTypes = New KeyList
    mzRestrictToItemsInBuckets = New KeyList
    meRestrictToStatusesCondition = eRestrictToStatusesCondition.AnyStatuses
    mzRestrictToStatusIDsList = New KeyList
  End Sub

  Public Sub New(ByVal rstrRelatedQueryID As String, ByVal rstrSelectItemsRelatedTo_RelatedQueryID As String,
  ByVal reCIObjType As CIObject.CIObjectType, ByVal reCIDetail As ge_CIDetail, ByVal reCIVersionDetail As ge_CIDetail, ByVal reCIVersionStemDetail As ge_CIDetail,
  ByVal rzGetItemsRelatedByValidLinkKeys As KeyList, ByVal rzRestrictToItemsOfItemTypes As KeyList, ByVal rzRestrictToItemsInBuckets As KeyList)

    ' Chains to the short constructor for every default, then overrides only what this signature
    ' supplies.
    Me.New(rstrRelatedQueryID)
    ' Goes through the property so the source ID is upper-cased like the own ID at construction; a
    ' Nothing argument throws there.
    Me.SelectItemsRelatedTo_RelatedQueryID = rstrSelectItemsRelatedTo_RelatedQueryID

    meCIObjType = reCIObjType
    meCIDetail = reCIDetail
    meCIVersionDetail = reCIVersionDetail
    meCIVersionStemDetail = reCIVersionStemDetail

    ' Nothing arguments leave the empty lists from the short constructor in place instead of
    ' Nothing fields.
    If Not rzGetItemsRelatedByValidLinkKeys Is Nothing Then mzGetItemsRelatedByValidLinkKeys = rzGetItemsRelatedByValidLinkKeys
    If Not rzRestrictToItemsOfItemTypes Is Nothing Then mzRestrictToItemsOfItemTypes = rzRestrictToItemsOfItemTypes
    If Not rzRestrictToItemsInBuckets Is Nothing Then mzRestrictToItemsInBuckets = rzRestrictToItemsInBuckets
  End Sub

  Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    ' Reads the one string stored under "BASE", rebuilds a SerializedObject from it and hands off
    ' to the positional constructor.
    Me.New(New SerializedObject(info.GetString("BASE")))
  End Sub

  Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
    ' Writes the whole object as the string form of SerializeObject, the counterpart of the key
    ' read by the deserialization constructor.
    info.AddValue("BASE", SerializeObject.ToString, GetType(String))
    Return
  End Sub

  ''' <summary>
  ''' This constructor does not chain to the short one, so each field must come from its slot;
  ''' indices 0 to 13 must match the array order in SerializeObject.
  ''' </summary>
  Public Sub New(ByVal rzSO As SerializedObject)
    mstrRelatedQueryID = rzSO.GetString(0)
    mstrSelectItemsRelatedTo_RelatedQueryID = rzSO.GetString(1)
    ' Enum values come back as strings, pass through CInt and are assigned to the enum field by
    ' implicit conversion.
    meCIObjType = CInt(rzSO.GetString(2))
    meCIDetail = CInt(rzSO.GetString(3))
    meCIVersionDetail = CInt(rzSO.GetString(4))
    meCIVersionStemDetail = CInt(rzSO.GetString(5))
    mblnBaseQueryResultsAreIntermediary_DoNotReturnResults = CBool(rzSO.GetString(6))
    mblnIsIntermediary_DoNotReturnResults = CBool(rzSO.GetString(7))
    mzGetItemsRelatedByValidLinkKeys = New KeyList(rzSO.GetSO(8))
    mzRestrictToItemsOfItemTypes = New KeyList(rzSO.GetSO(9))
    mzRestrictToItemsInBuckets = New KeyList(rzSO.GetSO(10))
    meRestrictToStatusesCondition = CInt(rzSO.GetString(11))
    mzRestrictToStatusIDsList = New KeyList(rzSO.GetSO(12))
    mzRelatedQueryResults = New LiveObjects(rzSO.GetSO(13))
  End Sub

  Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
    ' The array position of each value fixes the slot index read back in the SerializedObject
    ' constructor, so a new field has to be appended in both places in the same order.
    Return New SerializedObject(Me.GetType.Name, Nothing,
                              {mstrRelatedQueryID, mstrSelectItemsRelatedTo_RelatedQueryID,
                              meCIObjType, meCIDetail, meCIVersionDetail, meCIVersionStemDetail,
                              mblnBaseQueryResultsAreIntermediary_DoNotReturnResults, mblnIsIntermediary_DoNotReturnResults,
                              mzGetItemsRelatedByValidLinkKeys, mzRestrictToItemsOfItemTypes, mzRestrictToItemsInBuckets, meRestrictToStatusesCondition,
                              mzRestrictToStatusIDsList, mzRelatedQueryResults
                              })

  End Function

  '********************************************************************************
  'Get/Set Related Query ID
  '********************************************************************************

  Public Property RelatedQueryID() As String
    Set(ByVal Value As String)
      ' Unlike the constructors, this stores the value without upper-casing it.
      mstrRelatedQueryID = Value
    End Set
    Get
      Return mstrRelatedQueryID
    End Get
  End Property

  '********************************************************************************
  'Get/Set Select Items Related to RelatedQueryID
  '********************************************************************************

  Public Property SelectItemsRelatedTo_RelatedQueryID() As String
    Set(ByVal Value As String)
      ' Upper-cases the value so comparisons with upper-cased query IDs agree; Nothing throws.
      mstrSelectItemsRelatedTo_RelatedQueryID = Value.ToUpper
    End Set
    Get
      Return mstrSelectItemsRelatedTo_RelatedQueryID
    End Get
  End Property

  '********************************************************************************
  'Get/Set Cache Object Type
  '********************************************************************************

  Public Property CIObjType() As CIObject.CIObjectType
    Set(ByVal Value As CIObject.CIObjectType)
      meCIObjType = Value
    End Set
    Get
      Return meCIObjType
    End Get
  End Property

  '********************************************************************************
  'Get/Set CI Detail
  '********************************************************************************

  Public Property CIDetail() As ge_CIDetail
    Set(ByVal Value As ge_CIDetail)
      meCIDetail = Value
    End Set
    Get
      Return meCIDetail
    End Get
  End Property

  '********************************************************************************
  'Get/Set CI Version Level Detail
  '********************************************************************************

  Public Property CIVersionDetail() As ge_CIDetail
    Set(ByVal Value As ge_CIDetail)
      meCIVersionDetail = Value
    End Set
    Get
      Return meCIVersionDetail
    End Get
  End Property

  '********************************************************************************
  'Get/Set Versioned Stem Level Detail
  '********************************************************************************

  Public Property CIVersionStemDetail() As ge_CIDetail
    Set(ByVal Value As ge_CIDetail)
      meCIVersionStemDetail = Value
    End Set
    Get
      Return meCIVersionStemDetail
    End Get
  End Property

  '********************************************************************************
  'Get/Set BaseQueryResultsAreIntermediary_DoNotReturnResults 
  '********************************************************************************

  Public Property BaseQueryResultsAreIntermediary_DoNotReturnResults() As Boolean
    Set(ByVal Value As Boolean)
      mblnBaseQueryResultsAreIntermediary_DoNotReturnResults = Value
    End Set
    Get
      Return mblnBaseQueryResultsAreIntermediary_DoNotReturnResults
    End Get
  End Property

  '********************************************************************************
  'Get/Set IsIntermediary_DoNotReturnResults 
  '********************************************************************************

  Public Property IsIntermediary_DoNotReturnResults() As Boolean
    Set(ByVal Value As Boolean)
      mblnIsIntermediary_DoNotReturnResults = Value
    End Set
    Get

      Return mblnIsIntermediary_DoNotReturnResults
    End Get
  End Property

  '********************************************************************************
  'Get/Set Get Items Related By GetItemsRelatedByValidLinkKeys
  '********************************************************************************

  Public WriteOnly Property GetItemsRelatedByValidLinkKey() As String
    Set(ByVal Value As String)
      ' Replaces the whole list with one built from the single key string and does not refresh the
      ' derived status list.
      mzGetItemsRelatedByValidLinkKeys = New KeyList(Value)
    End Set
  End Property

  Public Property GetItemsRelatedByValidLinkKeys() As KeyList
    Set(ByVal Value As KeyList)
      mzGetItemsRelatedByValidLinkKeys = Value
    End Set
    Get
      Return mzGetItemsRelatedByValidLinkKeys
    End Get
  End Property

  '********************************************************************************
  'Get/Set Restrict To Items of Item Type
  '********************************************************************************

  Public WriteOnly Property RestrictToItemsOfItemType() As String
    Set(ByVal Value As String)
      ' Unlike the RestrictToItemsOfItemTypes setter, this single-type form does not call
      ' SetRestrictToStatusIDsListFromTYPandVLK, so a derived status list keeps its old contents.
      mzRestrictToItemsOfItemTypes = New KeyList(Value)
    End Set
  End Property
  Public Property RestrictToItemsOfItemTypes() As KeyList
    Set(ByVal Value As KeyList)
      mzRestrictToItemsOfItemTypes = Value
      ' Recomputes the status list for the new types; this only has an effect when a cache was
      ' given and a final-state condition is set.
      SetRestrictToStatusIDsListFromTYPandVLK()
    End Set
    Get
      Return mzRestrictToItemsOfItemTypes
    End Get
  End Property

  '********************************************************************************
  'Get/Set RestrictToItemsInBucket
  '********************************************************************************

  Public WriteOnly Property RestrictToItemsWithBucketID() As String
    Set(ByVal Value As String)
      mzRestrictToItemsInBuckets = New KeyList(Value)
    End Set
  End Property

  Public Property RestrictToItemsInBuckets() As KeyList
    Set(ByVal Value As KeyList)
      mzRestrictToItemsInBuckets = Value
    End Set
    Get
      Return mzRestrictToItemsInBuckets
    End Get
  End Property

  '********************************************************************************
  'Get/Set Restrict To Items with Statuses
  '********************************************************************************

  Public Sub RestrictToStatusesCondition_Set_AnyStatuses()
    ' The three list-free condition setters leave the status ID list as it is, so the caller fills
    ' it through RestrictToStatusIDsList or relies on what is already there.
    meRestrictToStatusesCondition = eRestrictToStatusesCondition.AnyStatuses
  End Sub

  Public Sub RestrictToStatusesCondition_Set_StatusInList()
    meRestrictToStatusesCondition = eRestrictToStatusesCondition.StatusInList
  End Sub

  Public Sub RestrictToStatusesCondition_Set_StatusNotInList()
    meRestrictToStatusesCondition = eRestrictToStatusesCondition.StatusNotInList
  End Sub

  Public Sub RestrictToStatusesCondition_Set_InFinalState(ByVal rzCache As CacheBase)
    ' The cache is kept so a later change to the item types can recompute the status list.
    mzCache = rzCache
    meRestrictToStatusesCondition = eRestrictToStatusesCondition.InFinalState
    SetRestrictToStatusIDsListFromTYPandVLK()
  End Sub

  Public Sub RestrictToStatusesCondition_Set_NotInFinalState(ByVal rzCache As CacheBase)
    mzCache = rzCache
    meRestrictToStatusesCondition = eRestrictToStatusesCondition.NotInFinalState
    SetRestrictToStatusIDsListFromTYPandVLK()
  End Sub

  Public ReadOnly Property RestrictToStatusesCondition() As eRestrictToStatusesCondition
    Get
      Return meRestrictToStatusesCondition
    End Get
  End Property

  Public Property RestrictToStatusIDsList() As KeyList
    Set(ByVal Value As KeyList)
      mzRestrictToStatusIDsList = Value
    End Set
    Get
      Return mzRestrictToStatusIDsList
    End Get
  End Property

  ''' <summary>
  ''' Rebuilds the status ID list only when a cache is held and the condition is InFinalState or
  ''' NotInFinalState. Item types take priority over link keys, and when both lists are empty the
  ''' old list is left untouched rather than cleared. Both conditions call GetStatusIDs_FinalState,
  ''' so the list is the same for either and only the stored condition differs.
  ''' </summary>
  Private Sub SetRestrictToStatusIDsListFromTYPandVLK()
    Dim lzI As System.Collections.IEnumerator

    If Not mzCache Is Nothing Then

      If (RestrictToStatusesCondition = eRestrictToStatusesCondition.InFinalState) OrElse
        (RestrictToStatusesCondition = eRestrictToStatusesCondition.NotInFinalState) Then

        ' Example: with item types {A} and link keys {K}, only type A is used and K is ignored.
        If RestrictToItemsOfItemTypes.Count > 0 Then
          mzRestrictToStatusIDsList.Clear()
          mzRestrictToStatusIDsList.Add(
            mzCache.CITypes.GetStatusIDs_FinalState(RestrictToItemsOfItemTypes, mzCache, True))

        ElseIf GetItemsRelatedByValidLinkKeys.Count > 0 Then

          mzRestrictToStatusIDsList.Clear()
          Dim LKL As New KeyList

          Dim zVLKey As ValidLinkKey

          ' Each key string is parsed into a ValidLinkKey for its Id and Direction; the item types
          ' allowed at that link's target are merged without duplicates, so two keys whose targets
          ' both allow type X add X once.
          lzI = mzGetItemsRelatedByValidLinkKeys.GetEnumerator
          Do While lzI.MoveNext
            zVLKey = New ValidLinkKey(CStr(lzI.Current))
            LKL.AddIfNotPresent(
              mzCache.ValidLinks(zVLKey.Id).TargetPart(zVLKey.Direction).ValidLinkTypes.GetAllItemTypeIDs())
          Loop

          ' Status IDs are looked up once for the merged set of target item types rather than per
          ' key.
          mzRestrictToStatusIDsList.Add(
            mzCache.CITypes.GetStatusIDs_FinalState(LKL, mzCache, True))

        End If
      End If
    End If

  End Sub

  '********************************************************************************
  'Get/Set Related Query Results
  '********************************************************************************

  Public Property RelatedQueryResults() As LiveObjects
    Set(ByVal Value As LiveObjects)
      mzRelatedQueryResults = Value
    End Set
    Get
      Return mzRelatedQueryResults
    End Get
  End Property

End Class

''' <summary>
''' Carries only a message string, passed straight to the base Exception.
''' </summary>
Public Class CQLParserException : Inherits Exception
  Public Sub New(ByVal rstrMessage As String)
    MyBase.New(rstrMessage)
  End Sub
End Class
