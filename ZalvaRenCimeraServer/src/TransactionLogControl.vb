' Writes and reads the transaction log, which is held in three tables: ACV for activities, ACT for
' each activity's ordered actions, and ACR for the CIs given as an activity's reason.
' WriteActivity inserts the ACV row, then one ACT row per action through WriteAction, then one ACR
' row per reason CI. It stops at the first rc above 4 and leaves rows already inserted in place.
' Query runs the SQL from BuildQuerySql, whose joins give one row per action and reason-CI pair,
' sorted by activity, and folds consecutive rows back into Activity objects.
' GetIDsOfCIsAndLinksFromActions lists the primary object IDs of actions of chosen types newer
' than a tick mark, and returns the newest tick seen so a caller can resume from it.
Imports ZalvaRen.Cimera.Common

Public Class TransactionLogControl

    Public Shared Function WriteActivity(ByRef rzDBAccessor As DBAccessor, ByRef rzActivity As Activity, ByRef rzErr As ErrorInfo) As Integer

        Try
            Dim zintRc As Integer
            ' When ReasonInfo is Nothing, an empty reason text is written and no ACR rows are
            ' written.
            Dim zstrReason As String = ""
            Dim zParms As DBRequestParmList
            If Not rzActivity.ReasonInfo Is Nothing Then
                zstrReason = rzActivity.ReasonInfo.ReasonText
            End If

            ' insert ACV
            zParms = New DBRequestParmList
            zParms.Add("ACVID", Data.DbType.AnsiString, rzActivity.ID)
            ' Times are stored as ticks since 2000 of the local time. Query rebuilds them with New
            ' CimeraDateTime(CInt(value)).
            zParms.Add("ACVDateTime", Data.DbType.AnsiString, New CimeraDateTime(rzActivity.DateTime, CimeraDateTime.TimeZoneMode.eLocal).ToTicksSince2000())
            zParms.Add("ACVUser", Data.DbType.AnsiString, rzActivity.UserObjectID)
            zParms.Add("ACVSession", Data.DbType.AnsiString, rzActivity.SessionID)
            ' ACVType is declared Int16 on SQL Server and Byte elsewhere, but the value is the
            ' same CInt of the activity type.
            If rzDBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLSERVER Then
                zParms.Add("ACVType", Data.DbType.Int16, CInt(rzActivity.Type))
            Else
                zParms.Add("ACVType", Data.DbType.Byte, CInt(rzActivity.Type))
            End If
            zParms.Add("ACVObjectID", Data.DbType.AnsiString, rzActivity.PrimaryObjectID)
            zParms.Add("ACVObjectSpec", Data.DbType.String, rzActivity.PrimaryObjectSpec)
            zParms.Add("ACVReasonText", Data.DbType.String, zstrReason)
            ' Each insert stops the write on an rc above 4. An rc of 1 to 4 lets it continue, and
            ' the function still ends by returning 0.
            zintRc = rzDBAccessor.ExecuteINSERT("ACV", zParms, False, "", rzErr)
            If zintRc > 4 Then
                Return zintRc
            End If

            ' write the actions
            For zintActionIX As Integer = 0 To rzActivity.Actions.Count - 1
                ' The loop index is also stored as ACTSeqNo, which Query sorts on to give actions
                ' back in this order.
                zintRc = WriteAction(rzDBAccessor, rzActivity, zintActionIX, rzErr)
                If zintRc > 4 Then
                    Return zintRc
                End If
            Next

            ' write the CIs related to this Activity
            If Not rzActivity.ReasonInfo Is Nothing Then
                ' One ACR row per reason CI, each linked to the activity by ACRACVID.
                For zintCIsIX As Integer = 0 To rzActivity.ReasonInfo.ReasonCIInfos.Count - 1
                    zParms = New DBRequestParmList
                    zParms.Add("ACRACVID", Data.DbType.AnsiString, rzActivity.ID)
                    zParms.Add("ACRCIObjID", Data.DbType.AnsiString, rzActivity.ReasonInfo.ReasonCIInfos.GetObjectSpec(zintCIsIX).ObjectID)
                    zParms.Add("ACRCIObjSpec", Data.DbType.AnsiString, rzActivity.ReasonInfo.ReasonCIInfos.GetObjectSpec(zintCIsIX).ObjectSpec)
                    zintRc = rzDBAccessor.ExecuteINSERT("ACR", zParms, False, "", rzErr)
                    If zintRc > 4 Then
                        Return zintRc
                    End If
                Next
            End If

            Return 0
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Inserts the ACT row for the action at rintActionIX. The zero-based index becomes its
    ''' ACTSeqNo, so the first action of an activity is 0.
    ''' </summary>
    Private Shared Function WriteAction(ByRef rzDBAccessor As DBAccessor, ByRef rzActivity As Activity, ByVal rintActionIX As Integer, ByRef rzErr As ErrorInfo) As Integer

        Try
            Dim zintRc As Integer
            Dim zAction As Action = rzActivity.Actions.Item(rintActionIX)
            Dim zParms As DBRequestParmList

            zParms = New DBRequestParmList
            zParms.Add("ACTACVID", Data.DbType.AnsiString, rzActivity.ID)
            zParms.Add("ACTSeqNo", Data.DbType.Int32, rintActionIX)
            ' The tick value is sent as Int32, and Query and GetIDsOfCIsAndLinksFromActions read
            ' it back with CInt.
            zParms.Add("ACTDateTime", Data.DbType.Int32, New CimeraDateTime(zAction.DateTime, CimeraDateTime.TimeZoneMode.eLocal).ToTicksSince2000())
            If rzDBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLSERVER Then
                zParms.Add("ACTType", Data.DbType.Int16, CInt(zAction.Type))
            Else
                zParms.Add("ACTType", Data.DbType.Byte, CInt(zAction.Type))
            End If
            zParms.Add("ACTPrimaryObjID", Data.DbType.AnsiString, zAction.PrimaryObjectID)
            zParms.Add("ACTPrimaryObjSpec", Data.DbType.String, zAction.PrimaryObjectSpec)
            zParms.Add("ACTSecondaryObjID1", Data.DbType.AnsiString, zAction.SecondaryObjectID1)
            zParms.Add("ACTSecondaryObjSpec1", Data.DbType.String, zAction.SecondaryObjectSpec1)
            zParms.Add("ACTSecondaryObjID2", Data.DbType.AnsiString, zAction.SecondaryObjectID2)
            zParms.Add("ACTSecondaryObjSpec2", Data.DbType.String, zAction.SecondaryObjectSpec2)
            ' Field actions are stored as serialized text. Query rebuilds them through
            ' SerializedObject and FieldActionsList.
            zParms.Add("ACTFieldActions", Data.DbType.String, zAction.FieldActions.SerializeObject.ToString)
            zintRc = rzDBAccessor.ExecuteINSERT("ACT", zParms, False, "", rzErr)
            If zintRc > 4 Then
                Return zintRc
            End If

            Return 0
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    Public Shared Function Query(ByRef rzDBAccessor As DBAccessor, ByRef rzQuery As TransactionLogQuery, ByRef rzQueryResults As ActivityCollection, ByRef rzObjectBucket As LiveObjects, ByRef rzErr As ErrorInfo) As Integer

        Dim zrdr As IDataReader = Nothing
        Try
            Dim zstrSQL As String
            Dim zintRc As Integer

            zstrSQL = BuildQuerySql(rzDBAccessor, rzQuery)
            ' On an rc above 4, this returns before rzQueryResults is replaced, so the caller's
            ' collection is left as it was.
            zintRc = rzDBAccessor.ExecuteQuery(zstrSQL, zrdr, False, "TransactionLogControl::Query", rzErr)
            If zintRc > 4 Then
                Return zintRc
            End If

            rzQueryResults = New ActivityCollection
            If rzObjectBucket Is Nothing Then rzObjectBucket = New LiveObjects        ' create our object bucket

            Dim zstrActivityID As String = ""
            Dim zstrCurrentCIInstance As String = ""
            Dim zActivity As Activity = Nothing
            ' This relies on the ORDER BY keeping all rows of one activity together. An activity
            ' is added to the results when a row with a different ACVID appears, and the last one
            ' is added after the loop.
            Do While zrdr.Read
                ' if this row contains a new Activity, create a new Activity object for it
                Dim zstrRowActivityID As String = zrdr.GetString(0)
                If Not zstrRowActivityID = zstrActivityID Then
                    ' previous Activity done with: add it to our collection
                    If Not zActivity Is Nothing Then
                        rzQueryResults.Add(zActivity)
                    End If

                    Dim zstrUserObjID As String = zrdr.GetString(7)
                    Dim zstrPrimaryObjectID As String = ""
                    ' The object, spec and reason columns may be null and default to "". The user
                    ' column (7) is read without a check.
                    If Not zrdr.IsDBNull(4) Then zstrPrimaryObjectID = zrdr.GetString(4)
                    Dim zstrPrimaryObjectSpec As String = ""
                    If Not zrdr.IsDBNull(5) Then zstrPrimaryObjectSpec = zrdr.GetString(5)
                    Dim zstrReasonText As String = ""
                    If Not zrdr.IsDBNull(6) Then zstrReasonText = zrdr.GetString(6)
                    ' Column 1 holds the stored ticks, which are turned back into a CimeraDateTime
                    ' string.
                    zActivity = New Activity(zrdr.GetString(0), _
                                             New CimeraDateTime(CInt(zrdr.GetValue(1))).ToString, _
                                             zrdr.GetString(2), _
                                             zstrUserObjID, _
                                             CInt(zrdr.GetValue(3)), _
                                             zstrPrimaryObjectID, _
                                             zstrPrimaryObjectSpec, _
                                             zstrReasonText)
                    ' save any Reason info
                    If Not zrdr.IsDBNull(8) Then     ' ACRCIObjID
                        ' The first reason CI seen becomes the current instance. Later rows add an
                        ' action only when their CI equals it, so an action repeated by the ACR
                        ' join is added once. For example, 2 actions with reason CIs c1 and c2
                        ' give 4 rows, and actions come only from the two c1 rows.
                        zstrCurrentCIInstance = zrdr.GetString(8)
                        If Not zActivity.ReasonInfo.ReasonCIInfos.Exists(zstrCurrentCIInstance) Then
                            Dim zObjSpec As New SimpleObjectSpec(zstrCurrentCIInstance, zrdr.GetString(9))
                            zActivity.ReasonInfo.ReasonCIInfos.Add(zObjSpec)
                        End If
                    Else        ' reset current CI instance
                        ' With no ACR rows the current instance is "". Every row then matches it,
                        ' so every row adds its action.
                        zstrCurrentCIInstance = ""
                    End If
                    zstrActivityID = zstrRowActivityID
                End If

                ' save any New CI instance
                Dim zstrThisCIInstance As String = ""
                If Not zrdr.IsDBNull(8) Then zstrThisCIInstance = zrdr.GetString(8)     ' ACRCIObjID
                ' A row whose CI differs from the current one only contributes that CI, skipping
                ' ones already present. The current instance is not changed here.
                If Not zstrThisCIInstance = zstrCurrentCIInstance Then
                    ' new CI instance
                    If Not zActivity.ReasonInfo.ReasonCIInfos.Exists(zstrThisCIInstance) Then
                        Dim zObjSpec As New SimpleObjectSpec(zstrThisCIInstance, zrdr.GetString(9))  ' ACRCIObjSpec
                        zActivity.ReasonInfo.ReasonCIInfos.Add(zObjSpec)
                    End If

                    ' process any Primary Action from this row
                ElseIf rzQuery.IsGetActions AndAlso
                       Not zrdr.IsDBNull(10) Then                        ' ACTDateTime
                    ' Columns 10 to 21 exist only when BuildQuerySql added the action columns,
                    ' which is why this branch also tests IsGetActions.
                    Dim zstrPrimaryObjID As String = zrdr.GetString(13)       ' ACTPrimaryObjID
                    ' Column 15 is the object view's "ciSpec-civSpec". Trimming "-" from both ends
                    ' turns "ABC-" into "ABC" and "-" into "". An empty result falls back to the
                    ' spec stored in the action.
                    Dim zstrPrimaryObjSpec As String = zrdr.GetString(15).Trim(New Char() {"-"c})     ' OBJCIObjSpec+OBJCIVObjSpec
                    If zstrPrimaryObjSpec = "" Then zstrPrimaryObjSpec = zrdr.GetString(14)   ' fallback to ACTPrimaryObjSpec
                    Dim zstrSecondaryObjID1 As String = ""
                    If Not zrdr.IsDBNull(16) Then zstrSecondaryObjID1 = zrdr.GetString(16)    ' ACTSecondaryObjID1
                    ' Same rule for the first secondary object, except that the fallback column 17
                    ' may be null.
                    Dim zstrSecondaryObjSpec1 As String = zrdr.GetString(18).Trim(New Char() {"-"c})  ' OBJCIObjSpec+OBJCIVObjSpec
                    If zstrSecondaryObjSpec1 = "" AndAlso
                       Not zrdr.IsDBNull(17) Then               ' fallback to ACTSecondaryObjSpec1
                        zstrSecondaryObjSpec1 = zrdr.GetString(17)
                    End If
                    Dim zstrSecondaryObjID2 As String = ""
                    If Not zrdr.IsDBNull(19) Then zstrSecondaryObjID2 = zrdr.GetString(19)    ' ACTSecondaryObjID2
                    ' Same rule for the second secondary object, with columns 21 and 20.
                    Dim zstrSecondaryObjSpec2 As String = zrdr.GetString(21).Trim(New Char() {"-"c})  ' OBJCIObjSpec+OBJCIVObjSpec incl removal of trailing "-"
                    If zstrSecondaryObjSpec2 = "" AndAlso        ' fallback to ACTSecondaryObjSpec2
                       Not zrdr.IsDBNull(20) Then
                        zstrSecondaryObjSpec2 = zrdr.GetString(20)
                    End If
                    Dim zstrFieldActions As String = ""
                    ' A null field-action column is parsed from an empty serialized string.
                    If Not zrdr.IsDBNull(12) Then zstrFieldActions = zrdr.GetString(12)
                    Dim zSerFieldActions As New SerializedObject(zstrFieldActions)
                    Dim zFieldActions As New FieldActionsList(zSerFieldActions)
                    ' Column 10 is the action time in ticks and column 11 is the action type.
                    Dim zAction As New Action(zActivity.ID, _
                                              New CimeraDateTime(CInt(zrdr.GetValue(10))).ToString, _
                                              CInt(zrdr.GetValue(11)), _
                                              zstrPrimaryObjID, _
                                              zstrPrimaryObjSpec, _
                                              zstrSecondaryObjID1, _
                                              zstrSecondaryObjSpec1, _
                                              zstrSecondaryObjID2, _
                                              zstrSecondaryObjSpec2, _
                                              zFieldActions)
                    zActivity.Actions.Add(zAction)
                End If
            Loop
            If Not zActivity Is Nothing Then
                ' last activity read is complete: add it to our collection
                rzQueryResults.Add(zActivity)
            End If

            ' This returns ExecuteQuery's rc, so an rc of 1 to 4 reaches the caller, unlike in
            ' WriteActivity.
            Return zintRc
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If Not zrdr Is Nothing AndAlso Not zrdr.IsClosed Then
                zrdr.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' ACT and ACR are both left-joined only on ACVID. An activity with n actions and m reason CIs
    ''' therefore yields n×m rows, with a zero count acting as 1, and an activity with neither still
    ''' yields one row.
    ''' </summary>
    Public Shared Function BuildQuerySql(rzDBAccessor As DBAccessor, rzQuery As TransactionLogQuery) As String

        Dim zFROM As String = String.Format("(({0} ACV LEFT JOIN {1} ACT ON ACT.ACTACVID=ACV.ACVID) LEFT JOIN {2} ACR ON ACR.ACRACVID=ACV.ACVID)",
                                            rzDBAccessor.GetTableRef("ACV"),
                                            rzDBAccessor.GetTableRef("ACT"),
                                            rzDBAccessor.GetTableRef("ACR"))
        If rzQuery.IsGetActions Then
            ' Only when actions are wanted, the object view is joined three times under separate
            ' aliases, once each for the primary and two secondary objects. These feed the spec
            ' columns 15, 18 and 21 that Query reads.
            zFROM = String.Format("((({0} LEFT JOIN {1} PrimaryOBJ ON ACT.ACTPrimaryObjID=PrimaryOBJ.OBJID) LEFT JOIN {2} SecondaryOBJ1 ON ACT.ACTSecondaryObjID1=SecondaryOBJ1.OBJID) LEFT JOIN {3} SecondaryOBJ2 ON ACT.ACTSecondaryObjID2=SecondaryOBJ2.OBJID)",
                                  zFROM,
                                  rzDBAccessor.GetTableRef("OBJVIEW"),
                                  rzDBAccessor.GetTableRef("OBJVIEW"),
                                  rzDBAccessor.GetTableRef("OBJVIEW"))
        End If

        ' Query reads columns by position (0 to 9 here, 10 to 21 below), so reordering this list
        ' breaks it.
        Dim zSELECT As String = "ACVID,ACVDateTime,ACVSession,ACVType,ACVObjectID,ACVObjectSpec,ACVReasonText,ACVUser,ACRCIObjID,ACRCIObjSpec"
        Dim zORDERBY As String = "ACVDateTime,ACVID"

        If rzQuery.IsGetActions Then
            ' SQLite builds the spec with COALESCE and ||, while other databases use concat. The
            ' columns keep the same positions either way.
            If rzDBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLITE Then zSELECT += ",ACTDateTime,ACTType,ACTFieldActions,ACTPrimaryObjID,ACTPrimaryObjSpec,COALESCE(PrimaryOBJ.OBJCIObjSpec,'')||'-'||COALESCE(PrimaryOBJ.OBJCIVObjSpec,'') AS OBJPrimaryObjSpec,ACTSecondaryObjID1,ACTSecondaryObjSpec1,COALESCE(SecondaryOBJ1.OBJCIObjSpec,'')||'-'||COALESCE(SecondaryOBJ1.OBJCIVObjSpec,'') AS OBJSecondaryObjSpec1,ACTSecondaryObjID2,ACTSecondaryObjSpec2,COALESCE(SecondaryOBJ2.OBJCIObjSpec,'')||'-'||COALESCE(SecondaryOBJ2.OBJCIVObjSpec,'') AS OBJSecondaryObjSpec2" Else _
            zSELECT += ",ACTDateTime,ACTType,ACTFieldActions,ACTPrimaryObjID,ACTPrimaryObjSpec,concat(PrimaryOBJ.OBJCIObjSpec,'-',PrimaryOBJ.OBJCIVObjSpec) AS OBJPrimaryObjSpec,ACTSecondaryObjID1,ACTSecondaryObjSpec1,concat(SecondaryOBJ1.OBJCIObjSpec,'-',SecondaryOBJ1.OBJCIVObjSpec) AS OBJSecondaryObjSpec1,ACTSecondaryObjID2,ACTSecondaryObjSpec2,concat(SecondaryOBJ2.OBJCIObjSpec,'-',SecondaryOBJ2.OBJCIVObjSpec) AS OBJSecondaryObjSpec2"
            ' ACTSeqNo keeps actions in written order within an activity.
            zORDERBY += ",ACTSeqNo"
        End If

        ' The condition comes from the query object. It must not be empty, because WHERE is always
        ' written.
        Dim zWHERE = rzQuery.BuildSQL(rzDBAccessor)

        Return $"SELECT {zSELECT} FROM {zFROM} WHERE {zWHERE} ORDER BY {zORDERBY}"

    End Function

    ''' <summary>
    ''' Selects actions of the two delete types and otherwise behaves exactly as
    ''' GetIDsOfCIsAndLinksFromActions.
    ''' </summary>
    Public Shared Function GetDeletedCIsAndLinks(rzDBAccessor As DBAccessor,
                                                 rzLastActionDateTime As CimeraDateTime,
                                                 ByRef rintLastActionDateTimeTicks As Integer,
                                                 ByRef rstrSQL As String,
                                                 ByRef rzDeletedObjIDs As KeyList,
                                                 rzErr As ErrorInfo) As Integer

        Dim zEventTypeInts As New Strings
        zEventTypeInts.Add(CInt(Action.ActionType.eAction_DeleteCI))
        zEventTypeInts.Add(CInt(Action.ActionType.DeleteCIVraw))
        Return GetIDsOfCIsAndLinksFromActions(rzDBAccessor, rzLastActionDateTime, zEventTypeInts, rintLastActionDateTimeTicks, rstrSQL, rzDeletedObjIDs, rzErr)

    End Function

    Public Shared Function GetIDsOfCIsAndLinksFromActions(rzDBAccessor As DBAccessor,
                                                          rzLastActionDateTime As CimeraDateTime,
                                                          rzListOfActionTypesAsIntegers As Strings,
                                                          ByRef rintLastActionDateTimeTicks As Integer,
                                                          ByRef rstrSQL As String,
                                                          ByRef rzSelectedPrimaryObjIDs As KeyList,
                                                          rzErr As ErrorInfo) As Integer

        Dim zrdr As IDataReader = Nothing
        Try
            Dim zintRc As Integer

            ' highest ActionDateTime processed to date
            rintLastActionDateTimeTicks = rzLastActionDateTime.ToTicksSince2000

            ' get the primary object ids of Actions selected by rzListOfActionTypesAsIntegers, in order Oldest first, processing steadily forward in time.
            Dim zstrActionTypes = " WHERE ("
            ' The type list must hold at least one entry. For example, types 3 and 5 give " WHERE
            ' ( ACTType = 3 OR  ACTType = 5  ) AND ACTDateTime > N" once the trailing "OR " is
            ' removed.
            For Each zActionType As Integer In rzListOfActionTypesAsIntegers
                zstrActionTypes += $" ACTType = {zActionType} OR "
            Next
            zstrActionTypes = zstrActionTypes.Remove(zstrActionTypes.Length - 3, 3)   ' remove orphaned " OR "
            zstrActionTypes += " ) "
            zstrActionTypes += $" AND ACTDateTime > {rzLastActionDateTime.ToTicksSince2000}"

            ' The strict ">" together with ascending order means actions at exactly the mark are
            ' not returned again.
            Dim zstrSQL As String = $"SELECT ACTPrimaryObjID,ACTDateTime FROM {rzDBAccessor.GetTableRef("ACT")}{zstrActionTypes} ORDER BY ACTDateTime"

            ' The returned SQL text adds the mark in readable form for use in error messages.
            rstrSQL = $"{zstrSQL}{vbCrLf}     ACTDateTime: {rzLastActionDateTime.ToString}"
            zintRc = rzDBAccessor.ExecuteQuery(zstrSQL, zrdr, False, "TransactionLogControl::GetIDsOfCIsAndLinksFromActions", rzErr)
            If zintRc > 4 Then
                rzErr.AddError(CimeraServerError.CIS266(rzDBAccessor.DbInfo.Name, rstrSQL))
                Return zintRc
            End If

            rzSelectedPrimaryObjIDs = New KeyList
            Do While zrdr.Read
                rzSelectedPrimaryObjIDs.Add(zrdr.GetString(0))    ' ACTPrimaryObjID
                ' Rows come oldest first, so the last row leaves the newest tick here, ready to
                ' pass back in as the next mark.
                rintLastActionDateTimeTicks = CInt(zrdr.GetValue(1))    ' ACTDateTime
            Loop

            Return zintRc
        Catch ex As Exception
            ' The exception error also carries the database name and the SQL text, if it was built
            ' before the failure.
            Return rzErr.AddError(CimeraServerError.CIS263(ex, rzDBAccessor.DbInfo.Name, rstrSQL))
        Finally
            If Not zrdr Is Nothing AndAlso Not zrdr.IsClosed Then
                zrdr.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Action types as their callers name them, with the values written to ACTType.
    ''' </summary>
    Public Enum ActionType
        ''' <summary>
        ''' Gives callers the name AddLink for the value of the create-CI-link action type.
        ''' </summary>
        AddLink = Action.ActionType.eAction_CreateCILink
    End Enum

End Class
