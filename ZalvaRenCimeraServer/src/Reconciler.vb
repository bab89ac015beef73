' Reconciles the configuration items of one item type against the rows returned by an external
' data source. Reconciler is given the database manager, cache, accessor, credentials, source
' definition and session, and builds a list of workflow group/user keys as it is constructed.
' Reconcile queries the source and maps each source column to a dataload column; a UID column is
' required. It then builds one dataload row per source row, keyed by UID. In batches it looks up
' existing items, updates the ones whose values differ, and creates missing ones when the source's
' add option is set. Each write runs under a DB-manager read lock and an exclusive NAK lock,
' inside a transaction together with its activity record. ReconcilerLinkResolver runs the link
' lookup queries through the same accessor, and Reconcile appends summary counts and an overall
' outcome to the ErrorInfo in its Finally block.
Option Explicit On
Option Strict On

Imports ZalvaRen.Cimera.Common


Public Class Reconciler

    '==========================================
    ' Private Class Member Variables

    Private mCimeraDbManager As CimeraDatabaseManager

    Private mCache As Cache

    Private mDbAccessor As DBAccessor

    Private mUserCreds As UserCredentials

    Private mExtDataSrc As ExternalDataSource

    Private mSessionId As String

    ''' <summary>
    ''' Holds one key per user with a role on a workflow group, in the form groupObjectID &amp; "/"
    ''' &amp; userObjectID. It is passed to every field value and to the link resolver.
    ''' </summary>
    Private mGroupsAndUsersList As KeyList

    ''' <summary>
    ''' Set by Reconcile from the cache, and only after the source's item type has been confirmed to
    ''' exist there.
    ''' </summary>
    Private mItemType As ItemType

    ''' <summary>
    ''' Dataload columns in the same order as the source DataTable's columns, so index i here
    ''' describes source column i. Row building reads source values by this index.
    ''' </summary>
    Private mCols As New List(Of DataloadCol)

    ''' <summary>
    ''' Created in Reconcile once the columns are known, and used only for link columns.
    ''' </summary>
    Private mLinkResolver As ReconcilerLinkResolver


    '==========================================
    ' Constructor


    Public Sub New(rCimeraDbManager As CimeraDatabaseManager, rCache As Cache, rDbAccessor As DBAccessor, rUserCreds As UserCredentials, rExtDataSrc As ExternalDataSource, rSessionId As String)

        mCimeraDbManager = rCimeraDbManager
        mCache = rCache
        mDbAccessor = rDbAccessor
        mUserCreds = rUserCreds
        mExtDataSrc = rExtDataSrc
        mSessionId = rSessionId

        '--------------------------------------------------
        ' To support workflow dataloads, build a list of all the group/user combinations that exist for all the workflow groups
        BuildGroupsAndUsersList()

    End Sub


    ''' <summary>
    ''' Walks every cached group but only expands workflow groups. For example, workflow group G1
    ''' whose users with roles are U1 and U2 adds "G1/U1" and "G1/U2"; non-workflow groups add
    ''' nothing.
    ''' </summary>
    Private Sub BuildGroupsAndUsersList()

        mGroupsAndUsersList = New KeyList

        For Each Grp As Group In mCache.Groups
            If Grp.IsWorkflow Then
                ' Role membership is read through the manager's RAM object rather than from the
                ' cache.
                For Each User As User In mCimeraDbManager.RAM.GetUsersWithRoleOnGroup(Grp.ObjectID)
                    mGroupsAndUsersList.Add(Grp.ObjectID & "/" & User.ObjectID)
                Next
            End If
        Next

    End Sub


    '==========================================
    ' MEAT AND POTATOES

    Public Function Reconcile(rErr As ErrorInfo) As Integer

        '--------------------------------------------------
        ' Used to hold the return code temporarily
        Dim RC As Integer

        '--------------------------------------------------
        ' Places to store intermediate function return codes
        Dim RC1, RC2, RC3 As Integer

        '--------------------------------------------------
        ' We want to return specific error codes which indicate why the dataload failed
        ' But if there are warnings to display, we should still return success
        Dim PartialSuccess As Boolean = True

        '--------------------------------------------------
        ' Accumulators for errors, warnings
        Dim ctWarnings As Integer = 0
        ' Key counters and outcome counters are reported in the Finally block. Blank and duplicate
        ' keys skip only that row and do not end the run.
        Dim ctErrs_DupKey As Integer = 0
        Dim ctErrs_BlankKey As Integer = 0
        Dim ctItemsDelete As Integer = 0
        Dim ctItemsCreate As Integer = 0
        Dim ctItemsUpdate As Integer = 0
        Dim ctItemsNoChange As Integer = 0

        '--------------------------------------------------
        ' Accumulates a list of warnings to display
        Dim WarningList As New Strings

        ' Becomes True only on the final success path. Every early Return or exception leaves it
        ' False, and the Finally block uses it to choose between the CIS154 and CIS232 closing
        ' entries.
        Dim Success As Boolean = False

        Try

            ' Added before any check so that it comes ahead of every other entry this run adds to
            ' rErr.
            rErr.AddError(CimeraServerError.CIS153(mExtDataSrc))

            ' Stops before the source is queried if the item type is not in the cache.
            If Not mCache.CITypes.Exists(mExtDataSrc.ItemType) Then
                Return rErr.AddError(CimeraServerError.CIS158(mExtDataSrc.ItemType))
            End If
            mItemType = mCache.CITypes.Item(mExtDataSrc.ItemType)

            Dim sql As String = mExtDataSrc.GetResolvedSql()

            Dim DS_ExtData As DataSet = Nothing
            ' Captured before the external query so that the run time stored at the end marks the
            ' moment before data was read, not the moment processing finished.
            Dim InstantOfNewStart As New CimeraDateTime(Now(), CimeraDateTime.TimeZoneMode.eUTC)
            RC1 = ExternalDataSourceControl.QueryExternalDataSource(mExtDataSrc.Type, mExtDataSrc.ConnectionString, sql, DS_ExtData, rErr)
            ' Return codes are compared numerically, with larger meaning worse. Warnings are
            ' allowed through, and anything above Good_with_Warning aborts the run.
            If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC1

            ' Only the first table of the returned DataSet is reconciled.
            Dim ExtData As DataTable = DS_ExtData.Tables(0)
            Dim ExtDataCols As DataColumnCollection = ExtData.Columns
            Dim ExtDataRows As DataRowCollection = ExtData.Rows
            rErr.AddError(CimeraServerError.CIS157(ExtData.Rows.Count))

            '--------------------------------------------------
            ' Build the list of columns to import
            ' Just like we would for a normal dataload, except that we are required to include the UID column

            Dim UIDColIdx As Integer = -1
            ' -1 means the column was not found. The bucket column is only required when the add
            ' option is set.
            Dim BucketColIdx As Integer = -1

            Dim IsLinkColPresent As Boolean = False

            Dim FieldDefs As FieldDefCollection = mItemType.CIFields

            '-----
            ' Collect a mapping of all the links to the current item type (or its ancestors)
            Dim LinksToMe As KeyList = mCache.ValidLinks.GetAllValidLinksKeysReferencingItemTypes(mCache.CITypes.GetAncestors(mItemType.ObjectID), ge_BasicObjectType.CI, mCache, False)

            For Each DataCol As DataColumn In ExtDataCols

                ' Match each db col to a dataload col
                Dim DL_Col As DataloadCol

                Try
                    ' A column that cannot be matched aborts the whole reconcile, and the CIS148
                    ' entry names the column.
                    DL_Col = DataloadCol.GetDataCol(DataCol.ColumnName, FieldDefs, LinksToMe, Nothing)
                Catch ex As Exception
                    Return rErr.AddError(CimeraServerError.CIS148(DataCol.ColumnName, ex.Message))
                End Try

                ' Note whether a link col is present
                If TypeOf (DL_Col) Is DataloadColLink Then
                    IsLinkColPresent = True
                End If

                ' Find the UID col
                If DL_Col.Id = "FLD:A$CIUID" Then
                    ' Read before the Add below, so the index is the position this column takes in
                    ' mCols, which is also its source column index.
                    UIDColIdx = mCols.Count
                End If

                ' Find the Primary Bucket col
                If DL_Col.Id = "FLD:O$CIBUCKET" Then
                    BucketColIdx = mCols.Count
                End If

                ' Add it to the list
                mCols.Add(DL_Col)

            Next


            '--------------------------------------------------
            ' Make sure we found a UID column

            If UIDColIdx < 0 Then
                Return rErr.AddError(CimeraServerError.CIS146())
            End If

            ' A bucket column is required only when new items may be created, because GetNewCI
            ' takes the primary bucket value from it. Updates never read it.
            If BucketColIdx < 0 AndAlso (mExtDataSrc.Options And ExternalDataSource.ReconcileOptions.eAddIfNotPresent) > 0 Then
                Return rErr.AddError(CimeraServerError.CIS147())
            End If


            '--------------------------------------------------
            ' Create the link parser/resolver
            ' It converts the link values in source format into UIDs, and vice versa

            mLinkResolver = New ReconcilerLinkResolver(mDbAccessor, mCache, mGroupsAndUsersList, mItemType)


            '--------------------------------------------------
            ' Import the data

            ' Build the list of rows to import
            Dim DL_Rows As New Dictionary(Of String, DataloadRow)
            ' Row numbers start at 1 and are used only in the CIS169 messages.
            Dim RowNum As Integer = 1

            For Each ExtDataRow As DataRow In ExtDataRows

                Dim DL_Row As New DataloadRow(mCols)

                For DL_ColNum As Integer = 0 To mCols.Count - 1

                    Dim ColVal As String = ""

                    ' A DBNull value becomes an empty string, so a null UID is treated the same as
                    ' a blank key.
                    If Not IsDBNull(ExtDataRow.Item(DL_ColNum)) Then
                        ColVal = CStr(ExtDataRow.Item(DL_ColNum))
                    End If

                    Try

                        ' Columns are either field columns or link columns. A link column's value
                        ' is parsed and resolved to target UIDs by the resolver, and its
                        ' IgnoreMissingTarget setting decides whether a missing target is
                        ' tolerated.
                        If TypeOf (mCols(DL_ColNum)) Is DataloadColField Then
                            DL_Row.Add(New DataloadRowValueField(mCols(DL_ColNum).Id, ColVal, mCache, mGroupsAndUsersList, mItemType, False))

                        Else    ' Link col
                            Dim LinkDataCol As DataloadColLink = DirectCast(mCols(DL_ColNum), DataloadColLink)
                            DL_Row.Add(mLinkResolver.ParseAndResolveLinks(LinkDataCol.Id, ColVal, LinkDataCol.IgnoreMissingTarget))

                        End If

                    Catch DLEx_Proc As DataloadProcessingException
                        ' Any of these exceptions aborts the whole reconcile, not just this row.
                        ' The two data exceptions report the 1-based row number and the source
                        ' column name.
                        Return rErr.AddError(CimeraServerError.CIS195(DLEx_Proc.ToString))

                    Catch DLEx_InvalidData As DataloadInvalidDataException
                        Return rErr.AddError(CimeraServerError.CIS169(RowNum, ExtDataCols(DL_ColNum).ColumnName, DLEx_InvalidData.Message))

                    Catch DLEx_NotFound As DataloadItemNotFoundException
                        Return rErr.AddError(CimeraServerError.CIS169(RowNum, ExtDataCols(DL_ColNum).ColumnName, DLEx_NotFound.Message))

                    End Try

                Next

                ' Add it to the list
                Dim RowKey As String = DirectCast(DL_Row(UIDColIdx), DataloadRowValueField).Value
                ' The UID value must be a field value, or the DirectCast fails. The first row with
                ' a given UID wins; for UIDs A, B, A, rows 1 and 2 are kept and row 3 is counted
                ' as a duplicate.
                If RowKey = "" Then
                    rErr.AddError(CimeraServerError.CIS167())
                    ctErrs_BlankKey += 1

                ElseIf DL_Rows.ContainsKey(RowKey) Then
                    ctErrs_DupKey += 1
                    rErr.AddError(CimeraServerError.CIS159(RowKey))

                Else
                    DL_Rows.Add(RowKey, DL_Row)

                End If

                RowNum += 1
            Next

            ' Go through the DL rows. Check if they exist and if they require update.
            If DL_Rows.Count > 0 Then

                ' Keys are copied into a Strings list so they can be handed out in batches.
                Dim DL_Keys As New Strings

                For Each RowKey As String In DL_Rows.Keys
                    DL_Keys.Add(RowKey)
                Next

                ' Each pass handles up to 100 UIDs with a single query. The loop ends when
                ' Batch_GetNext returns an empty set.
                Dim DL_KeySubset As Strings = DL_Keys.Batch_GetNext(100)
                While DL_KeySubset.Count > 0

                    ' Matches every UID in the batch in one IsOneOfList condition. Links are
                    ' fetched only when a link column exists, so link values can be compared
                    ' against the item's current links.
                    Dim QBlock As New QueryCondition("FLD:A$CIUID", QueryCondition.QueryOperator.IsOneOfList, DL_KeySubset)
                    Dim CIQuery As New CIQuery(CIObject.CIObjectType.CI, _
                                               If(IsLinkColPresent, ge_CIDetail.CILinks, ge_CIDetail.Summary), _
                                               ge_CIDetail.None, _
                                               ge_CIDetail.None, _
                                               QBlock, _
                                               False, _
                                               False, _
                                               Nothing, _
                                               False)
                    Dim CIs_Existing As LiveObjects = Nothing
                    RC1 = CIControl.Query(mDbAccessor, CIQuery, CIs_Existing, Nothing, Nothing, Nothing, rErr)
                    If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC1

                    ' Maps UID to object ID for the items that already exist. A batch UID missing
                    ' from this map has no item yet.
                    Dim CIUIDs As New StringCollection
                    For Each CIStem As CIStem In CIs_Existing
                        CIUIDs.Add(CIStem.CIObjID, CIStem.CIUID)
                    Next

                    For Each UID As String In DL_KeySubset

                        Dim DL_Row As DataloadRow = DL_Rows(UID)

                        ' The queried stem is used as a cheap change check first. Locks and a full
                        ' copy for update are taken only when the loaded values actually differ.
                        If CIUIDs.Exists(UID) Then
                            '--------------------------------------------------
                            ' Update the item, if required
                            Dim Stem As CIStem = CIs_Existing.GetCIStem(CIUIDs(UID))

                            ' Set values
                            DL_Row.LoadDataIntoItem(Stem)

                            ' Re-import this row if it is different from the previous update

                            If Stem.IsChanged Then

                                ' Get a lock on the CI
                                Dim CurrentItem As CIObject = Nothing : Dim Lock_CurItem As SharedResourceLock = Nothing : Dim Lock_NAK_Stem As SharedResourceLock = Nothing
                                Try
                                    ' Locks are taken in this order, DB-manager read lock and then
                                    ' exclusive NAK lock, and released in reverse order in the
                                    ' Finally block, including on Return and Continue For.
                                    RC1 = mCimeraDbManager.GetLock_CimeraDBManager(SharedResourceRequest.ResourceAccess.DBManagerReadLock, Lock_CurItem, rErr)
                                    If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC1

                                    RC1 = mCimeraDbManager.GetLock_NAK_Exclusive(Lock_NAK_Stem, rErr)
                                    If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC1

                                    RC1 = CIControl.GetCIForUpdate(mUserCreds, mCache, mCimeraDbManager.RAM, mDbAccessor, Stem.ObjectID, _
                                                                            If(IsLinkColPresent, ge_CIDetail.CILinks, ge_CIDetail.Summary), _
                                                                            CurrentItem,
                                                                            Nothing,
                                                                            False, False, Nothing, rErr)

                                    ' Codes below ConditionalError skip only this row, because
                                    ' Continue For moves to the next UID in the batch. Codes at or
                                    ' above ConditionalError abort the run.
                                    If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then

                                        rErr.AddError(CimeraServerError.CIS062())

                                        ' If we get access denied, then skip this CI.
                                        ' Otherwise, fail the dataload
                                        If RC1 >= ErrorInfo.ReturnCodes.ConditionalError Then
                                            Return RC1
                                        Else
                                            Continue For
                                        End If
                                    End If

                                    ' The clone keeps the pre-change state, because UpdateCI needs
                                    ' both the old and the new version.
                                    Dim OldVersionofCurrentItem As CIObject = CurrentItem.Clone

                                    ' Set values
                                    DL_Row.LoadDataIntoItem(CurrentItem)

                                    ' Save it
                                    If CurrentItem.IsChanged Then

                                        ' The values are loaded again into the fresh copy and
                                        ' tested again, because the full item may differ from the
                                        ' stem that was checked earlier.
                                        rErr.AddError(CimeraServerError.CIS152(UID, CurrentItem.ObjectID))

                                        ' Create the activity
                                        Dim CIAct As New Activity(mSessionId, mUserCreds.UserObjectID, Activity.ActivityType.CIUpdate, Nothing)

                                        ' Group this update and the acivity write into a single transaction.
                                        RC1 = mDbAccessor.StartTransaction(rErr)
                                        ' A transaction that cannot be started aborts the run. The
                                        ' Finally block still releases the locks.
                                        If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC1

                                        RC1 = CIControl.UpdateCI(mUserCreds, mCache, mCimeraDbManager.RAM, mDbAccessor, CIAct, OldVersionofCurrentItem, CurrentItem, False, rErr)
                                        If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then

                                            rErr.AddError(CimeraServerError.CIS053())

                                            ' The rollback happens before deciding whether to skip
                                            ' or abort, so a skipped row leaves no partial write.
                                            RC2 = mDbAccessor.RollbackTransaction(rErr)
                                            If RC2 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC2

                                            ' If we get access denied, then skip this CI.
                                            ' Otherwise, fail the dataload
                                            If RC1 >= ErrorInfo.ReturnCodes.ConditionalError Then
                                                Return RC1
                                            ElseIf PartialSuccess Then
                                                ' Skipped updates are collected and reported
                                                ' together as CIS233 in the Finally block.
                                                WarningList.Add("Update    " & UID & " (" & CurrentItem.ObjectID & ")")
                                                Continue For  ' Next row
                                            Else
                                                ' PartialSuccess is false
                                                Return RC1
                                            End If
                                        End If

                                        ' The activity record is written in the same transaction.
                                        ' If it fails, the update is rolled back with it and the
                                        ' run aborts.
                                        RC1 = TransactionLogControl.WriteActivity(mDbAccessor, CIAct, rErr)
                                        If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then
                                            RC2 = mDbAccessor.RollbackTransaction(rErr)
                                            If RC2 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC2
                                            Return RC1
                                        End If

                                        RC1 = mDbAccessor.CommitTransaction(rErr)
                                        If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC1

                                        rErr.AddError(CimeraServerError.CIS150(OldVersionofCurrentItem.ObjectID))
                                        ' Counted only after a successful commit.
                                        ctItemsUpdate += 1
                                    End If

                                Finally
                                    If Not Lock_NAK_Stem Is Nothing Then Lock_NAK_Stem.Release()
                                    If Not Lock_CurItem Is Nothing Then Lock_CurItem.Release()
                                End Try

                            Else
                                ' Counts existing rows whose source values already match the
                                ' stored item.
                                ctItemsNoChange += 1
                            End If

                        ElseIf ((mExtDataSrc.Options And ExternalDataSource.ReconcileOptions.eAddIfNotPresent) > 0) Then

                            '--------------------------------------------------
                            ' Create the item, if required

                            ' Get a lock on the CI (I know, I know... you would think creation wouldn't require a lock, but the CreateCI function calls Add2ActiveObjects, which requires a lock)
                            Dim Lock_CurItem As SharedResourceLock = Nothing : Dim Lock_NAK_Stem As SharedResourceLock = Nothing
                            ' Creation takes the same two locks in the same order as the update
                            ' path.
                            Try
                                RC1 = mCimeraDbManager.GetLock_CimeraDBManager(SharedResourceRequest.ResourceAccess.DBManagerReadLock, Lock_CurItem, rErr)
                                If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC1

                                RC1 = mCimeraDbManager.GetLock_NAK_Exclusive(Lock_NAK_Stem, rErr)
                                If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC1

                                Dim NewItem As CIObject = Nothing
                                ' BucketColIdx is valid here, because the earlier check demanded a
                                ' bucket column whenever this add option is set.
                                RC1 = CIControl.GetNewCI(mUserCreds, mCache, mCimeraDbManager.RAM, mExtDataSrc.ItemType, DirectCast(DL_Row(BucketColIdx), DataloadRowValueField).Value, NewItem, rErr)

                                If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then

                                    rErr.AddError(CimeraServerError.CIS064(mItemType.Name))

                                    ' If we get access denied, then skip this CI.
                                    ' Otherwise, fail the dataload
                                    If RC1 >= ErrorInfo.ReturnCodes.ConditionalError Then
                                        Return RC1
                                    Else
                                        ' A row whose item cannot be created with a code below
                                        ' ConditionalError is skipped without a WarningList entry.
                                        ' A code at or above it aborts the run.
                                        Continue For
                                    End If
                                End If

                                rErr.AddError(CimeraServerError.CIS151(UID))

                                ' Set values
                                DL_Row.LoadDataIntoItem(NewItem)

                                ' Create the activity object
                                Dim DLAct As New Activity(mSessionId, mUserCreds.UserObjectID, Activity.ActivityType.CICreate, Nothing)

                                ' Group this save and activity write into a single transaction
                                RC1 = mDbAccessor.StartTransaction(rErr)
                                If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC1

                                ' CreateCI runs inside the transaction, so a failure rolls back
                                ' before the skip-or-abort decision that follows.
                                RC1 = CIControl.CreateCI(mUserCreds, mCache, mCimeraDbManager.RAM, mDbAccessor, DLAct, NewItem, rErr)
                                If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then

                                    rErr.AddError(CimeraServerError.CIS019())

                                    RC2 = mDbAccessor.RollbackTransaction(rErr)
                                    If RC2 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC2

                                    ' If we get access denied, then skip this CI.
                                    ' Otherwise, fail the dataload
                                    If RC1 >= ErrorInfo.ReturnCodes.ConditionalError Then
                                        Return RC1
                                    ElseIf PartialSuccess Then
                                        WarningList.Add("Create      " & UID)
                                        Continue For  ' Next row
                                    Else
                                        ' PartialSuccess is false
                                        Return RC1
                                    End If
                                End If

                                ' As with updates, a failed activity write rolls back the new item
                                ' and aborts the run.
                                RC1 = TransactionLogControl.WriteActivity(mDbAccessor, DLAct, rErr)
                                If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then
                                    RC2 = mDbAccessor.RollbackTransaction(rErr)
                                    If RC2 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC2
                                    Return RC1
                                End If

                                RC1 = mDbAccessor.CommitTransaction(rErr)
                                If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC1

                                rErr.AddError(CimeraServerError.CIS149(NewItem.ObjectID))
                                ' A UID that has no existing item while the add option is off
                                ' falls through both branches and is not counted anywhere.
                                ctItemsCreate += 1

                            Finally
                                If Not Lock_NAK_Stem Is Nothing Then Lock_NAK_Stem.Release()
                                If Not Lock_CurItem Is Nothing Then Lock_CurItem.Release()
                            End Try
                        End If
                    Next


                    DL_KeySubset = DL_Keys.Batch_GetNext(100)
                End While
            End If


            '--------------------------------------------------
            ' Update the record of the last run time for the external data source

            RC1 = ExternalDataSourceControl.SetLastSuccessfulRunDateTime(mDbAccessor, mExtDataSrc.ObjectID, InstantOfNewStart, rErr)
            If RC1 > ErrorInfo.ReturnCodes.Good_with_Warning Then Return RC1

            ' Success when rErr's overall code is at most a warning, or below ConditionalError
            ' while PartialSuccess holds. A row skipped with a code below ConditionalError
            ' therefore still gives Good.
            If rErr.RC <= ErrorInfo.ReturnCodes.Good_with_Warning OrElse (rErr.RC < ErrorInfo.ReturnCodes.ConditionalError AndAlso PartialSuccess) Then
                Success = True
                Return ErrorInfo.ReturnCodes.Good
            End If

            Success = False
            Return rErr.RC

        Catch ex As Exception
            ' Unexpected exceptions are turned into a CIS001 entry. Success stays False, so the
            ' Finally block reports failure.
            Return rErr.AddError(CimeraServerError.CIS001(ex))

        Finally

            ' The Finally block runs on every exit, including early returns, so partial counts are
            ' reported even when the run stops midway.
            If PartialSuccess AndAlso WarningList.Count > 0 Then
                rErr.AddError(CimeraServerError.CIS233(WarningList))
            End If

            If ctErrs_BlankKey > 0 Then
                rErr.AddError(CimeraServerError.CIS234(ctErrs_BlankKey))
            End If

            If ctErrs_DupKey > 0 Then
                rErr.AddError(CimeraServerError.CIS235(ctErrs_DupKey))
            End If

            If ctItemsNoChange > 0 Then
                rErr.AddError(CimeraServerError.CIS237(ctItemsNoChange))
            End If

            If ctItemsCreate > 0 Then
                rErr.AddError(CimeraServerError.CIS244(ctItemsCreate))
            End If

            If ctItemsUpdate > 0 Then
                rErr.AddError(CimeraServerError.CIS243(ctItemsUpdate))
            End If

            ' The closing entry is added last: CIS154 with the warning count on success, otherwise
            ' CIS232.
            If Success Then
                rErr.AddError(CimeraServerError.CIS154(mExtDataSrc, WarningList.Count))
            Else
                rErr.AddError(CimeraServerError.CIS232(mExtDataSrc))
            End If

        End Try

    End Function

End Class


''' <summary>
''' Link resolver for reconciles. The inherited DataloadLinkResolver parses and resolves link
''' values, and this class supplies only the query step, using the accessor passed in.
''' </summary>
Public Class ReconcilerLinkResolver
    Inherits DataloadLinkResolver


    ''' <summary>
    ''' Used only by RunQuery.
    ''' </summary>
    Private mDbAccessor As DBAccessor


    ''' <summary>
    ''' The cache, group/user keys and item type are passed to the base resolver, and only the
    ''' accessor is kept here.
    ''' </summary>
    Public Sub New(rDbAccessor As DBAccessor, rCache As CacheBase, rGroupsAndUsersList As KeyList, rItemType As ItemType)
        MyBase.New(rCache, rGroupsAndUsersList, rItemType)

        mDbAccessor = rDbAccessor

    End Sub


    ''' <summary>
    ''' Runs the base resolver's lookup query with no extra options through the same accessor
    ''' Reconcile uses.
    ''' </summary>
    Public Overrides Function RunQuery(rQuery As CIQuery, ByRef rResults As LiveObjects, ByRef rErr As ErrorInfo) As Integer
        Return CIControl.Query(mDbAccessor, rQuery, rResults, Nothing, Nothing, Nothing, rErr)
    End Function

End Class
