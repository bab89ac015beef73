' Holds ValidLink definitions keyed by their ObjectID and answers lookups over them by index,
' ObjectID, name, status, link object and item type. Keying, enumeration and serialization state
' live in SerializableKeyedCollectionBase; this class only picks the key and casts results back to
' ValidLink. Queries either return a new ValidLinkCollection or a KeyList of ValidLinkKey strings,
' each joining a link ID with a direction of F, R or N. The item-type queries widen the searched
' IDs through rzCache.CITypes.GetAncestors, so a link that allows an ancestor type also matches a
' descendant type.
Imports System.Runtime.Serialization
<Serializable()>
Public Class ValidLinkCollection
    Inherits SerializableKeyedCollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The deserialization constructor that the Serializable attribute requires; it hands the
    ''' stream to the base class to rebuild members.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' The base class decides when to call this; each SerializedObject becomes a ValidLink and is
    ''' added under its ObjectID like any other member.
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        Me.Add(New ValidLink(rzSO))
    End Sub

    ''' <summary>
    ''' Both Add and AddReplace key the entry by ObjectID, the same key that Exists and Item(String)
    ''' look up.
    ''' </summary>
    Public Overloads Sub Add(ByVal rzValidLink As ValidLink)
        MyBase.AddItem(rzValidLink, rzValidLink.ObjectID)
    End Sub

    Public Sub AddReplace(ByVal rzValidLink As ValidLink)
        MyBase.AddReplaceItem(rzValidLink, rzValidLink.ObjectID)
    End Sub

    ''' <summary>
    ''' Merges another collection one link at a time, in that collection's enumeration order.
    ''' </summary>
    Public Sub AddReplace(ByVal rzValidLinks As ValidLinkCollection)
        For Each oValidLink As ValidLink In rzValidLinks
            AddReplace(oValidLink)
        Next
    End Sub

    ''' <summary>
    ''' Names come out in enumeration order, and this loop does not remove duplicates.
    ''' </summary>
    Public Function GetValidLinkNames() As Strings
        Dim oStrings As New Strings
        For Each oValidLink As ValidLink In Me
            oStrings.Add(oValidLink.Name)
        Next
        Return oStrings
    End Function

    ''' <summary>
    ''' The search text is trimmed and both sides are upper-cased, so "  abc " finds a link named
    ''' "ABC". The stored Name is not trimmed. The first match wins, and Nothing comes back when no
    ''' link matches.
    ''' </summary>
    Public Function FindByName(ByVal rstrValidLinkName As String) As ValidLink
        For Each oValidLink As ValidLink In Me
            If oValidLink.Name.ToUpper = rstrValidLinkName.Trim.ToUpper Then
                Return oValidLink
            End If
        Next
        Return Nothing
    End Function

    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As ValidLink
        Get
            Return CType(MyBase.Item(rintIndex), ValidLink)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal rstrObjID As String) As ValidLink
        Get
            Return CType(MyBase.Item(rstrObjID), ValidLink)
        End Get
    End Property

    ''' <summary>
    ''' The key string is split into an Id and a Direction. When the Id is not in the collection,
    ''' ValidLink stays Nothing but Direction is still filled in, so callers must test ValidLink
    ''' before using it.
    ''' </summary>
    Public Function GetValidLinkFromKey(ByVal rstrValidLinkKey As String) As ValidLinkAndDirection
        Dim oValidLinkAndDirection As New ValidLinkAndDirection()
        Dim oValidLinkKey As New ValidLinkKey(rstrValidLinkKey)
        Dim strValidLinkID As String = oValidLinkKey.Id
        If Exists(strValidLinkID) Then
            oValidLinkAndDirection.ValidLink = Me.Item(strValidLinkID)
        End If
        oValidLinkAndDirection.Direction = oValidLinkKey.Direction
        Return oValidLinkAndDirection
    End Function

    ''' <summary>
    ''' Part1's criteria are checked before Part2's. The Exists guard stops a link being added twice
    ''' when several criteria, or both parts, list the same status.
    ''' </summary>
    Public Function GetAllValidLinksUsingStatus(ByVal rstrStatusID As String) As ValidLinkCollection
        Dim oValidLinks As New ValidLinkCollection
        For Each oValidLink As ValidLink In Me
            For Each oValidType As ValidTypeCriteria In oValidLink.Part1.ValidLinkTypes
                If oValidType.ValidStatusList.Contains(rstrStatusID) Then
                    If oValidLinks.Exists(oValidLink.ObjectID) = False Then
                        oValidLinks.Add(oValidLink)
                    End If
                End If
            Next
            For Each oValidType As ValidTypeCriteria In oValidLink.Part2.ValidLinkTypes
                If oValidType.ValidStatusList.Contains(rstrStatusID) Then
                    If oValidLinks.Exists(oValidLink.ObjectID) = False Then
                        oValidLinks.Add(oValidLink)
                    End If
                End If
            Next
        Next

        Return oValidLinks
    End Function

    ''' <summary>
    ''' Uses an exact, case-sensitive string match on LinkObjectID. Each member is visited once, so
    ''' no Exists guard is needed here.
    ''' </summary>
    Public Function GetAllValidLinksUsingLink(ByVal rstrLinkID As String) As ValidLinkCollection
        Dim oValidLinks As New ValidLinkCollection
        For Each oValidLink As ValidLink In Me
            If oValidLink.LinkObjectID = rstrLinkID Then
                oValidLinks.Add(oValidLink)
            End If
        Next
        Return oValidLinks
    End Function

    ''' <summary>
    ''' Wraps the single ID in a KeyList so both overloads share one search.
    ''' </summary>
    Public Function GetAllValidLinksReferencingItemType(ByVal rstrItemTypeID As String) As ValidLinkCollection
        Return GetAllValidLinksReferencingItemType(New KeyList(rstrItemTypeID))
    End Function

    Public Function GetAllValidLinksReferencingItemType(ByVal rzItemTypeIDs As KeyList) As ValidLinkCollection
        Dim oValidLinks As New ValidLinkCollection
        For Each oValidLink As ValidLink In Me
            If oValidLink.GetAllTypeIDsParts1and2.Contains(rzItemTypeIDs) Then
                If oValidLinks.Exists(oValidLink.ObjectID) = False Then
                    oValidLinks.Add(oValidLink)
                End If
            End If
        Next
        Return oValidLinks
    End Function

    ''' <summary>
    ''' Wraps the single ID in a KeyList and defers to the KeyList overload.
    ''' </summary>
    Public Function GetAllValidLinksKeysReferencingItemTypes(ByVal rstrItemTypeID As String, ByVal reBasicObjectType As ge_BasicObjectType, ByVal rzCache As CacheBase, ByVal rblnIncludeAncestors As Boolean) As KeyList
        Return GetAllValidLinksKeysReferencingItemTypes(New KeyList(rstrItemTypeID), reBasicObjectType, rzCache, rblnIncludeAncestors)
    End Function

    Public Function GetAllValidLinksKeysReferencingItemTypes(ByVal rzItemTypeIDs As KeyList, ByVal reBasicObjectType As ge_BasicObjectType, ByVal rzCache As CacheBase, ByVal rblnIncludeAncestors As Boolean) As KeyList
        'Return a list of Valid Link keys referencing an ItemType ID
        Dim oItemTypeIDsToSearchWith As KeyList

        ' rzCache is only read on this branch; without ancestors, only the given IDs themselves
        ' can match.
        If rblnIncludeAncestors = True Then 'ancestors
            oItemTypeIDsToSearchWith = rzCache.CITypes.GetAncestors(rzItemTypeIDs)
        Else
            oItemTypeIDsToSearchWith = rzItemTypeIDs
        End If

        'Then search each Valid Link for instance of passed in ItemType ID or Child ItemType ID
        Dim oValidLinkKeys As New KeyList
        For Each oValidLink As ValidLink In Me
            ' For Standard and Owner links, a Part1 match yields an F key and a Part2 match yields
            ' an R key, so a link matching both parts contributes two keys. NonDirectional links
            ' check only Part1 and yield an N key. Other LinkType values contribute nothing.
            Select Case oValidLink.Type
                Case ValidLink.LinkType.Standard, ValidLink.LinkType.Owner
                    If oValidLink.GetAllTypeIDsPart1(reBasicObjectType).Contains(oItemTypeIDsToSearchWith) = True Then
                        oValidLinkKeys.AddIfNotPresent(New ValidLinkKey(oValidLink.ObjectID, ValidLink.Direction.F).ToString)
                    End If
                    If oValidLink.GetAllTypeIDsPart2(reBasicObjectType).Contains(oItemTypeIDsToSearchWith) = True Then
                        oValidLinkKeys.AddIfNotPresent(New ValidLinkKey(oValidLink.ObjectID, ValidLink.Direction.R).ToString)
                    End If
                Case ValidLink.LinkType.NonDirectional
                    If oValidLink.GetAllTypeIDsPart1(reBasicObjectType).Contains(oItemTypeIDsToSearchWith) = True Then
                        oValidLinkKeys.Add(New ValidLinkKey(oValidLink.ObjectID, ValidLink.Direction.N).ToString)
                    End If
            End Select
        Next

        Return oValidLinkKeys
    End Function

    ''' <summary>
    ''' Both IDs are always widened to include their ancestors, and each is matched only against
    ''' parts filtered by its own basic object type.
    ''' </summary>
    Public Function GetAllValidLinksKeysBetweenItemTypes(ByVal rstrItemTypeID1 As String, ByVal reBasicObjectType1 As ge_BasicObjectType, ByVal rstrItemTypeID2 As String, ByVal reBasicObjectType2 As ge_BasicObjectType, ByVal rzCache As CacheBase) As KeyList
        ' Return a list of Valid Link keys referencing TWO ItemType IDs
        Dim oItemTypeIDs1AndAncestors As KeyList = rzCache.CITypes.GetAncestors(rstrItemTypeID1)
        Dim oItemTypeIDs2AndAncestors As KeyList = rzCache.CITypes.GetAncestors(rstrItemTypeID2)

        ' Then search each Valid Link for instance of passed in ItemType ID or its ancestor ItemTypeIDs
        Dim oValidLinkKeys As New KeyList
        For Each oValidLink As ValidLink In Me
            Select Case oValidLink.Type 'switch off the LinkType Enum
                ' Suppose Part1 allows type A and Part2 allows type B. Calling with (A, B) gives
                ' an F key, and (B, A) gives an R key. If both parts allow both types, one call
                ' yields both keys.
                Case ValidLink.LinkType.Standard, ValidLink.LinkType.Owner
                    If oValidLink.GetAllTypeIDsPart1(reBasicObjectType1).Contains(oItemTypeIDs1AndAncestors) = True Then
                        If oValidLink.GetAllTypeIDsPart2(reBasicObjectType2).Contains(oItemTypeIDs2AndAncestors) = True Then
                            oValidLinkKeys.Add(New ValidLinkKey(oValidLink.ObjectID, ValidLink.Direction.F).ToString)
                        End If
                    End If
                    'Now check in reverse direction
                    If oValidLink.GetAllTypeIDsPart1(reBasicObjectType2).Contains(oItemTypeIDs2AndAncestors) = True Then
                        If oValidLink.GetAllTypeIDsPart2(reBasicObjectType1).Contains(oItemTypeIDs1AndAncestors) = True Then
                            oValidLinkKeys.Add(New ValidLinkKey(oValidLink.ObjectID, ValidLink.Direction.R).ToString)
                        End If
                    End If
                ' A NonDirectional link has no second side to test, so both types must be found in
                ' Part1.
                Case ValidLink.LinkType.NonDirectional
                    If oValidLink.GetAllTypeIDsPart1(reBasicObjectType1).Contains(oItemTypeIDs1AndAncestors) = True AndAlso oValidLink.GetAllTypeIDsPart1(reBasicObjectType2).Contains(oItemTypeIDs2AndAncestors) = True Then
                        oValidLinkKeys.Add(New ValidLinkKey(oValidLink.ObjectID, ValidLink.Direction.N).ToString)
                    End If
            End Select
        Next

        Return oValidLinkKeys
    End Function

    'Deprecated USE PropertyCollection.GetValidLinksFromNames
    Public Function GetValidLinksFromValidLinkIDs(ByVal rzValidLinkIDs As KeyList) As ValidLinkCollection
        Dim oValidLinks As New ValidLinkCollection
        For Each strValidLinkID As String In rzValidLinkIDs
            oValidLinks.Add(Me.Item(strValidLinkID))
        Next
        Return oValidLinks
    End Function

    ''' <summary>
    ''' Only Owner links are considered, and only their forward target part. The first one in
    ''' enumeration order whose criteria name any ancestor of the given type is returned; otherwise
    ''' the result is Nothing.
    ''' </summary>
    Public Function FindOwningParentValidLinkForItemType(ByVal rstrItemTypeId As String, ByVal rzCache As CacheBase) As ValidLink
        Dim oAncestorKeys As KeyList = rzCache.CITypes.GetAncestors(rstrItemTypeId)
        For Each oValidLink As ValidLink In Me
            If oValidLink.Type = ValidLink.LinkType.Owner Then
                For Each oValidType As ValidTypeCriteria In oValidLink.TargetPart(ValidLink.Direction.F).ValidLinkTypes
                    If oAncestorKeys.Contains(oValidType.CITypeID) Then
                        Return oValidLink
                    End If
                Next
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The source part comes from the ValidLink's default indexer with the key's direction, while
    ''' GetTargetPart below asks TargetPart with that same direction. Neither checks Exists first,
    ''' unlike GetValidLinkFromKey.
    ''' </summary>
    Public Function GetSourcePart(ByVal rstrValidLinkKey As String) As ValidLinkPart
        Dim oValidLinkKey As New ValidLinkKey(rstrValidLinkKey)
        Return Me.Item(oValidLinkKey.Id)(oValidLinkKey.Direction)
    End Function

    Public Function GetTargetPart(ByVal rstrValidLinkKey As String) As ValidLinkPart
        Dim oValidLinkKey As New ValidLinkKey(rstrValidLinkKey)
        Return Me.Item(oValidLinkKey.Id).TargetPart(oValidLinkKey.Direction)
    End Function

End Class

''' <summary>
''' Pairs a resolved ValidLink with the direction taken from its key. ValidLink can be Nothing when
''' the key's ID was not found.
''' </summary>
Public Class ValidLinkAndDirection
    Public ValidLink As ValidLink
    Public Direction As ValidLink.Direction

    ''' <summary>
    ''' The directions under the names the data-load code compares Direction with.
    ''' </summary>
    Public Enum ValidLinkDirection
        ''' <summary>
        ''' Each member takes its value from ValidLink.Direction, so converting between the two
        ''' enums keeps the number unchanged.
        ''' </summary>
        eForward = ValidLink.Direction.F
        eReverse = ValidLink.Direction.R
        eNonDirectional = ValidLink.Direction.N
    End Enum
End Class
