' Keeps a set of item type definitions in two forms: raw, as supplied through AddReplace, and
' built, where each type is merged with its parent types. AddReplace only queues a type.
' BuildAllPending resolves the queue parent-first, combining several parents through
' BuildMergedItemType, and BuildAll does the same after queuing everything and clearing the built
' set. Nearly all queries, including Item, Count, ancestry, field, section, status and category
' lookups, read the built set. So a type added but not yet built is found by Exists and GetTypeDef
' but not by Item. Ancestry follows each type's container and supplemental type IDs, and
' GetDBSchemaForExtractedDB turns the creatable built types into table definitions.
Option Strict On
Option Explicit On

Public Class ItemTypes

    ''' <summary>
    ''' Flag bits read by GetItemTypesByCategory. Versionable (8) or NonVersionable (16) must match
    ''' the type's versionability. RootBasedCreatable (1), RootBasedNotCreatable (2) or, for
    ''' supplemental types, Abstract (4) must match its category. Bit 32 adds the change-agent
    ''' filter. The combined members are unions of these bits.
    ''' </summary>
    <Flags()>
    Public Enum ItemTypeCategoryFlags
        None = 0

        RootBasedCreatable = 1
        RootBasedNotCreatable = 2

        ''' <summary>
        ''' RootBased is 3, so it accepts non-supplemental types whether creatable or not; on its
        ''' own it selects nothing, since neither versionability bit is set.
        ''' </summary>
        RootBased = RootBasedCreatable Or RootBasedNotCreatable

        Abstract = 4

        RootBasedAndAbstract = RootBased Or Abstract

        Versionable = 8
        NonVersionable = 16
        VersionableAndNonVersionable = Versionable Or NonVersionable

        ''' <summary>
        ''' AllCreatable is 25 (1, 8, 16): creatable non-supplemental types of either
        ''' versionability; supplemental types are left out because bit 4 is clear.
        ''' </summary>
        AllCreatable = RootBasedCreatable Or Versionable Or NonVersionable
        AllAbstract = Abstract Or Versionable Or NonVersionable
        AllRootBased = RootBased Or Versionable Or NonVersionable
        ''' <summary>
        ''' AllVersionable is 15 (8, 4, 2, 1): every versionable type of any category and no
        ''' non-versionable one; AllNonVersionable is 23 by the same pattern.
        ''' </summary>
        AllVersionable = Versionable Or Abstract Or RootBased
        AllNonVersionable = NonVersionable Or Abstract Or RootBased
        ''' <summary>
        ''' All is 31, every bit except the change-agent filter, so it accepts every type.
        ''' </summary>
        All = AllRootBased Or Abstract

        ''' <summary>
        ''' Filter bit 32: when set, a type is kept only if its lifecycle exists in the cache and
        ''' has at least one change-agent status.
        ''' </summary>
        OnlyIncludeThoseUsableAsChangeAgent = &H20
        eNormal = AllNonVersionable
        eVersioned = AllVersionable
        eTask = &H40
    End Enum

    ''' <summary>
    ''' Field definitions split by kind: ItemFieldDefs from each type's CIFields and
    ''' VersionFieldDefs from its CIVFields, as filled by GetFieldDefsFromItemTypeIDs and
    ''' GetFieldDefsOfFieldType.
    ''' </summary>
    Public Class ItemAndVersionFieldDefs
        Public ItemFieldDefs As New FieldDefCollection
        Public VersionFieldDefs As New FieldDefCollection
    End Class

    ''' <summary>
    ''' Section IDs split the same way, from CISections and CIVSections, as filled by
    ''' GetFormSections_All.
    ''' </summary>
    Public Class ItemAndVersionSectionIds
        Public ItemSectionIds As New KeyList
        Public VersionSectionIds As New KeyList
    End Class

    ''' <summary>
    ''' Chooses which of the two collections GetItemTypesFromItemTypeIDs reads.
    ''' </summary>
    Public Enum eRawOrBuilt
        Raw
        Built
    End Enum

    ''' <summary>
    ''' Definitions as supplied, keyed by ObjectID; every build reads from here, and they survive
    ''' BuildAll.
    ''' </summary>
    Private mzRawTypes As New ItemTypeCollection
    ''' <summary>
    ''' Merged types; BuildAll replaces the whole collection, while BuildAllPending updates entries
    ''' one by one.
    ''' </summary>
    Private mzBuiltTypes As New ItemTypeCollection

    ''' <summary>
    ''' ObjectIDs still waiting to be built; a type is not built while any of its parents is still
    ''' listed here. Indexed from 0, unlike the type collections, which the loops here index from 1.
    ''' </summary>
    Private mzPendingBuildList As New KeyList

    ''' <summary>
    ''' Replaces the raw definition and queues it, once even if called repeatedly, but builds
    ''' nothing; Item keeps returning the old built type, or none, until BuildAllPending or BuildAll
    ''' runs. Children of the type are queued only when it is built.
    ''' </summary>
    Public Sub AddReplace(ByVal rzItemTypeRaw As ItemType)

        mzRawTypes.AddReplace(rzItemTypeRaw)

        If Not mzPendingBuildList.Contains(rzItemTypeRaw.ObjectID) Then
            mzPendingBuildList.Add(rzItemTypeRaw.ObjectID)
        End If

    End Sub

    ''' <summary>
    ''' Same as Clone(False): the copy has all raw definitions queued and an empty built set.
    ''' </summary>
    Public Function Clone() As ItemTypes

        Return Clone(False)

    End Function

    ''' <summary>
    ''' Fills the copy from the raw definitions only, through AddReplace, so every type starts
    ''' queued; pass True to have it built before it is returned.
    ''' </summary>
    Public Function Clone(ByVal rblnRebuild As Boolean) As ItemTypes
        Dim lzNew As New ItemTypes
        Dim I As Integer

        For I = 1 To mzRawTypes.Count
            lzNew.AddReplace(mzRawTypes.Item(I))
        Next

        If rblnRebuild Then
            lzNew.BuildAll()
        End If

        Return lzNew

    End Function

    ''' <summary>
    ''' Drops the type from the raw, built and pending sets. Types that name it as a parent are not
    ''' queued, so their built forms keep what they merged from it until the next build.
    ''' </summary>
    Public Sub Remove(ByVal rstrObjID As String)

        mzRawTypes.Remove(rstrObjID)
        mzBuiltTypes.RemoveIfExists(rstrObjID)
        If mzPendingBuildList.Contains(rstrObjID) Then
            mzPendingBuildList.Remove(rstrObjID)
        End If

    End Sub

    ''' <summary>
    ''' Checks the raw set, so it is True for a type added but not yet built.
    ''' </summary>
    Public Function Exists(ByVal rstrObjID As String) As Boolean

        Return mzRawTypes.Exists(rstrObjID)

    End Function

    ''' <summary>
    ''' Requeues every raw type and discards the built set before building, so nothing from an
    ''' earlier build survives; the empty collection must be in place before BuildAllPending runs.
    ''' </summary>
    Public Sub BuildAll()

        Dim I As Integer

        mzPendingBuildList.Clear()

        For I = 1 To mzRawTypes.Count
            mzPendingBuildList.Add(mzRawTypes.Item(I).ObjectID)
        Next

        mzBuiltTypes = New ItemTypeCollection

        BuildAllPending()

    End Sub

    ''' <summary>
    ''' Builds the queued types parent-first. Each pass scans the queue and builds and removes any
    ''' type none of whose parents is queued. Every raw type naming the built type as a parent is
    ''' queued again so it is rebuilt on the new version. Types not ready are left for a later pass.
    ''' Example: queue [B, A] with A a parent of B: the first pass skips B and builds A, the second
    ''' builds B on built A. Parent links must not form a cycle, since types in a cycle never become
    ''' ready and the outer loop does not end.
    ''' </summary>
    Public Sub BuildAllPending()

        Dim I As Integer
        Dim lstrTypeID As String
        Dim lzRawType As ItemType
        ' Shared by every merge in this call, so a chain of parents such as "A-B" is merged once
        ' and reused by each child that starts with the same parents.
        Dim lzIntermediateBuildLookupTable As New KeyedCollection
        Dim lblnReadyForBuild As Boolean
        Dim lzParentTypes As KeyList
        Dim lstrParentID As String

        Do While mzPendingBuildList.Count > 0

            I = 0
            Do While I < mzPendingBuildList.Count

                lstrTypeID = mzPendingBuildList.Item(I)
                ' Every queued ID must have a raw definition.
                lzRawType = mzRawTypes.Item(lstrTypeID)

                lblnReadyForBuild = True
                lzParentTypes = lzRawType.GetParentTypeObjectIds
                For Each lstrParentID In lzParentTypes
                    If mzPendingBuildList.Contains(lstrParentID) Then
                        lblnReadyForBuild = False
                        Exit For
                    End If
                Next

                If lblnReadyForBuild Then
                    ' A type with no parents goes into the built set as its raw definition,
                    ' unmerged.
                    If lzParentTypes.Count = 0 Then
                        mzBuiltTypes.AddReplace(lzRawType)
                    Else
                        ' The child is combined with one type standing for all its parents, merged
                        ' in the order GetParentTypeObjectIds lists them.
                        mzBuiltTypes.AddReplace(New ItemType(GetBuiltParent(lzRawType, lzIntermediateBuildLookupTable), lzRawType))
                    End If

                    mzPendingBuildList.RemoveAt(I)

                    ' Requeues children whose built form rested on the old version of this type,
                    ' without adding a child twice. Since this type is no longer queued, such a
                    ' child can be built later in the same pass when the scan reaches it at the
                    ' end of the queue.
                    For Each lzRawCheck As ItemType In mzRawTypes
                        If lzRawCheck.GetParentTypeObjectIds.Contains(lzRawType.ObjectID) Then
                            If Not mzPendingBuildList.Contains(lzRawCheck.ObjectID) Then
                                mzPendingBuildList.Add(lzRawCheck.ObjectID)
                            End If
                        End If
                    Next

                Else
                    I += 1
                End If

            Loop

        Loop

    End Sub

    ''' <summary>
    ''' Merges all of the raw child's parents into one built type, using the table to reuse merges
    ''' shared with other children.
    ''' </summary>
    Public Function GetBuiltParent(ByVal rzRawChild As ItemType, ByVal rzIntermediateBuildLookupTable As KeyedCollection) As ItemType

        Return BuildMergedItemType(rzRawChild.GetParentTypeObjectIds, rzIntermediateBuildLookupTable)

    End Function

    ''' <summary>
    ''' Folds the listed parents left to right: the first built parent is merged with the second,
    ''' the result with the third, and so on. Each intermediate result is stored in the table under
    ''' the hyphen-joined IDs merged so far. Returns Nothing for no parents and the built parent
    ''' itself for one. Every parent must already be in the built set.
    ''' </summary>
    Public Function BuildMergedItemType(ByVal rzParentTypeObjectIDs As KeyList, ByVal rzIntermediateBuildLookupTable As KeyedCollection) As ItemType
        Dim lzParents As KeyList
        Dim lzGroupsOf2 As Strings
        Dim lzGroupsOf2PostDummy As Strings
        Dim I As Integer
        Dim lzResultType As ItemType
        Dim lstrTypeID As String
        Dim lzChildType As ItemType


        ' Without a table a fresh one is used, so nothing is shared with other calls; the caller's
        ' argument is untouched, since it is passed ByVal.
        If rzIntermediateBuildLookupTable Is Nothing Then
            rzIntermediateBuildLookupTable = New KeyedCollection
        End If

        If rzParentTypeObjectIDs Is Nothing OrElse rzParentTypeObjectIDs.Count = 0 Then
            Return Nothing
        End If

        If rzParentTypeObjectIDs.Count = 1 Then
            Return mzBuiltTypes.Item(rzParentTypeObjectIDs.Item(0))
        End If

        ' A new list is made from the caller's list through its string form, so adding the marker
        ' below leaves the caller's list as it was.
        lzParents = New KeyList(rzParentTypeObjectIDs.ToString)
        ' The extra entry makes lzParents one longer, so the loop below fills lzGroupsOf2 and
        ' lzGroupsOf2PostDummy to the same length; the marker only lands in the last slot of
        ' lzGroupsOf2PostDummy, which the merge loop never reads.
        lzParents.Add("DummyValueToMakeStringsMatch")

        lzGroupsOf2 = New Strings
        lzGroupsOf2PostDummy = New Strings

        lzGroupsOf2.Add(lzParents.Item(0))
        lzGroupsOf2PostDummy.Add(lzParents.Item(1))

        ' For parents [A, B, C] the list is [A, B, C, marker]; this gives lzGroupsOf2 = [A, A-B,
        ' A-B-C] as the key of each step and lzGroupsOf2PostDummy = [B, C, marker] as the parent
        ' merged in at each step.
        For I = 2 To lzParents.Count - 1
            lzGroupsOf2.Add(lzGroupsOf2.Item(I - 2) & "-" & lzGroupsOf2PostDummy.Item(I - 2))
            lzGroupsOf2PostDummy.Add(lzParents.Item(I))
        Next

        ' The first parent is the base every later parent is merged onto.
        lzResultType = mzBuiltTypes.Item(lzGroupsOf2.Item(0))

        ' Stops one short of the end, skipping the marker. For [A, B, C]: I=0 stores "A-B" from
        ' built A and built B, and I=1 stores "A-B-C" from that and built C.
        For I = 0 To lzGroupsOf2.Count - 2

            lstrTypeID = lzGroupsOf2.Item(I + 1)

            ' A key already in the table is reused rather than merged again, whether it was stored
            ' earlier in this call or for another child.
            If Not rzIntermediateBuildLookupTable.Exists(lstrTypeID) Then
                lzChildType = New ItemType(lzResultType, mzBuiltTypes.Item(lzGroupsOf2PostDummy.Item(I)))
                rzIntermediateBuildLookupTable.Add(lzChildType, lstrTypeID)
            End If

            ' Reads back through the table so reused and new entries are handled alike.
            lzResultType = CType(rzIntermediateBuildLookupTable.Item(lstrTypeID), ItemType)

        Next

        Return lzResultType

    End Function

    ''' <summary>
    ''' GetTypeDef returns raw definitions, while Item, the default property, returns built ones.
    ''' The two differ for any type with parents.
    ''' </summary>
    Public ReadOnly Property GetTypeDef(ByVal rintIndex As Integer) As ItemType
        Get
            Return mzRawTypes.Item(rintIndex)
        End Get
    End Property

    Public ReadOnly Property GetTypeDef(ByVal rstrObjID As String) As ItemType
        Get
            Return mzRawTypes.Item(rstrObjID)
        End Get
    End Property

    ''' <summary>
    ''' 1-based index into built types, the range the loops here use with Count.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As ItemType
        Get
            Return mzBuiltTypes.Item(rintIndex)
        End Get
    End Property

    ''' <summary>
    ''' Looks up the built type by ObjectID; a type queued but not yet built has no built entry, or
    ''' only an older one.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal rstrObjID As String) As ItemType
        Get
            Return mzBuiltTypes.Item(rstrObjID)
        End Get
    End Property

    ''' <summary>
    ''' Returns the collection itself; adding to it directly bypasses the pending queue.
    ''' </summary>
    Public ReadOnly Property BuiltItemTypes As ItemTypeCollection
        Get
            Return mzBuiltTypes
        End Get
    End Property

    ''' <summary>
    ''' Returns the collection itself; changes made through it are not queued for building, unlike
    ''' AddReplace.
    ''' </summary>
    Public ReadOnly Property RawItemTypes As ItemTypeCollection
        Get
            Return mzRawTypes
        End Get
    End Property

    ''' <summary>
    ''' Counts built types, the range Item(index) accepts; it can differ from the raw count while
    ''' builds are pending.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return mzBuiltTypes.Count
        End Get
    End Property

    ''' <summary>
    ''' Includes the type itself first.
    ''' </summary>
    Public Function GetAncestors(ByVal rstrTypeObjID As String) As KeyList

        Return GetAncestors(rstrTypeObjID, False)

    End Function

    ''' <summary>
    ''' Only the starting type is left out, since the recursive calls include their own type.
    ''' </summary>
    Public Function GetAncestorsExclusive(ByVal rstrTypeObjID As String) As KeyList

        Return GetAncestors(rstrTypeObjID, True)

    End Function

    ''' <summary>
    ''' Walks up from the built type depth-first: the type, then its container's ancestors, then
    ''' each supplemental type's ancestors in order. Example: X with container P and supplemental S,
    ''' P with container R, gives X, P, R, S. The ID is upper-cased before lookup, so it must not be
    ''' Nothing.
    ''' </summary>
    Private Function GetAncestors(ByVal rstrTypeObjID As String, ByVal rExcludeSelf As Boolean) As KeyList
        Dim lzResults As New KeyList
        Dim lzItemType As ItemType

        rstrTypeObjID = rstrTypeObjID.ToUpper

        If rstrTypeObjID = "" Then
            Return lzResults
        End If

        ' The type must be in the built set.
        lzItemType = Item(rstrTypeObjID)

        If Not rExcludeSelf Then
            lzResults.Add(lzItemType.ObjectID)
        End If

        If lzItemType.ContainerTypeObjId <> "" Then
            lzResults.Add(GetAncestors(lzItemType.ContainerTypeObjId))
        End If

        For Each lstrObjID As String In lzItemType.SupplementalTypesObjIds
            lzResults.Add(GetAncestors(lstrObjID))
        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' Union of the ancestor lists, each ID kept once, in first-met order.
    ''' </summary>
    Public Function GetAncestors(ByVal rzItemTypeIDs As KeyList) As KeyList
        Dim lzResults As New KeyList

        For Each lstrTypeID As String In rzItemTypeIDs
            lzResults.AddIfNotPresent(GetAncestors(lstrTypeID))
        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' Returns the nearest common ancestors: the IDs in every type's ancestor list (each list
    ''' including the type itself), minus any that is an ancestor of another. Example: X and Y both
    ''' with container P, P with container R: the shared IDs are [P, R]. R is an ancestor of P, so
    ''' the result is [P]. Order follows the first type's ancestor list; an empty input gives an
    ''' empty list.
    ''' </summary>
    Public Function GetAncestors_Common(ByVal rzTypeObjIDs As KeyList) As KeyList
        Dim lzCommonAncestors As KeyList
        Dim I As Integer
        Dim lstrObjID As String
        Dim X As Integer
        Dim lzTempAncestors As KeyList
        Dim lzResults As KeyList
        Dim lstrCandidate As String
        Dim lblnRemove As Boolean
        Dim Z As Integer

        If rzTypeObjIDs.Count = 0 Then
            Return New KeyList
        End If

        lzCommonAncestors = GetAncestors(rzTypeObjIDs.Item(0))

        For I = 1 To rzTypeObjIDs.Count - 1

            lstrObjID = rzTypeObjIDs.Item(I).ToUpper
            lzTempAncestors = GetAncestors(lstrObjID)

            ' Removing from the end backwards keeps the remaining indexes valid.
            For X = lzCommonAncestors.Count - 1 To 0 Step -1
                If Not lzTempAncestors.Contains(lzCommonAncestors.Item(X)) Then
                    lzCommonAncestors.RemoveAt(X)
                End If
            Next

        Next

        lzResults = New KeyList

        For X = 0 To lzCommonAncestors.Count - 1
            lstrCandidate = lzCommonAncestors.Item(X)
            lblnRemove = False
            For Z = 0 To lzCommonAncestors.Count - 1
                ' Skips the candidate itself and any duplicate of it, which would otherwise count
                ' as its own descendant since ancestor lists include the type itself.
                If X <> Z AndAlso lzCommonAncestors.Item(Z) <> lstrCandidate Then
                    If GetAncestors(lzCommonAncestors.Item(Z)).Contains(lstrCandidate) Then
                        lblnRemove = True
                        Exit For
                    End If
                End If
            Next
            ' Guards against the same ID listed twice in the intersection.
            If Not lblnRemove AndAlso Not lzResults.Contains(lstrCandidate) Then
                lzResults.Add(lstrCandidate)
            End If
        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' Returns the first nearest common ancestor that itself descends from TYP:$ROOT. Returns
    ''' an empty string when there is none.
    ''' </summary>
    Public Function GetAncestorID_Common_RootInheritor(ByVal rstrTypeObjIDs As KeyList) As String
        Dim lzCommonAncestors As KeyList
        Dim X As Integer

        lzCommonAncestors = GetAncestors_Common(rstrTypeObjIDs)

        If lzCommonAncestors.Count = 0 Then
            Return ""
        End If

        ' Keeps only common ancestors with TYP:$ROOT among their ancestors, which includes
        ' TYP:$ROOT itself; order is kept, so the survivor returned is the one earliest in the
        ' first type's ancestor order.
        For X = lzCommonAncestors.Count - 1 To 0 Step -1
            If Not GetAncestors(lzCommonAncestors.Item(X)).Contains("TYP:$ROOT") Then
                lzCommonAncestors.RemoveAt(X)
            End If
        Next

        If lzCommonAncestors.Count = 0 Then
            Return ""
        End If

        Return lzCommonAncestors.Item(0)

    End Function

    ''' <summary>
    ''' Union of descendants, each ID kept once.
    ''' </summary>
    Public Function GetDescendents(ByVal rzItemTypeIDs As KeyList) As KeyList
        Dim lzResults As New KeyList

        For Each lstrTypeID As String In rzItemTypeIDs
            lzResults.AddIfNotPresent(GetDescendents(lstrTypeID))
        Next

        Return lzResults

    End Function

    Public Function GetDescendents(ByVal rstrTypeObjID As String) As KeyList

        Return GetDescendents(rstrTypeObjID, False)

    End Function

    Public Function GetDescendentsExclusive(ByVal rstrTypeObjID As String) As KeyList

        Return GetDescendents(rstrTypeObjID, True)

    End Function

    ''' <summary>
    ''' Scans every built type for those whose container is this ID or whose supplemental list
    ''' contains it, and recurses into each, so the work grows with both the number of types and the
    ''' depth. The ID is upper-cased and compared exactly, and the type itself comes first unless
    ''' excluded.
    ''' </summary>
    Private Function GetDescendents(ByVal rstrTypeObjID As String, ByVal rExcludeSelf As Boolean) As KeyList
        Dim I As Integer
        Dim lzResults As New KeyList
        Dim lzItemType As ItemType

        rstrTypeObjID = rstrTypeObjID.ToUpper

        If rstrTypeObjID = "" Then
            Return lzResults
        End If

        If Not rExcludeSelf Then
            lzResults.Add(rstrTypeObjID)
        End If

        For I = 1 To mzBuiltTypes.Count
            lzItemType = mzBuiltTypes.Item(I)
            If lzItemType.ContainerTypeObjId = rstrTypeObjID OrElse lzItemType.SupplementalTypesObjIds.Contains(rstrTypeObjID) Then
                lzResults.Add(GetDescendents(lzItemType.ObjectID))
            End If
        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' Ancestors include the type itself, so TYP:$NONVER itself also counts.
    ''' </summary>
    Public Function IsNONVERInheritor(ByVal rstrTypeObjID As String) As Boolean

        Return GetAncestors(rstrTypeObjID).Contains("TYP:$NONVER")

    End Function

    Public Function IsVERInheritor(ByVal rstrTypeObjID As String) As Boolean

        Return GetAncestors(rstrTypeObjID).Contains("TYP:$VER")

    End Function

    ''' <summary>
    ''' Both TYP:$NONVER and TYP:$VER must be built; the merged result is returned without being
    ''' stored.
    ''' </summary>
    Public Function CreateMergedROOT_NONVER_VER() As ItemType

        Return New ItemType(Item("TYP:$NONVER"), Me.Item("TYP:$VER"))

    End Function

    Public Function GetItemTypeUsingFieldDefId(ByVal rstrFieldDefID As String, ByVal rzExcludeItemTypeIDs As KeyList) As ItemType

        Return GetItemTypeUsingFieldDefId(rstrFieldDefID, rzExcludeItemTypeIDs, True)

    End Function

    Public Function GetItemTypeVersionUsingFieldDefId(ByVal rstrFieldDefID As String, ByVal rzExcludeItemTypeIDs As KeyList) As ItemType

        Return GetItemTypeUsingFieldDefId(rstrFieldDefID, rzExcludeItemTypeIDs, False)

    End Function

    ''' <summary>
    ''' Returns the first built type, in collection order, with a field of exactly this ID among its
    ''' item fields, or its version fields when rblnLookAtItems is False. Types in the exclusion
    ''' list are skipped, and Nothing means no match.
    ''' </summary>
    Private Function GetItemTypeUsingFieldDefId(ByVal rstrFieldDefID As String, ByVal rzExcludeItemTypeIDs As KeyList, ByVal rblnLookAtItems As Boolean) As ItemType
        Dim I As Integer
        Dim lzItemType As ItemType
        Dim lzFieldDefs As FieldDefCollection
        Dim lzFieldDef As FieldDef

        For I = 1 To Count
            lzItemType = Me.Item(I)
            If rzExcludeItemTypeIDs Is Nothing OrElse Not rzExcludeItemTypeIDs.Contains(lzItemType.ObjectID) Then
                If rblnLookAtItems Then
                    lzFieldDefs = lzItemType.CIFields
                Else
                    lzFieldDefs = lzItemType.CIVFields
                End If
                For Each lzFieldDef In lzFieldDefs
                    If lzFieldDef.ID = rstrFieldDefID Then
                        Return lzItemType
                    End If
                Next
            End If
        Next

        Return Nothing

    End Function

    Public Function GetItemTypeUsingSectionId(ByVal rstrSectionID As String, ByVal rzExcludeItemTypeIDs As KeyList) As ItemType

        Return GetItemTypeUsingSectionId(rstrSectionID, rzExcludeItemTypeIDs, True)

    End Function

    Public Function GetItemTypeVersionUsingSectionId(ByVal rstrSectionID As String, ByVal rzExcludeItemTypeIDs As KeyList) As ItemType

        Return GetItemTypeUsingSectionId(rstrSectionID, rzExcludeItemTypeIDs, False)

    End Function

    ''' <summary>
    ''' Same search over sections. IDs starting with TAB:$ return Nothing at once. With a Nothing
    ''' exclusion list every built type is searched. With a list, even an empty one, types whose own
    ''' ID starts with TYP:$ are skipped as well.
    ''' </summary>
    Private Function GetItemTypeUsingSectionId(ByVal rstrSectionID As String, ByVal rzExcludeItemTypeIDs As KeyList, ByVal rblnLookAtItems As Boolean) As ItemType
        Dim I As Integer
        Dim lzItemType As ItemType
        Dim lzSections As FormSectionCollection
        Dim lzSection As FormSection

        If rstrSectionID.StartsWith("TAB:$") Then
            Return Nothing
        End If

        For I = 1 To Count
            lzItemType = Me.Item(I)
            If rzExcludeItemTypeIDs Is Nothing OrElse (Not rzExcludeItemTypeIDs.Contains(lzItemType.ObjectID) AndAlso Not lzItemType.ObjectID.StartsWith("TYP:$")) Then
                If rblnLookAtItems Then
                    lzSections = lzItemType.CISections
                Else
                    lzSections = lzItemType.CIVSections
                End If
                For Each lzSection In lzSections
                    If lzSection.ID = rstrSectionID Then
                        Return lzItemType
                    End If
                Next
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Looks each ID up in the chosen set, in the order given; every ID must exist there.
    ''' </summary>
    Public Function GetItemTypesFromItemTypeIDs(ByVal rzItemTypeIDs As KeyList, ByVal reRawOrBuild As eRawOrBuilt) As ItemTypeCollection
        Dim lzResults As New ItemTypeCollection

        For Each lstrTypeID As String In rzItemTypeIDs

            Select Case reRawOrBuild
                Case eRawOrBuilt.Raw
                    lzResults.Add(Me.mzRawTypes.Item(lstrTypeID))
                Case eRawOrBuilt.Built
                    lzResults.Add(Me.mzBuiltTypes.Item(lstrTypeID))
            End Select

        Next

        Return lzResults

    End Function

    Public Function GetItemTypesFromItemTypeIDs(ByVal rzItemTypeIDs As KeyList) As ItemTypeCollection
        Return GetItemTypesFromItemTypeIDs(rzItemTypeIDs, eRawOrBuilt.Built)
    End Function

    ''' <summary>
    ''' Appends the item and version fields of each listed type with Add, doing no de-duplication of
    ''' its own.
    ''' </summary>
    Public Function GetFieldDefsFromItemTypeIDs(ByVal rzItemTypeIDs As KeyList, ByVal reRawOrBuilt As eRawOrBuilt) As ItemAndVersionFieldDefs
        Dim lzResults As New ItemAndVersionFieldDefs

        For Each lzItemType As ItemType In GetItemTypesFromItemTypeIDs(rzItemTypeIDs, reRawOrBuilt)
            For Each lzFieldDef As FieldDef In lzItemType.CIFields
                lzResults.ItemFieldDefs.Add(lzFieldDef)
            Next
            For Each lzFieldDef As FieldDef In lzItemType.CIVFields
                lzResults.VersionFieldDefs.Add(lzFieldDef)
            Next
        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' Scans every built type and collects item and version fields of the given type with
    ''' AddReplace, so a field met in several types replaces its earlier entry rather than adding a
    ''' second.
    ''' </summary>
    Public Function GetFieldDefsOfFieldType(ByVal reFieldType As FieldDef.FieldType) As ItemAndVersionFieldDefs
        Dim lzItemType As ItemType
        Dim lzFieldDef As FieldDef
        Dim lzResults As New ItemAndVersionFieldDefs With {.ItemFieldDefs = New FieldDefCollection, .VersionFieldDefs = New FieldDefCollection}

        For I = 1 To Me.Count
            lzItemType = Me.Item(I)
            For Each lzFieldDef In lzItemType.CIFields
                If lzFieldDef.Type = reFieldType Then
                    lzResults.ItemFieldDefs.AddReplace(lzFieldDef)
                End If
            Next
            For Each lzFieldDef In lzItemType.CIVFields
                If lzFieldDef.Type = reFieldType Then
                    lzResults.VersionFieldDefs.AddReplace(lzFieldDef)
                End If
            Next
        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' A type counts when its lifecycle exists in the cache and reports at least one change-agent
    ''' status; types with no lifecycle, or one missing from the cache, are left out. The
    ''' change-agent flag in GetItemTypesByCategory applies the same test.
    ''' </summary>
    Public Function GetItemTypesUsableAsChangeAgent(ByVal rzCache As CacheBase) As ItemTypeCollection
        Dim lzResults As New ItemTypeCollection

        For Each lzItemType As ItemType In Me.BuiltItemTypes
            If rzCache.LifeCycles.Exists(lzItemType.LifeCycleObjectId) Then
                If rzCache.LifeCycles.Item(lzItemType.LifeCycleObjectId).GetChangeAgentStatuses(rzCache).Count > 0 Then
                    lzResults.Add(lzItemType)
                End If
            End If
        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' Gathers the status IDs of each listed type's lifecycle, each kept once, then resolves them
    ''' through the cache; every ID must be a built type.
    ''' </summary>
    Public Function GetStatuses(ByVal rzItemTypeIDs As KeyList, ByVal rzCache As CacheBase) As StatusCollection
        Dim lzIDs As New KeyList
        Dim lzItemType As ItemType

        For Each lstrTypeObjID As String In rzItemTypeIDs
            lzItemType = Me.Item(lstrTypeObjID)
            lzIDs.AddIfNotPresent(lzItemType.GetStatusesInLifecycle(rzCache).StatusIDs)
        Next

        Return rzCache.Statuses.GetStatusesFromStatusIDs(lzIDs)

    End Function

    ''' <summary>
    ''' The string is turned into a list by New KeyList before the list overload runs.
    ''' </summary>
    Public Function GetStatuses_FinalState(ByVal rzItemTypeIDs As String, ByVal rzCache As CacheBase, ByVal rblnIsFinal As Boolean) As StatusCollection

        Return GetStatuses_FinalState(New KeyList(rzItemTypeIDs), rzCache, rblnIsFinal)

    End Function

    Public Function GetStatuses_FinalState(ByVal rzItemTypeIDs As KeyList, ByVal rzCache As CacheBase, ByVal rblnIsFinal As Boolean) As StatusCollection

        Return rzCache.Statuses.GetStatusesFromStatusIDs(GetStatusIDs_FinalState(rzItemTypeIDs, rzCache, rblnIsFinal))

    End Function

    Public Function GetStatusIDs_FinalState(ByVal rzItemTypeIDs As String, ByVal rzCache As CacheBase, ByVal rblnIsFinal As Boolean) As KeyList

        Return GetStatusIDs_FinalState(New KeyList(rzItemTypeIDs), rzCache, rblnIsFinal)

    End Function

    ''' <summary>
    ''' For each type, narrows its lifecycle statuses to those whose final state matches rblnIsFinal
    ''' and merges their IDs, each kept once.
    ''' </summary>
    Public Function GetStatusIDs_FinalState(ByVal rzItemTypeIDs As KeyList, ByVal rzCache As CacheBase, ByVal rblnIsFinal As Boolean) As KeyList
        Dim lzIDs As New KeyList
        Dim lzItemType As ItemType

        For Each lstrTypeObjID As String In rzItemTypeIDs
            lzItemType = Me.Item(lstrTypeObjID)
            lzIDs.AddIfNotPresent(lzItemType.GetStatusesInLifecycle(rzCache).GetAllStatuses_FinalState(rblnIsFinal).StatusIDs)
        Next

        Return lzIDs

    End Function

    ''' <summary>
    ''' Keeps a built type only if three tests pass: versionability, category and, when asked,
    ''' change-agent use. Excluded IDs are skipped; Nothing excludes none.
    ''' </summary>
    Public Function GetItemTypesByCategory(ByVal reItemTypeCategory As ItemTypeCategoryFlags, ByVal rzItemTypeIDsToExclude As KeyList, ByVal rzCache As CacheBase) As ItemTypeCollection
        Dim lzResults As New ItemTypeCollection

        If rzItemTypeIDsToExclude Is Nothing Then
            rzItemTypeIDsToExclude = New KeyList
        End If

        For Each lzItemType As ItemType In mzBuiltTypes
            If Not rzItemTypeIDsToExclude.Contains(lzItemType.ObjectID) Then
                ' A versionable type needs bit 8 and any other needs bit 16; a flag value with
                ' neither, such as RootBased (3), returns an empty collection.
                If (lzItemType.IsVersionable AndAlso (reItemTypeCategory And ItemTypeCategoryFlags.Versionable) = ItemTypeCategoryFlags.Versionable) OrElse (Not lzItemType.IsVersionable AndAlso (reItemTypeCategory And ItemTypeCategoryFlags.NonVersionable) = ItemTypeCategoryFlags.NonVersionable) Then
                    ' AndAlso binds before OrElse, so a non-supplemental type passes on bit 1 if
                    ' creatable or bit 2 if not, and a supplemental type passes only on bit 4.
                    ' Example: AllCreatable (25) accepts a creatable versionable type but no
                    ' supplemental one.
                    If (lzItemType.Category <> ItemType.CategoryType.Supplemental AndAlso (lzItemType.IsCreatable AndAlso (reItemTypeCategory And ItemTypeCategoryFlags.RootBasedCreatable) = ItemTypeCategoryFlags.RootBasedCreatable OrElse Not lzItemType.IsCreatable AndAlso (reItemTypeCategory And ItemTypeCategoryFlags.RootBasedNotCreatable) = ItemTypeCategoryFlags.RootBasedNotCreatable)) OrElse (lzItemType.Category = ItemType.CategoryType.Supplemental AndAlso (reItemTypeCategory And ItemTypeCategoryFlags.Abstract) = ItemTypeCategoryFlags.Abstract) Then
                        ' OrElse means the cache is read only when bit 32 is set, so rzCache may
                        ' be Nothing otherwise.
                        If (reItemTypeCategory And ItemTypeCategoryFlags.OnlyIncludeThoseUsableAsChangeAgent) <> ItemTypeCategoryFlags.OnlyIncludeThoseUsableAsChangeAgent OrElse (rzCache.LifeCycles.Exists(lzItemType.LifeCycleObjectId) AndAlso rzCache.LifeCycles.Item(lzItemType.LifeCycleObjectId).GetChangeAgentStatuses(rzCache).Count <> 0) Then
                            lzResults.Add(lzItemType)
                        End If
                    End If
                End If
            End If
        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' For each listed built type, in order, appends its fields for the given object kind and
    ''' merges its sections and display items. A non-supplemental type replaces any entry with the
    ''' same ID, while a supplemental type only adds IDs not yet present. So a non-supplemental
    ''' definition wins over a supplemental one in either order, the later of two non-supplemental
    ''' ones wins, and the first of two supplemental ones wins.
    ''' </summary>
    Public Function GetFieldsSectionsDisplayItems(ByVal rzItemTypeList As KeyList, ByVal reItemObjectType As CIObject.CIObjectType) As FieldsSectionsDisplayItems
        Dim lzResults As New FieldsSectionsDisplayItems
        Dim lzFieldDefs As FieldDefCollection
        Dim lzFormSections As FormSectionCollection
        Dim lzFormDisplayItems As FormDisplayItemCollection
        Dim lblnIsNotSupplemental As Boolean

        For Each lstrTYP_ObjID As String In rzItemTypeList

            lzFieldDefs = Me.Item(lstrTYP_ObjID).GetFields(reItemObjectType)
            lzFormSections = Me.Item(lstrTYP_ObjID).GetSections(reItemObjectType)
            lzFormDisplayItems = Me.Item(lstrTYP_ObjID).GetDisplayItems(reItemObjectType)
            lblnIsNotSupplemental = Me.Item(lstrTYP_ObjID).Category <> ItemType.CategoryType.Supplemental

            For Each lzFieldDef As FieldDef In lzFieldDefs
                lzResults.FieldDefs.Add(lzFieldDef)
            Next

            For Each lzFormSection As FormSection In lzFormSections
                If lblnIsNotSupplemental Then
                    lzResults.Sections.AddReplace(lzFormSection)
                Else
                    If Not lzResults.Sections.Exists(lzFormSection.ID) Then
                        lzResults.Sections.Add(lzFormSection)
                    End If
                End If
            Next

            For Each lzFormDisplayItem As FormDisplayItem In lzFormDisplayItems
                If lblnIsNotSupplemental Then
                    lzResults.DisplayItems.AddReplace(lzFormDisplayItem)
                Else
                    If Not lzResults.DisplayItems.Exists(lzFormDisplayItem.ObjectID) Then
                        lzResults.DisplayItems.Add(lzFormDisplayItem)
                    End If
                End If
            Next

        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' Builds the full category list and then checks membership, with the same cache rule as
    ''' GetItemTypesByCategory.
    ''' </summary>
    Public Function IsItemTypeOfCategory(ByVal rzCache As CacheBase, ByVal reItemTypeCategory As ItemTypeCategoryFlags, ByVal rzItemTypeIDToTest As String) As Boolean

        Return GetItemTypesByCategory(reItemTypeCategory, Nothing, rzCache).Exists(rzItemTypeIDToTest)

    End Function

    ''' <summary>
    ''' Exact match on the lifecycle ID, over built types.
    ''' </summary>
    Public Function GetItemTypesUsingLifeCycle(ByVal rstrLifeCycleID As String) As ItemTypeCollection
        Dim lzResults As New ItemTypeCollection
        Dim I As Integer
        Dim lzItemType As ItemType

        For I = 1 To mzBuiltTypes.Count
            lzItemType = mzBuiltTypes.Item(I)
            If lzItemType.LifeCycleObjectId = rstrLifeCycleID Then
                lzResults.Add(lzItemType)
            End If
        Next

        Return lzResults

    End Function

    Public Function GetItemTypesUsingLifeCycles(ByVal rzLifeCycleIdList As KeyList) As ItemTypeCollection
        Dim lzResults As New ItemTypeCollection
        Dim I As Integer
        Dim lzItemType As ItemType

        For I = 1 To mzBuiltTypes.Count
            lzItemType = mzBuiltTypes.Item(I)
            If rzLifeCycleIdList.Contains(lzItemType.LifeCycleObjectId) Then
                lzResults.Add(lzItemType)
            End If
        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' An empty exclusion list, so every built type counts.
    ''' </summary>
    Public Function GetFormSections_All() As ItemAndVersionSectionIds

        Return GetFormSections_All(New KeyList)

    End Function

    ''' <summary>
    ''' Union of section ID keys across built types, each kept once, with item and version sections
    ''' kept apart.
    ''' </summary>
    Public Function GetFormSections_All(ByVal rzExcludeItemTypeIDs As KeyList) As ItemAndVersionSectionIds
        Dim lzResult As New ItemAndVersionSectionIds
        Dim lzItemType As ItemType

        For I = 1 To mzBuiltTypes.Count

            lzItemType = mzBuiltTypes.Item(I)

            If rzExcludeItemTypeIDs Is Nothing OrElse Not rzExcludeItemTypeIDs.Contains(lzItemType.ObjectID) Then
                lzResult.ItemSectionIds.AddIfNotPresent(lzItemType.CISections.KeyList)
                lzResult.VersionSectionIds.AddIfNotPresent(lzItemType.CIVSections.KeyList)
            End If

        Next

        Return lzResult

    End Function

    ''' <summary>
    ''' Keys of the built set, not the raw one.
    ''' </summary>
    Public Function KeyList() As KeyList
        Return mzBuiltTypes.KeyList
    End Function

    ''' <summary>
    ''' Built types whose item sections contain the ID, minus exclusions; unlike
    ''' GetItemTypeUsingSectionId, TAB:$ sections and TYP:$ types get no special handling.
    ''' </summary>
    Public Function GetItemTypesWithCiSectionId(ByVal rstrSectionID As String, ByVal rzExcludeItemTypeIDs As KeyList) As ItemTypeCollection
        Dim lzResults As New ItemTypeCollection
        Dim lzItemType As ItemType

        For I = 1 To mzBuiltTypes.Count
            lzItemType = mzBuiltTypes.Item(I)
            If rzExcludeItemTypeIDs Is Nothing OrElse Not rzExcludeItemTypeIDs.Contains(lzItemType.ObjectID) Then
                If lzItemType.CISections.Exists(rstrSectionID) Then
                    lzResults.AddReplace(lzItemType)
                End If
            End If
        Next

        Return lzResults

    End Function

    Public Function GetItemTypesWithCivSectionId(ByVal rstrSectionID As String, ByVal rzExcludeItemTypeIDs As KeyList) As ItemTypeCollection
        Dim lzResults As New ItemTypeCollection
        Dim lzItemType As ItemType

        For I = 1 To mzBuiltTypes.Count
            lzItemType = mzBuiltTypes.Item(I)
            If rzExcludeItemTypeIDs Is Nothing OrElse Not rzExcludeItemTypeIDs.Contains(lzItemType.ObjectID) Then
                If lzItemType.CIVSections.Exists(rstrSectionID) Then
                    lzResults.AddReplace(lzItemType)
                End If
            End If
        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' Reads raw definitions, so it sees the reason types listed on each type's own definition and
    ''' includes types not yet built.
    ''' </summary>
    Public Function GetItemTypesUsingItemTypeAsReason(ByVal rstrItemTypeID As String) As ItemTypeCollection
        Dim lzResults As New ItemTypeCollection

        For Each lzItemType As ItemType In mzRawTypes
            If lzItemType.ReasonTypeObjectIDs.Contains(rstrItemTypeID) Then
                lzResults.Add(lzItemType)
            End If
        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' Each matching built type is added once.
    ''' </summary>
    Public Function GetItemTypesWithDisplayItemsUsingValidLink(ByVal rstrValidLinkID As String) As ItemTypeCollection
        Dim lzResults As New ItemTypeCollection
        Dim lzItemType As ItemType

        For I = 1 To mzBuiltTypes.Count
            lzItemType = mzBuiltTypes.Item(I)
            If lzItemType.GetDisplayItemValidLinkIDs.Contains(rstrValidLinkID) Then
                If Not lzResults.Exists(lzItemType.ObjectID) Then
                    lzResults.Add(lzItemType)
                End If
            End If
        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' Names in the order given; each ID must be built.
    ''' </summary>
    Public Function GetItemTypeNames(ByVal rzItemTypeIDs As KeyList) As Strings
        Dim lzResults As New Strings

        For Each lstrTypeID As String In rzItemTypeIDs

            With Item(lstrTypeID)

                lzResults.Add(.Name)

            End With

        Next

        Return lzResults

    End Function

    ''' <summary>
    ''' An ObjectID starting with "CIV" selects version display items; any other, including one
    ''' starting with "CIS", selects item ones.
    ''' </summary>
    Public Function GetTYP_VLK_Pairs_WithControlFormatSetting(ByVal rstrCIObjId As String, ByVal reOption As FormDisplayItem.ControlFormatSettings_ValidLink) As KeyList
        Dim lenCIorCIV As ge_BasicObjectType = ge_BasicObjectType.CI

        If rstrCIObjId.StartsWith("CIV") Then
            lenCIorCIV = ge_BasicObjectType.CIV
        End If

        Return GetTYP_VLK_Pairs_WithControlFormatSetting(lenCIorCIV, reOption)

    End Function

    ''' <summary>
    ''' Only creatable built types contribute; their pairs are appended in collection order.
    ''' </summary>
    Public Function GetTYP_VLK_Pairs_WithControlFormatSetting(ByVal reCIorCIV As ge_BasicObjectType, ByVal reOption As FormDisplayItem.ControlFormatSettings_ValidLink) As KeyList
        Dim lzResults As New KeyList

        For Each lzType As ItemType In Me.mzBuiltTypes
            If lzType.IsCreatable Then
                lzResults.Add(lzType.GetTYP_VLK_Pairs_WithControlFormatSetting(reCIorCIV, reOption))
            End If
        Next

        Return lzResults

    End Function


    ''' <summary>
    ''' Validates each type with its own message set, then writes those messages to rzErr against
    ''' the built type of the same ID.
    ''' </summary>
    Public Shared Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzUser As User, ByVal rzItemTypes As ItemTypes, ByVal rzItemTypeIDs As KeyList, ByVal rzErr As ErrorInfo)
        Dim lzMsgs As CacheValidationMessages
        For Each lstrTypeID As String In rzItemTypeIDs
            lzMsgs = New CacheValidationMessages(rzUser)
            CacheValidation(rzCache, rzItemTypes, lstrTypeID, lzMsgs)
            lzMsgs.WriteToErrorInfo(rzItemTypes.Item(lstrTypeID), rzErr)
        Next
    End Sub

    Public Shared Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzItemTypes As ItemTypes, ByVal rstrItemTypeID As String, ByVal rzCacheMsgs As CacheValidationMessages)

        ' Validation runs on the raw definition, given the whole set so it can look up other
        ' types.
        rzItemTypes.RawItemTypes(rstrItemTypeID).CacheValidation(rzCache, rzItemTypes, rzCacheMsgs)

    End Sub

    ''' <summary>
    ''' The item tables of an extract database: one per creatable item type and kind of item, keyed
    ''' by the type's ObjectID, "_" and the prefix of its items' ObjectIDs ("CI" for a
    ''' non-versionable type, "CIS" and "CIV" for a versionable one) and named from rstrTablePrefix,
    ''' the type's ObjectID and that prefix. Each field has a column keyed by its ID and named from
    ''' it without "FLD:" and the system marker, so FLD:A$CIOBJID gives CIOBJID. Version tables also
    ''' get the stem's ID, name, bucket and item type.
    ''' </summary>
    Public Function GetDBSchemaForExtractedDB(ByVal rzDBInfo As DbInfo, ByVal rstrTablePrefix As String) As DBSchema
        Dim lzDBSchema As New DBSchema(New SchemaLevel("0.0.0"))
        ' Only creatable types get tables; versionable ones get a CIS table from item fields and a
        ' CIV table from version fields.
        For Each lzType As ItemType In Me.mzBuiltTypes
            If lzType.IsCreatable Then
                If lzType.IsVersionable Then
                    lzDBSchema.Tables.Add(GetDBTableForExtractedDB(lzType, "CIS", lzType.CIFields, rstrTablePrefix), lzType.ObjectID & "_CIS")
                    Dim lzTable As DBTable = GetDBTableForExtractedDB(lzType, "CIV", lzType.CIVFields, rstrTablePrefix)
                    ' Columns are added only when no field already supplies the key; the name
                    ' drops "FLD:A$", so FLD:A$CIVCIID gives CIVCIID, while the stem keys are used
                    ' as names unchanged.
                    For Each lstrColumn As String In New String() {"FLD:A$CIVCIID", "Stem_Name", "Stem_Bucket", "Stem_ItemType"}
                        If Not lzTable.Columns.Exists(lstrColumn) Then lzTable.Columns.Add(New DBColumn(lstrColumn.Replace("FLD:A$", ""), DBDataType.String, True, 255), lstrColumn)
                    Next
                    lzDBSchema.Tables.Add(lzTable, lzType.ObjectID & "_CIV")
                Else
                    lzDBSchema.Tables.Add(GetDBTableForExtractedDB(lzType, "CI", lzType.CIFields, rstrTablePrefix), lzType.ObjectID & "_CI")
                End If
            End If
        Next
        Return lzDBSchema
    End Function

    Private Shared Function GetDBTableForExtractedDB(ByVal rzItemType As ItemType, ByVal rstrItemPrefix As String, ByVal rzFieldDefs As FieldDefCollection, ByVal rstrTablePrefix As String) As DBTable
        ' The table key equals the key it is stored under in the schema.
        Dim lzTable As New DBTable((rstrTablePrefix & rzItemType.ObjectID & "_" & rstrItemPrefix).ToValidSqlObjectName)
        lzTable.Key = rzItemType.ObjectID & "_" & rstrItemPrefix
        For Each lzFieldDef As FieldDef In rzFieldDefs
            ' The name is the text after the first "$", or after the four-character prefix when
            ' there is none: FLD:X$TITLE gives TITLE, and FLD:NAME gives NAME since IndexOf
            ' returns -1 and Math.Max picks 4. Each column starts as a 255-character string, and
            ' only FLD:A$CIOBJID gets False as the third argument.
            Dim lzColumn As New DBColumn(lzFieldDef.ID.Substring(Math.Max(4, lzFieldDef.ID.IndexOf("$"c) + 1)).ToValidSqlObjectName, DBDataType.String, lzFieldDef.ID <> "FLD:A$CIOBJID", 255)
            ' Values are written as FieldDef.GetDBStringFormatFromFieldType renders them.
            Select Case lzFieldDef.Type
                ' A positive TextLength replaces the default 255; field types not listed below
                ' keep the 255-character string column.
                Case FieldDef.FieldType.Alphanumeric, FieldDef.FieldType.SelectionListRestricted, FieldDef.FieldType.SelectionListUnrestricted
                    If lzFieldDef.TextLength > 0 Then lzColumn.TextLength = lzFieldDef.TextLength
                Case FieldDef.FieldType.Text, FieldDef.FieldType.History, FieldDef.FieldType.Attachments
                    lzColumn.DataType = DBDataType.Text
                Case FieldDef.FieldType.Integer, FieldDef.FieldType.Hexadecimal
                    lzColumn.DataType = DBDataType.Integer64
                Case FieldDef.FieldType.Float
                    lzColumn.DataType = DBDataType.Float
                Case FieldDef.FieldType.Date
                    lzColumn.DataType = DBDataType.Date
                Case FieldDef.FieldType.DateTime
                    lzColumn.DataType = DBDataType.DateTime
                Case FieldDef.FieldType.YesNo
                    lzColumn.DataType = DBDataType.Logical
            End Select
            lzTable.Columns.Add(lzColumn, lzFieldDef.ID)
        Next
        ' Indexes the item ObjectID column, addressed by its field-ID key rather than its column
        ' name.
        lzTable.AddIndexForColumn("FLD:A$CIOBJID", True, False, False, False)
        Return lzTable
    End Function


End Class
