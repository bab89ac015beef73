' Reads, checks, writes and audits links between configuration items. Each link is stored as two
' OLK rows, one per direction and sharing one OLK ID, plus one OLD row that holds the link's field
' data and timestamps. ProcessLinkSetChanges is the write path: it checks ValidLink, type and item
' access, then sends each added, deleted or updated link to CreateCILink, DeleteCILink or
' UpdateCILink, each of which adds an Action to the Activity on success, and it ends with a target
' link count check through GetLinkCount. PopulateCILinkSets, Query, GetCILink and
' GetUpdatedCILinksReader read links back, with BuildQuerySql and BuildCILinkFromRecord sharing
' one fixed column order. CheckSourceLinkCounts and the IntegrityCheck pair compare stored link
' counts with the minimum and maximum of a ValidLink part; the database functions return integer
' codes, treat codes above NotFound as failure and report details through the ErrorInfo passed in.
Imports ZalvaRen.Cimera.Common
''' <summary>
''' Holds only Shared members and no fields, so each call works from its arguments alone: the
''' DBAccessor for SQL, the Cache for ValidLink, Link and item type definitions, and the ErrorInfo
''' that collects errors whose codes are returned.
''' </summary>
Public Class CILinkControl
#Region "Populate, Process, Get, Create, Update and Delete"

    ''' <summary>
    ''' Loads the stored links of the items in rzCIs with a single query, attaches each link to its
    ''' source item's LinkSets and adds each link target's ObjectSpec to rzObjectBucket. CIVersion
    ''' objects use reCIVersionDetail and other objects use reCIDetail. At NumbersOnly an item gets
    ''' no links, at SummaryAndListLinks it gets only links whose VLP row has VLPListLink set, and
    ''' at Everything it gets all of its links. When no item asks for links, NotFound is returned
    ''' before any SQL is built.
    ''' </summary>
    Public Shared Function PopulateCILinkSets(ByRef rzCIs As LiveObjects, _
                                          ByVal reCIDetail As ge_CIDetail, _
                                          ByVal reCIVersionDetail As ge_CIDetail, _
                                          ByVal rblnIgnoreLinkedItemsInFinalState As Boolean, _
                                          ByVal rzVlksToIgnoreLinkedItemsInFinalState As KeyList, _
                                          ByRef rzObjectBucket As LiveObjects, _
                                          ByRef rzDBAccessor As DBAccessor, _
                                          ByRef rzErr As ErrorInfo) As Integer
        Dim lintRV As Integer
        Dim lrdr As IDataReader = Nothing
        Dim lstrSQL As String = ""
        Try
            Dim lintCIPos As Integer

            Dim lzListLinksCINumbers As New Strings
            Dim lzAllLinksCINumbers As New Strings

            Dim leDetail As ge_CIDetail

            ' LiveObjects is read by a 1-based position here, so the loop runs from 1 to Count
            ' inclusive.
            Dim lintCICount As Integer = rzCIs.Count

            For lintCIPos = 1 To lintCICount
                ' The object type of each item decides which of the two detail arguments applies
                ' to it, so versions and other items in the same call can be loaded at different
                ' depths.
                If TypeOf rzCIs.GetLiveObject(lintCIPos) Is CIVersion Then
                    leDetail = reCIVersionDetail
                Else
                    leDetail = reCIDetail
                End If

                Select Case leDetail
                    ' The NumbersOnly case puts the item in neither list, so it takes no part in
                    ' the WHERE clause and receives no links.
                    Case ge_CIDetail.NumbersOnly
                    Case ge_CIDetail.SummaryAndListLinks
                        ' IDs are wrapped in quotes after SqlLiteral doubles any embedded quote,
                        ' so they can be joined straight into the IN lists built below.
                        lzListLinksCINumbers.Add("'" & SqlLiteral(rzCIs.GetLiveObject(lintCIPos).ObjectID) & "'")
                    Case ge_CIDetail.Everything
                        lzAllLinksCINumbers.Add("'" & SqlLiteral(rzCIs.GetLiveObject(lintCIPos).ObjectID) & "'")
                End Select
            Next

            '-- The only record returned for an OLK item not meeting either of the above criteria is for a summary
            If lzAllLinksCINumbers.Count = 0 AndAlso lzListLinksCINumbers.Count = 0 Then
                ' NotFound is a non-failure code for callers, so a request where every item is
                ' NumbersOnly ends here with rzCIs and rzObjectBucket unchanged.
                Return ErrorCodes.NotFound
            End If


            ' Columns are read later by ordinal: 0 OLKID, 1 OLKVLKID, 2 OLKDir, 3 OLKObj1ID, 4
            ' OLDCreated, 5 OLDUpdated, 6 to 11 the target's OBJVIEW columns, 12 OLDData. OBJCI1
            ' is the source item and is used only by the final-state filter. VLP is joined on
            ' ValidLink and direction to supply VLPListLink, and STA is joined on the target's
            ' status to supply STAFinal. The WHERE clause is left open for the ID conditions
            ' appended next.
            lstrSQL = "SELECT OLKID,OLKVLKID,OLKDir,OLKObj1ID,OLDCreated,OLDUpdated,OBJCI2.OBJID,OBJCI2.OBJCIType,OBJCI2.OBJStatus,OBJCI2.OBJBucket,OBJCI2.OBJCIObjSpec,OBJCI2.OBJCIVObjSpec,OLDData" & _
                        " FROM ((((" & rzDBAccessor.GetTableRef("OLK") & " OLK LEFT JOIN " & rzDBAccessor.GetTableRef("OBJVIEW") & " OBJCI1 ON OLK.OLKOBj1ID = OBJCI1.OBJID) LEFT JOIN " & rzDBAccessor.GetTableRef("OBJVIEW") & " OBJCI2 ON OLK.OLKObj2ID = OBJCI2.OBJID)" & _
                        " LEFT JOIN " & rzDBAccessor.GetTableRef("OLD") & " OLD ON OLK.OLKID = OLD.OLDOLKID) LEFT JOIN " & rzDBAccessor.GetTableRef("VLP") & " VLP ON (OLK.OLKVLKID = VLP.VLPVLKID AND OLK.OLKDir = VLP.VLPDir))" & _
                        " LEFT JOIN " & rzDBAccessor.GetTableRef("STA") & " STA ON OBJCI2.OBJStatus = STA.STAID" & _
                        " WHERE ("


            Dim j As Integer
            If lzAllLinksCINumbers.Count > 0 Then
                ' IDs are split into separate IN lists that begin every 1000 entries and are
                ' joined by OR, which keeps any single IN clause from holding the whole list; with
                ' 2500 IDs, j takes the values 0, 1000 and 2000.
                For j = 0 To lzAllLinksCINumbers.Count - 1 Step 1000
                    If j = 0 Then
                        lstrSQL = lstrSQL & "OLKObj1ID IN(" & lzAllLinksCINumbers.GetRange(j, 1000).ToString & ")"
                    Else
                        lstrSQL = lstrSQL & " OR OLKObj1ID IN(" & lzAllLinksCINumbers.GetRange(j, 1000).ToString & ")"
                    End If
                Next
                ' The OR joins the Everything condition to the list-links group that follows. It
                ' is only added when that group exists, so the WHERE clause never ends with a
                ' dangling OR.
                If lzListLinksCINumbers.Count > 0 Then lstrSQL = lstrSQL & " OR "
            End If

            Dim k As Integer
            If lzListLinksCINumbers.Count > 0 Then
                ' With these extra parentheses the group reads ((OLKObj1ID IN(...) OR OLKObj1ID
                ' IN(...)) AND VLPListLink<>0). The list-link flag therefore limits only the
                ' SummaryAndListLinks items and not the items that asked for Everything.
                lstrSQL &= "("
                For k = 0 To lzListLinksCINumbers.Count - 1 Step 1000
                    If k = 0 Then
                        lstrSQL = lstrSQL & "(OLKObj1ID IN(" & lzListLinksCINumbers.GetRange(k, 1000).ToString & ")"
                    Else
                        lstrSQL = lstrSQL & " OR OLKObj1ID IN(" & lzListLinksCINumbers.GetRange(k, 1000).ToString & ")"
                    End If
                Next
                lstrSQL &= ") AND VLPListLink<>0)"
            End If

            ' Closes the "WHERE (" opened in the base statement, so the final-state condition that
            ' may follow applies to the whole ID filter rather than to its last part.
            lstrSQL &= ")"

            ' Filtering happens only when the flag is set and the key list is non-empty. Each
            ' entry is compared with text built as source type, "|", ValidLink ID, ":", direction.
            ' A row is dropped only when that text matches and the target's status has STAFinal=1.
            If rblnIgnoreLinkedItemsInFinalState AndAlso Not rzVlksToIgnoreLinkedItemsInFinalState Is Nothing AndAlso rzVlksToIgnoreLinkedItemsInFinalState.Count <> 0 Then
                '-- Comparison of ValidLinks with the CIType supplied in the format "CIType:Direction" -> "FL-CI|VLP:1" or "VLP:2"
                Dim lzVlkLiterals As New Strings
                For Each lstrVlk As String In rzVlksToIgnoreLinkedItemsInFinalState
                    lzVlkLiterals.Add("'" & SqlLiteral(lstrVlk) & "'")
                Next
                ' SQLite gets the || operator, and COALESCE keeps a missing source type from
                ' making the whole text NULL; other databases get CONCAT. Both branches build the
                ' same comparison text.
                If rzDBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLITE Then lstrSQL &= " AND NOT (STAFinal=1 AND (COALESCE(OBJCI1.OBJCIType,'')||'|'||OLKVLKID||':'||OLKDir) IN (" & lzVlkLiterals.ToString(",") & "))" Else _
                lstrSQL &= " AND NOT (STAFinal=1 AND CONCAT(OBJCI1.OBJCIType,'|',OLKVLKID,':',OLKDir) IN (" & lzVlkLiterals.ToString(",") & "))"
            End If
            ' Ordering by ValidLink and then direction returns each link set's rows together.
            lstrSQL &= " ORDER BY OLKVLKID, OLKDir"


            ' A NotFound result does not stop the method; only codes above NotFound return early,
            ' and any other result goes on to read the reader.
            lintRV = rzDBAccessor.ExecuteQuery(lstrSQL, lrdr, False, "CILinkControl::PopulateCILinkSets", rzErr)
            If lintRV > ErrorCodes.NotFound Then Return lintRV

            While lrdr.Read

                Dim lstrObjID As String
                Dim lstrObjCIType As String
                Dim lstrObjStatus As String = ""
                Dim lstrObjBucket As String
                Dim lstrObjCIObjSpec As String
                Dim lstrObjCIVObjSpec As String = ""

                ' Ordinals 6 to 11 are the target item's columns. Status (8) and version spec (11)
                ' may be NULL and default to empty strings; the other columns are read directly.
                lstrObjID = lrdr.GetString(6)
                lstrObjCIType = lrdr.GetString(7)

                If Not lrdr.IsDBNull(8) Then
                    lstrObjStatus = lrdr.GetString(8)
                End If

                lstrObjBucket = lrdr.GetString(9)
                lstrObjCIObjSpec = lrdr.GetString(10)
                If Not lrdr.IsDBNull(11) Then
                    lstrObjCIVObjSpec = lrdr.GetString(11)
                End If

                Dim lzTargetObjSpec As New ObjectSpec(lstrObjID, lstrObjCIObjSpec, lstrObjCIVObjSpec, lstrObjCIType, lstrObjBucket, lstrObjStatus)
                ' The ValidLink key is made from OLKVLKID and OLKDir, so the link joins the link
                ' set for that exact direction.
                Dim lzVLKID As New ValidLinkKey(lrdr.GetString(1), lrdr.GetString(2))

                ' The link is built at full detail, with OLKObj1ID as its source and the target
                ' spec's ID as its target. OLDCreated and OLDUpdated are stored as integers and
                ' turned into CimeraDateTime strings here.
                Dim lzCILink As New CILink(lrdr.GetString(0), ge_CILinkDetail.Everything, lzVLKID, lrdr.GetString(3), lzTargetObjSpec.ObjectID, New CimeraDateTime(CType(lrdr.GetValue(4), Integer)).ToString, New CimeraDateTime(CType(lrdr.GetValue(5), Integer)).ToString)


                Dim lstrItemNumber As String = lzCILink.SourceObjectID
                ' The source ID selects which item in rzCIs receives the link. The WHERE clause
                ' filtered on OLKObj1ID values taken from rzCIs, so each returned row's source is
                ' one of the requested items.
                rzCIs.GetCIObject(lstrItemNumber).LinkSets.AddLink(lzCILink, True)

                ' Field data is deserialized onto the same CILink object after AddLink, with
                ' FullControl access; a row with no OLDData leaves the link without user fields.
                If Not IsDBNull(lrdr.GetValue(12)) Then
                    lzCILink.Fields.DeSerializeUserFields(lrdr.GetString(12), ge_AccessLevel.FullControl)
                End If
                ' A target that is linked from several items is added to the bucket once because
                ' AddIfNotPresent is used.
                rzObjectBucket.AddIfNotPresent(lzTargetObjSpec)
            End While

            Return ErrorCodes.NoError

        Catch lex As Exception
            ' Any exception is reported as CIS282 with the SQL text attached, and that error's
            ' code is returned through lintRV below.
            lintRV = rzErr.AddError(CimeraServerError.CIS282(lex, lstrSQL))

        Finally
            ' The reader is closed on every path, including the early returns above.
            If Not lrdr Is Nothing AndAlso Not lrdr.IsClosed Then lrdr.Close()
        End Try
        Return lintRV
    End Function

    ''' <summary>
    ''' Applies the added, deleted and updated links of one link set for rzSourceCI to the database
    ''' and records them in rzActivity. Checks run in this order: ValidLink access for the set,
    ''' source type or interface match, source item access, and then for each link the source status
    ''' (checked once), the target's validity and the target's access. The first failure returns at
    ''' once, so links earlier in the collection may already be written. At the end, the target
    ''' sides' link counts are checked and the link set is merged into rzSourceCI.LinkSets.
    ''' </summary>
    Public Shared Function ProcessLinkSetChanges(rzUserCreds As UserCredentials, _
                                                 rzCache As Cache, _
                                                 rzRAM As ResourceAccessManager, _
                                                 rzDBAccessor As DBAccessor, _
                                                 rzActivity As Activity, _
                                                 rzSourceCI As CIObject, _
                                                 rzLinkset As LinkSet, _
                                                 rzErr As ErrorInfo) As Integer
        Try
            Dim lintRV As Integer

            Dim lzLinkSetChanges As CILinkDataCollection = rzLinkset.CILinks.GetChangedLinks
            ' With nothing changed, no check runs and rzSourceCI.LinkSets is left as it was.
            If lzLinkSetChanges.Count = 0 Then Return ErrorCodes.NoError

            Dim lstrValidLinkID As String = rzLinkset.ValidLinkKey.Id
            Dim lzcacheVL As ValidLink = rzCache.ValidLinks(lstrValidLinkID)
            ' SourcePart and TargetPart are chosen by the link set's direction, so lzVLP describes
            ' the rzSourceCI side and lzTargetVLP the far side. Their AccessRequired values drive
            ' the access checks below.
            Dim lzVLP As ValidLinkPart = lzcacheVL.SourcePart(rzLinkset.ValidLinkKey.Direction)
            Dim lzTargetVLP As ValidLinkPart = lzcacheVL.TargetPart(rzLinkset.ValidLinkKey.Direction)


            '-- Check security on the ValidLink for the Source CIType
            lintRV = CheckSecurityOnTheValidLink(rzUserCreds, rzCache, rzRAM, lzcacheVL, lzLinkSetChanges, rzErr)
            ' On failure the ErrorInfo's RC is returned rather than lintRV.
            If lintRV > ErrorCodes.NoError Then Return rzErr.RC

            '-- Retrieve validTypeCriteria for the Source CIObject
            '-- Also, check for Interface ValidLinks
            Dim lzValidTypeCriteria As ValidTypeCriteria = Nothing
            ' For interface ValidLinks only the object type has to match (CIS258 otherwise) and
            ' lzValidTypeCriteria stays Nothing, so the status check for added links is skipped.
            ' Other ValidLinks need criteria that match the source's object type and its item type
            ' ancestors, or CIS259 is returned.
            If lzcacheVL.Type = ValidLink.LinkType.Class_Interface Then
                If Not rzSourceCI.ObjType = lzcacheVL.InterTypeObjType Then
                    lintRV = rzErr.AddError(CimeraServerError.CIS258(rzCache.CITypes(rzSourceCI.CIType).Name, lzcacheVL.ToString))
                    Return lintRV
                End If
            Else
                lzValidTypeCriteria = lzVLP.ValidLinkTypes.GetTypeCriteria(rzSourceCI.ObjType, rzCache.CITypes.GetAncestors(rzSourceCI.CIType))
                If lzValidTypeCriteria Is Nothing Then
                    lintRV = rzErr.AddError(CimeraServerError.CIS259(rzCache.CITypes(rzSourceCI.CIType).Name, lzcacheVL.ToString))
                    Return lintRV
                End If
            End If

            '-- Check whether the user is allowed to access the Source CIObject in a required way
            If lzVLP.AccessRequired >= ge_AccessLevel.AllowEdit Then
                Dim lstrMessage As String = ""
                Dim lzRAP As ResourceAccessProfile = Nothing
                lintRV = CIControl.CheckCIAccess(rzUserCreds, rzCache, rzRAM, rzDBAccessor, rzSourceCI.ObjectID, lzVLP.AccessRequired, lzRAP, lstrMessage, rzErr)
                ' Source access is checked only when the part requires AllowEdit or more. Codes
                ' above Unauthorized are passed up unchanged; other failing codes are replaced by
                ' CIS291, which names the user, the source, the ValidLink, the resolved message
                ' and the access profile.
                If lintRV > ErrorCodes.NotFound Then
                    If lintRV > ErrorCodes.Unauthorized Then
                        Return lintRV
                    Else
                        lintRV = rzErr.AddError(CimeraServerError.CIS291(rzUserCreds.Userid, rzCache.ResolveObjectReferences(rzSourceCI.ToString), lzcacheVL.ToString, rzCache.ResolveObjectReferences(lstrMessage), lzRAP.ToString(rzCache)))
                        Return lintRV
                    End If
                End If
            End If

            '-- Loop through link changes - carry out each one
            Dim lblnSourceCIStatusHasBeenChecked As Boolean = False
            ' One ExpressionEvaluator, built from the database's working calendar and the current
            ' user, is shared by every create and update in this call. Using disposes it after the
            ' link set has been merged.
            Using lzEvaluator As New ExpressionEvaluator(rzDBAccessor.DbInfo.CimeraDb.WorkingCalendar, rzCache.Users(rzUserCreds.UserObjectID), Nothing)
                ' Collects "reversed key|target ID" entries for CheckTargetLinkCounts.
                ' AddIfNotPresent keeps one entry per target, even when several changes touch it.
                Dim lkeyListTargetItemThatNeedLinkCountChecking As New KeyList
                ' The changed-links collection is 1-based, and links are applied in collection
                ' order.
                For i As Integer = 1 To lzLinkSetChanges.Count
                    Dim llinkdata As CILinkData = lzLinkSetChanges.Item(i)

                    If Not llinkdata.ChangeType = CILinkData.LinkChange.NoChange Then

                        Select Case llinkdata.ChangeType

                            Case CILinkData.LinkChange.Added
                                '-- Check Source CIObject's Status
                                If Not lblnSourceCIStatusHasBeenChecked Then
                                    '-- But only check if it has not already been checked and:
                                    ' *the Source CIObject is not a Versionable item and...
                                    ' *...the ValidTypeCriteria restrict the statuses allowed for linking
                                    If CIObject.GetCIObjType(rzSourceCI.ObjectID) <> CIObject.CIObjectType.ciVersionable Then
                                        If Not lzValidTypeCriteria Is Nothing AndAlso lzValidTypeCriteria.ValidStatusList.Count > 0 Then
                                            Dim lstrStatusID As String
                                            ' The status comes from the class that matches the
                                            ' object type: CIVersion for versions, and
                                            ' NonVersionableCI otherwise.
                                            If rzSourceCI.ObjType = CIObject.CIObjectType.ciVersion Then
                                                lstrStatusID = CType(rzSourceCI, CIVersion).CIStatus
                                            Else
                                                lstrStatusID = CType(rzSourceCI, NonVersionableCI).CIStatus
                                            End If
                                            ' A status outside the criteria's list refuses every
                                            ' addition in this call with CIS050, because the check
                                            ' runs on the first added link before any insert.
                                            If Not lzValidTypeCriteria.ValidStatusList.Contains(lstrStatusID) Then
                                                lintRV = rzErr.AddError(CimeraServerError.CIS050(rzSourceCI.ObjectID, rzCache.ToString(lstrStatusID), rzCache.ToString(rzLinkset.ValidLinkKey.Id), rzLinkset.ValidLinkKey.Direction.ToString))
                                                Return lintRV
                                            End If
                                        End If
                                    End If
                                    ' The flag is set whether or not a check actually ran, so the
                                    ' status test happens at most once per call.
                                    lblnSourceCIStatusHasBeenChecked = True
                                End If

                                Dim lzTargetCIObject As CIObject = Nothing

                                ' ValidateTargetCI loads the target into lzTargetCIObject.
                                ' CreateCILink uses that object's text for its duplicate message
                                ' and its audit action.
                                lintRV = ValidateTargetCI(rzUserCreds, rzCache, rzRAM, rzDBAccessor, rzSourceCI, llinkdata.CILink.TargetObjectID, lzcacheVL, rzLinkset.ValidLinkKey.Direction, lzTargetCIObject, rzErr)

                                If lintRV > ErrorCodes.NotFound Then
                                    Return lintRV
                                End If

                                ' The source ID is written onto the incoming link before
                                ' CreateCILink, which stores it in both OLK rows and in the
                                ' Action.
                                llinkdata.CILink.SourceObjectID = rzSourceCI.ObjectID
                                lintRV = CreateCILink(rzCache, rzDBAccessor, rzActivity, lzcacheVL, llinkdata.CILink, rzSourceCI.ToString, lzTargetCIObject.ToString, lzEvaluator, rzErr)
                                If lintRV > ErrorCodes.NotFound Then
                                    ' A second error naming source, target and ValidLink is added
                                    ' for context. The original failing code stays in lintRV and
                                    ' is returned by the check after the Select.
                                    rzErr.AddError(CimeraServerError.CIS276(rzCache.ResolveObjectReferences(rzSourceCI.ToString), rzCache.ResolveObjectReferences(lzTargetCIObject.ToString), lzcacheVL.ToString))
                                End If

                            Case CILinkData.LinkChange.Deleted
                                '-- Check access to the Target CIObject
                                Dim lstrTargetObjectID As String = llinkdata.CILink.TargetObjectID
                                ' Deletes and updates check the target's access level from the far
                                ' side of the ValidLink; levels below AllowEdit skip the check,
                                ' and failures map to CIS067 here and CIS066 for updates.
                                If lzTargetVLP.AccessRequired >= ge_AccessLevel.AllowEdit Then
                                    Dim lstrMessage As String = ""
                                    Dim lzRAP As ResourceAccessProfile = Nothing
                                    lintRV = CIControl.CheckCIAccess(rzUserCreds, rzCache, rzRAM, rzDBAccessor, lstrTargetObjectID, lzTargetVLP.AccessRequired, lzRAP, lstrMessage, rzErr)
                                    If lintRV > ErrorCodes.NotFound Then
                                        If lintRV > ErrorCodes.Unauthorized Then
                                            Return lintRV
                                        Else
                                            lintRV = rzErr.AddError(CimeraServerError.CIS067(rzUserCreds.Userid, rzCache.ResolveObjectReferences(rzSourceCI.ToString), lstrTargetObjectID, lzcacheVL.ToString, rzCache.ResolveObjectReferences(lstrMessage), lzRAP.ToString(rzCache)))
                                            Return lintRV
                                        End If
                                    End If
                                End If

                                ' Only the link's ID is passed; DeleteCILink reads the stored link
                                ' again before removing it.
                                lintRV = DeleteCILink(rzCache, rzDBAccessor, rzActivity, lzcacheVL, llinkdata.ObjectID, rzErr)

                            Case CILinkData.LinkChange.Updated
                                '-- Check access to the Target CIObject
                                Dim lstrTargetObjectID As String = llinkdata.CILink.TargetObjectID
                                If lzTargetVLP.AccessRequired >= ge_AccessLevel.AllowEdit Then
                                    Dim lstrMessage As String = ""
                                    Dim lzRAP As ResourceAccessProfile = Nothing
                                    lintRV = CIControl.CheckCIAccess(rzUserCreds, rzCache, rzRAM, rzDBAccessor, lstrTargetObjectID, lzTargetVLP.AccessRequired, lzRAP, lstrMessage, rzErr)
                                    If lintRV > ErrorCodes.NotFound Then
                                        If lintRV > ErrorCodes.Unauthorized Then
                                            Return lintRV
                                        Else
                                            lintRV = rzErr.AddError(CimeraServerError.CIS066(rzUserCreds.Userid, rzCache.ResolveObjectReferences(rzSourceCI.ToString), lstrTargetObjectID, lzcacheVL.ToString, rzCache.ResolveObjectReferences(lstrMessage), lzRAP.ToString(rzCache)))
                                            Return lintRV
                                        End If
                                    End If
                                End If

                                ' The whole CILinkData is passed so UpdateCILink can replace its
                                ' CILink with the stored copy once the update succeeds.
                                lintRV = UpdateCILink(rzUserCreds, rzCache, rzRAM, rzDBAccessor, rzActivity, lzcacheVL, llinkdata, lzEvaluator, rzErr)

                        End Select

                        ' This is the one failure exit shared by the three change types; a failing
                        ' change stops the loop before later links are applied.
                        If lintRV > ErrorCodes.NotFound Then
                            Return lintRV
                        End If

                        '-- Add target CIObjects for link added/removed to the keylist 
                        If llinkdata.ChangeType = CILinkData.LinkChange.Added OrElse llinkdata.ChangeType = CILinkData.LinkChange.Deleted Then
                            ' Adding or deleting a link changes the target's count in the reverse
                            ' direction, so the key is reversed and paired with the target ID;
                            ' updates leave counts alone and are not recorded. Example: a Forward
                            ' link from A to B records the reversed key followed by |B.
                            Dim reverseVLKey As ValidLinkKey = New ValidLinkKey(llinkdata.CILink.ValidLinkObjectID, llinkdata.CILink.Direction)
                            lkeyListTargetItemThatNeedLinkCountChecking.AddIfNotPresent(reverseVLKey.ToReverseKey.ToString & "|" & llinkdata.CILink.TargetObjectID)
                        End If
                    End If
                Next

                If lkeyListTargetItemThatNeedLinkCountChecking.Count > 0 Then
                    ' Targets are checked once, after the loop, so their counts reflect the whole
                    ' set of changes rather than each step along the way.
                    lintRV = CheckTargetLinkCounts(lkeyListTargetItemThatNeedLinkCountChecking, rzCache, rzDBAccessor, rzErr)
                    If lintRV > ErrorCodes.NotFound Then Return lintRV
                End If

                '-- IF user carries out multiple linksets in an Activity then we need to ensure that their changes are all merged into the source CI object.
                If rzSourceCI.LinkSets.Exists(rzLinkset.ValidLinkKey) Then
                    '-- If the EXISTING linkset is NOT the one we have passed in then update it with changes
                    If Not rzLinkset Is rzSourceCI.LinkSets(rzLinkset.ValidLinkKey) Then
                        ' The comparison is by reference: when the item already holds this same
                        ' LinkSet object, nothing is merged. A different object with the same key
                        ' receives the changes, and a key not yet present gets the passed set
                        ' added.
                        rzSourceCI.LinkSets(rzLinkset.ValidLinkKey).ApplyLinksetChanges(rzLinkset)
                    End If
                Else
                    rzSourceCI.LinkSets.Add(rzLinkset)
                End If
            End Using

        Catch lex As Exception
            ' Any exception is reported as CIS001, and that error's code is returned.
            Return rzErr.AddError(CimeraServerError.CIS001(lex))
        End Try
        Return ErrorCodes.NoError
    End Function

    ''' <summary>
    ''' Checks each ValidLink key in rzValidLinkKeysToCheck against the source part's MinLinks and
    ''' MaxLinks for rzSourceCI, counting OLK rows through GetLinkCount. A MaxLinks of 0 means no
    ''' maximum, and a key with both limits at 0 is not counted at all. A key can add a too-many
    ''' error, a too-few error or both, and the result is the largest code added, or 0 when every
    ''' key passes. Example: MinLinks 1, MaxLinks 3 and a count of 4 add CIS071 only.
    ''' </summary>
    Public Shared Function CheckSourceLinkCounts(ByVal rzSourceCI As CIObject, _
                                                 ByVal rzValidLinkKeysToCheck As KeyList, _
                                           rzCache As Cache, _
                                           ByVal rzDBAccessor As DBAccessor, _
                                           ByVal rzErr As ErrorInfo) As Integer
        Try
            Dim lintRV As Integer

            Dim lintGreatestReturnCode As Integer = 0

            For Each lstrValidLinkKey As String In rzValidLinkKeysToCheck
                ' Each entry is parsed from its string form, and the same string is used later as
                ' the key of the form display item.
                Dim lzValidLinkKey As New ValidLinkKey(lstrValidLinkKey)
                Dim lzcacheVL As ValidLink = rzCache.ValidLinks(lzValidLinkKey.Id)
                Dim lzVLP As ValidLinkPart = lzcacheVL.SourcePart(lzValidLinkKey.Direction)

                If lzVLP.MinLinks > 0 OrElse lzVLP.MaxLinks > 0 Then 'No need to check if there are no min/max values
                    Dim lintLinkCount As Integer
                    ' The count is taken for the source's own ObjectID in the key's direction, so
                    ' it covers this item's links on that side.
                    lintRV = GetLinkCount(rzDBAccessor, lzcacheVL.ObjectID, lzValidLinkKey.Direction.ToString, rzSourceCI.ObjectID, lintLinkCount, rzErr)
                    If lintRV > ErrorCodes.NotFound Then
                        Return lintRV
                    End If

                    '-- If the link count fails check then add the relevant error
                    If (lzVLP.MaxLinks > 0 AndAlso lintLinkCount > lzVLP.MaxLinks) OrElse lintLinkCount < lzVLP.MinLinks Then
                        '-- Get fieldNo from DisplayItems or label from cache
                        Dim lzCIType As ItemType = rzCache.CITypes(rzSourceCI.CIType)
                        Dim lzFDIC As FormDisplayItemCollection = Nothing
                        ' Versions take their labels from CIVDisplayItems and other items from
                        ' CIDisplayItems, so the label in an error matches the form the user sees.
                        If rzSourceCI.ObjType = CIObject.CIObjectType.ciVersion Then
                            lzFDIC = lzCIType.CIVDisplayItems
                        Else
                            lzFDIC = lzCIType.CIDisplayItems
                        End If

                        Dim lstrLabelText As String = lzcacheVL.Name   'Default value if the ValidLink is not in FDI
                        If lzFDIC.Exists(lstrValidLinkKey) Then
                            lstrLabelText = lzFDIC(lstrValidLinkKey).DisplayItemLabelTextOrLabelText
                        End If


                        If lzVLP.MaxLinks > 0 AndAlso lintLinkCount > lzVLP.MaxLinks Then
                            ' Math.Max keeps the largest code added so far, and the loop goes on,
                            ' so errors for every failing key are collected before returning.
                            lintGreatestReturnCode = Math.Max(lintGreatestReturnCode, rzErr.AddError(CimeraServerError.CIS071(lzcacheVL, lzVLP.MaxLinks, rzCache.ResolveObjectReferences(rzSourceCI.ToString), lstrLabelText)))
                        End If

                        If lintLinkCount < lzVLP.MinLinks Then
                            lintGreatestReturnCode = Math.Max(lintGreatestReturnCode, rzErr.AddError(CimeraServerError.CIS072(lzcacheVL, lzVLP.MinLinks, rzCache.ResolveObjectReferences(rzSourceCI.ToString), lstrLabelText)))
                        End If

                    End If
                End If
            Next

            Return lintGreatestReturnCode

        Catch lex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(lex))
        End Try
    End Function

    '-- Check target item link counts.
    Private Shared Function CheckTargetLinkCounts(rzTargetItemThatNeedLinkCountChecking As KeyList, _
                               rzCache As Cache, _
                               ByVal rzDBAccessor As DBAccessor, _
                               ByVal rzErr As ErrorInfo) As Integer
        ' Runs the same limit test as CheckSourceLinkCounts for the far ends of links that were
        ' just added or deleted. Each entry has the form "key|targetID" as built in
        ' ProcessLinkSetChanges, with the key already reversed, so SourcePart of it describes the
        ' target's side and GetLinkCount counts the target's rows. A target that fails is loaded
        ' read-only only to get its item type, label and text for CIS060 (too many) or CIS061 (too
        ' few).
        Try
            Dim lintRV As Integer
            Dim lintGreatestReturnCode As Integer = 0
            Dim lintLinkCount As Integer

            For Each lstrValidLinkKeyAndTargetID As String In rzTargetItemThatNeedLinkCountChecking
                ' Element 0 is taken as the key and element 1 as the target ID, so the split
                ' assumes the key text itself contains no "|".
                Dim lstrVLKeyAndTargetID = lstrValidLinkKeyAndTargetID.Split("|"c)
                Dim lzValidLinkKey As New ValidLinkKey(lstrVLKeyAndTargetID(0))
                Dim lstrTargetObjectID = lstrVLKeyAndTargetID(1)

                Dim lzcacheVL As ValidLink = rzCache.ValidLinks(lzValidLinkKey.Id)
                Dim lzVLP As ValidLinkPart = lzcacheVL.SourcePart(lzValidLinkKey.Direction)

                If lzVLP.MinLinks > 0 OrElse lzVLP.MaxLinks > 0 Then 'No need to check if there are no min/max values
                    ' lintLinkCount is shared across iterations, but GetLinkCount resets it to 0
                    ' after each successful query, so no count carries over from one target to the
                    ' next.
                    lintRV = GetLinkCount(rzDBAccessor, lzcacheVL.ObjectID, lzValidLinkKey.Direction.ToString, lstrTargetObjectID, lintLinkCount, rzErr)
                    If lintRV > ErrorCodes.NotFound Then
                        Return lintRV
                    End If

                    '-- If the link count fails check then add the relevant error
                    If (lzVLP.MaxLinks > 0 AndAlso lintLinkCount > lzVLP.MaxLinks) OrElse lintLinkCount < lzVLP.MinLinks Then
                        '-- Get fieldNo from DisplayItems or label from cache
                        Dim lzTargetCI As CIObject = Nothing
                        Dim lzPermBuck As New ReadPermittedBucketsAndItemTypes(Nothing, True, Nothing, True)
                        ' SummaryAndAuditInfo detail is enough here, because the loaded target is
                        ' used only for its item type, object type and description.
                        lintRV = CIControl.GetReadOnlyCI(lzPermBuck, rzDBAccessor, lstrTargetObjectID, ge_CIDetail.SummaryAndAuditInfo, lzTargetCI, Nothing, False, Nothing, False, Nothing, Nothing, rzErr)

                        If lintRV > ErrorCodes.NotFound Then Return lintRV


                        Dim lzCIType As ItemType = rzCache.CITypes(lzTargetCI.CIType)
                        Dim lzFDIC As FormDisplayItemCollection = Nothing
                        If lzTargetCI.ObjType = CIObject.CIObjectType.ciVersion Then
                            lzFDIC = lzCIType.CIVDisplayItems
                        Else
                            lzFDIC = lzCIType.CIDisplayItems
                        End If

                        Dim lstrLabelText As String = lzcacheVL.Name   'Default value if the ValidLink is not in FDI
                        ' The display item lookup uses the reversed key's text, the same key the
                        ' target's own form would use for this link.
                        If lzFDIC.Exists(lzValidLinkKey.ToString) Then
                            lstrLabelText = lzFDIC(lzValidLinkKey.ToString).DisplayItemLabelTextOrLabelText
                        End If


                        If lzVLP.MaxLinks > 0 AndAlso lintLinkCount > lzVLP.MaxLinks Then
                            lintGreatestReturnCode = Math.Max(lintGreatestReturnCode, rzErr.AddError(CimeraServerError.CIS060(lzcacheVL, lzVLP.MaxLinks, rzCache.ResolveObjectReferences(lzTargetCI.ToString), lstrLabelText)))
                        End If

                        If lintLinkCount < lzVLP.MinLinks Then
                            lintGreatestReturnCode = Math.Max(lintGreatestReturnCode, rzErr.AddError(CimeraServerError.CIS061(lzcacheVL, lzVLP.MinLinks, rzCache.ResolveObjectReferences(lzTargetCI.ToString), lstrLabelText)))
                        End If

                    End If
                End If
            Next
            Return lintGreatestReturnCode

        Catch lex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(lex))
        End Try
    End Function
    ''' <summary>
    ''' Counts OLK rows for one ValidLink, direction and Obj1ID, which is the number of links the
    ''' object has on that side. Every link is stored once in each direction, so the object may be
    ''' either end of the link as it was created. rintCount is set to 0 only after the query
    ''' succeeds, and it stays 0 if no row is read.
    ''' </summary>
    Private Shared Function GetLinkCount(rzDBAccessor As DBAccessor, rstrOLKVLKID As String, rstrOLKDir As String, rstrOLKObj1ID As String, ByRef rintCount As Integer, rzErr As ErrorInfo) As Integer
        Dim lrdr As IDataReader = Nothing
        Try
            Dim lstrSQL As String = "SELECT COUNT(*) FROM " & rzDBAccessor.GetTableRef("OLK") & " WHERE OLKVLKID='" & SqlLiteral(rstrOLKVLKID) & "' AND OLKDir='" & SqlLiteral(rstrOLKDir) & "' AND OLKObj1ID='" & SqlLiteral(rstrOLKObj1ID) & "'"

            Dim lintRV As Integer = rzDBAccessor.ExecuteQuery(lstrSQL, lrdr, False, "CILinkControl::GetLinkCount", rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If

            rintCount = 0
            While lrdr.Read
                rintCount = lrdr.GetInt32(0)
            End While
            lrdr.Close()

            Return ErrorCodes.NoError
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If Not lrdr Is Nothing AndAlso Not lrdr.IsClosed Then lrdr.Close()
        End Try
    End Function

    ''' <summary>
    ''' The level required comes from the changed links as a whole through
    ''' GetSecurityAccessRequired, so one check covers the full set. Access is checked on the
    ''' VALIDLINKS resource for this ValidLink, and any code above NotFound becomes CIS294 with the
    ''' required level, the resolved message and the access profile.
    ''' </summary>
    Private Shared Function CheckSecurityOnTheValidLink(ByRef rzUserCreds As UserCredentials, ByRef rzCache As Cache, ByRef rzRAM As ResourceAccessManager, rzValidLink As ValidLink, rzCILinkData_ChangedLinks As CILinkDataCollection, ByRef rzErr As ErrorInfo) As Integer
        Dim lintRV As Integer

        Dim leAccessRequired As ge_AccessLevel = rzCILinkData_ChangedLinks.GetSecurityAccessRequired
        Dim leAccessLevelFound As ge_AccessLevel
        Dim lzRAP As ResourceAccessProfile = Nothing
        Dim lstrMessage As String = ""
        lintRV = rzRAM.CheckAccess(rzUserCreds,
                                   Nothing,
                                   ResourceAccessProfile.VALIDLINKS,
                                   rzValidLink.ObjectID,
                                   leAccessRequired,
                                   leAccessLevelFound,
                                   lzRAP,
                                   lstrMessage,
                                   rzErr)
        If lintRV > ErrorCodes.NotFound Then
            Return rzErr.AddError(CimeraServerError.CIS294(rzUserCreds.Userid, rzValidLink.ToString, leAccessRequired.ToString, rzCache.ResolveObjectReferences(lstrMessage), lzRAP.ToString(rzCache)))
        End If
        Return ErrorCodes.NoError
    End Function

    ''' <summary>
    ''' Loads the item named by rstrTargetID and confirms it may be linked from rzSourceCI. It must
    ''' exist (CIS003), differ from the source (CIS257), allow the target part's AccessRequired when
    ''' that is above ReadOnly (CIS028), and pass the ValidLink's type criteria. rzTargetCI is
    ''' assigned before the self-link and access checks, so it can be filled even when an error is
    ''' returned.
    ''' </summary>
    Public Shared Function ValidateTargetCI(ByRef rzUserCreds As UserCredentials, _
                                                  ByRef rzCache As Cache, _
                                                  ByRef rzRAM As ResourceAccessManager, _
                                                  ByRef rzDBAccessor As DBAccessor, _
                                                  ByRef rzSourceCI As CIObject, _
                                                  ByVal rstrTargetID As String, _
                                                  ByRef rzValidLink As ValidLink, _
                                                  ByRef reValidLinkDirection As ValidLink.Direction, _
                                                  ByRef rzTargetCI As CIObject, _
                                                  ByRef rzErr As ErrorInfo) As Integer
        Dim lintRV As Integer
        Dim lzVLP As ValidLinkPart = rzValidLink.TargetPart(reValidLinkDirection)
        Dim lzCIQ As CIQuery = Nothing
        ' The single condition matches the item's FLD:A$CIOBJID to the target ID, so at most the
        ' named item is returned.
        Dim lzQC As New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.Equals, rstrTargetID)


        ' The object type is taken from the ID by GetCIObjType, and each type gets its own
        ' CIQuery; for versions, NumbersOnly and SummaryAndAuditInfo swap places compared with the
        ' other two types.
        Select Case CIObject.GetCIObjType(rstrTargetID)
            Case CIObject.CIObjectType.ciNonVersionable
                lzCIQ = New CIQuery(CIObject.CIObjectType.ciNonVersionable, ge_CIDetail.SummaryAndAuditInfo, ge_CIDetail.NumbersOnly, ge_CIDetail.NumbersOnly, lzQC, False, False, Nothing, False)
            Case CIObject.CIObjectType.ciVersionable
                lzCIQ = New CIQuery(CIObject.CIObjectType.ciVersionable, ge_CIDetail.SummaryAndAuditInfo, ge_CIDetail.NumbersOnly, ge_CIDetail.NumbersOnly, lzQC, False, False, Nothing, False)
            Case CIObject.CIObjectType.ciVersion
                lzCIQ = New CIQuery(CIObject.CIObjectType.ciVersion, ge_CIDetail.NumbersOnly, ge_CIDetail.SummaryAndAuditInfo, ge_CIDetail.SummaryAndAuditInfo, lzQC, False, False, Nothing, False)
        End Select

        Dim lzLiveObjects As LiveObjects = Nothing
        ' The same LiveObjects variable is passed as both the result and the bucket, so the target
        ' and any related specs end up in one collection.
        lintRV = CIControl.Query(rzDBAccessor, lzCIQ, lzLiveObjects, Nothing, lzLiveObjects, Nothing, rzErr)

        '-- Database error
        If lintRV > ErrorCodes.NotFound Then
            Return lintRV

        Else
            '-- Item not found
            If lzLiveObjects.Count = 0 Then
                ' An empty result, including one where Query returned NotFound, is reported as the
                ' target not existing.
                Return rzErr.AddError(CimeraServerError.CIS003(rstrTargetID, rzDBAccessor.DbInfo))
            End If

            ' The loaded item is taken by ID rather than by position, because the collection can
            ' also hold other related objects.
            rzTargetCI = lzLiveObjects.GetCIObject(rstrTargetID)

            '-- Check that this CIObject is not also the Source CIObject
            If rstrTargetID = rzSourceCI.ObjectID Then
                '-- Can't link to yourself!
                Return rzErr.AddError(CimeraServerError.CIS257(rzCache.ResolveObjectReferences(rzSourceCI.ToString)))
            End If

            '-- Check whether the user is allowed to access the Target CIObject in the required way
            If lzVLP.AccessRequired > ge_AccessLevel.ReadOnly Then
                Dim lstrMessage As String = ""
                Dim lzRAP As ResourceAccessProfile = Nothing
                ' This overload is given the objects already loaded, and failures map as
                ' elsewhere: codes above Unauthorized pass up unchanged, and the rest become
                ' CIS028.
                lintRV = CIControl.CheckCIAccess(rzUserCreds, rzCache, rzRAM, rzDBAccessor, rstrTargetID, lzLiveObjects, lzVLP.AccessRequired, lzRAP, lstrMessage, rzErr)

                If lintRV > ErrorCodes.NotFound Then
                    If lintRV > ErrorCodes.Unauthorized Then
                        Return lintRV
                    Else
                        Return rzErr.AddError(CimeraServerError.CIS028(rzUserCreds.Userid, rzCache.ResolveObjectReferences(rzSourceCI.ToString), rzCache.ResolveObjectReferences(rzTargetCI.ToString), rzValidLink.ToString, rzCache.ResolveObjectReferences(lstrMessage), lzRAP.ToString(rzCache)))
                    End If
                End If
            End If

            ' Checking item types and statuses against the ValidLink's criteria is left to
            ' ValidLink; only its code decides between failure and NoError.
            lintRV = ValidLink.ValidateTargetCI_ValidTypeCriteria(rzCache, rzSourceCI, rzTargetCI, rzValidLink, reValidLinkDirection, rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            Else
                Return ErrorCodes.NoError
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads one link by its OLK ID at full detail, limited to the Forward and Backward rows, so
    ''' rows stored in another direction such as Delivery are not matched. Query fills
    ''' rzObjectBucket with the source and target specs, which UpdateCILink and DeleteCILink use to
    ''' describe the link in their Actions. A link that is not found, or whose target is missing
    ''' from the bucket, is reported as CIS003.
    ''' </summary>
    Public Shared Function GetCILink(ByRef rzDBAccessor As DBAccessor, _
                                     ByVal rstrCILinkObjID As String, _
                                     ByRef rzCILink As CILink, _
                                     ByRef rzObjectBucket As LiveObjects, _
                                     ByRef rzErr As ErrorInfo) As Integer
        Try
            Dim lintRV As Integer


            Dim lzQC1 As New QueryCondition("FLD:A$OLKID", QueryCondition.QueryOperator.Equals, rstrCILinkObjID)
            Dim lzQC2 As New QueryCondition("FLD:A$OLKDIR", QueryCondition.QueryOperator.InList)
            lzQC2.AddValue(ValidLink.Direction.Forward.ToString)
            lzQC2.AddValue(ValidLink.Direction.Backward.ToString)
            Dim lzQueryANDBlocks As QueryAND = New QueryAND(New QueryBlock() {lzQC1, lzQC2})
            ' Everything detail makes BuildQuerySql join the OLD row and add OLDData, so the link
            ' comes back with its fields and timestamps.
            Dim lzCILinkQuery As CILinkQuery = New CILinkQuery(ge_CILinkDetail.Everything, lzQueryANDBlocks, False, False)
            Dim lzQueryResults As LiveObjects = Nothing
            lintRV = Query(rzDBAccessor, lzCILinkQuery, lzQueryResults, rzObjectBucket, rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If


            ' Results are looked up by the link's ID, so the presence of either direction's row is
            ' enough for the link to be found.
            If lzQueryResults.Exists(rstrCILinkObjID) Then
                rzCILink = lzQueryResults.GetCILink(rstrCILinkObjID)

                '-- Check that the Target CIObject SpecLine is in the bucket
                Dim lstrTargetObjectID As String = rzCILink.TargetObjectID
                If Not rzObjectBucket.Exists(lstrTargetObjectID) Then
                    Return rzErr.AddError(CimeraServerError.CIS003(lstrTargetObjectID, rzDBAccessor.DbInfo))
                End If

            Else
                Return rzErr.AddError(CimeraServerError.CIS003(rstrCILinkObjID, rzDBAccessor.DbInfo))
            End If

            Return ErrorCodes.NoError
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ''' <summary>
    ''' Checks and writes one new link. First comes a duplicate check when the ValidLink does not
    ''' allow multiple links. Then come mandatory, read-only, per-field and unknown-field checks
    ''' against the Link definition. Two OLK rows, one OLD row and the field values are then
    ''' written, and a LinkCreate Action is added to rzActivity. All checks run before the first
    ''' insert, so a refused link writes nothing.
    ''' </summary>
    Private Shared Function CreateCILink(ByRef rzCache As Cache, _
                                         ByRef rzDBAccessor As DBAccessor, _
                                         ByVal rzActivity As Activity, _
                                         ByRef rzValidLink As ValidLink, _
                                         ByRef rzCILink As CILink, _
                                         ByVal rstrSourceCISpec As String, _
                                         ByVal rstrTargetCISpec As String, _
                                         ByRef rzEvaluator As ExpressionEvaluator, _
                                         ByRef rzErr As ErrorInfo) As Integer
        Dim lintNextNumber As Integer
        Dim lrdr As IDataReader = Nothing
        Try
            Dim lintRV As Integer
            Dim lstrSQL As String
            Dim lzDateTimeNow As CimeraDateTime
            Dim prm As DBRequestParmList

            '-- Check whether both SourceCI and TargetCI are already linked. Return an appropriate error that "User must select 'change Link' rather than add/create Link" if so.
            '-- Get the link record for this ValidLink and determine if the ObjectIDs for both source & original objects are used
            If Not rzValidLink.MultipleLinks Then
                ' Only an exact repeat is refused: same ValidLink, direction, source and target.
                ' With MultipleLinks set this query is skipped and the same pair may be linked
                ' again.
                lstrSQL = "SELECT OLKID FROM " & rzDBAccessor.GetTableRef("OLK") & " WHERE OLKVLKID='" & SqlLiteral(rzCILink.ValidLinkObjectID) & "' AND OLKDir='" & rzCILink.Direction.ToString & "' AND OLKObj1ID='" & SqlLiteral(rzCILink.SourceObjectID) & "' AND OLKObj2ID='" & SqlLiteral(rzCILink.TargetObjectID) & "'"

                lintRV = rzDBAccessor.ExecuteQuery(lstrSQL, lrdr, False, "CILinkControl::CreateCILink", rzErr)
                If lintRV > ErrorCodes.NotFound Then
                    Return lintRV
                End If

                ' The first row found returns CIS052 from inside the loop; the Finally block then
                ' closes the reader.
                While lrdr.Read()
                    Return rzErr.AddError(CimeraServerError.CIS052(rzCILink, rzCache.ResolveObjectReferences(rstrSourceCISpec), rzCache.ResolveObjectReferences(rstrTargetCISpec)))
                End While

                lrdr.Close()
            End If


            '-- Verify required fields data
            Dim lnkLink As Link = rzCache.Links(rzValidLink.LinkObjectID)
            ' Field definitions and display items come from lnkLink, while the field rules and
            ' sections used by the mandatory and read-only checks come from the link returned by
            ' GetInheritedLink.
            Dim lnkInheritedLink As Link = rzCache.Links.GetInheritedLink(rzValidLink.LinkObjectID)

            lintRV = CIControl.AreAllMandatoryFieldsSupplied(rzEvaluator, _
                                                             lnkLink.Fields, _
                                                             lnkLink.DisplayItems, _
                                                             lnkInheritedLink.FieldRules, _
                                                             lnkInheritedLink.Sections, _
                                                             rzCILink.Fields, _
                                                             rzErr)
            If lintRV > ErrorCodes.NotFound Then Return lintRV


            '-- Does the link definiton prohibit unwanted fields
            lintRV = CIControl.CheckNoReadOnlyFieldsSupplied(rzEvaluator, _
                                                     lnkLink.Fields.KeyList, _
                                                     Nothing, _
                                                     lnkLink.Fields, _
                                                     lnkLink.DisplayItems, _
                                                     lnkInheritedLink.FieldRules, _
                                                     lnkInheritedLink.Sections, _
                                                     rzCILink.Fields, _
                                                     rzErr)
            If lintRV > ErrorCodes.NotFound Then Return lintRV

            For Each lfldDef As FieldDef In lnkLink.Fields
                ' Only non-system fields that have a FieldRule on lnkLink are checked. A supplied
                ' value is first checked on its own. The cross-field check runs even when the
                ' field was not supplied, so rules that depend on other fields still apply. The
                ' first non-empty message returns CIS023 with the field's label.
                If Not FieldDef.IsSystemField(lfldDef.ID) AndAlso lnkLink.FieldRules.Exists(lfldDef.ID) Then
                    Dim lfieldrule As FieldRule = lnkLink.FieldRules(lfldDef.ID)
                    Dim lstrRV As String
                    If rzCILink.Fields.Exists(lfldDef.ID) Then
                        '-- Validate Field in isolation
                        lstrRV = lfieldrule.ValidateInIsolation(rzEvaluator, rzCILink.Fields.Item(lfldDef.ID))
                        If Not lstrRV = "" Then
                            Return rzErr.AddError(CimeraServerError.CIS023(lfldDef, lnkLink.DisplayItems.GetFieldLabelText(lfldDef.ID), lstrRV))
                        End If
                    End If

                    '-- Carry out cross-field validation
                    lstrRV = lfieldrule.ValidateCrossField(rzEvaluator, _
                                                           lnkLink.Fields, _
                                                           rzCILink.Fields, _
                                                           Nothing, _
                                                           rzCache)
                    If Not lstrRV = "" Then
                        Return rzErr.AddError(CimeraServerError.CIS023(lfldDef, lnkLink.DisplayItems.GetFieldLabelText(lfldDef.ID), lstrRV))
                    End If
                End If
            Next


            For i As Integer = 1 To rzCILink.Fields.Count
                Dim lfldData As FieldData = rzCILink.Fields.Item(i)
                ' A supplied non-system field with a value but no definition on the Link is
                ' refused with CIS024; an empty value for such a field is let through.
                If Not FieldDef.IsSystemField(lfldData.FieldObjectID) AndAlso Not lfldData.Value = "" AndAlso Not lnkLink.Fields.Exists(lfldData.FieldObjectID) Then
                    Return rzErr.AddError(CimeraServerError.CIS024(lfldData.FieldObjectID))
                End If
            Next

            '-- Set the new CILink timestamps & userid
            lzDateTimeNow = New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local)
            ' History timestamps and the user are set from the Activity's user and from the same
            ' moment used later for the created and updated values.
            rzCILink.Fields.SetHistoryFieldsTimestampsAndUsers(lzDateTimeNow, rzCache.Users(rzActivity.UserObjectID))

            '-- Next Number for CILink 
            lintRV = NAKControl.GetNextAvailableNumber("OLK", rzDBAccessor, lintNextNumber, rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If
            rzCILink.Fields("FLD:A$LKOBJID").Value = "OLK:" & lintNextNumber

            '-- Inset two OLK records: on in Source->Target direction and the other for Target->Source
            prm = New DBRequestParmList()
            ' The first row stores the link as given: its direction, with the source as Obj1 and
            ' the target as Obj2.
            prm.Add("OLKID", DbType.AnsiString, rzCILink.ObjectID)
            prm.Add("OLKVLKID", DbType.AnsiString, rzCILink.ValidLinkObjectID)
            prm.Add("OLKDir", DbType.AnsiString, rzCILink.Direction.ToString)
            prm.Add("OLKObj1ID", DbType.AnsiString, rzCILink.SourceObjectID)
            prm.Add("OLKObj2ID", DbType.AnsiString, rzCILink.TargetObjectID)

            lintRV = rzDBAccessor.ExecuteINSERT("OLK", prm, False, "CILinkControl::CreateCILink", rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If

            ' update fields to put into database
            Dim lstrDir As String = ValidLinkKey.GetReverseDirection(rzCILink.Direction).ToString
            prm = New DBRequestParmList()
            prm.Add("OLKID", DbType.AnsiString, rzCILink.ObjectID)
            prm.Add("OLKVLKID", DbType.AnsiString, rzCILink.ValidLinkObjectID)
            prm.Add("OLKDir", DbType.AnsiString, lstrDir)
            prm.Add("OLKObj1ID", DbType.AnsiString, rzCILink.TargetObjectID)
            prm.Add("OLKObj2ID", DbType.AnsiString, rzCILink.SourceObjectID)

            lintRV = rzDBAccessor.ExecuteINSERT("OLK", prm, False, "CILinkControl::CreateCILink", rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If

            ' Created and Updated receive the same string; UpdateCILink later compares the
            ' client's Updated value with this field.
            rzCILink.Fields("FLD:A$LKCREATED").Value = lzDateTimeNow.ToString
            rzCILink.Fields("FLD:A$LKUPDATED").Value = lzDateTimeNow.ToString

            prm = New DBRequestParmList()
            prm.Add("OLDOLKID", DbType.AnsiString, rzCILink.ObjectID)
            ' The single OLD row, keyed by OLDOLKID, is shared by both OLK rows. It holds the
            ' serialized user fields, and both timestamps are stored as the ToTicksSince2000 value
            ' of the same moment in Int32 columns.
            prm.Add("OLDData", DbType.String, rzCILink.Fields.SerializeUserFields)
            prm.Add("OLDCreated", DbType.Int32, lzDateTimeNow.ToTicksSince2000)
            prm.Add("OLDUpdated", DbType.Int32, lzDateTimeNow.ToTicksSince2000)
            lintRV = rzDBAccessor.ExecuteINSERT("OLD", prm, False, "CILinkControl::CreateCILink-2", rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If

            ' Field values are also written through FLRControl under the link's ID, and
            ' DeleteCILink removes them again with DeleteFieldValues.
            lintRV = FLRControl.WriteFieldValues(rzDBAccessor, rzCILink.ObjectID, lnkLink.Fields, rzCILink, rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If

            ' The audit lists the five system values, labelled from the LNK:$ROOT link's display
            ' items and each going from empty to its new value, followed by the Link's own fields
            ' in create mode.
            Dim lzFieldActions As New FieldActionsList
            Dim lnkRootLink As Link = rzCache.Links("LNK:$ROOT")

            lzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, lnkRootLink.DisplayItems("FLD:A$LKOBJID").LabelText, "", rzCILink.ObjectID))
            lzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, lnkRootLink.DisplayItems("FLD:A$LKSOURCEOBJID").LabelText, "", rzCILink.SourceObjectID))
            lzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, lnkRootLink.DisplayItems("FLD:A$LKTARGETOBJID").LabelText, "", rzCILink.TargetObjectID))
            lzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, lnkRootLink.DisplayItems("FLD:O$LKVALIDLINK").LabelText, "", rzValidLink.ObjectID))
            lzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, lnkRootLink.DisplayItems("FLD:A$LKDIR").LabelText, "", rzCILink.Direction.ToString))
            lzFieldActions.Add(rzCache, lnkLink.Fields, lnkLink.DisplayItems, rzCILink.Fields, FieldActionsList.eActionMode.eCreate)

            Dim lstrLabel As String
            ' The label puts the text of the link's own direction first: a Forward link reads
            ' ForwardText / BackwardText, and any other direction reads the other way round.
            If rzCILink.Direction = ValidLink.Direction.Forward Then
                lstrLabel = lnkLink.ForwardText & " / " & lnkLink.BackwardText
            Else
                lstrLabel = lnkLink.BackwardText & " / " & lnkLink.ForwardText
            End If
            Dim lzAction As New Action(rzActivity.ID, lzDateTimeNow.ToString, Action.ActionType.LinkCreate, rzCILink.ObjectID, lstrLabel, rzCILink.SourceObjectID, rstrSourceCISpec, rzCILink.TargetObjectID, rstrTargetCISpec, lzFieldActions)
            rzActivity.Actions.Add(lzAction)

            Return ErrorCodes.NoError

        Catch lex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(lex))
        Finally
            If Not lrdr Is Nothing AndAlso Not lrdr.IsClosed Then lrdr.Close()
        End Try
    End Function

    ''' <summary>
    ''' Applies the changed fields of a link edited by a client to the latest stored copy, then
    ''' writes that copy back. It refuses with CIS131 when the stored Updated value differs from the
    ''' client's, so an edit made on an older copy cannot overwrite a newer one. It also requires
    ''' FullControl on the ValidLink (CIS294). Only the OLD row and the field values are written, so
    ''' source, target and direction never change here. On success the client's CILinkData receives
    ''' the stored copy.
    ''' </summary>
    Private Shared Function UpdateCILink(ByRef rzUserCreds As UserCredentials, _
                                         ByRef rzCache As Cache, _
                                         ByRef rzRAM As ResourceAccessManager, _
                                         ByRef rzDBAccessor As DBAccessor, _
                                         ByVal rzActivity As Activity, _
                                         ByRef rzValidLink As ValidLink, _
                                         ByRef rzUpdatedCILinkData As CILinkData, _
                                         ByRef rzEvaluator As ExpressionEvaluator, _
                                         ByRef rzErr As ErrorInfo) As Integer
        Try
            Dim lzCILink As CILink = Nothing
            Dim lzObjectBucket As LiveObjects = Nothing
            Dim lzUpdatedCILink As CILink = rzUpdatedCILinkData.CILink

            '-- Get latest version of this CILink from database
            Dim lintRV As Integer = GetCILink(rzDBAccessor, lzUpdatedCILink.ObjectID, lzCILink, lzObjectBucket, rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If

            '-- Check that the Updated timestamp on db version matches that in the clients copy (from which direction?). If not then return a "Collision error". 
            '-- If yes then proceed with the update at the end of this Section check.
            If lzCILink.Updated <> lzUpdatedCILink.Updated Then 'Use <> as this should be DateTime based
                Return rzErr.AddError(CimeraServerError.CIS131(lzCILink.ObjectID, lzCILink.Updated))
            End If

            '-- Check permissions for updating this CILink: Unchanged for a CompanyRole control
            '-- Check if the logged-on user has ACCESS_UPDATE permissions for the VALIDLINK-VALIDLINKNO combination

            Dim lzRAP As ResourceAccessProfile = Nothing
            Dim lstrMessage As String = ""
            ' Link creation and deletion depend on the level computed from the changes, whereas an
            ' update here also requires FullControl on the VALIDLINKS resource.
            lintRV = rzRAM.CheckAccess(rzUserCreds, _
                                       Nothing, _
                                       ResourceAccessProfile.VALIDLINKS, _
                                       rzValidLink.ObjectID, _
                                       ge_AccessLevel.FullControl, _
                                       ge_AccessLevel.NoAccess, _
                                       lzRAP, _
                                       lstrMessage, _
                                       rzErr)

            If lintRV > ErrorCodes.NotFound Then
                Return rzErr.AddError(CimeraServerError.CIS294(rzUserCreds.Userid, rzValidLink.ToString, "UPDATE", rzCache.ResolveObjectReferences(lstrMessage), lzRAP.ToString(rzCache)))
            End If


            Dim lnkLink As Link = rzCache.Links(rzValidLink.LinkObjectID)
            Dim lnkInheritedLink As Link = rzCache.Links.GetInheritedLink(rzValidLink.LinkObjectID)
            ' Only fields the client changed are applied; other stored values keep what the
            ' database holds.
            Dim lzChangedFields As FieldDataCollection = lzUpdatedCILink.Fields.GetChangedFields

            '-- Apply UpdatedCILink settings to CILink retrieved from db
            For i As Integer = 1 To lzChangedFields.Count
                Dim lzChangedField As FieldData = lzChangedFields.Item(i)
                Dim lstrFieldID As String = lzChangedField.FieldObjectID
                ' A changed field that is not defined on the Link stops the update with CIS024,
                ' before anything is written.
                If Not lnkLink.Fields.Exists(lstrFieldID) Then
                    Return rzErr.AddError(CimeraServerError.CIS024(lstrFieldID))
                End If

                Dim lfldChangedField As FieldDef = lnkLink.Fields(lstrFieldID)

                Dim lzUpdatedCILinkField As FieldData
                ' A field that is missing from the stored copy is added empty with FullControl
                ' access, so the assignment below has a target.
                If Not lzCILink.Fields.Exists(lstrFieldID) Then
                    lzUpdatedCILinkField = New FieldData(lstrFieldID, "", ge_AccessLevel.FullControl, Nothing)
                    lzCILink.Fields.Add(lzUpdatedCILinkField)
                Else
                    lzUpdatedCILinkField = lzCILink.Fields(lstrFieldID)
                End If

                If lnkLink.FieldRules.Exists(lstrFieldID) Then
                    Dim lfieldrule As FieldRule = lnkLink.FieldRules(lstrFieldID)
                    Dim lstrRV As String = ""

                    ' The single-field check reads the client's value; the cross-field check that
                    ' follows is given the client's whole field collection, not the merged stored
                    ' copy.
                    If lzUpdatedCILink.Fields.Exists(lfldChangedField.ID) Then
                        '-- Validate Field in isolation
                        lstrRV = lfieldrule.ValidateInIsolation(rzEvaluator, lzUpdatedCILink.Fields.Item(lstrFieldID))
                        If Not lstrRV = "" Then
                            Return rzErr.AddError(CimeraServerError.CIS023(lfldChangedField, lnkLink.DisplayItems.GetFieldLabelText(lstrFieldID), lstrRV))
                        End If
                    End If

                    '-- Carry out cross-field validation
                    lstrRV = lfieldrule.ValidateCrossField(rzEvaluator, _
                                                           lnkLink.Fields, _
                                                           lzUpdatedCILink.Fields, _
                                                           Nothing, _
                                                           rzCache)
                    If Not lstrRV = "" Then
                        Return rzErr.AddError(CimeraServerError.CIS023(lfldChangedField, lnkLink.DisplayItems.GetFieldLabelText(lstrFieldID), lstrRV))
                    End If

                End If

                ' Values are copied one field at a time onto the in-memory stored copy; nothing
                ' reaches the database until every check below has passed.
                lzUpdatedCILinkField.Value = lzChangedField.Value       'Setting this value after the 'Changed field' validation not before.

            Next

            '-- Carry out the readonly/mandatory compliance checks for the Update
            lintRV = CIControl.CheckNoReadOnlyFieldsSupplied(rzEvaluator, _
                                                             lzChangedFields.KeyList, _
                                                             lzChangedFields, _
                                                             lnkLink.Fields, _
                                                             lnkLink.DisplayItems, _
                                                             lnkInheritedLink.FieldRules, _
                                                             lnkInheritedLink.Sections, _
                                                             lzCILink.Fields, _
                                                             rzErr)
            ' The read-only check covers just the changed keys, while the mandatory check that
            ' follows runs over the whole merged copy.
            If lintRV > ErrorCodes.NotFound Then Return lintRV

            lintRV = CIControl.AreAllMandatoryFieldsSupplied(rzEvaluator, _
                                                             lnkLink.Fields, _
                                                             lnkLink.DisplayItems, _
                                                             lnkInheritedLink.FieldRules, _
                                                             lnkInheritedLink.Sections, _
                                                             lzCILink.Fields, _
                                                             rzErr)
            If lintRV > ErrorCodes.NotFound Then Return lintRV


            '-- Set the new CI timestamps & userid
            Dim lzDateTimeNow As New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local)
            lzCILink.Fields.SetHistoryFieldsTimestampsAndUsers(lzDateTimeNow, rzCache.Users(rzActivity.UserObjectID))
            ' The new Updated value becomes the value the next client edit must present to pass
            ' the collision check.
            lzCILink.Fields("FLD:A$LKUPDATED").Value = lzDateTimeNow.ToString

            Dim lprm As New DBRequestParmList()
            lprm.Add("OLDData", DbType.String, lzCILink.Fields.SerializeUserFields)
            lprm.Add("OLDUpdated", DbType.Int32, lzDateTimeNow.ToTicksSince2000)

            ' Only OLDData and OLDUpdated are set on the row matching this link's ID, so
            ' OLDCreated and both OLK rows keep their values.
            lintRV = rzDBAccessor.ExecuteUPDATE("OLD", lprm, "OLDOLKID='" & SqlLiteral(lzCILink.ObjectID) & "'", False, "CILinkControl::UpdateCILink", rzErr)
            If lintRV > ErrorCodes.NotFound Then Return lintRV

            lintRV = FLRControl.WriteFieldValues(rzDBAccessor, lzCILink.ObjectID, lnkLink.Fields, lzCILink, rzErr)
            If lintRV > ErrorCodes.NotFound Then Return lintRV

            Dim lzFieldActions As New FieldActionsList

            ' Update mode lists only the Link's own fields; unlike create and delete, no system
            ' values are added.
            lzFieldActions.Add(rzCache, lnkLink.Fields, lnkLink.DisplayItems, lzCILink.Fields, FieldActionsList.eActionMode.eUpdate)

            Dim lstrLabel As String
            If lzCILink.Direction = ValidLink.Direction.Forward Then
                lstrLabel = lnkLink.ForwardText & " / " & lnkLink.BackwardText
            Else
                lstrLabel = lnkLink.BackwardText & " / " & lnkLink.ForwardText
            End If
            ' Source and target text come from the bucket filled by GetCILink, so the Action
            ' describes the items as they are stored now.
            Dim lzAction As New Action(rzActivity.ID, lzDateTimeNow.ToString, Action.ActionType.LinkUpdate, lzCILink.ObjectID, lstrLabel, lzCILink.SourceObjectID, lzObjectBucket.GetObjectSpec(lzCILink.SourceObjectID).ToString, lzCILink.TargetObjectID, lzObjectBucket.GetObjectSpec(lzCILink.TargetObjectID).ToString, lzFieldActions)
            rzActivity.Actions.Add(lzAction)

            '-- Overwrite the UpdatedCILink which is held in the Linkset with the latest from the db
            rzUpdatedCILinkData.ReplaceCILink(lzCILink)

            Return ErrorCodes.NoError

        Catch lex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(lex))
        End Try


    End Function

    ''' <summary>
    ''' Removes a link completely. The link is first read through GetCILink, and a failure code
    ''' above NotFound stops before anything is deleted. Both OLK rows share the OLKID, so one
    ''' DELETE removes both directions; the OLD row and the field values follow. The values read
    ''' beforehand feed the LinkDelete Action, in which each system value goes from its old value to
    ''' empty.
    ''' </summary>
    Private Shared Function DeleteCILink(ByRef rzCache As Cache, _
                                         ByRef rzDBAccessor As DBAccessor, _
                                         ByVal rzActivity As Activity, _
                                         ByRef rzValidLink As ValidLink, _
                                         ByRef rstrCILinkObjID As String, _
                                         ByRef rzErr As ErrorInfo) As Integer

        Try
            Dim lzCILink As CILink = Nothing
            Dim lzObjectBucket As LiveObjects = Nothing

            '-- Get latest version of this CILink from database
            Dim lintRV As Integer = GetCILink(rzDBAccessor, rstrCILinkObjID, lzCILink, lzObjectBucket, rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If


            '-- Delete the two OLK records for the CILink
            Dim lstrSQL = "DELETE FROM " & rzDBAccessor.GetTableRef("OLK") & " WHERE OLKID='" & SqlLiteral(rstrCILinkObjID) & "'"
            ' Deleting by OLKID alone, with no direction filter, is what removes the forward and
            ' reverse rows together.
            lintRV = rzDBAccessor.ExecuteCommand(lstrSQL, False, "CILinkControl::DeleteCILink-1", rzErr)
            If lintRV > ErrorCodes.NotFound Then Return lintRV

            lstrSQL = "DELETE FROM " & rzDBAccessor.GetTableRef("OLD") & " WHERE OLDOLKID='" & SqlLiteral(rstrCILinkObjID) & "'"
            lintRV = rzDBAccessor.ExecuteCommand(lstrSQL, False, "CILinkControl::DeleteCILink-2", rzErr)
            If lintRV > ErrorCodes.NotFound Then Return lintRV


            lintRV = FLRControl.DeleteFieldValues(rzDBAccessor, rstrCILinkObjID, rzErr)
            If lintRV > ErrorCodes.NotFound Then Return lintRV


            Dim lnkLink As Link = rzCache.Links(rzValidLink.LinkObjectID)
            Dim lnkRootLink As Link = rzCache.Links("LNK:$ROOT")

            Dim lzFieldActions As New FieldActionsList

            lzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, lnkRootLink.DisplayItems("FLD:A$LKOBJID").LabelText, lzCILink.ObjectID, ""))
            lzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, lnkRootLink.DisplayItems("FLD:A$LKSOURCEOBJID").LabelText, lzCILink.SourceObjectID, ""))
            lzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, lnkRootLink.DisplayItems("FLD:A$LKTARGETOBJID").LabelText, lzCILink.TargetObjectID, ""))
            lzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, lnkRootLink.DisplayItems("FLD:O$LKVALIDLINK").LabelText, rzValidLink.ObjectID, ""))
            lzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, lnkRootLink.DisplayItems("FLD:A$LKDIR").LabelText, lzCILink.Direction.ToString, ""))
            ' Delete mode records the Link's own fields as they stood before removal, taken from
            ' the copy read at the start.
            lzFieldActions.Add(rzCache, lnkLink.Fields, lnkLink.DisplayItems, lzCILink.Fields, FieldActionsList.eActionMode.eDelete)

            Dim lstrLabel As String
            If lzCILink.Direction = ValidLink.Direction.Forward Then
                lstrLabel = lnkLink.ForwardText & " / " & lnkLink.BackwardText
            Else
                lstrLabel = lnkLink.BackwardText & " / " & lnkLink.ForwardText
            End If
            ' The Action takes its own timestamp here, since no CimeraDateTime was created earlier
            ' in this method.
            Dim lzAction As New Action(rzActivity.ID, New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString, Action.ActionType.LinkDelete, lzCILink.ObjectID, lstrLabel, lzCILink.SourceObjectID, lzObjectBucket.GetObjectSpec(lzCILink.SourceObjectID).ToString, lzCILink.TargetObjectID, lzObjectBucket.GetObjectSpec(lzCILink.TargetObjectID).ToString, lzFieldActions)
            rzActivity.Actions.Add(lzAction)

            Return ErrorCodes.NoError

        Catch lex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(lex))
        End Try

    End Function

    ''' <summary>
    ''' Lists each distinct ValidLink and direction in which rstrCIObjID appears as OLKObj1ID, as
    ''' "VLKID:Dir" strings in a new KeyList. Because each link is stored in both directions, this
    ''' covers links the item was created from and links that point at it. rzValidLinkKeys is
    ''' replaced, not added to.
    ''' </summary>
    Public Shared Function GetCILinkValidLinkKeys(ByRef rzDBAccessor As DBAccessor,
                                                  ByVal rstrCIObjID As String,
                                                  ByRef rzValidLinkKeys As KeyList,
                                                  ByRef rzErr As ErrorInfo) As Integer

        GetCILinkValidLinkKeys = ErrorCodes.NoError
        Dim lstrSQL As String
        Dim lintRV As Integer
        Dim lrdr As IDataReader = Nothing

        Try
            lstrSQL = "SELECT DISTINCT OLKVLKID, OLKDIR FROM " & rzDBAccessor.GetTableRef("OLK") & " WHERE OLKObj1ID='" & SqlLiteral(rstrCIObjID) & "'"

            lintRV = rzDBAccessor.ExecuteQuery(lstrSQL, lrdr, False, "CILinkControl::GetCILinkValidLinkKeys", rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If

            rzValidLinkKeys = New KeyList
            While lrdr.Read
                ' The string built here is the form that the ValidLinkKey string constructor reads
                ' back in CheckSourceLinkCounts and IntegrityCheck.
                rzValidLinkKeys.Add(lrdr.GetString(0) & ":" & lrdr.GetString(1))
            End While
            rzValidLinkKeys.TrimToSize()

            lrdr.Close()
            Return ErrorCodes.NoError

        Catch lex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(lex))

        Finally
            If Not lrdr Is Nothing AndAlso Not lrdr.IsClosed Then
                lrdr.Close()
            End If
        End Try
    End Function

    '-- Doubles single quotes so that a value can be placed inside a quoted SQL literal
    Private Shared Function SqlLiteral(ByVal rstrValue As String) As String
        ' Nothing is treated as an empty string, so callers receive an empty literal rather than
        ' an exception; for example, it's becomes it''s.
        Return If(rstrValue, "").Replace("'", "''")
    End Function

#End Region '---- Public Get CILinks

#Region "Get ReaderOLK"
    ''' <summary>
    ''' Opens a reader over links whose OLD updated time is at or after rzLastDateTime and, when
    ''' rintDelaySecs is not 0, at or before now minus that delay. With a delay of 30, the upper
    ''' bound is 30 seconds before now; with 0 there is no upper bound. Rows in the Delivery
    ''' direction are left out, and rows are ordered by OLDUpdated. The open reader passes to the
    ''' new CILinkReader, and this method does not close it.
    ''' </summary>
    Public Shared Function GetUpdatedCILinksReader(ByVal rzDBAccessor As DBAccessor, _
                                             ByVal rzLastDateTime As CimeraDateTime, _
                                             ByVal rintDelaySecs As Integer, _
                                             ByRef rzUpdatedCILinksReader As CILinkReader, _
                                             ByVal rzErr As ErrorInfo) As Integer
        'from rzLastDateTime to Now minus rintDelaySecs
        Dim lrdr As IDataReader = Nothing
        Dim prmAndBlocks As QueryBlock = Nothing
        Try
            Dim qc1 As QueryCondition = New QueryCondition("FLD:A$OLDUPDATED", QueryCondition.QueryOperator.GreaterThanOrEquals, rzLastDateTime.ToString)
            Dim qc2 As QueryCondition
            If rintDelaySecs = 0 Then
                prmAndBlocks = qc1
            Else
                qc2 = New QueryCondition("FLD:A$OLDUPDATED", QueryCondition.QueryOperator.LessThanOrEquals, New CimeraDateTime(Now.Subtract(New TimeSpan(0, 0, rintDelaySecs)), CimeraDateTime.TimeZoneMode.Local).ToString)
                ' qc2 and qc1 are joined with QueryAND, so both bounds must hold; with no delay,
                ' qc1 alone is the time condition.
                prmAndBlocks = New QueryAND(New QueryBlock() {qc2, qc1})
            End If

            '-- Ignore updated proof of delivery records
            Dim qc3 As New QueryCondition("FLD:A$OLKDIR", QueryCondition.QueryOperator.NotEquals, ValidLink.Direction.Delivery.ToString)
            ' The time block and the direction filter are joined with AND at the top level, so
            ' Delivery rows are excluded in both time modes.
            Dim lzCILinkQuery As CILinkQuery = New CILinkQuery(ge_CILinkDetail.Everything, New QueryAND(New QueryBlock() {prmAndBlocks, qc3}), False, False)

            Dim lstrSQL As String = BuildQuerySql(rzDBAccessor, lzCILinkQuery, "OLDUpdated")
            Dim lintRV As Integer = rzDBAccessor.ExecuteQuery(lstrSQL, lrdr, False, "CILinkControl::GetUpdatedCILinksReader", rzErr)
            ' The SQL text gets a From/To summary appended and is handed to the reader object with
            ' it; the To time is computed again here, in the same way as for the query.
            Dim lstrSQLCommented As String = lstrSQL & vbCrLf _
                                            & "     From date: " & rzLastDateTime.ToString & vbCrLf _
                                            & "       To date: " & If(rintDelaySecs = 0, "(none)", New CimeraDateTime(Now.Subtract(New TimeSpan(0, 0, rintDelaySecs)), CimeraDateTime.TimeZoneMode.Local).ToString)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If

            rzUpdatedCILinksReader = New CILinkReader(lzCILinkQuery, lrdr, lstrSQLCommented)
            ' Clearing the variable stops the Finally block from closing the reader that
            ' CILinkReader now holds.
            lrdr = Nothing

            Return ErrorCodes.NoError
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If Not lrdr Is Nothing AndAlso Not lrdr.IsClosed Then
                lrdr.Close()
            End If
        End Try
    End Function

#End Region '---- Get Reader

#Region "Query CILinks"
    ''' <summary>
    ''' Runs a CILinkQuery and fills rzQueryResults, which is always a new collection. At
    ''' NumbersOnly the results are target ObjectSpecs and the bucket receives nothing. At other
    ''' detail levels the results are CILinks, and both source and target specs go into
    ''' rzObjectBucket, which is created when the caller passes Nothing and otherwise added to.
    ''' </summary>
    Public Shared Function Query(ByRef rzDBAccessor As DBAccessor,
                                  ByRef rzQuery As CILinkQuery,
                                  ByRef rzQueryResults As LiveObjects,
                                  ByRef rzObjectBucket As LiveObjects,
                                  ByRef rzErr As ErrorInfo) As Integer

        Dim lrdr As IDataReader = Nothing
        Try
            Dim lintRV As Integer
            Dim lstrSQL As String = BuildQuerySql(rzDBAccessor, rzQuery)

            lintRV = rzDBAccessor.ExecuteQuery(lstrSQL, lrdr, False, "CILinkControl::Query", rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If

            rzQueryResults = New LiveObjects
            If rzObjectBucket Is Nothing Then
                rzObjectBucket = New LiveObjects
            End If

            While lrdr.Read()
                Dim lzCILink As CILink = Nothing
                Dim lzSourceObjSpec As ObjectSpec = Nothing
                Dim lzTargetObjSpec As ObjectSpec = Nothing
                ' BuildCILinkFromRecord reads columns by ordinal, so this depends on BuildQuerySql
                ' having built the SQL for the same query.
                BuildCILinkFromRecord(lrdr, rzQuery, lzCILink, lzSourceObjSpec, lzTargetObjSpec)

                Select Case rzQuery.CILinkDetail
                    Case ge_CILinkDetail.NumbersOnly
                        rzQueryResults.AddIfNotPresent(lzTargetObjSpec)
                    Case Else
                        rzQueryResults.AddIfNotPresent(lzCILink)
                        rzObjectBucket.AddIfNotPresent(lzTargetObjSpec)
                        rzObjectBucket.AddIfNotPresent(lzSourceObjSpec)  'This also adds DeliveryPoints to the CIObject
                End Select
            End While

            Return ErrorCodes.NoError

        Catch lex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(lex))
        Finally
            If Not lrdr Is Nothing AndAlso Not lrdr.IsClosed Then
                lrdr.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT, the nested LEFT JOINs and the WHERE clause for a CILinkQuery. Column
    ''' order is fixed and read by ordinal in BuildCILinkFromRecord: 0 to 5 are the target (OBJCI2);
    ''' unless NumbersOnly, 6 is OLKID, 7 OLKVLKID, 8 OLKDir, 9 OLDCreated, 10 OLDUpdated, 11 to 16
    ''' the source (OBJCI1), and for Everything 17 is OLDData. Adding or moving a column means
    ''' changing both methods. rstrOrder, when given, is appended unchanged as the ORDER BY list.
    ''' </summary>
    Private Shared Function BuildQuerySql(rzDBAccessor As DBAccessor,
                                          rzQuery As CILinkQuery,
                                          Optional rstrOrder As String = "") As String
        '-- Set up the table references
        '-- Make table joins

        Dim lstrWhereObj2 As String = rzDBAccessor.GetTableRef("OBJVIEW") & " OBJCI2 ON OLK.OLKObj2ID = OBJCI2.OBJID"

        ' To hide final-state targets, STA is joined to the target as STACI2 inside a
        ' parenthesised join, which supplies the STACI2.STAFinal column tested in the WHERE clause
        ' below.
        If rzQuery.HideFinalStateObject2 Then
            lstrWhereObj2 = "(" & rzDBAccessor.GetTableRef("OBJVIEW") & " OBJCI2 LEFT JOIN " & rzDBAccessor.GetTableRef("STA") & " STACI2 ON OBJCI2.OBJStatus = STACI2.STAID) ON OLK.OLKObj2ID = OBJCI2.OBJID"
        End If

        Dim lstrWhereObj1 As String = rzDBAccessor.GetTableRef("OBJVIEW") & " OBJCI1 ON OLK.OLKObj1ID = OBJCI1.OBJID"

        ' The same pattern for the source side supplies STACI1.STAFinal.
        If rzQuery.HideFinalStateObject1 Then
            lstrWhereObj1 = "(" & rzDBAccessor.GetTableRef("OBJVIEW") & " OBJCI1 LEFT JOIN " & rzDBAccessor.GetTableRef("STA") & " STACI1 ON OBJCI1.OBJStatus = STACI1.STAID) ON OLK.OLKObj1ID = OBJCI1.OBJID"
        End If

        ' OLK is always joined to the target side; the other joins wrap this text in further
        ' parentheses one at a time.
        Dim lstrSQLTables As String = "(" & rzDBAccessor.GetTableRef("OLK") & " OLK LEFT JOIN " & lstrWhereObj2 & ")"

        '-- Set up the field list
        Dim lstrSQLFieldsQueryResult As String
        If rzQuery.CILinkDetail = ge_CILinkDetail.NumbersOnly Then
            lstrSQLFieldsQueryResult = "OBJCI2.OBJID CI2Id,OBJCI2.OBJCIType CI2CIType,OBJCI2.OBJStatus CI2Status,OBJCI2.OBJBucket CI2Bucket,OBJCI2.OBJCIObjSpec CI2CIObjSpec,OBJCI2.OBJCIVObjSpec CI2CIVObjSpec"
            ' At NumbersOnly the source side is joined only when its final state must be hidden,
            ' because the WHERE clause then refers to STACI1.
            If rzQuery.HideFinalStateObject1 Then
                lstrSQLTables = "(" & lstrSQLTables & " LEFT JOIN " & lstrWhereObj1 & ")"
            End If
        Else
            ' OLD is joined only when more than numbers is asked for; the source item also then, or for HideFinalStateObject1 above.
            lstrSQLTables = "(" & lstrSQLTables & " LEFT JOIN " & lstrWhereObj1 & ")"
            lstrSQLTables = "(" & lstrSQLTables & " LEFT JOIN " & rzDBAccessor.GetTableRef("OLD") & " OLD ON OLK.OLKID=OLD.OLDOLKID)"
            lstrSQLFieldsQueryResult = "OBJCI2.OBJID CI2Id,OBJCI2.OBJCIType CI2CIType,OBJCI2.OBJStatus CI2Status,OBJCI2.OBJBucket CI2Bucket,OBJCI2.OBJCIObjSpec CI2CIObjSpec,OBJCI2.OBJCIVObjSpec CI2CIVObjSpec,OLKID,OLKVLKID,OLKDir,OLDCreated,OLDUpdated,OBJCI1.OBJID CI1Id,OBJCI1.OBJCIType CI1CIType,OBJCI1.OBJStatus CI1Status,OBJCI1.OBJBucket CI1Bucket,OBJCI1.OBJCIObjSpec CI1CIObjSpec,OBJCI1.OBJCIVObjSpec CI1CIVObjSpec"
            ' OLDData is selected only for Everything, so ordinal 17 exists only at that detail
            ' level.
            If rzQuery.CILinkDetail = ge_CILinkDetail.Everything Then
                lstrSQLFieldsQueryResult &= ",OLDData"
            End If
        End If

        '-- Prepare 'Where' information
        Dim lstrWhere As String = rzQuery.BuildSQL(rzDBAccessor)

        ' The query's own conditions come first, and the final-state tests are appended to them
        ' with AND.
        If rzQuery.HideFinalStateObject1 Then
            lstrWhere &= " AND STACI1.STAFinal <> 1"
        End If

        If rzQuery.HideFinalStateObject2 Then
            lstrWhere &= " AND STACI2.STAFinal <> 1"
        End If

        '-- Build final Query SQL
        Dim lstrQuerySQL = "SELECT " & lstrSQLFieldsQueryResult & " FROM " & lstrSQLTables & " WHERE " & lstrWhere

        '-- Give some default ordering to retrieved records
        ' should ORDER BY Obj2CIType if we want to group them
        If Not rstrOrder = "" Then
            ' Callers that pass no order get rows in whatever order the database returns;
            ' GetUpdatedCILinksReader passes OLDUpdated.
            lstrQuerySQL &= " ORDER BY " & rstrOrder
        End If


        '-- Return completed SQL
        Return lstrQuerySQL
    End Function

    ''' <summary>
    ''' Turns the reader's current row into a target ObjectSpec and, unless the detail is
    ''' NumbersOnly, a source ObjectSpec and a CILink, reading columns by ordinal as BuildQuerySql
    ''' lays them out. At NumbersOnly, rzCILink and rzSourceCIObjSpec are not assigned and keep what
    ''' the caller passed. Status and version spec columns may be NULL and become empty strings.
    ''' </summary>
    Friend Shared Sub BuildCILinkFromRecord(ByRef rirdr As IDataReader, rzQuery As CILinkQuery, ByRef rzCILink As CILink, ByRef rzSourceCIObjSpec As ObjectSpec, ByRef rzTargetCIObjSpec As ObjectSpec)
        '-- Get target object spec
        Dim lstrObjID As String = rirdr.GetString(0)
        Dim lstrObjCIType As String = rirdr.GetString(1)
        Dim lstrObjStatus As String = ""
        If Not rirdr.IsDBNull(2) Then
            lstrObjStatus = rirdr.GetString(2)
        End If
        Dim lstrObjBucket As String = rirdr.GetString(3)
        Dim lstrObjCIObjSpec As String = rirdr.GetString(4)
        Dim lstrObjCIVObjSpec As String = ""
        If Not rirdr.IsDBNull(5) Then
            lstrObjCIVObjSpec = rirdr.GetString(5)
        End If

        rzTargetCIObjSpec = New ObjectSpec(lstrObjID, lstrObjCIObjSpec, lstrObjCIVObjSpec, lstrObjCIType, lstrObjBucket, lstrObjStatus)

        If rzQuery.CILinkDetail <> ge_CILinkDetail.NumbersOnly Then

            '-- Get Source object spec
            Dim lstrObjID1 As String = rirdr.GetString(11)
            Dim lstrObjCIType1 As String = rirdr.GetString(12)
            Dim lstrObjStatus1 As String = ""
            If Not rirdr.IsDBNull(13) Then
                lstrObjStatus1 = rirdr.GetString(13)
            End If
            Dim lstrObjBucket1 As String = rirdr.GetString(14)
            Dim lstrObjCIObjSpec1 As String = rirdr.GetString(15)
            Dim lstrObjCIVObjSpec1 As String = ""
            If Not rirdr.IsDBNull(16) Then
                lstrObjCIVObjSpec1 = rirdr.GetString(16)
            End If
            rzSourceCIObjSpec = New ObjectSpec(lstrObjID1, lstrObjCIObjSpec1, lstrObjCIVObjSpec1, lstrObjCIType1, lstrObjBucket1, lstrObjStatus1)

            ' The link takes its detail level from the query; created and updated are read as
            ' integers and converted to CimeraDateTime strings.
            rzCILink = New CILink(rirdr.GetString(6), _
                                  rzQuery.CILinkDetail, _
                                  New ValidLinkKey(rirdr.GetString(7), rirdr.GetString(8)), _
                                  rzSourceCIObjSpec.ObjectID, _
                                  rzTargetCIObjSpec.ObjectID, _
                                  New CimeraDateTime(CType(rirdr.GetValue(9), Integer)).ToString, _
                                  New CimeraDateTime(CType(rirdr.GetValue(10), Integer)).ToString)


            ' Field data is deserialized only for Everything and only when OLDData is not NULL,
            ' and with ReadOnly access, whereas PopulateCILinkSets uses FullControl.
            If rzQuery.CILinkDetail = ge_CILinkDetail.Everything AndAlso Not IsDBNull(rirdr.GetValue(17)) Then
                rzCILink.Fields.DeSerializeUserFields(rirdr.GetString(17), ge_AccessLevel.ReadOnly)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the OLKObj2ID of each OLK row for the given ValidLink key and source ID, which are
    ''' the items the source links to in that direction. rzTargetIds is always a new KeyList and
    ''' stays empty when no link exists or the query fails.
    ''' </summary>
    Public Shared Function FindTargetIds(ByVal rzDBAccessor As DBAccessor, rstrSourceId As String, rzValidLinkKey As ValidLinkKey, ByRef rzTargetIds As KeyList, rzErr As ErrorInfo) As Integer
        Dim lrdr As IDataReader = Nothing
        Try
            rzTargetIds = New KeyList

            Dim lstrSQL As String = "SELECT OLKObj2ID FROM " & rzDBAccessor.GetTableRef("OLK") & " WHERE OLKVLKID='" & SqlLiteral(rzValidLinkKey.Id) & "' AND OLKDir='" & rzValidLinkKey.Direction.ToString & "' AND OLKObj1ID='" & SqlLiteral(rstrSourceId) & "'"

            Dim lintRV As Integer = rzDBAccessor.ExecuteQuery(lstrSQL, lrdr, False, "CILinkControl::FindTargetIds", rzErr)
            If lintRV > ErrorCodes.NotFound Then
                Return lintRV
            End If

            While lrdr.Read
                rzTargetIds.Add(lrdr.GetString(0))
            End While
            lrdr.Close()

            Return ErrorCodes.NoError
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If Not lrdr Is Nothing AndAlso Not lrdr.IsClosed Then
                lrdr.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Finds items whose stored link counts break the minimum or maximum of a ValidLink and adds
    ''' them to rzErrors. When ValidLink keys are given, each key with limits is checked for the
    ''' creatable item types its criteria allow, narrowed to rzItemTypeKeys when that list is
    ''' non-empty. Otherwise every ValidLink that refers to each requested item type is checked.
    ''' Item type keys carry a ":V" suffix for versions, non-creatable types are replaced by their
    ''' creatable descendants, and a non-empty rzItemIds limits which items are examined.
    ''' </summary>
    Public Shared Function IntegrityCheck(ByVal rzDBAccessor As DBAccessor, _
                                          ByVal rzValidLinkKeys As KeyList, _
                                          ByVal rzItemTypeKeys As KeyList, _
                                          ByVal rzItemIds As KeyList, _
                                          ByVal rzErrors As ItemIntegrityErrorsCollection, _
                                          ByVal rzCache As CacheBase, _
                                          ByRef rzErr As ErrorInfo) As Integer

        Try

            '-- First do single validlink check
            '-- Then do multiple validlinks check for each validlink
            '-- Then do single itemtype check
            '-- Then do multiple itemtypes check for each itemtype... - same process as validlinks but itertaing around the validlinks rather the items

            If rzValidLinkKeys.Count > 0 Then
                For Each lstrValidLinkKey As String In rzValidLinkKeys
                    Dim lzVLK As New ValidLinkKey(lstrValidLinkKey)

                    Dim lzVLP As ValidLinkPart = rzCache.ValidLinks(lzVLK.Id).SourcePart(lzVLK.Direction)
                    ' This test uses <> 0 rather than > 0; the private overload repeats the same
                    ' test and returns at once when there are no limits.
                    If lzVLP.MinLinks <> 0 OrElse lzVLP.MaxLinks <> 0 Then 'No need to check if there are no min/max values

                        Dim lkeyItemTypesToCheck As New KeyList

                        For Each lzValidTypeCriteria As ValidTypeCriteria In lzVLP.ValidLinkTypes
                            If rzCache.CITypes(lzValidTypeCriteria.CITypeID).IsCreatable Then
                                Dim lstrItemTypeKey As String = lzValidTypeCriteria.CITypeID

                                ' A ":V" suffix marks criteria that apply to versions; for
                                ' example, type X with version criteria gives the key X:V, which
                                ' the private overload strips again.
                                If lzValidTypeCriteria.CIObjType = CIObject.CIObjectType.ciVersion Then
                                    lstrItemTypeKey &= ":V"
                                End If

                                ' An empty rzItemTypeKeys means no narrowing, so each creatable
                                ' type from the criteria is checked.
                                If rzItemTypeKeys.Count = 0 OrElse rzItemTypeKeys.Contains(lstrItemTypeKey) Then
                                    lkeyItemTypesToCheck.Add(lstrItemTypeKey)
                                End If
                            Else
                                '-- Not creatable so get descendents which are creatable (and not already included as ValidTypeCriteria)
                                For Each lstrItemType As String In rzCache.CITypes.GetDescendentsExclusive(lzValidTypeCriteria.CITypeID)
                                    ' The descendants of a non-creatable type take its place; each
                                    ' gets the suffix of the original criteria.
                                    If rzCache.CITypes(lstrItemType).IsCreatable Then
                                        Dim lstrItemTypeKey As String = lstrItemType
                                        If lzValidTypeCriteria.CIObjType = CIObject.CIObjectType.ciVersion Then
                                            lstrItemTypeKey &= ":V"
                                        End If

                                        If rzItemTypeKeys.Count = 0 OrElse rzItemTypeKeys.Contains(lstrItemTypeKey) Then
                                            lkeyItemTypesToCheck.Add(lstrItemTypeKey)
                                        End If
                                    End If
                                Next
                            End If
                        Next

                        ' Count is an Integer and VB treats any nonzero value as True, so the
                        ' overload runs only when at least one type was kept.
                        If lkeyItemTypesToCheck.Count Then       'I.e. if at least one valid itemtypeNo has been selected
                            Dim lintRV As Integer = IntegrityCheck(rzDBAccessor, lzVLK, lkeyItemTypesToCheck, rzItemIds, rzErrors, rzCache, rzErr)

                            If lintRV > ErrorCodes.NotFound Then
                                Return lintRV
                            End If
                        End If
                    End If
                Next

            Else
                '-- Need to work out which rzValidLinkKeys are relevant to the ItemTypeNumbers and Versions required
                For Each lstrItemTypeKey As String In rzItemTypeKeys
                    Dim lstrItemTypeToBeChecked As String = lstrItemTypeKey
                    Dim lboolIsVersion As Boolean = False

                    '-- Above code sets itemTypeKey = itemtypeNo 'or itemtypeNo:version. Need to extract itemTypeNo
                    If lstrItemTypeKey.EndsWith(":V") Then
                        ' Removing the last two characters strips the suffix; for example, X:V has
                        ' length 3 and Substring(0, 1) gives X.
                        lstrItemTypeToBeChecked = lstrItemTypeToBeChecked.Substring(0, lstrItemTypeKey.Length - 2)
                        lboolIsVersion = True
                    End If

                    Dim lzItemType As ItemType = rzCache.CITypes(lstrItemTypeToBeChecked)


                    Dim lzCreatableItemTypeKeys As New KeyList
                    ' A creatable type keeps its key unchanged, suffix included, so the private
                    ' overload can tell versions from other items.
                    If lzItemType.IsCreatable Then
                        lzCreatableItemTypeKeys.Add(lstrItemTypeKey)
                    Else
                        '-- Not creatable so get descendents which are creatable (and not already included as ValidTypeCriteria)
                        For Each lstrItemType As String In rzCache.CITypes.GetDescendentsExclusive(lstrItemTypeToBeChecked)
                            If rzCache.CITypes(lstrItemType).IsCreatable Then
                                If lboolIsVersion Then
                                    lzCreatableItemTypeKeys.Add(lstrItemType & ":V")
                                Else
                                    lzCreatableItemTypeKeys.Add(lstrItemType)
                                End If
                            End If
                        Next
                    End If


                    If lzCreatableItemTypeKeys.Count Then       'I.e. if at least one creatable ItemTypeNo has been selected
                        '-- Need to get all VLKs which are relevant to the selected ItemTypeNo
                        Dim eobjecttype As ge_BasicObjectType = ge_BasicObjectType.CI
                        If lboolIsVersion Then eobjecttype = ge_BasicObjectType.CIV
                        ' The ValidLinks are looked up by the bare item type and the basic object
                        ' type, CIV for versions and CI otherwise.
                        Dim lzVLKs As KeyList = rzCache.ValidLinks.GetAllValidLinksKeysReferencingItemTypes(lstrItemTypeToBeChecked, eobjecttype, rzCache, True)
                        If lzVLKs.Count Then
                            For Each lstrVLK As String In lzVLKs
                                ' Each ValidLink is checked against the same creatable keys, and
                                ' the first failing code stops all remaining checks.
                                Dim lintRV As Integer = IntegrityCheck(rzDBAccessor, New ValidLinkKey(lstrVLK), lzCreatableItemTypeKeys, rzItemIds, rzErrors, rzCache, rzErr)
                                If lintRV > ErrorCodes.NotFound Then
                                    Return lintRV
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            Return ErrorCodes.NoError
        Catch lex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(lex))
        End Try
    End Function

    ''' <summary>
    ''' Runs one SQL query that lists the items of the given creatable types whose OLK row count for
    ''' this ValidLink key falls outside the source part's limits, and adds an integrity error for
    ''' each limit broken. Counts come from a grouped subquery on OLKOBJ1ID joined to the CIV table;
    ''' an item with no rows gets NULL, which is read as 0. Problems go into rzErrors rather than
    ''' rzErr, so NoError is returned even when items fail.
    ''' </summary>
    Private Shared Function IntegrityCheck(ByVal rzDBAccessor As DBAccessor,
                                           ByVal rzValidLinkKey As ValidLinkKey,
                                           ByVal rzCreatableItemTypeKeys As KeyList,
                                           ByVal rzItemIds As KeyList,
                                           ByVal rzErrors As ItemIntegrityErrorsCollection,
                                           ByVal rzCache As CacheBase,
                                           ByRef rzErr As ErrorInfo) As Integer
        ' this method takes a Valid link and a list of item types we wish to check..
        ' the meat of the integrity checks

        Try
            Dim lzVL As ValidLink = rzCache.ValidLinks(rzValidLinkKey.Id)
            Dim lzVLP As ValidLinkPart = lzVL.SourcePart(rzValidLinkKey.Direction)

            ' Without limits no item can break them, so no query is run.
            If lzVLP.MinLinks = 0 AndAlso lzVLP.MaxLinks = 0 Then
                Return ErrorCodes.NoError
            End If

            ' CIV is left-joined to CI, then to the per-object link counts for this ValidLink and
            ' direction, then to OBJVIEW for the spec columns. The WHERE clause is opened here and
            ' filled with type conditions and count conditions below.
            Dim lstrSQL As String = "SELECT CIOBJID, OBJCIType, OBJStatus, OBJBucket, OBJCIObjSpec, OBJCIVObjSpec, LINKCOUNT FROM (((" & rzDBAccessor.GetTableRef("CIV") & " LEFT JOIN " & rzDBAccessor.GetTableRef("CI") & " ON CIV.CIVCIID = CI.CIID) LEFT JOIN (SELECT OLKOBJ1ID,COUNT(OLKOBJ2ID) AS LINKCOUNT FROM " & rzDBAccessor.GetTableRef("OLK") & " WHERE OLKVLKID='" & SqlLiteral(rzValidLinkKey.Id) & "' AND OLKDIR ='" & rzValidLinkKey.Direction.ToString & "' GROUP BY (OLKOBJ1ID)) AS VLK ON CIV.CIOBJID = VLK.OLKOBJ1ID) LEFT JOIN " & rzDBAccessor.GetTableRef("OBJVIEW") & " ON CIV.CIOBJID = OBJID) WHERE ("

            Dim lzAllCITypeQCs As New Strings

            For Each lstrItemTypeKey As String In rzCreatableItemTypeKeys

                Dim lstrItemTypeNo As String = lstrItemTypeKey
                Dim lintCIObjectType As CIObject.CIObjectType
                If lstrItemTypeKey.EndsWith(":V") Then
                    lstrItemTypeNo = lstrItemTypeNo.Substring(0, lstrItemTypeKey.Length - 2)
                    lintCIObjectType = CIObject.CIObjectType.ciVersion
                Else
                    If rzCache.CITypes(lstrItemTypeNo).IsVersionable Then
                        lintCIObjectType = CIObject.CIObjectType.ciVersionable
                    Else
                        lintCIObjectType = CIObject.CIObjectType.ciNonVersionable
                    End If
                End If

                ' Each type becomes (CITYPE='x' AND CIOBJTYPE=n), where n is the numeric value of
                ' the CIObjectType enum. A key without ":V" counts as versionable or
                ' non-versionable according to its item type.
                lzAllCITypeQCs.Add("(" & "CITYPE='" & SqlLiteral(lstrItemTypeNo) & "' AND CIOBJTYPE=" & CInt(lintCIObjectType) & ")")
            Next

            ' The type conditions are joined with OR inside one group, and the count conditions
            ' are then joined to that group with AND.
            lstrSQL &= lzAllCITypeQCs.ToString(" OR ") & ") AND "

            Dim lzQCs As New Strings
            ' The count conditions are joined with OR. A MinLinks of 1 needs only LINKCOUNT IS
            ' NULL, because an item that has a grouped row has at least one link; a larger minimum
            ' also needs LINKCOUNT < min. Example: MinLinks 2 and MaxLinks 5 give (LINKCOUNT IS
            ' NULL OR LINKCOUNT < 2 OR LINKCOUNT > 5).
            Select Case lzVLP.MinLinks
                Case 0
                Case 1
                    '-- Unlinked VS items are not returned by the query so need to check for that condition too
                    lzQCs.Add("LINKCOUNT IS NULL")
                Case Else
                    lzQCs.Add("LINKCOUNT IS NULL OR LINKCOUNT < " & lzVLP.MinLinks)
            End Select

            Select Case lzVLP.MaxLinks
                Case 0
                Case Else
                    lzQCs.Add("LINKCOUNT > " & lzVLP.MaxLinks)
            End Select
            lstrSQL &= "(" & lzQCs.ToString(" OR ") & ")"

            ' A non-empty item list limits the scan to those IDs; the values are quoted and
            ' escaped with SqlLiteral in the same way as elsewhere.
            If rzItemIds.Count > 0 Then
                Dim lzItemIdLiterals As New Strings
                For Each lstrItemId As String In rzItemIds
                    lzItemIdLiterals.Add("'" & SqlLiteral(lstrItemId) & "'")
                Next
                lstrSQL &= " AND CIOBJID IN (" & lzItemIdLiterals.ToString(",") & ")"
            End If

            Dim lrdr As IDataReader = Nothing
            Try
                Dim lintRV As Integer = rzDBAccessor.ExecuteQuery(lstrSQL, lrdr, False, "CILinkControl::IntegrityCheck", rzErr)
                If lintRV > ErrorCodes.NotFound Then
                    Return lintRV
                End If

                While lrdr.Read
                    '-- Get source object spec
                    Dim lstrObjID As String = lrdr.GetString(0)
                    Dim lstrObjCIType As String = lrdr.GetString(1)
                    Dim lstrObjStatus As String = ""
                    If Not lrdr.IsDBNull(2) Then
                        lstrObjStatus = lrdr.GetString(2)
                    End If

                    Dim lstrObjBucket As String = lrdr.GetString(3)
                    Dim lstrObjCIObjSpec As String = lrdr.GetString(4)
                    Dim lstrObjCIVObjSpec As String = ""
                    If Not lrdr.IsDBNull(5) Then
                        lstrObjCIVObjSpec = lrdr.GetString(5)
                    End If
                    Dim lzObjectSpec As New ObjectSpec(lstrObjID, lstrObjCIObjSpec, lstrObjCIVObjSpec, lstrObjCIType, lstrObjBucket, lstrObjStatus)
                    Dim lintLinkCount As Integer = 0
                    ' A NULL count means the item had no rows in the grouped subquery, so it is
                    ' treated as 0 links.
                    If Not lrdr.IsDBNull(6) Then
                        lintLinkCount = lrdr.GetInt32(6)
                    End If

                    ' The query returns only rows that break a limit, but the limit that was
                    ' broken is worked out again here so that each message states the count and
                    ' the limit; a MaxLinks of 0 is never tested as a maximum.
                    If lintLinkCount < lzVLP.MinLinks Then
                        rzErrors.AddIntegrityError(lzObjectSpec, "Link count " & lintLinkCount & " is less than the minimum of " & lzVLP.MinLinks & " (ValidLink: " & lzVL.Name & ")")
                    End If

                    If lzVLP.MaxLinks > 0 AndAlso lintLinkCount > lzVLP.MaxLinks Then
                        rzErrors.AddIntegrityError(lzObjectSpec, "Link count " & lintLinkCount & " is greater than the maximum of " & lzVLP.MaxLinks & " (ValidLink: " & lzVL.Name & ")")
                    End If

                End While

                Return ErrorCodes.NoError
            Catch lex As Exception
                ' Failures in the query or while reading rows are reported with the SQL text
                ' attached, and failures while building the SQL fall through to CIS001 in the
                ' outer Catch.
                Return rzErr.AddError(CimeraServerError.CIS282(lex, lstrSQL))
            Finally
                If Not lrdr Is Nothing AndAlso Not lrdr.IsClosed Then
                    lrdr.Close()
                End If
            End Try
        Catch lex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(lex))
        End Try

    End Function

#End Region '---- Query

End Class
