' Applies a client's edited copy of a configuration item to the stored original, then persists it
' and records the change. UpdateCI first works out whether links, and through them a stem's
' parent, have changed. If fields or the parent changed, it checks concurrency, bucket and
' promotion access. It then copies and validates each changed field onto the original, checks
' uniqueness, applies conditional values and writes the CI or CIV rows, field values and an
' activity action. Link-set changes, source link counts and the reporting queue are handled last.
' CheckAndApplyConditionalValues and AreAllMandatoryFieldsSupplied are the rule passes it uses on
' the merged field set. Every step returns early when its return code exceeds
' eReturnCodes.Warning, so warnings let processing continue.
Imports System.Data.SqlClient
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Common.ItemType
Imports ZalvaRen.Cimera.Common.CIObject
Imports ZalvaRen.Cimera.Common.Activity

Partial Public Class CIControl

    '-------------------------------------------

    Public Shared Function UpdateCI(ByRef rzUserCreds As UserCredentials, ByRef rzCache As Cache, ByRef rzRAM As ResourceAccessManager, ByRef rzDBAccessor As DBAccessor, ByRef rzActivity As Activity, ByRef rzOriginalCI As CIObject, ByRef rzUpdatedCI As CIObject,
                                    ByVal rblnSilentUpdate As Boolean,
                                    ByRef rzErr As ErrorInfo) As Integer
        ' rzOriginalCI is the object that is changed and persisted, while rzUpdatedCI only
        ' supplies changed field values, link sets and the Updated stamp. Any failure returns the
        ' code from rzErr.AddError or from the failing callee. The Try block turns any unexpected
        ' exception into CIS001.
        Dim lRC As Integer
        Dim lChangedFields As FieldDataCollection
        Dim lCIObjID As String
        Dim lCacheItemType As ItemType
        Dim lHasChanged As Boolean
        Dim lUserData As StringCollection
        Dim lFieldValueValidationResult As Integer
        Dim lFieldDefs As FieldDefCollection
        Dim lFieldRules As FieldRuleCollection
        Dim lDisplayItems As FormDisplayItemCollection
        Dim lFormSections As FormSectionCollection
        Dim lBucket As Bucket
        Dim lAssignedUserObjID As String
        Dim lObjectSpec As String
        Dim lDBRequestParms As DBRequestParmList
        Dim lFieldValue As String
        Dim lGroupedFields As StringCollection
        Dim lExists As Boolean
        Dim lLinksHaveChanged As Boolean
        Dim lParentHasChanged As Boolean

        '.....................................................................

        Try
            ' The administrator flag is read once and passed to status and field validation.
            Dim lIsAdministrator As Boolean = rzCache.Users(rzUserCreds.UserObjectID).IsAdministrator
            lBucket = Nothing

            ' The object ID is taken from the updated copy and later used in the WHERE clauses of
            ' every row update.
            lCIObjID = rzUpdatedCI.ObjectID
            ' Only changed fields count, so a copy with no changed fields skips the whole
            ' validation and write block unless the parent changes.
            lHasChanged = rzUpdatedCI.Fields.ChangedFieldCount > 0

            lLinksHaveChanged = False
            lParentHasChanged = False

            ' The activity keeps a primary object that was already set, so a caller that set it
            ' for a wider operation keeps its own.
            If rzActivity.PrimaryObjectID = "" Then
                rzActivity.SetPrimaryObject(rzOriginalCI.ObjectID, rzOriginalCI.ToString)
            End If

            'Check whether any of the link sets have changed links.
            If rzUpdatedCI.LinkSets Is Nothing = False Then
                ' Stops at the first set with any changed link; one changed link anywhere is
                ' enough to run link processing later.
                For Each lSet As LinkSet In rzUpdatedCI.LinkSets
                    If lSet.CILinks.LinksCount_Changed > 0 Then
                        lLinksHaveChanged = True
                        Exit For
                    End If
                Next
            End If

            ' Only stems with changed links have their parent re-derived from the links.
            Dim lLinkedParentObjectID As String = ""
            If TypeOf rzUpdatedCI Is CIStem = True Then
                If lLinksHaveChanged = True Then
                    lLinkedParentObjectID = FindParentObjectIdFromLinks(DirectCast(rzUpdatedCI, CIStem), rzCache)

                    ' For example, if the original's CIParent is "P1" and the links now yield "P2"
                    ' (or ""), lParentHasChanged becomes True. The original then takes the new
                    ' parent before any uniqueness check or CI row write uses it.
                    lParentHasChanged = Not (lLinkedParentObjectID = DirectCast(rzOriginalCI, CIStem).CIParent)
                    DirectCast(rzOriginalCI, CIStem).SetCIParent(lLinkedParentObjectID)
                End If
            End If

            ' Entered when fields changed or the link-derived parent changed. A parent-only change
            ' still runs every check and the row update, so the new CIParent gets written.
            If lHasChanged = True OrElse lParentHasChanged Then

                ' The item type comes from the cache by the original's CIType and supplies field
                ' definitions, rules, uniqueness level and the object spec builder.
                lCacheItemType = rzCache.CITypes(rzOriginalCI.CIType)

                ' The Updated values of the two copies must match exactly. If they differ, the
                ' request is rejected with CIS042 before anything is changed.
                If rzOriginalCI.Updated <> rzUpdatedCI.Updated Then
                    Return rzErr.AddError(CimeraServerError.CIS042(rzOriginalCI.Updated))
                End If

                '----------------------------------------------------------------------------------
                'Access permissions checks.
                '----------------------------------------------------------------------------------
                If rzUpdatedCI.ObjType = CIObjectType.NonVersionableCI OrElse rzUpdatedCI.ObjType = CIObjectType.VersionableCIStem Then

                    '----------------------------------------------------------------------------------
                    'Verify the update is permitted for the NEW bucket specified.(If bucket has been 
                    'changed.)
                    '----------------------------------------------------------------------------------
                    If rzUpdatedCI.Fields.Item("FLD:O$CIBUCKET").NewValue <> "" Then

                        lFieldValue = rzUpdatedCI.Fields.Item("FLD:O$CIBUCKET").Value

                        ' The bucket must exist in the cache and accept this item type. The user
                        ' also needs CreateCI access on it, the same level as for creating an item
                        ' there.
                        If rzCache.Exists(lFieldValue) = False Then
                            Return rzErr.AddError(CimeraServerError.CIS006(lFieldValue))
                        End If

                        lBucket = rzCache.Buckets(lFieldValue)

                        If lBucket.ValidItemTypes.Contains(lCacheItemType.ObjectID) = False Then
                            Return rzErr.AddError(CimeraServerError.CIS011(lCacheItemType.Name, lBucket.Name))
                        End If

                        Dim lRAP As ResourceAccessProfile = Nothing
                        Dim lDeniedResourceName As String = ""

                        lRC = rzRAM.CheckAccess(rzUserCreds, Nothing, ResourceAccessProfile.BUCKETS, lFieldValue, ge_AccessLevel.CreateCI, ge_AccessLevel.None, lRAP, lDeniedResourceName, rzErr)
                        ' Warnings from CheckAccess are tolerated. Anything worse is reported with
                        ' the user, bucket, denied resource and profile text.
                        If lRC > eReturnCodes.Warning Then Return rzErr.AddError(CimeraServerError.CIS012(rzUserCreds.Userid, lBucket.ToString, rzCache.ResolveObjectReferences(lDeniedResourceName), lRAP.ToString(rzCache)))
                    End If
                End If

                'If the status is being updated check its been updated accordingly.
                If rzOriginalCI.HasStatus = True AndAlso rzUpdatedCI.Fields.Item("FLD:O$CISTATUS").IsChanged = True Then
                    ' Status checks run only when the item has a status and the status field
                    ' changed in the submitted copy. They compare the original's current value
                    ' with the submitted one.
                    lRC = ValidateStatus(rzOriginalCI.Fields.Item("FLD:O$CISTATUS").Value, rzUpdatedCI.Fields.Item("FLD:O$CISTATUS").Value, lCacheItemType, rzCache, lIsAdministrator, rzErr)
                    If lRC > eReturnCodes.Warning Then Return lRC

                    '----------------------------------------------------------------------------------------------
                    'Promotion Access Check
                    '----------------------------------------------------------------------------------------------
                    lGroupedFields = New StringCollection

                    ' For a version, the owning stem is loaded read-only so its group and user
                    ' fields count toward promotion access. For a stem or non-versionable item,
                    ' lCIStem stays Nothing.
                    Dim lCIStem As CIStem = Nothing
                    If TypeOf rzOriginalCI Is CIVersion Then
                        Dim lCI2 As CIObject = Nothing

                        lRC = GetReadOnlyCI(rzUserCreds.ReadPermittedBucketsAndItemTypes, rzDBAccessor, DirectCast(rzOriginalCI, CIVersion).CIStem, ge_CIDetail.Details, lCI2, Nothing, False, Nothing, False, Nothing, Nothing, rzErr)
                        If lRC > eReturnCodes.Warning Then Return lRC

                        lCIStem = DirectCast(lCI2, CIStem)
                    End If

                    ' Fills lGroupedFields, which CheckAccess receives with the promotion check.
                    lRC = GetAllGroupAndUserFieldsForItem(rzOriginalCI, lCIStem, rzDBAccessor, rzCache, lGroupedFields, rzErr)
                    If lRC > eReturnCodes.Warning Then Return lRC

                    ' The resource string has the form type.PROMOTE.old.new. For example, item
                    ' type "T1" moving from status "S1" to "S2" gives "T1.PROMOTE.S1.S2", checked
                    ' at Promote level.
                    Dim lPromoteAccessString As String = lCacheItemType.ObjectID & ".PROMOTE." &
                                                         rzUpdatedCI.Fields.Item("FLD:O$CISTATUS").OriginalValue & "." &
                                                         rzUpdatedCI.Fields.Item("FLD:O$CISTATUS").NewValue
                    Dim lRAP As ResourceAccessProfile = Nothing
                    Dim lDeniedResourceName As String = ""
                    lRC = rzRAM.CheckAccess(rzUserCreds, lGroupedFields, ResourceAccessProfile.ITEMS, lPromoteAccessString, ge_AccessLevel.Promote, ge_AccessLevel.None, lRAP, lDeniedResourceName, rzErr)
                    ' The error text names both statuses as resolved by the cache, so the user
                    ' sees readable status names.
                    If lRC > eReturnCodes.Warning Then Return rzErr.AddError(
                                CimeraServerError.CIS171(
                                    rzUserCreds.Userid,
                                    rzCache.ResolveObjectReferences(lDeniedResourceName),
                                    "Promoting from status '" & rzCache.ToString(rzUpdatedCI.Fields.Item("FLD:O$CISTATUS").OriginalValue) & vbCrLf &
                                    "' to Status '" & rzCache.ToString(rzUpdatedCI.Fields.Item("FLD:O$CISTATUS").NewValue) & "'",
                                    lRAP.ToString(rzCache)))
                End If

                '------------------------------------------------------------------------------------------------
                'Setup to get the right field defs and conditions.
                '------------------------------------------------------------------------------------------------
                If rzOriginalCI.ObjType = CIObjectType.Version Then
                    ' Versions are validated against the item type's CIV definitions; stems and
                    ' non-versionable items use the CI definitions. All later validation and
                    ' writes use this chosen set.
                    lFieldDefs = lCacheItemType.CIVFields
                    lFieldRules = lCacheItemType.CIVFieldRules
                    lDisplayItems = lCacheItemType.CIVDisplayItems
                    lFormSections = lCacheItemType.CIVSections
                Else
                    lFieldDefs = lCacheItemType.CIFields
                    lFieldRules = lCacheItemType.CIFieldRules
                    lDisplayItems = lCacheItemType.CIDisplayItems
                    lFormSections = lCacheItemType.CISections
                End If

                '...................................................................
                'Validate the changes.
                lChangedFields = rzUpdatedCI.Fields.GetChangedFields

                ' lUserData gives expressions two values: the mode "UPDATE", and "True" or "False"
                ' for whether the item type has an owning-parent valid link.
                lUserData = New StringCollection
                lUserData.Add("UPDATE", "$MODE$")
                lUserData.Add((rzCache.ValidLinks.FindOwningParentValidLinkForItemType(rzOriginalCI.CIType, rzCache) IsNot Nothing).ToString, "$ITEM-TYPE-HAS-PARENT$")

                ' The Using block disposes the evaluator on every exit, including the many early
                ' returns inside it.
                Using lExpressionEval As New ExpressionEvaluator(rzDBAccessor.DbInfo.CimeraDb.WorkingCalendar, rzCache.Users.Item(rzUserCreds.UserObjectID), lUserData)

                    '...................................................................
                    'Update the changed fields.
                    For Each lChangedField As FieldData In lChangedFields
                        ' Each changed field must be defined for this object kind, writable by the
                        ' user and valid before its value is copied onto the original. The first
                        ' failure stops the update with the original partly modified in memory.
                        lFieldValue = lChangedField.Value
                        Dim lFieldObjectID As String
                        Dim lFieldDef As FieldDef
                        Dim lFieldRule As FieldRule
                        lFieldObjectID = lChangedField.FieldObjectID
                        If lFieldDefs.Exists(lFieldObjectID) = False Then
                            Return rzErr.AddError(CimeraServerError.CIS024(lFieldObjectID))
                        End If
                        lFieldDef = lFieldDefs.Item(lFieldObjectID)

                        lFieldRule = Nothing
                        If lFieldRules.Exists(lFieldObjectID) = True Then
                            lFieldRule = lFieldRules.Item(lFieldObjectID)
                        End If

                        ' Access is read from the original's field rather than the submitted copy,
                        ' and anything below Modify rejects the change.
                        If rzOriginalCI.Fields(lFieldObjectID).Access < ge_AccessLevel.Modify Then
                            Return rzErr.AddError(CimeraServerError.CIS043(lFieldObjectID, lFieldDefs(lFieldObjectID).Name, lDisplayItems.GetFieldLabelText(lFieldObjectID)))
                        End If

                        ' Validation reads the other field values from the updated copy, not from
                        ' the partly merged original.
                        lFieldValueValidationResult = ValidateFieldValue(
                            lFieldValue, lFieldDef, lFieldRule,
                            lFieldDefs, rzUpdatedCI.Fields, lDisplayItems,
                            lCacheItemType, rzCache, lExpressionEval, rzUserCreds, lIsAdministrator, rzRAM, rzErr)

                        If lFieldValueValidationResult > eReturnCodes.Warning Then Return lFieldValueValidationResult

                        ' Merging into the original means the read-only, mandatory and uniqueness
                        ' checks below see stored values plus all submitted changes.
                        rzOriginalCI.Fields.Item(lFieldObjectID).Value = lFieldValue
                    Next

                    ' Runs after the merge and checks only the keys of the changed fields.
                    lFieldValueValidationResult = CheckNoReadOnlyFieldsSupplied(lExpressionEval, lChangedFields.KeyList, lChangedFields, lFieldDefs, lDisplayItems, lFieldRules, lFormSections, rzOriginalCI.Fields, rzErr)
                    If lFieldValueValidationResult > eReturnCodes.Warning Then Return lFieldValueValidationResult

                    'Validate that there are no missing mandatory fields
                    lFieldValueValidationResult = AreAllMandatoryFieldsSupplied(lExpressionEval, lFieldDefs, lDisplayItems, lFieldRules, lFormSections, rzOriginalCI.Fields, rzErr)
                    If lFieldValueValidationResult > eReturnCodes.Warning Then Return lFieldValueValidationResult

                    Dim lVersion = TryCast(rzOriginalCI, CIVersion)
                    If lVersion IsNot Nothing Then
                        'check name not (top + version name) exists for version.
                        If rzOriginalCI.Fields.Item("FLD:A$CIVERSIONNAME").IsChanged = True Then
                            lRC = DoesVersionExist(rzDBAccessor, lVersion.CIStem, lVersion.CIVersionName, lExists, rzErr)
                            If lRC > eReturnCodes.Warning Then Return lRC

                            If lExists = True Then
                                Return rzErr.AddError(CimeraServerError.CIS045(lVersion.CIVersionName))
                            End If

                        End If
                    Else
                        'check ciuid is valid and unique (if its being set).
                        Dim lStem = CType(rzOriginalCI, CIStem)
                        ' A CIUID is checked for format and uniqueness only when it changed to a
                        ' non-empty value; clearing it passes without checks.
                        If lStem.Fields.Item("FLD:A$CIUID").IsChanged = True AndAlso lStem.Fields.Item("FLD:A$CIUID").Value <> "" Then
                            lRC = CheckValidCIUID(lStem, rzErr)
                            If lRC > eReturnCodes.Warning Then Return lRC

                            'check doesnt already exist.
                            lRC = CheckUniqueCIUID(rzDBAccessor, lStem, rzErr)
                            If lRC > eReturnCodes.Warning Then Return lRC
                        End If

                        'If the name for a unique item is changed the update will fail,
                        'but the user should be informed.
                        Select Case lCacheItemType.Uniqueness
                            ' Per-bucket uniqueness is rechecked only when spec components
                            ' changed.
                            Case UniquenessLevel.PerBucket
                                If lStem.HaveCISpecComponentsBeenUpdated = True Then
                                    lRC = CheckUniqueCISpec(rzDBAccessor, rzCache, lStem, False, False, rzErr)
                                    If lRC > eReturnCodes.Warning Then Return lRC
                                End If

                            ' Per-type uniqueness is also rechecked when only the parent changed.
                            ' The check is told the per-type scope by its first Boolean argument.
                            Case UniquenessLevel.PerType
                                If lStem.HaveCISpecComponentsBeenUpdated = True OrElse
                                    lParentHasChanged = True Then
                                    lRC = CheckUniqueCISpec(rzDBAccessor, rzCache, lStem, True, False, rzErr)
                                    If lRC > eReturnCodes.Warning Then Return lRC
                                End If

                            Case UniquenessLevel.NotUnique
                        End Select
                    End If

                    '...................................................................
                    'Perform the update.
                    'Set the system updated date to the current date.
                    Dim lUpdatedDateTime As CimeraDateTime
                    ' One local timestamp is shared by the Updated field, history fields, the
                    ' database Updated column and the logged action.
                    lUpdatedDateTime = New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local)

                    ' A silent update leaves the Updated field unchanged here, and the Updated
                    ' column is left out of the row updates below.
                    If rblnSilentUpdate = False Then
                        If rzOriginalCI.ObjType = CIObjectType.Version Then
                            rzOriginalCI.Fields.Item("FLD:A$CIVERSIONUPDATED").Value = lUpdatedDateTime.ToString
                        Else
                            rzOriginalCI.Fields.Item("FLD:A$CIUPDATED").Value = lUpdatedDateTime.ToString
                        End If
                    End If

                    'Check and apply any conditional values.
                    lRC = CheckAndApplyConditionalValues(lFieldDefs, lFieldRules, rzCache, lExpressionEval, rzOriginalCI.Fields, lDisplayItems, lCacheItemType, rzUserCreds, rzRAM, rzErr)
                    If lRC > eReturnCodes.Warning Then Return lRC

                    ' History fields are stamped with the same time and the current user after
                    ' conditional values have been applied.
                    rzOriginalCI.Fields.SetHistoryFieldsTimestampsAndUsers(lUpdatedDateTime, rzCache.Users.Item(rzUserCreds.UserObjectID))

                    If TypeOf rzOriginalCI Is CIVersion Then
                        lVersion = CType(rzOriginalCI, CIVersion)

                        lAssignedUserObjID = ""
                        ' The assignee is written as "" when the item has no assignee field or the
                        ' version's assignee is Nothing.
                        If rzOriginalCI.Fields.Item("FLD:O$CIASSIGNEE") IsNot Nothing AndAlso lVersion.CIAssignee IsNot Nothing Then
                            lAssignedUserObjID = lVersion.CIAssignee
                        End If

                        ' The object spec is rebuilt from the merged values and stored on the
                        ' object before it is written to the CIVObjSpec column.
                        lObjectSpec = lCacheItemType.BuildObjectSpec(lVersion)
                        lVersion.SetVersionObjectSpec(lObjectSpec)

                        lDBRequestParms = New DBRequestParmList
                        ' Name and description go into upper-cased columns, while CIVersionData
                        ' keeps them in their original case inside the serialized data.
                        lDBRequestParms.Add("CIVersionName", DbType.String, lVersion.CIVersionName.ToUpper)
                        lDBRequestParms.Add("CIVersionDescription", DbType.String, lVersion.CIVersionDescription.ToUpper)
                        Dim lVersionData As New SerializedData(New String() {lVersion.CIVersionName, lVersion.CIVersionDescription})
                        lDBRequestParms.Add("CIVersionData", DbType.String, lVersionData.ToString)
                        lDBRequestParms.Add("CIVersionUserData", DbType.String, rzOriginalCI.Fields.SerializeUserFields)
                        If rblnSilentUpdate = False Then
                            lDBRequestParms.Add("CIVersionUpdated", DbType.Int32, lUpdatedDateTime.ToTicksSince2000)
                        End If
                        lDBRequestParms.Add("CIStatus", DbType.AnsiString, lVersion.CIStatus.ToUpper)
                        lDBRequestParms.Add("CIAssignee", DbType.AnsiString, lAssignedUserObjID.ToUpper)
                        lDBRequestParms.Add("CIFile", DbType.AnsiString, lVersion.CIFile.ToUpper)
                        lDBRequestParms.Add("CIVObjSpec", DbType.String, lObjectSpec)

                        ' The WHERE text doubles any single quote in the object ID so the ID stays
                        ' one quoted literal.
                        lRC = rzDBAccessor.ExecuteUPDATE("CIV", lDBRequestParms, "CIObjID='" & Replace(lCIObjID, "'", "''") & "'", False, "CIControl::UpdateCI", rzErr)
                        If lRC > eReturnCodes.Warning Then Return lRC

                    Else
                        Dim lStem As CIStem
                        lStem = CType(rzOriginalCI, CIStem)

                        ' Stems rebuild their object spec the same way, including the CIParent
                        ' that may have been re-derived from links.
                        lObjectSpec = lCacheItemType.BuildObjectSpec(lStem)
                        lStem.SetObjectSpec(lObjectSpec)

                        lDBRequestParms = New DBRequestParmList
                        lDBRequestParms.Add("CIUID", DbType.String, lStem.CIUID.ToUpper)
                        lDBRequestParms.Add("CIParent", DbType.AnsiString, lStem.CIParent.ToUpper)
                        lDBRequestParms.Add("CIBucket", DbType.AnsiString, lStem.CIBucket.ToUpper)
                        lDBRequestParms.Add("CIName", DbType.String, lStem.CIName.ToUpper)
                        lDBRequestParms.Add("CIDescription", DbType.String, lStem.CIDescription.ToUpper)
                        lDBRequestParms.Add("CISerial", DbType.String, lStem.CISerial.ToUpper)
                        lDBRequestParms.Add("CIVariant", DbType.String, lStem.CIVariant.ToUpper)
                        lDBRequestParms.Add("CIOwner", DbType.AnsiString, lStem.CIOwner.ToUpper)
                        lDBRequestParms.Add("CIObjSpec", DbType.String, lObjectSpec)
                        ' CIData keeps name, variant, serial, CIUID and description in original
                        ' case, in that order, alongside the upper-cased search columns.
                        Dim lStemData As New SerializedData(New String() {lStem.CIName, lStem.CIVariant, lStem.CISerial, lStem.CIUID, lStem.CIDescription})
                        lDBRequestParms.Add("CIData", DbType.String, lStemData.ToString)
                        lDBRequestParms.Add("CIUserData", DbType.String, lStem.Fields.SerializeUserFields)
                        If rblnSilentUpdate = False Then
                            lDBRequestParms.Add("CIUpdated", DbType.Int32, lUpdatedDateTime.ToTicksSince2000)
                        End If

                        ' Stem rows are matched on the CIID column, while version rows are matched
                        ' on CIObjID.
                        lRC = rzDBAccessor.ExecuteUPDATE("CI", lDBRequestParms, "CIID='" & Replace(lCIObjID, "'", "''") & "'", False, "CIControl::UpdateCI", rzErr)
                        If lRC > eReturnCodes.Warning Then Return lRC

                        ' A non-versionable item also has a CIV row keyed by the same object ID.
                        ' Status, assignee and file are kept in that row and updated separately.
                        If lStem.ObjType = CIObjectType.NonVersionableCI Then
                            Dim lNonVersionableCI As NonVersionableCI
                            Dim lCIAssignee As String

                            lNonVersionableCI = DirectCast(lStem, NonVersionableCI)

                            lCIAssignee = lNonVersionableCI.CIAssignee

                            lDBRequestParms = New DBRequestParmList
                            lDBRequestParms.Add("CIStatus", DbType.AnsiString, lNonVersionableCI.CIStatus.ToUpper)
                            lDBRequestParms.Add("CIAssignee", DbType.AnsiString, lCIAssignee.ToUpper)
                            lDBRequestParms.Add("CIFile", DbType.AnsiString, lNonVersionableCI.CIFile.ToUpper)

                            lRC = rzDBAccessor.ExecuteUPDATE("CIV", lDBRequestParms, "CIObjID='" & Replace(lCIObjID, "'", "''") & "'", False, "CIControl::UpdateCI", rzErr)
                            If lRC > eReturnCodes.Warning Then Return lRC
                        End If
                    End If


                    '...................................................................
                    'Write the field values.
                    lRC = FLRControl.WriteFieldValues(rzDBAccessor, rzOriginalCI.ObjectID, lFieldDefs, rzOriginalCI, rzErr)
                    If lRC > eReturnCodes.Warning Then Return lRC

                    '...................................................................
                    'Log activity: Action for changes.
                    Dim lFieldActions As New FieldActionsList
                    lFieldActions.Add(rzCache, lFieldDefs, lDisplayItems, rzOriginalCI.Fields, FieldActionsList.eActionMode.eUpdate)
                    Dim lAction As New Action(rzActivity.ID, lUpdatedDateTime.ToString, Action.ActionType.eAction_UpdateCI, rzOriginalCI.ObjectID, rzOriginalCI.ToString, "", "", "", "", lFieldActions)

                    rzActivity.Actions.Add(lAction)

                End Using

            End If

            '-----------------------------------------------------------------------------
            'CILink Processing.
            Dim lItemStatus As String = ""
            Dim lItemResourceName As String = ""
            GetResourceNameITEMFromItem(rzOriginalCI, rzCache, lItemResourceName, lItemStatus)

            ' Link processing runs whether or not any fields changed, and only when at least one
            ' link set had changed links. Every link set is passed on, in 1-based order, and the
            ' first failing set stops the loop.
            If lLinksHaveChanged = True Then
                For lPtr = 1 To rzUpdatedCI.LinkSets.Count
                    Dim lLinkSet = rzUpdatedCI.LinkSets(lPtr)
                    lRC = CILinkControl.ProcessLinkSetChanges(rzUserCreds, rzCache, rzRAM, rzDBAccessor, rzActivity, rzOriginalCI, lLinkSet, rzErr)
                    If lRC > eReturnCodes.Warning Then Return lRC
                Next
            End If

            '----------------------------------------------------------------------------------
            'Check the source links meet the specified link counts.
            If Not rzUpdatedCI.LinkSets Is Nothing Then
                ' Source link counts are checked for the changed link sets whenever the copy
                ' carries link sets at all.
                lRC = CILinkControl.CheckSourceLinkCounts(rzUpdatedCI, rzUpdatedCI.LinkSets.GetKeysOfChangedLinkSets, rzCache, rzDBAccessor, rzErr)
                If lRC > eReturnCodes.Warning Then Return lRC
            End If

            ' When the reporting database is enabled, an update entry for the original is queued
            ' after every successful pass, including one where nothing changed.
            If rzDBAccessor.DbInfo.CimeraDb.IsReportingDbEnabled = True Then
                'Adds update to the reporting queue.
                lRC = RPQControl.AddQueueEntry(rzDBAccessor, New ReportingQueueEntry(ReportingQueueAction.Update, rzOriginalCI), rzErr)
                If lRC > eReturnCodes.Warning Then Return lRC
            End If

            Return eReturnCodes.NoError

        Catch Ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(Ex))
        End Try
    End Function

    '.............................................................................................

    Public Shared Function CheckAndApplyConditionalValues(ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldRules As FieldRuleCollection, ByVal rzCache As Cache, ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldValues As FieldDataCollection, ByVal rzDisplayItems As FormDisplayItemCollection, ByVal rzItemType As ItemType, ByVal rzUserCreds As UserCredentials, ByVal rzRAM As ResourceAccessManager, ByRef rzErr As ErrorInfo) As Integer
        '................................................................................
        For Each lFieldDef As FieldDef In rzFieldDefs
            ' Walks every field definition in collection order, and each value it sets is stored
            ' in rzFieldValues before later rules are evaluated. A rule can therefore see values
            ' produced by rules for earlier fields. Only the first error stops the pass; message
            ' blocks are added as errors without stopping it.
            Dim lFieldRuleRevised As String

            ' Fields without a rule, or whose rule has no conditional values, are skipped.
            If rzFieldRules.Exists(lFieldDef.ID) = False Then
                Continue For
            End If

            Dim lFieldRule As FieldRule
            lFieldRule = rzFieldRules.Item(lFieldDef.ID)

            If lFieldRule.ConditionalValues.Count = 0 Then Continue For

            'evaluate condition to true/false.
            Try

                Dim lConditionalValuesEvaluationResult As ConditionalValuesEvaluationResult
                ' Evaluation uses the current field values, including any already changed by this
                ' pass.
                lConditionalValuesEvaluationResult = lFieldRule.ConditionalValues.Evaluate(
                    lFieldDef.ID, lFieldDef,
                    rzCache, rzEvaluator,
                    rzFieldDefs,
                    rzDisplayItems,
                    rzFieldValues)

                ' When no conditional rule matches, the field keeps its value.
                If lConditionalValuesEvaluationResult.MatchingRule = False Then Continue For

                'Add field to updated list if it isn't already on it.
                If rzFieldValues.Exists(lFieldDef.ID) = False Then
                    ' A field missing from the collection is added with an empty value and Read
                    ' access, so the derived value can be stored and later written.
                    rzFieldValues.Add(New FieldData(lFieldDef.ID, "", ge_AccessLevel.Read, Nothing))
                End If

                'Now create new value and replace the value for that record.
                If rzFieldValues.Item(lFieldDef.ID).Value = lConditionalValuesEvaluationResult.EvaluatedValue Then
                    Continue For
                End If

                ' Non-empty derived values are validated with the administrator flag forced to
                ' True, so user-level restrictions inside ValidateFieldValue do not block them. An
                ' empty value is stored without validation.
                If lConditionalValuesEvaluationResult.EvaluatedValue <> "" Then
                    Dim lFieldValueValidationResult As Integer

                    lFieldValueValidationResult = ValidateFieldValue(
                        lConditionalValuesEvaluationResult.EvaluatedValue, lFieldDef, lFieldRule,
                        rzFieldDefs,
                        rzFieldValues, rzDisplayItems,
                        rzItemType, rzCache, rzEvaluator, rzUserCreds, True, rzRAM, rzErr)
                    ' A failed validation is reported as CIS312 with the field ID and the derived
                    ' value, not as the underlying validation error.
                    If lFieldValueValidationResult > eReturnCodes.Warning Then
                        Return rzErr.AddError(CimeraServerError.CIS312(lFieldDef.ID, lConditionalValuesEvaluationResult.EvaluatedValue))
                    End If
                End If
                rzFieldValues.Item(lFieldDef.ID).Value = lConditionalValuesEvaluationResult.EvaluatedValue

                'If the condition block has a message block defined, add the message block to the POST ERRORS.
                If lConditionalValuesEvaluationResult.Message <> "" Then
                    ' The message has field references resolved against the current values. It is
                    ' then added to rzErr as CIS005 with the field's form title and new value, and
                    ' the loop continues.
                    lFieldRuleRevised = ReferenceResolver.ResolveFieldsForDisplay(
                            lConditionalValuesEvaluationResult.Message,
                            lFieldDef.ID, rzFieldDefs, rzDisplayItems, True,
                            rzFieldValues,
                            rzCache)

                    rzErr.AddError(CimeraServerError.CIS005(lFieldDef.ID, rzItemType.GetFieldFormTitle(lFieldDef.ID), lConditionalValuesEvaluationResult.EvaluatedValue, lFieldRuleRevised))
                End If

            Catch lEx As ConditionalValueEvaluationException
                ' Only ConditionalValueEvaluationException is caught here. Any other exception
                ' goes to the caller, which UpdateCI turns into CIS001.
                Return rzErr.AddError(CimeraServerError.CIS311(lEx))
            End Try

        Next

        '................................................................................
        Return eReturnCodes.NoError
    End Function

    '.............................................................................................
    Public Shared Function AreAllMandatoryFieldsSupplied(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection, ByVal rzDisplayItems As FormDisplayItemCollection, ByVal rzFieldRules As FieldRuleCollection, ByVal rzFormSections As FormSectionCollection, ByVal rzFields As FieldDataCollection, ByRef rzErr As ErrorInfo) As Integer
        '...............................................................
        For Each lFieldDef As FieldDef In rzFieldDefs
            ' Returns at the first mandatory field that is missing, so only one CIS020 is reported
            ' per call.
            Dim lFieldSection As FormSection
            Dim lFieldRule As FieldRule

            ' The hosting form section is passed to IsMandatory, so a field's mandatory status can
            ' depend on its section.
            lFieldSection = FormSectionCollection.GetFormSectionHostingField(rzFormSections, rzDisplayItems, lFieldDef.ID)

            ' Fields without a rule get a skeleton rule, so IsMandatory is still asked about every
            ' defined field.
            lFieldRule = FieldRule.NewSkeleton(lFieldDef.ID)
            If rzFieldRules.Exists(lFieldDef.ID) = True Then
                lFieldRule = rzFieldRules.Item(lFieldDef.ID)
            End If

            If FieldRule.IsMandatory(rzEvaluator, lFieldRule, lFieldDef.ID, rzFieldDefs, rzFields, lFieldSection) Then
                ' A mandatory field fails when it is absent or its Value is empty. A date field
                ' also fails when its NewValue equals Nothing, which in a VB string comparison
                ' includes an empty string.
                If (rzFields.Exists(lFieldDef.ID) = False OrElse rzFields.Item(lFieldDef.ID).Value = "" _
                    OrElse (lFieldDef.Type = FieldDef.FieldType.Date AndAlso rzFields.Item(lFieldDef.ID).NewValue = Nothing)) Then
                    Return rzErr.AddError(CimeraServerError.CIS020(lFieldDef, lFieldRule, lFieldSection, rzDisplayItems.GetFieldLabelText(lFieldDef.ID)))
                End If
            End If
        Next
        ' NoError here means every mandatory field had a value; warnings are never returned.
        Return eReturnCodes.NoError
    End Function

End Class
