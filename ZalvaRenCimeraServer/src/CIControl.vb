' Reads one CI, CIV or CI stem by ID, either for display or for editing, and can also load the
' items reached through its link sets. Both read paths build a CIQuery from the form of the ID,
' run Query, and require the results to hold that ID. The update path then runs its steps in a
' fixed order. It collects group and user fields, gets the update access and item resource name,
' and pads fields from the item type. It then applies field-level security and, only at
' eFullLinks, link-set security and linked-item reading. GetLinkedItems gathers target IDs from
' the flagged link sets and hands them to GetItems, which reads them in one in-list query. Return
' codes above 4 stop each chain and are passed back, and problems are recorded on the shared
' ErrorInfo.
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Utility


Partial Public Class CIControl

    ''' <summary>
    ''' Reads one item for display with no field or link-set access checks, then reads its linked
    ''' items. Returns 0 on success. Otherwise it returns the code from Query or GetLinkedItems when
    ''' that code is above 4, or the code AddError returns.
    ''' </summary>
    Public Shared Function GetReadOnlyCI(ByVal rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes, _
            ByRef rzDBAccessor As DBAccessor, _
            ByVal rstrCIObjID As String, _
            ByVal reRequiredCIDetail As ge_CIDetail, _
            ByRef rzCI As CIObject, _
            ByRef rzObjectBucket As LiveObjects, _
            ByVal rblnLinkedItemsRequired As Boolean, _
            ByVal rzTYP_VLP_PairsWithDisplayLinkedItemsSetTrue As KeyList, _
            ByVal rblnIgnoreLinkedItemsInFinalState As Boolean, _
            ByVal rzTYP_VLK_PairsIgnoreLinkedItemsFinalState As KeyList, _
            ByRef rzLinkedItems As LiveObjects, _
            ByRef rzErr As ErrorInfo) As Integer

        Try
            Dim lzCIQuery As CIQuery = Nothing
            Dim lzCondition As QueryCondition

            ' IndexOf > 0 needs a colon after at least one character. For example, "CIV:123" has
            ' the prefix "CIV" and is matched on A$CIOBJID as a version. "123", or a string that
            ' starts with a colon, falls to the A$CIUID branch.
            If rstrCIObjID.IndexOf(":") > 0 Then

                lzCondition = New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.eqEqual, rstrCIObjID)

                Select Case rstrCIObjID.Split(":")(0)
                    Case "CIV"
                        ' For a version, CI detail is NoData. The requested level applies to the
                        ' version itself, and its stem is read at Primary.
                        lzCIQuery = New CIQuery( _
                                CIObject.CIObjectType.CIV, _
                                ge_CIDetail.NoData, _
                                reRequiredCIDetail, _
                                ge_CIDetail.Primary, _
                                lzCondition, _
                                False, _
                                rblnIgnoreLinkedItemsInFinalState, _
                                rzTYP_VLK_PairsIgnoreLinkedItemsFinalState, _
                                False)
                    Case "CI"
                        ' A CI or a stem is read at the requested level, with no version or stem
                        ' detail.
                        lzCIQuery = New CIQuery( _
                                CIObject.CIObjectType.CI, _
                                reRequiredCIDetail, _
                                ge_CIDetail.NoData, _
                                ge_CIDetail.NoData, _
                                lzCondition, _
                                False, _
                                rblnIgnoreLinkedItemsInFinalState, _
                                rzTYP_VLK_PairsIgnoreLinkedItemsFinalState, _
                                False)
                    Case "CIS"
                        lzCIQuery = New CIQuery( _
                                CIObject.CIObjectType.CIStem, _
                                reRequiredCIDetail, _
                                ge_CIDetail.NoData, _
                                ge_CIDetail.NoData, _
                                lzCondition, _
                                False, _
                                rblnIgnoreLinkedItemsInFinalState, _
                                rzTYP_VLK_PairsIgnoreLinkedItemsFinalState, _
                                False)
                End Select
            Else
                ' An ID without a prefix is matched as a plain CI on A$CIUID.
                lzCondition = New QueryCondition("FLD:A$CIUID", QueryCondition.QueryOperator.eqEqual, rstrCIObjID)

                lzCIQuery = New CIQuery( _
                        CIObject.CIObjectType.CI, _
                        reRequiredCIDetail, _
                        ge_CIDetail.NoData, _
                        ge_CIDetail.NoData, _
                        lzCondition, _
                        rblnIgnoreLinkedItemsInFinalState, _
                        False, _
                        rzTYP_VLK_PairsIgnoreLinkedItemsFinalState, _
                        False)
            End If

            Dim lzCIReadResults As LiveObjects = Nothing

            ' Query receives the caller's object bucket and the extra query criteria of the
            ' permitted buckets and item types. Codes above 4 end the read and are returned
            ' unchanged, while codes of 4 or below let it continue.
            Dim lintReturn As Integer = Query(rzDBAccessor, lzCIQuery, lzCIReadResults, rzObjectBucket, Nothing, rzReadPermittedBucketsAndItemTypes.AdditionalCIQueryCriteria, rzErr)
            If lintReturn > 4 Then
                Return lintReturn
            End If

            ' The results must hold an entry keyed by the exact string the caller passed, for
            ' either ID form. Otherwise CIS245 is recorded and its code is returned.
            If Not lzCIReadResults.Exists(rstrCIObjID) Then
                Return rzErr.AddError(CimeraServerError.CIS245(rstrCIObjID, rzDBAccessor.DbInfo))
            End If

            ' rzCI is set before linked items are read, so the caller holds the item even if that
            ' later step fails. No item type collection goes to GetLinkedItems here. So when
            ' rblnLinkedItemsRequired is True, the display list argument must be supplied, because
            ' GetLinkedItems falls back to item types only when that list is Nothing.
            rzCI = lzCIReadResults.GetCIObject(rstrCIObjID)

            ' read linksets & linkitems for the CIObject
            lintReturn = GetLinkedItems(rzReadPermittedBucketsAndItemTypes, Nothing, rzTYP_VLP_PairsWithDisplayLinkedItemsSetTrue, rzDBAccessor, rzCI, rzObjectBucket, rblnLinkedItemsRequired, rzLinkedItems, rzErr)
            If lintReturn > 4 Then
                Return lintReturn
            End If

            Return 0

        Catch ex As Exception
            ' Exceptions become CIS001, including those from GetLinkedItems, which has no handler
            ' of its own.
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Reads one item for editing and sets what the user may change. Each field gets ReadWrite or
    ''' ReadOnly, and at eFullLinks each link set gets the level granted on its valid link. Any step
    ''' that returns above 4 stops the read with that code.
    ''' </summary>
    Public Shared Function GetCIForUpdate(ByRef rzUserCreds As UserCredentials, ByRef rzCache As Cache, ByRef rzRAM As ResourceAccessManager, ByRef rzDBAccessor As DBAccessor, ByVal rstrCIObjID As String, ByVal reRequiredCIDetail As ge_CIDetail, ByRef rzCI As CIObject, ByRef rzObjectBucket As LiveObjects, ByVal rblnLinkedItemsRequired As Boolean, ByVal rblnIgnoreLinkedItemsInFinalState As Boolean, ByRef rzLinkedItems As LiveObjects, ByRef rzErr As ErrorInfo) As Integer

        Try
            ' Editing needs at least Primary detail. Completed is lowered to
            ' eFullLinks because link-set security and linked-item reading below run
            ' only when the level equals eFullLinks exactly.
            If reRequiredCIDetail < ge_CIDetail.Primary Then
                reRequiredCIDetail = ge_CIDetail.Primary
            ElseIf reRequiredCIDetail = ge_CIDetail.Completed Then
                reRequiredCIDetail = ge_CIDetail.eFullLinks
            End If

            Dim lintReturn As Integer

            ' The ignore-linked-items list is built from the type cache only when the flag is set.
            ' Otherwise Nothing goes to the query.
            Dim lzIgnoreLinkedItemsInFinalState As KeyList = Nothing
            If rblnIgnoreLinkedItemsInFinalState Then
                lzIgnoreLinkedItemsInFinalState = rzCache.CITypes.GetTYP_VLK_Pairs_WithControlFormatSetting(rstrCIObjID, FormDisplayItem.ControlFormatSettings_ValidLink.IgnoreLinkedItems)
            End If
            Dim lzCIQuery As CIQuery = Nothing
            Dim lzCondition As QueryCondition

            ' The ID is handled the same way as in GetReadOnlyCI. The difference is that the
            ' ignore list comes from the cache here, not from the caller.
            If rstrCIObjID.IndexOf(":") > 0 Then

                lzCondition = New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.eqEqual, rstrCIObjID)

                Select Case rstrCIObjID.Split(":")(0)
                    Case "CIV"
                        lzCIQuery = New CIQuery( _
                                CIObject.CIObjectType.CIV, _
                                ge_CIDetail.NoData, _
                                reRequiredCIDetail, _
                                ge_CIDetail.Primary, _
                                lzCondition, _
                                False, _
                                rblnIgnoreLinkedItemsInFinalState, _
                                lzIgnoreLinkedItemsInFinalState, _
                                False)
                    Case "CI"
                        lzCIQuery = New CIQuery( _
                                CIObject.CIObjectType.CI, _
                                reRequiredCIDetail, _
                                ge_CIDetail.NoData, _
                                ge_CIDetail.NoData, _
                                lzCondition, _
                                False, _
                                rblnIgnoreLinkedItemsInFinalState, _
                                lzIgnoreLinkedItemsInFinalState, _
                                False)
                    Case "CIS"
                        lzCIQuery = New CIQuery( _
                                CIObject.CIObjectType.CIStem, _
                                reRequiredCIDetail, _
                                ge_CIDetail.NoData, _
                                ge_CIDetail.NoData, _
                                lzCondition, _
                                False, _
                                rblnIgnoreLinkedItemsInFinalState, _
                                lzIgnoreLinkedItemsInFinalState, _
                                False)
                End Select
            Else
                lzCondition = New QueryCondition("FLD:A$CIUID", QueryCondition.QueryOperator.eqEqual, rstrCIObjID)

                lzCIQuery = New CIQuery( _
                        CIObject.CIObjectType.CI, _
                        reRequiredCIDetail, _
                        ge_CIDetail.NoData, _
                        ge_CIDetail.NoData, _
                        lzCondition, _
                        rblnIgnoreLinkedItemsInFinalState, _
                        False, _
                        lzIgnoreLinkedItemsInFinalState, _
                        False)
            End If

            Dim lzCIReadResults As LiveObjects = Nothing

            ' The extra query criteria come from the user's own credentials, not from a separate
            ' argument.
            lintReturn = Query(rzDBAccessor, lzCIQuery, lzCIReadResults, rzObjectBucket, Nothing, rzUserCreds.ReadPermittedBucketsAndItemTypes.AdditionalCIQueryCriteria, rzErr)
            If lintReturn > 4 Then
                Return lintReturn
            End If

            If Not lzCIReadResults.Exists(rstrCIObjID) Then
                Return rzErr.AddError(CimeraServerError.CIS245(rstrCIObjID, rzDBAccessor.DbInfo))
            End If

            rzCI = lzCIReadResults.GetCIObject(rstrCIObjID)

            Dim lzCIStem As CIStem = Nothing
            Dim lzAccessProfile As ResourceAccessProfile = Nothing
            Dim lstrItemResourceName As String = ""
            Dim lzCIGroupUserFields As StringCollection = Nothing

            ' Only a version looks up a stem, from the object bucket that Query was given. For a
            ' CI or a stem object, lzCIStem stays Nothing in the next two calls.
            If rzCI.ObjType = CIObject.CIObjectType.CIV Then
                lzCIStem = rzObjectBucket.GetCIStem(CType(rzCI, CIVersion).CIStem)
            End If

            ' get list of all group & user fields that are on this CI or CI's CIStem 
            '   (Used by the RAM.CheckAccess to verify that the user is in a group
            '    to which they've been granted access to an Item listed in a GroupField)
            lintReturn = GetAllGroupAndUserFieldsForItem(rzCI, lzCIStem, rzDBAccessor, rzCache, lzCIGroupUserFields, rzErr)
            If lintReturn > 4 Then
                Return lintReturn
            End If

            ' The ITEMS resource name returned here becomes the resource-name prefix for every
            ' field check in SetFieldLevelSecurity. It must be obtained before field security
            ' runs.
            lintReturn = CheckCIUpdateAccess(rzUserCreds, rzCache, rzCI, lzCIStem, rzRAM, lstrItemResourceName, lzAccessProfile, lzCIGroupUserFields, rzErr)
            If lintReturn > 4 Then
                Return lintReturn
            End If


            ' Field definitions and rules come from the item type of the CI, taking the version
            ' set or the CI set by object type. lenBasicObjType is kept for the link-set check
            ' below.
            Dim lzItemType As ItemType = rzCache.CITypes.Item(rzCI.CIType)
            Dim lzFieldRules As FieldRuleCollection
            Dim lzFields As FieldDefCollection
            Dim lenBasicObjType As ge_BasicObjectType

            If rzCI.ObjType = CIObject.CIObjectType.CIV Then
                lenBasicObjType = ge_BasicObjectType.CIV
                lzFields = lzItemType.CIVFields
                lzFieldRules = lzItemType.CIVFieldRules
            Else
                lenBasicObjType = ge_BasicObjectType.CI
                lzFields = lzItemType.CIFields
                lzFieldRules = lzItemType.CIFieldRules
            End If

            ' Add fields to the CI/CIV that are not in the dta but exist in the CIType
            '   Note: This allows us to apply field-level security when the user does not have
            '   read access to a particular field.
            For Each lzFieldDef As FieldDef In lzFields
                ' SetFieldLevelSecurity looks up every definition ID in rzCI.Fields without an
                ' existence check, and it only examines fields that are still ReadWrite. Adding
                ' missing fields at ReadWrite therefore prevents a failed lookup there and puts
                ' them through the same checks as stored fields.
                If Not rzCI.Fields.Exists(lzFieldDef.ID) Then
                    ' not on Item, so add to CI object
                    Dim lzFieldData As New FieldData(lzFieldDef.ID, "", ge_AccessLevel.ReadWrite, Nothing)
                    rzCI.Fields.Add(lzFieldData)
                End If

            Next

            ' Because A$CINAME is marked ReadOnly before field security runs,
            ' SetFieldLevelSecurity skips it and cannot restore ReadWrite.
            If lzItemType.AutoGeneratedIDPrefix <> "" AndAlso rzCI.ObjType <> CIObject.CIObjectType.CIV Then
                ' For auto generated ID's, do not let anyone change the ID
                rzCI.Fields("FLD:A$CINAME").Access = ge_AccessLevel.ReadOnly
            End If

            ' check field-level security on all fields
            lintReturn = SetFieldLevelSecurity( _
                rzUserCreds, _
                rzRAM, _
                rzCI.Fields, _
                lzFields, _
                lzFieldRules, _
                lstrItemResourceName, _
                lzCIGroupUserFields, _
                rzDBAccessor.DbInfo.CimeraDb.WorkingCalendar, _
                rzErr)
            ' A code above 4 here means the access check itself failed. A field the user may not
            ' write is only made ReadOnly and does not stop the read.
            If lintReturn > 4 Then
                Return lintReturn
            End If

            ' After the adjustment at the top, Completed requests arrive here as eFullLinks. Any
            ' other level skips both link steps and leaves rzLinkedItems as passed in.
            If reRequiredCIDetail = ge_CIDetail.eFullLinks Then
                ' check link-set security
                lintReturn = SetLinkSetSecurityAccessLevel(rzUserCreds, rzRAM, rzCache, rzCI.CIType, lenBasicObjType, rzCI.LinkSets, rzErr)
                ' If the user lacks View on any valid link of this type,
                ' SetLinkSetSecurityAccessLevel fails with CIS295 and the whole edit read stops
                ' here.
                If lintReturn > 4 Then
                    Return lintReturn
                End If

                ' read in the linked-items referenced by the CI/CIV's LinkSets if requested
                lintReturn = GetLinkedItems(rzUserCreds.ReadPermittedBucketsAndItemTypes, rzCache.CITypes.BuiltItemTypes, Nothing, rzDBAccessor, rzCI, rzObjectBucket, rblnLinkedItemsRequired, rzLinkedItems, rzErr)
                ' GetLinkedItems was given the built item types and no display list, so it takes
                ' the list from the DisplayLinkedItems setting of the item type.
                If lintReturn > 4 Then
                    Return lintReturn
                End If
            End If

            Return 0

        Catch ex As Exception
            ' Exceptions are reported as CIS183 together with the requested object ID.
            Return rzErr.AddError(CimeraServerError.CIS183(rstrCIObjID, ex))
        End Try


    End Function

    ''' <summary>
    ''' Collects the target IDs of links in link sets flagged to display linked items, and reads
    ''' them in one GetItems call into rzLinkedItems. Exceptions are not caught here and reach the
    ''' caller's handler.
    ''' </summary>
    Public Shared Function GetLinkedItems(ByVal rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes, _
            ByVal rzItemTypesBuilt As ItemTypeCollection, _
            ByVal rzTYP_VLK_DisplayLinkedItemsTrue As KeyList, _
            ByVal rzDBAccessor As DBAccessor, _
            ByVal rzCI As CIObject, _
            ByRef rzObjectBucket As LiveObjects, _
            ByVal rblnLinkedItemsRequired As Boolean, _
            ByRef rzLinkedItems As LiveObjects, _
            ByRef rzErr As ErrorInfo) As Integer

        'initialize the rzLinkedItems collection
        rzLinkedItems = New LiveObjects

        ' rzLinkedItems was replaced before this check, so a caller that asks for no linked items
        ' still gets an empty collection, not Nothing.
        If rblnLinkedItemsRequired = False Then
            Return 0
        End If

        Dim lzValidLinkList As KeyList = rzTYP_VLK_DisplayLinkedItemsTrue

        ' With no list given, the DisplayLinkedItems pairs of the item type are used, chosen by
        ' object type. Versions use the version set, and anything else, including stems, uses the
        ' CI set. rzItemTypesBuilt must then contain the type of the CI.
        If lzValidLinkList Is Nothing Then
            If rzCI.ObjType = CIObject.CIObjectType.CIV Then
                lzValidLinkList = rzItemTypesBuilt.Item(rzCI.CIType).GetTYP_VLK_Pairs_WithControlFormatSetting(ge_BasicObjectType.CIV, FormDisplayItem.ControlFormatSettings_ValidLink.DisplayLinkedItems)
            Else
                lzValidLinkList = rzItemTypesBuilt.Item(rzCI.CIType).GetTYP_VLK_Pairs_WithControlFormatSetting(ge_BasicObjectType.CI, FormDisplayItem.ControlFormatSettings_ValidLink.DisplayLinkedItems)
            End If
        End If

        'get the list of Items to read based on Linkset contents
        Dim lzItemsToRead As New KeyList
        For Each lzLinkSet As LinkSet In rzCI.LinkSets

            ' Keys join the CI type and the valid-link key with "|". For example, a CI of type
            ' "T1" with a link set keyed "K1" contributes targets only if "T1|K1" is listed. Link
            ' sets that are not listed add nothing.
            If lzValidLinkList.Exists(rzCI.CIType & "|" & lzLinkSet.ValidLinkKey.ToString) Then
                For Each lzItemData As CILinkData In lzLinkSet.CILinks
                    ' AddIfNotPresent drops repeats, so a target linked from two link sets is read
                    ' once.
                    lzItemsToRead.AddIfNotPresent(lzItemData.CILink.TargetObjectID)
                Next
            End If
        Next

        ' Linked CIs and versions are read at Completed and their stems at Summary, and no
        ' separate stem output is kept. If nothing qualified, GetItems returns 0 with an empty
        ' collection.
        Return GetItems(rzReadPermittedBucketsAndItemTypes, _
                lzItemsToRead, _
                ge_CIDetail.Completed, _
                ge_CIDetail.Completed, _
                ge_CIDetail.Summary, _
                rzDBAccessor, _
                rzLinkedItems, _
                rzObjectBucket, _
                Nothing, _
                rzErr)

    End Function

    ''' <summary>
    ''' Reads any mix of CIs, versions and stems whose object IDs are in rzObjIDs with a single
    ''' in-list query on A$CIOBJID, each kind at its own detail level. Query's return code is passed
    ''' back unchanged, including codes of 4 or below.
    ''' </summary>
    Public Shared Function GetItems(ByVal rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes, _
            ByVal rzObjIDs As KeyList, _
            ByVal reRequiredCIDetail As ge_CIDetail, _
            ByVal reRequiredCIVDetail As ge_CIDetail, _
            ByVal reRequiredCIVersionStemDetail As ge_CIDetail, _
            ByVal rzDBAccessor As DBAccessor, _
            ByRef rzQueryResults As LiveObjects, _
            ByRef rzObjectBucket As LiveObjects, _
            ByRef rzCIStems As LiveObjects, _
            ByVal rzErr As ErrorInfo) As Integer
        Try
            ' An empty list returns fresh empty results and stems without querying, so both
            ' outputs are always set. rzObjectBucket is left untouched on this path.
            If rzObjIDs.Count = 0 Then
                rzQueryResults = New LiveObjects
                rzCIStems = New LiveObjects
                Return 0   ' nothing to fetch
            End If

            Dim lzCondition As New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.inList, rzObjIDs)
            Dim lzCIQuery As New CIQuery(CIObject.CIObjectType.AnyObject, _
                    reRequiredCIDetail, _
                    reRequiredCIVDetail, _
                    reRequiredCIVersionStemDetail, _
                    lzCondition, _
                    False, _
                    False, _
                    Nothing, _
                    True)

            Return Query(rzDBAccessor, lzCIQuery, rzQueryResults, rzObjectBucket, rzCIStems, rzReadPermittedBucketsAndItemTypes.AdditionalCIQueryCriteria, rzErr)

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Gives each link set this item type may have, as a CI or as a version, the access level the
    ''' user holds on its valid link. Valid links the item does not yet carry are added as empty
    ''' link sets, so every permitted link type appears with a level.
    ''' </summary>
    Private Shared Function SetLinkSetSecurityAccessLevel(ByRef rzUserCreds As UserCredentials, ByRef rzRAM As ResourceAccessManager, ByRef rzCache As Cache, ByVal rstrItemTypeID As String, ByVal reBasicObjectType As ge_BasicObjectType, ByVal rzLinkSets As LinkSetCollection, ByVal rzErr As ErrorInfo) As Integer

        ' get all of the ValidLinks that can be exist for this type of CI (CI or CIV) and type of ItemType
        Dim lzValidLinkKeys As KeyList = rzCache.ValidLinks.GetAllValidLinksKeysReferencingItemTypes(rstrItemTypeID, reBasicObjectType, rzCache, True)

        If reBasicObjectType = ge_BasicObjectType.CIV Then
            ' add $HISTORY because its not caught above
            lzValidLinkKeys.Add(New ValidLinkKey("VLK:$HISTORY", ValidLink.Direction.Forward).ToString)
        End If

        For Each lstrValidLink As String In lzValidLinkKeys
            Dim lzVLKey As New ValidLinkKey(lstrValidLink)

            Dim lzAccessProfile As ResourceAccessProfile = Nothing
            Dim lstrAccessMsg As String = ""
            Dim lintAccessLevel As ge_AccessLevel

            ' View is requested on the ID of the valid link under the VALIDLINKS resource. A code
            ' above Warning stops with CIS295, which reports the user, the link, the requested and
            ' granted levels, the access message and the matching profile. Otherwise
            ' lintAccessLevel holds the granted level.
            If rzRAM.CheckAccess(rzUserCreds, Nothing, ResourceAccessProfile.VALIDLINKS, lzVLKey.Id, ge_AccessLevel.View, lintAccessLevel, lzAccessProfile, lstrAccessMsg, rzErr) > ge_ReturnCode.Warning Then
                Return rzErr.AddError(CimeraServerError.CIS295(rzUserCreds.Userid, lzVLKey.Id, ge_AccessLevel.View.ToString, lintAccessLevel.ToString, rzCache.ResolveObjectReferences(lstrAccessMsg), lzAccessProfile.ToString(rzCache)))
            End If

            ' Link sets are keyed by the full valid-link key string from the list, not by
            ' lzVLKey.Id.
            If rzLinkSets.Exists(lstrValidLink) Then
                rzLinkSets.Item(lstrValidLink).AccessLevel = lintAccessLevel
            Else
                ' fields exists in the CIType but not in the CI/CIV
                '   We add the field here so we can enforce field-level security
                rzLinkSets.Add(New LinkSet(New ValidLinkKey(lstrValidLink), lintAccessLevel, False))
            End If
        Next

        ' Reached only when every key passed. A failure partway through leaves the link sets
        ' before it already updated.
        Return 0

    End Function

    ''' <summary>
    ''' Lowers fields from ReadWrite to ReadOnly when a field rule makes them read-only
    ''' unconditionally, or when the user is refused ReadWrite on the ITEMS resource of the field.
    ''' rzFieldDatas must hold an entry for every definition in rzFieldList, and access is never
    ''' raised here.
    ''' </summary>
    Private Shared Function SetFieldLevelSecurity(ByRef rzUserCreds As UserCredentials, ByRef rzRAM As ResourceAccessManager, ByVal rzFieldDatas As FieldDataCollection, ByVal rzFieldList As FieldDefCollection, ByVal rzFieldRules As FieldRuleCollection, ByVal rstrFieldResourceNamePrefix As String, ByVal rzCIGroupUserFields As StringCollection, ByVal rzWorkingCalendar As WorkingCalendar, ByVal rzErr As ErrorInfo) As Integer

        For Each lzFieldDef As ZalvaRen.Cimera.Common.FieldDef In rzFieldList

            ' check if we already validated the read access for the user
            If rzFieldDatas.Item(lzFieldDef.ID).Access = ge_AccessLevel.ReadWrite Then

                Dim lblnIsReadOnlyUnconditionally As Boolean = False

                ' if the field is readonly under all conditions, there is no point in testing
                '   for AccessLevel.ReadOnly.
                If rzFieldRules.Exists(lzFieldDef.ID) Then
                    ' A field rule that is read-only unconditionally skips the access call
                    ' entirely.
                    lblnIsReadOnlyUnconditionally = rzFieldRules.Item(lzFieldDef.ID).IsReadOnlyUnconditionally
                End If

                If lblnIsReadOnlyUnconditionally = False Then
                    ' For example, the prefix "P" and the field "FLD:X" give the resource name
                    ' "P.FLD:X". The prefix is the item resource name obtained from
                    ' CheckCIUpdateAccess.
                    Dim lstrResourceName As String = rstrFieldResourceNamePrefix & "." & lzFieldDef.ID

                    ' Note: We don't need to check if profile permits viewing the status of the 
                    '   Item in which the field resides because CheckAccess for the ItemType has 
                    '   already verified that to see the ItemType beyond the status, you must have 
                    '   profiles that allow the status.
                    Dim lintResult As ge_ReturnCode = _
                         rzRAM.CheckAccess(rzUserCreds, rzCIGroupUserFields, ResourceAccessProfile.ITEMS, lstrResourceName, ge_AccessLevel.ReadWrite, Nothing, Nothing, Nothing, rzErr)
                    ' Codes above Failure are errors from the check itself and end the loop at
                    ' once. Failure means ReadWrite was refused and only makes this field
                    ' ReadOnly. Warning and Success keep it ReadWrite.
                    If lintResult > ge_ReturnCode.Failure Then
                        Return lintResult
                    End If

                    If lintResult > ge_ReturnCode.Warning Then
                        lblnIsReadOnlyUnconditionally = True
                    End If
                End If

                If lblnIsReadOnlyUnconditionally Then
                    rzFieldDatas.Item(lzFieldDef.ID).Access = ge_AccessLevel.ReadOnly
                End If
            End If
        Next

        ' Success is returned even when some fields were made ReadOnly.
        Return ge_ReturnCode.Success

    End Function

    ''' <summary>
    ''' Loads the item at Primary detail, then hands it to the CheckCIAccess overload that takes
    ''' read results. Only IDs starting "CIV:" are read as versions. All others are queried as
    ''' CI, still matched on A$CIOBJID.
    ''' </summary>
    Public Shared Function CheckCIAccess(ByRef rzUserCreds As UserCredentials, ByRef rzCache As Cache, ByRef rzRAM As ResourceAccessManager, ByRef rzDBAccessor As DBAccessor, ByVal rstrCIObjID As String, ByVal reRequiredAccess As ge_AccessLevel, ByRef rzMatchingProfile As ResourceAccessProfile, ByRef rstrAccessMsg As String, ByRef rzErr As ErrorInfo) As Integer

        Try

            Dim lzCIQuery As CIQuery
            Dim lzCondition As New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.eqEqual, rstrCIObjID)

            If rstrCIObjID.StartsWith("CIV:") Then
                ' A version is read with no CI detail, and both the version and its stem are read
                ' at Primary.
                lzCIQuery = New CIQuery(CIObject.CIObjectType.CIV, _
                     ge_CIDetail.NoData, _
                    ge_CIDetail.Primary, _
                     ge_CIDetail.Primary, _
                     lzCondition, _
                     False, _
                     False, _
                     Nothing, _
                     False)
            Else
                lzCIQuery = New CIQuery(CIObject.CIObjectType.CI, _
                    ge_CIDetail.Primary, _
                    ge_CIDetail.NoData, _
                    ge_CIDetail.NoData, _
                    lzCondition, _
                    False, _
                    False, _
                    Nothing, _
                    False)
            End If

            Dim lzCIReadResults As LiveObjects = Nothing

            ' No object bucket and no extra criteria from permitted buckets are given. The
            ' read-results variable is passed as both the results and the stem output.
            Dim lintReturn As Integer = Query(rzDBAccessor, lzCIQuery, lzCIReadResults, Nothing, lzCIReadResults, Nothing, rzErr)
            If lintReturn > 4 Then
                Return lintReturn
            End If

            ' A missing item is reported here as CIS003, not CIS245 as in the two readers above.
            If Not lzCIReadResults.Exists(rstrCIObjID) Then
                ' error
                Return rzErr.AddError(CimeraServerError.CIS003(rstrCIObjID, rzDBAccessor.DbInfo))
            End If

            ' The overload gets the whole result collection together with the ID, and its code is
            ' returned unchanged.
            Return CheckCIAccess(rzUserCreds, _
                        rzCache, _
                        rzRAM, _
                        rzDBAccessor, _
                        rstrCIObjID, _
                        lzCIReadResults, _
                        reRequiredAccess, _
                        rzMatchingProfile, _
                        rstrAccessMsg, _
                        rzErr)


        Catch ex As Exception
            ' Exceptions are reported as CIS001.
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

End Class
