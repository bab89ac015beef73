' Loads, creates, updates and deletes resource access profiles. Each profile is one PRO row, and
' its access-control entries are ALE rows tied to it through ALEPROID. GetAllProfiles reads every
' ALE row first, groups the rows by profile ID, then attaches each group to the profile built from
' its PRO row. The create, update and delete functions write through the DBAccessor. After each
' successful write they append an audit Action to the caller's Activity, using the cache to turn
' group and role/user IDs into readable specs. Each function returns 0, the first status above
' CimeraError.ErrorLevel_Warning, or the AddError result for an exception. An early return leaves
' earlier writes and earlier appended actions in place.
Imports ZalvaRen.Cimera.Common
Imports System.Data.OleDb

Public Class ProfileControl

    Public Shared Function GetAllProfiles(ByRef rzDBAccessor As DBAccessor, _
                                          ByRef rzProfiles As ResourceAccessProfileCollection, _
                                          ByRef rzErr As ErrorInfo) As Integer
        ' One reader variable serves both queries. It is declared outside the Try so that Finally
        ' closes whichever reader is open last.
        Dim idrData As IDataReader = Nothing
        Dim lngStatus As Integer

        Try
            Dim lstrSQL As String = "SELECT ALEPROID,ALEGroup,ALERoleOrUser,ALEAccess FROM " & rzDBAccessor.GetTableRef("ALE")

            lngStatus = rzDBAccessor.ExecuteQuery(lstrSQL, idrData, False,
                                                  "ProfileControl::GetAllProfiles", rzErr)
            ' Statuses up to CimeraError.ErrorLevel_Warning count as success. On a higher one, rzProfiles
            ' is left as the caller passed it.
            If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus

            ' Maps each ALEPROID to its ResourceACL, so all rows for one profile land in one list.
            ' For example, two ALE rows for "PRO:5", one for a group and one for a user, give one
            ' ACL with two entries.
            Dim lzKC As New KeyedCollection() ' read all ACLs before Profiles; unique Profile ObjID
            While idrData.Read
                Dim lstrAccessProfileObjID As String = idrData.GetString(0)
                Dim lstrGroupObjID As String
                ' A NULL group or role/user column becomes an empty string. UpdateProfile relies
                ' on the same convention and turns an empty ID back into an IS NULL match.
                If IsDBNull(idrData.GetValue(1)) Then lstrGroupObjID = "" Else lstrGroupObjID = idrData.GetString(1)
                Dim lstrUserObjID As String
                If IsDBNull(idrData.GetValue(2)) Then lstrUserObjID = "" Else lstrUserObjID = idrData.GetString(2)
                ' ALEAccess is passed as the raw object from GetValue. Converting it to an access
                ' level is left to the ResourceACLEntry constructor.
                Dim lzACLEnt As New ResourceACLEntry(lstrGroupObjID, lstrUserObjID, idrData.GetValue(3))

                Dim lzAccessList As ResourceACL
                If lzKC.Exists(lstrAccessProfileObjID) Then
                    lzAccessList = lzKC(lstrAccessProfileObjID)
                Else
                    lzAccessList = New ResourceACL
                    lzKC.Add(lzAccessList, lstrAccessProfileObjID)
                End If
                lzAccessList.Add(lzACLEnt)
            End While

            ' The first reader is closed here because the next ExecuteQuery reassigns idrData.
            ' After that, Finally only sees the second reader.
            idrData.Close()
            lstrSQL = "SELECT PROID,PROClass,PROResource,PROUACC,PROUpdateLevel FROM " & rzDBAccessor.GetTableRef("PRO")

            lngStatus = rzDBAccessor.ExecuteQuery(lstrSQL, idrData, False,
                                                  "ProfileControl::GetAllProfiles", rzErr)
            If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus

            ' rzProfiles is replaced only after the second query succeeds. An exception while
            ' reading PRO rows leaves it partly filled.
            rzProfiles = New ResourceAccessProfileCollection()

            While idrData.Read
                Dim lstrAccessProfileObjID As String = idrData.GetString(0) ' database ID should be unique... assume it
                Dim lzAccessList As ResourceACL
                ' A profile with no ALE rows gets a new empty ACL, so every loaded profile has a
                ' non-Nothing access list. ALE rows whose ALEPROID matches no PRO row are grouped
                ' but never attached.
                If lzKC.Exists(lstrAccessProfileObjID) Then
                    lzAccessList = lzKC(lstrAccessProfileObjID)
                Else
                    lzAccessList = New ResourceACL
                    lzKC.Add(lzAccessList, lstrAccessProfileObjID)
                End If
                ' PROUACC and PROUpdateLevel are passed as raw values, as is ALEAccess above.
                Dim lzAccessProfile As New ResourceAccessProfile(idrData.GetString(0),
                                                                  idrData.GetString(1),
                                                                  idrData.GetString(2),
                                                                  idrData.GetValue(3),
                                                                  lzAccessList,
                                                                  idrData.GetValue(4))
                rzProfiles.Add(lzAccessProfile)
            End While
            Return 0

        Catch e As Exception

            Return rzErr.AddError(CimeraServerError.CIS001(e))

        Finally

            If Not (idrData Is Nothing) Then
                If Not idrData.IsClosed Then idrData.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Create profile
    ''' </summary>
    ''' <param name="rzUserCreds">User credentials of the calling user</param>
    ''' <param name="rzCache">Server cache</param>
    ''' <param name="rzDBAccessor">The DB accessor object</param>
    ''' <param name="rzActivity">Client activity object. Used for audit logging</param>
    ''' <param name="rzNewProfile">New profile object</param>
    ''' <param name="rzErr">Error info object</param>
    ''' <returns>Message code</returns>
    ''' <remarks>Used for audit logging</remarks>
    Public Shared Function CreateProfile(ByVal rzUserCreds As UserCredentials,
                                        ByVal rzCache As CacheBase,
                                        ByVal rzDBAccessor As DBAccessor,
                                        ByVal rzActivity As Activity,
                                        ByVal rzNewProfile As ResourceAccessProfile,
                                        ByVal rzErr As ErrorInfo) As Integer
        ' Writes the PRO row first, then one ALE row per access-list entry. A CreateAccessProfile
        ' action follows the PRO insert, and a GrantAccessPermission action follows each ALE
        ' insert. Unlike SetUserPassword, rzActivity is used without a Nothing check, so an
        ' activity is required.
        Try
            Dim lngStatus As Integer
            Dim lintNumber As Integer

            ' The object ID is built from the next number for PRO; for example, 17 gives "PRO:17".
            ' Statuses above ErrorLevel_Warning are returned before anything is written.
            lngStatus = NAKControl.GetNextAvailableNumber("PRO", rzDBAccessor, lintNumber, rzErr)
            If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus

            ' The same string is used as PROID, as ALEPROID for every entry, and as the object ID
            ' in each audit action.
            Dim lstrObjectID As String = "PRO:" & CStr(lintNumber)

            Dim lzDBReqKeyParms As DBRequestParmList

            lzDBReqKeyParms = New DBRequestParmList()

            lzDBReqKeyParms.Add("PROID", DbType.AnsiString, lstrObjectID)
            lzDBReqKeyParms.Add("PROClass", DbType.String, rzNewProfile.ClassName)
            lzDBReqKeyParms.Add("PROResource", DbType.String, rzNewProfile.ProfileName)
            ' UACC is converted with CInt but bound as DbType.Byte, so its numeric value has to
            ' fit in 0 to 255. The same holds for each entry's access level below.
            lzDBReqKeyParms.Add("PROUACC", DbType.Byte, CInt(rzNewProfile.UACC))
            ' The new profile's UpdateLevel is stored as given. UpdateProfile adds one to it on
            ' every save.
            lzDBReqKeyParms.Add("PROUpdateLevel", DbType.Int32, rzNewProfile.UpdateLevel)

            lngStatus = rzDBAccessor.ExecuteINSERT("PRO", lzDBReqKeyParms, False, "", rzErr)
            If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus

            Dim lzAction As Action
            lzAction = New Action(rzActivity.ID,
                    New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString(), ZalvaRen.Cimera.Common.Action.ActionType.CreateAccessProfile,
                    lstrObjectID,
                    rzNewProfile.ToString(), "", "", "", "", rzNewProfile.GetAuditDetailsForCreate())
            rzActivity.Actions.Add(lzAction)
            ' Makes the new profile the activity's primary object, using the same ID and ToString
            ' text as the create action.
            rzActivity.SetPrimaryObject(lstrObjectID, rzNewProfile.ToString())

            For Each lzEntry As Common.ResourceACLEntry In rzNewProfile.AccessList
                lzDBReqKeyParms = New DBRequestParmList()

                lzDBReqKeyParms.Add("ALEPROID", DbType.AnsiString, lstrObjectID)
                lzDBReqKeyParms.Add("ALEGroup", DbType.AnsiString, lzEntry.GroupObjectID)
                lzDBReqKeyParms.Add("ALERoleOrUser", DbType.AnsiString, lzEntry.UserObjectID)
                lzDBReqKeyParms.Add("ALEAccess", DbType.Byte, CInt(lzEntry.AccessLevel))

                lngStatus = rzDBAccessor.ExecuteINSERT("ALE", lzDBReqKeyParms, False, "", rzErr)
                If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus

                Dim lstrGroupObjectID As String = ""
                Dim lstrGroupObjSpec As String = ""
                ' Only IDs starting with "GRP:" are named in the action. The spec is the cached
                ' group's ToString when the cache has it, and empty otherwise. For example, an
                ' entry with group "" logs empty group fields.
                If lzEntry.GroupObjectID.StartsWith("GRP:") Then
                    lstrGroupObjectID = lzEntry.GroupObjectID
                    If rzCache.Groups.Exists(lzEntry.GroupObjectID) Then
                        lstrGroupObjSpec = rzCache.Groups(lzEntry.GroupObjectID).ToString()
                    End If
                End If
                Dim lstrUserObjectID As String = ""
                Dim lstrUserObjSpec As String = ""
                ' The role/user column is logged for IDs starting with "ROL:" or "USR". Any other
                ' value leaves both user fields empty, and so does an ID missing from the cache,
                ' which gets an empty spec.
                If lzEntry.UserObjectID.StartsWith("ROL:") OrElse lzEntry.UserObjectID.StartsWith("USR") Then
                    lstrUserObjectID = lzEntry.UserObjectID
                    If rzCache.Exists(lzEntry.UserObjectID) Then
                        lstrUserObjSpec = rzCache.ToString(lzEntry.UserObjectID)
                    End If
                End If
                lzAction = New Action(rzActivity.ID,
                                      New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString(), ZalvaRen.Cimera.Common.Action.ActionType.GrantAccessPermission,
                                      lstrObjectID,
                                      rzNewProfile.ToString(),
                                      lstrGroupObjectID,
                                      lstrGroupObjSpec,
                                      lstrUserObjectID,
                                      lstrUserObjSpec,
                                      lzEntry.GetAuditDetailsForPermit(rzCache))
                rzActivity.Actions.Add(lzAction)

            Next
            ' The ID is set on the caller's object only after every insert succeeds. After an
            ' early return, the PRO row and some ALE rows may exist while rzNewProfile still has
            ' no ID.
            rzNewProfile.SetObjectID(lstrObjectID)

            Return 0

        Catch e As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(e))
        End Try
    End Function

    ''' <summary>
    ''' Update profile
    ''' </summary>
    ''' <param name="rzUserCreds">User credentials of the calling user</param>
    ''' <param name="rzCache">Server cache</param>
    ''' <param name="rzDBAccessor">The DB accessor object</param>
    ''' <param name="rzActivity">Client activity object. Used for audit logging</param>
    ''' <param name="rzOriginalProfile">Original profile object</param>
    ''' <param name="rzUpdatedProfile">New updated profile object</param>
    ''' <param name="rzErr">Error info object</param>
    ''' <returns>Message code</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateProfile(ByRef rzUserCreds As UserCredentials,
                                            ByRef rzCache As Cache,
                                            ByRef rzDBAccessor As DBAccessor,
                                            ByRef rzActivity As Activity,
                                            ByRef rzOriginalProfile As ResourceAccessProfile,
                                            ByRef rzUpdatedProfile As ResourceAccessProfile,
                                            ByRef rzErr As ErrorInfo) As Integer
        Try
            ' UpdateLevel is raised on the caller's object before the UPDATE runs, so it stays
            ' raised even if the write fails. For example, level 4 becomes 5, and 5 is written to
            ' PROUpdateLevel.
            With rzUpdatedProfile
                .UpdateLevel += 1
            End With

            Dim lngStatus As Integer
            Dim lzDBReqKeyParms As DBRequestParmList

            lzDBReqKeyParms = New DBRequestParmList()

            lzDBReqKeyParms.Add("PROClass", DbType.AnsiString, rzUpdatedProfile.ClassName)
            lzDBReqKeyParms.Add("PROResource", DbType.String, rzUpdatedProfile.ProfileName)
            lzDBReqKeyParms.Add("PROUACC", DbType.Byte, CInt(rzUpdatedProfile.UACC))
            lzDBReqKeyParms.Add("PROUpdateLevel", DbType.Int32, rzUpdatedProfile.UpdateLevel)

            ' The row is found by PROID. Single quotes in the ID are doubled, so an ID such as
            ' "PRO:a'b" is matched literally as 'PRO:a''b'. PROID itself is not in the SET list.
            lngStatus = rzDBAccessor.ExecuteUPDATE("PRO", lzDBReqKeyParms, "PROID='" & Replace(rzUpdatedProfile.ObjectID, "'", "''") & "'", False, "", rzErr)
            If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus

            ' ChangeAccessProfile is logged only when class, name or UACC differ. An update that
            ' changes only the access list produces just Deny and Grant actions, although the
            ' UpdateLevel is still written.
            If rzUpdatedProfile.ClassName <> rzOriginalProfile.ClassName OrElse
               rzUpdatedProfile.ProfileName <> rzOriginalProfile.ProfileName OrElse
               rzUpdatedProfile.UACC <> rzOriginalProfile.UACC Then
                Dim lzAction As Action
                lzAction = New Action(rzActivity.ID,
                    New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString(), ZalvaRen.Cimera.Common.Action.ActionType.ChangeAccessProfile,
                    rzUpdatedProfile.ObjectID,
                    rzUpdatedProfile.ToString(),
                    "", "", "", "", rzUpdatedProfile.GetAuditDetailsForUpdate(rzOriginalProfile))
                rzActivity.Actions.Add(lzAction)
            End If

            ' Entries in the original list but not in the updated one, as computed by
            ' GetRemovedEntries. Each is deleted by matching profile, group and role/user, then
            ' logged as DenyAccessPermission.
            Dim lzRemovedEntries As ResourceACL = rzUpdatedProfile.AccessList.GetRemovedEntries(rzOriginalProfile.AccessList)

            For Each lzEntry As ResourceACLEntry In lzRemovedEntries

                Dim lstrSQLCommand As String = " DELETE FROM           " & rzDBAccessor.GetTableRef("ALE") &
                                               " WHERE  ALEPROID     ='" & Replace(rzUpdatedProfile.ObjectID, "'", "''") & "'"
                ' An empty ID is matched with IS NULL, which mirrors GetAllProfiles turning NULL
                ' into "". For example, group "" and user "ROL:2" give ALEGroup IS NULL AND
                ' ALERoleOrUser='ROL:2'.
                If lzEntry.GroupObjectID <> "" Then
                    lstrSQLCommand &= " AND   (ALEGroup     ='" & Replace(lzEntry.GroupObjectID, "'", "''") & "')"
                Else
                    lstrSQLCommand &= " AND   (ALEGroup     IS NULL)"
                End If
                If lzEntry.UserObjectID <> "" Then
                    lstrSQLCommand &= " AND   (ALERoleOrUser='" & Replace(lzEntry.UserObjectID, "'", "''") & "')"
                Else
                    lstrSQLCommand &= " AND   (ALERoleOrUser   IS NULL)"
                End If
                ' A failed delete returns at once. Entries already deleted in this loop stay
                ' deleted and keep their Deny actions.
                lngStatus = rzDBAccessor.ExecuteCommand(lstrSQLCommand, False, "", rzErr)
                If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus
                Dim lstrGroupObjectID As String = ""
                Dim lstrGroupObjSpec As String = ""
                ' Resolved as in CreateProfile: a group or role/user missing from the cache is
                ' logged with an empty spec.
                If lzEntry.GroupObjectID.StartsWith("GRP:") Then
                    lstrGroupObjectID = lzEntry.GroupObjectID
                    If rzCache.Groups.Exists(lzEntry.GroupObjectID) Then
                        lstrGroupObjSpec = rzCache.Groups(lzEntry.GroupObjectID).ToString()
                    End If
                End If
                Dim lstrUserObjectID As String = ""
                Dim lstrUserObjSpec As String = ""
                If lzEntry.UserObjectID.StartsWith("ROL:") OrElse lzEntry.UserObjectID.StartsWith("USR") Then
                    lstrUserObjectID = lzEntry.UserObjectID
                    If rzCache.Exists(lzEntry.UserObjectID) Then
                        lstrUserObjSpec = rzCache.ToString(lzEntry.UserObjectID)
                    End If
                End If
                Dim lzAction As New Action(rzActivity.ID,
                    New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString(), ZalvaRen.Cimera.Common.Action.ActionType.DenyAccessPermission,
                    rzUpdatedProfile.ObjectID,
                    rzUpdatedProfile.ToString(),
                    lstrGroupObjectID,
                    lstrGroupObjSpec,
                    lstrUserObjectID,
                    lstrUserObjSpec,
                    lzEntry.GetAuditDetailsForRemove(rzCache))
                rzActivity.Actions.Add(lzAction)
            Next

            ' Entries new in the updated list, as computed by GetAddedEntries against the
            ' original. Removals above are all applied before any addition.
            Dim lzAddedEntries As ResourceACL = rzUpdatedProfile.AccessList.GetAddedEntries(rzOriginalProfile.AccessList)

            For Each lzEntry As ResourceACLEntry In lzAddedEntries

                ' The matching DELETE first clears any row for the same profile, group and
                ' role/user. After the INSERT exactly one such row remains, holding the entry's
                ' current access level.
                Dim lstrSQLCommand As String = " DELETE FROM           " & rzDBAccessor.GetTableRef("ALE") &
                                               " WHERE  ALEPROID     ='" & Replace(rzUpdatedProfile.ObjectID, "'", "''") & "'"
                If lzEntry.GroupObjectID <> "" Then
                    lstrSQLCommand &= " AND   (ALEGroup     ='" & Replace(lzEntry.GroupObjectID, "'", "''") & "')"
                Else
                    lstrSQLCommand &= " AND   (ALEGroup     IS NULL)"
                End If
                If lzEntry.UserObjectID <> "" Then
                    lstrSQLCommand &= " AND   (ALERoleOrUser='" & Replace(lzEntry.UserObjectID, "'", "''") & "')"
                Else
                    lstrSQLCommand &= " AND   (ALERoleOrUser IS NULL)"
                End If
                lngStatus = rzDBAccessor.ExecuteCommand(lstrSQLCommand, False, "", rzErr)
                If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus

                lzDBReqKeyParms = New DBRequestParmList()

                lzDBReqKeyParms.Add("ALEPROID", DbType.AnsiString, rzUpdatedProfile.ObjectID)
                lzDBReqKeyParms.Add("ALEGroup", DbType.AnsiString, lzEntry.GroupObjectID)
                lzDBReqKeyParms.Add("ALERoleOrUser", DbType.AnsiString, lzEntry.UserObjectID)
                lzDBReqKeyParms.Add("ALEAccess", DbType.Byte, CInt(lzEntry.AccessLevel))

                ' The access level is bound as DbType.Byte, as in CreateProfile. A Grant action
                ' follows only when this insert succeeds.
                lngStatus = rzDBAccessor.ExecuteINSERT("ALE", lzDBReqKeyParms, False, "", rzErr)
                If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus

                Dim lstrGroupObjectID As String = ""
                Dim lstrGroupObjSpec As String = ""
                If lzEntry.GroupObjectID.StartsWith("GRP:") Then
                    lstrGroupObjectID = lzEntry.GroupObjectID
                    If rzCache.Groups.Exists(lzEntry.GroupObjectID) Then
                        lstrGroupObjSpec = rzCache.Groups(lzEntry.GroupObjectID).ToString()
                    End If
                End If
                Dim lstrUserObjectID As String = ""
                Dim lstrUserObjSpec As String = ""
                If lzEntry.UserObjectID.StartsWith("ROL:") OrElse lzEntry.UserObjectID.StartsWith("USR") Then
                    lstrUserObjectID = lzEntry.UserObjectID
                    If rzCache.Exists(lzEntry.UserObjectID) Then
                        lstrUserObjSpec = rzCache.ToString(lzEntry.UserObjectID)
                    End If
                End If
                Dim lzAction As New Action(rzActivity.ID,
                    New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString(), ZalvaRen.Cimera.Common.Action.ActionType.GrantAccessPermission,
                    rzUpdatedProfile.ObjectID,
                    rzUpdatedProfile.ToString(),
                    lstrGroupObjectID,
                    lstrGroupObjSpec,
                    lstrUserObjectID,
                    lstrUserObjSpec,
                    lzEntry.GetAuditDetailsForPermit(rzCache))
                rzActivity.Actions.Add(lzAction)
            Next

            Return 0

        Catch e As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(e))
        End Try
    End Function

    ''' <summary>
    ''' Delete profile
    ''' </summary>
    ''' <param name="rzUserCreds">User credentials of the calling user</param>
    ''' <param name="rzCache">Server cache</param>
    ''' <param name="rzDBAccessor">The DB accessor object</param>
    ''' <param name="rzActivity">Client activity object. Used for audit logging</param>
    ''' <param name="rzProfileToDelete">Profile to delete</param>
    ''' <param name="rzErr">Error info object</param>
    ''' <returns>Message code</returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteProfile(ByRef rzUserCreds As UserCredentials,
                                            ByRef rzCache As Cache,
                                            ByRef rzDBAccessor As DBAccessor,
                                            ByRef rzActivity As Activity,
                                            ByRef rzProfileToDelete As ResourceAccessProfile,
                                            ByRef rzErr As ErrorInfo) As Integer
        Try
            ' A DenyAccessPermission action is appended for every entry before any DELETE runs.
            ' These actions stay on the activity even if a later delete fails.
            For Each lzEntry As ResourceACLEntry In rzProfileToDelete.AccessList
                Dim lstrGroupObjectID As String = ""
                Dim lstrGroupObjSpec As String = ""
                If lzEntry.GroupObjectID.StartsWith("GRP:") Then
                    lstrGroupObjectID = lzEntry.GroupObjectID
                    If rzCache.Groups.Exists(lzEntry.GroupObjectID) Then
                        lstrGroupObjSpec = rzCache.Groups(lzEntry.GroupObjectID).ToString()
                    Else
                        lstrGroupObjSpec = lzEntry.GroupObjectID
                    End If
                End If
                Dim lstrUserObjectID As String = ""
                Dim lstrUserObjSpec As String = ""
                If lzEntry.UserObjectID.StartsWith("ROL:") OrElse lzEntry.UserObjectID.StartsWith("USR") Then
                    lstrUserObjectID = lzEntry.UserObjectID
                    If rzCache.Exists(lzEntry.UserObjectID) Then
                        lstrUserObjSpec = rzCache.ToString(lzEntry.UserObjectID)
                    Else
                        lstrUserObjSpec = lzEntry.UserObjectID
                    End If

                End If
                Dim lzAction As New Action(rzActivity.ID,
                    New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString(), ZalvaRen.Cimera.Common.Action.ActionType.DenyAccessPermission,
                    rzProfileToDelete.ObjectID,
                    rzProfileToDelete.ToString(),
                    lstrGroupObjectID,
                    lstrGroupObjSpec,
                    lstrUserObjectID,
                    lstrUserObjSpec,
                    lzEntry.GetAuditDetailsForRemove(rzCache))
                rzActivity.Actions.Add(lzAction)
            Next


            Dim lngStatus As Integer

            ' All ALE rows for the profile are removed before its PRO row. If this delete fails,
            ' the profile row and its entries are left untouched.
            Dim lstrSQLCommand As String = "DELETE FROM " & rzDBAccessor.GetTableRef("ALE") &
                                           " WHERE ALEPROID='" & Replace(rzProfileToDelete.ObjectID, "'", "''") & "'"
            lngStatus = rzDBAccessor.ExecuteCommand(lstrSQLCommand,
                                                    False, "", rzErr)
            If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus

            lstrSQLCommand = "DELETE FROM " & rzDBAccessor.GetTableRef("PRO") &
                             " WHERE PROID='" & Replace(rzProfileToDelete.ObjectID, "'", "''") & "'"
            lngStatus = rzDBAccessor.ExecuteCommand(lstrSQLCommand,
                                                    False, "", rzErr)
            ' After a failure here the ALE rows are already gone, while the PRO row and the
            ' earlier Deny actions remain.
            If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus
            ' DeleteAccessProfile is logged only after both deletes succeed, and it comes after
            ' the per-entry Deny actions.
            Dim lzAction2 As New Action(rzActivity.ID,
                    New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString(), ZalvaRen.Cimera.Common.Action.ActionType.DeleteAccessProfile,
                    rzProfileToDelete.ObjectID,
                    rzProfileToDelete.ToString(), "", "", "", "", rzProfileToDelete.GetAuditDetailsForDelete())
            rzActivity.Actions.Add(lzAction2)
            Return 0

        Catch e As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(e))
        End Try
    End Function

End Class
