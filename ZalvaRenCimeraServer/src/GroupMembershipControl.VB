Public Class GroupMembershipControl
    Public Shared Function GetAllGroupMemberships(ByRef rzDBAccessor As Cimera.Common.DBAccessor,
                                                  ByRef rzRAM As ResourceAccessManager,
                                                  ByRef rzErr As Cimera.Common.ErrorInfo) As Integer
        Dim zDR As IDataReader = Nothing
        Try

            'Get group memberships
            Dim strSelect As String = "SELECT GRMObjID," &
                                      "GRMGRPID," &
                                      "GRMROLID " &
                                      "FROM " &
                                      rzDBAccessor.GetTableRef("GRM")

            Dim lngRV As Integer = rzDBAccessor.ExecuteQuery(strSelect,
                                                             zDR,
                                                             False,
                                                             "GroupMembershipControl::GetAllGroupMemberships",
                                                             rzErr)

            If lngRV > 4 Then Return lngRV
            While zDR.Read()
                rzRAM.AddGroupMembership(zDR.GetString(0), zDR.GetString(1), zDR.GetString(2))
            End While

            Return 0

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If Not zDR Is Nothing AndAlso Not zDR.IsClosed Then
                zDR.Close()
            End If
        End Try
    End Function
    Public Shared Function CreateGroupMemberships(ByRef rzDBAccessor As Cimera.Common.DBAccessor,
                                                  ByRef rzCache As Cache,
                                                  ByRef rzActivity As Cimera.Common.Activity,
                                                  ByRef rzGroupMemberships As Cimera.Common.GroupMembershipCollection,
                                                  ByVal rzMember As Cimera.Common.CacheObject,
                                                  ByRef rzErr As Cimera.Common.ErrorInfo) As Integer
        Try
            Dim lngRV As Integer

            For j As Integer = 1 To rzGroupMemberships.Count
                Dim zGroupMembership As Cimera.Common.GroupMembership = rzGroupMemberships(j)
                Dim zGroup As Cimera.Common.Group = rzCache.Groups(zGroupMembership.GroupObjectID)

                For Each strRoleID As String In zGroupMembership.Roles
                    Dim zRole As Cimera.Common.Role = rzCache.Roles(strRoleID)

                    lngRV = CreateGroupMembership(rzDBAccessor,
                                                  rzActivity,
                                                  rzMember,
                                                  zRole,
                                                  zGroup,
                                                  rzErr)

                    If lngRV > 4 Then Return lngRV
                Next

                zGroupMembership = Nothing
            Next

            Return 0

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    Public Shared Function UpdateGroupMemberships(ByVal rzDBAccessor As Cimera.Common.DBAccessor,
                                                  ByVal rzCache As Cache,
                                                  ByVal rzActivity As Cimera.Common.Activity,
                                                  ByVal rzOriginalGroupMemberships As Cimera.Common.GroupMembershipCollection,
                                                  ByVal rzUpdatedGroupMemberships As Cimera.Common.GroupMembershipCollection,
                                                  ByVal rzMember As Cimera.Common.CacheObject,
                                                  ByVal rzErr As Cimera.Common.ErrorInfo) As Integer

        Try

            Dim zChanges As Cimera.Common.StringsListComparisonResults = rzOriginalGroupMemberships.GetChanges(rzUpdatedGroupMemberships)
            Dim strID As String()
            Dim lngRV As Integer

            For Each strChange As String In zChanges.Deletions
                strID = strChange.Split("|"c)
                Dim zRole As Cimera.Common.Role = rzCache.Roles(strID(1))
                Dim zGroup As Cimera.Common.Group = rzCache.Groups(strID(0))

                lngRV = DeleteGroupMembership(rzDBAccessor,
                                              rzActivity,
                                              rzMember,
                                              zRole,
                                              zGroup,
                                              rzErr)

                If lngRV > 4 Then Return lngRV
            Next


            For Each strChange As String In zChanges.Additions
                strID = strChange.Split("|"c)
                Dim zRole As Cimera.Common.Role = rzCache.Roles(strID(1))
                Dim zGroup As Cimera.Common.Group = rzCache.Groups(strID(0))

                lngRV = CreateGroupMembership(rzDBAccessor,
                                              rzActivity,
                                              rzMember,
                                              zRole,
                                              zGroup,
                                              rzErr)

                If lngRV > 4 Then Return lngRV
            Next


            Return 0


        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function
    Public Shared Function DeleteGroupMemberships(ByRef rzDBAccessor As Cimera.Common.DBAccessor,
                                                  ByRef rzCache As Cache,
                                                  ByRef rzActivity As Cimera.Common.Activity,
                                                  ByRef rzGroupMemberships As Cimera.Common.GroupMembershipCollection,
                                                  ByVal rzMember As Cimera.Common.CacheObject,
                                                  ByRef rzErr As Cimera.Common.ErrorInfo) As Integer
        Try

            Dim lngRV As Integer

            For j As Integer = 1 To rzGroupMemberships.Count
                Dim zGroupMembership As Cimera.Common.GroupMembership = rzGroupMemberships(j)
                Dim zGroup As Cimera.Common.Group = rzCache.Groups(zGroupMembership.GroupObjectID)

                For Each strRoleID As String In zGroupMembership.Roles
                    Dim zRole As Cimera.Common.Role = rzCache.Roles(strRoleID)

                    Dim zAction As Cimera.Common.Action

                    zAction = New Cimera.Common.Action(rzActivity.ID,
                                                       New Cimera.Common.CimeraDateTime(Now,
                                                                                        Cimera.Common.CimeraDateTime.TimeZoneMode.Utc).ToString,
                                                       Cimera.Common.Action.ActionType.DeleteGroupMembership,
                                                       rzMember.ObjectID,
                                                       rzMember.ToString,
                                                       zGroup.ObjectID,
                                                       zGroup.ToString,
                                                       zRole.ObjectID,
                                                       zRole.ToString)
                    rzActivity.Actions.Add(zAction)

                Next

                zGroupMembership = Nothing
            Next

            Dim strSQL As String = "DELETE FROM  " & rzDBAccessor.GetTableRef("GRM") & "       " &
                                   "WHERE  GRMObjID='" & Replace(rzMember.ObjectID, "'", "''") & "'"

            lngRV = rzDBAccessor.ExecuteCommand(strSQL, False, "", rzErr)
            If lngRV > 4 Then Return lngRV

            Return 0

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function
    Public Shared Function DeleteGroupMembershipsUsingRole(ByRef rzRole As Cimera.Common.Role,
                                                           ByRef rzDBAccessor As Cimera.Common.DBAccessor,
                                                           ByRef rzCache As Cache,
                                                           ByRef rzRAM As ResourceAccessManager,
                                                           ByRef rzActivity As Cimera.Common.Activity,
                                                           ByRef rzErr As Cimera.Common.ErrorInfo) As Integer
        Try

            Dim lngRV As Integer
            Dim zMGPC As Cimera.Common.MemberGroupPairCollection = rzRAM.GetMembersUsingARole(rzRole.ObjectID)

            For Each zMGP As Cimera.Common.MemberGroupPair In zMGPC
                Dim zGroup As Cimera.Common.Group = rzCache.Groups(zMGP.GroupID)
                Dim zMemberObject As Cimera.Common.CacheObject = rzCache.GetCachedObject(zMGP.MemberID)

                Dim zAction As Cimera.Common.Action

                zAction = New Cimera.Common.Action(rzActivity.ID,
                                                   New Cimera.Common.CimeraDateTime(Now,
                                                                                    Cimera.Common.CimeraDateTime.TimeZoneMode.Utc).ToString,
                                                   Cimera.Common.Action.ActionType.DeleteGroupMembership,
                                                   zMemberObject.ObjectID,
                                                   zMemberObject.ToString,
                                                   zGroup.ObjectID,
                                                   zGroup.ToString,
                                                   rzRole.ObjectID,
                                                   rzRole.ToString)
                rzActivity.Actions.Add(zAction)

            Next

            Dim strSQL As String = "DELETE FROM  " & rzDBAccessor.GetTableRef("GRM") & "       " &
                                   "WHERE  GRMROLID='" & Replace(rzRole.ObjectID, "'", "''") & "'"

            lngRV = rzDBAccessor.ExecuteCommand(strSQL, False, "", rzErr)
            If lngRV > 4 Then Return lngRV

            Return 0

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function
    Private Shared Function CreateGroupMembership(ByVal rzDBAccessor As Cimera.Common.DBAccessor,
                                                  ByVal rzActivity As Cimera.Common.Activity,
                                                  ByVal rzMember As Cimera.Common.CacheObject,
                                                  ByVal rzRole As Cimera.Common.Role,
                                                  ByVal rzGroup As Cimera.Common.Group,
                                                  ByVal rzErr As Cimera.Common.ErrorInfo) As Integer


        Dim zRequestParms As Cimera.Common.DBRequestParmList = New Cimera.Common.DBRequestParmList
        zRequestParms.Add("GRMObjID", Data.DbType.AnsiString, rzMember.ObjectID)
        zRequestParms.Add("GRMGRPID", Data.DbType.AnsiString, rzGroup.ObjectID)
        zRequestParms.Add("GRMROLID", Data.DbType.AnsiString, rzRole.ObjectID)

        Dim lngRV As Integer = rzDBAccessor.ExecuteINSERT("GRM",
                                                          zRequestParms,
                                                          False, "",
                                                          rzErr)

        If lngRV > 4 Then Return lngRV

        Dim zAction As Cimera.Common.Action
        zAction = New Cimera.Common.Action(rzActivity.ID,
                                           New Cimera.Common.CimeraDateTime(Now,
                                                                            Cimera.Common.CimeraDateTime.TimeZoneMode.Utc).ToString,
                                           Cimera.Common.Action.ActionType.AddGroupMembership,
                                           rzMember.ObjectID,
                                           rzMember.ToString,
                                           rzGroup.ObjectID,
                                           rzGroup.ToString,
                                           rzRole.ObjectID,
                                           rzRole.ToString)
        rzActivity.Actions.Add(zAction)

        Return 0

    End Function
    Public Shared Function DeleteAllMembershipsWhereMembersHaveARoleOnGroup(ByVal rstrGroupID As String,
                                                                            ByVal rzDBAccessor As Cimera.Common.DBAccessor,
                                                                            ByVal rzActivity As Cimera.Common.Activity,
                                                                            ByVal rzGroupMembershipsUmbrella As Cimera.Common.GroupMembershipsUmbrella,
                                                                            ByVal rzCache As Cimera.Common.CacheBase,
                                                                            ByVal rzErr As Cimera.Common.ErrorInfo) As Integer

        Dim zGroup As Cimera.Common.Group = rzCache.Groups(rstrGroupID)

        If Not rzGroupMembershipsUmbrella.GroupMemberLists.Exists(rstrGroupID) Then Return 0

        Dim zMemberIDs As Cimera.Common.KeyList = rzGroupMembershipsUmbrella.GroupMemberLists(rstrGroupID).MemberIDs
        Dim lngRV As Integer
        For Each strMemberID As String In zMemberIDs
            Dim zMember As Cimera.Common.CacheObject = rzCache.GetCachedObject(strMemberID)
            Dim zRoleIDs As Cimera.Common.KeyList = rzGroupMembershipsUmbrella.GroupMembers(strMemberID).GroupMemberships(rstrGroupID).Roles
            For Each strRoleID As String In zRoleIDs
                Dim zRole As Cimera.Common.Role = rzCache.Roles(strRoleID)

                lngRV = DeleteGroupMembership(rzDBAccessor, rzActivity, zMember, zRole, zGroup, rzErr)
                If lngRV > 4 Then Return lngRV

            Next
        Next
        Return (0)

    End Function
    Public Shared Function DeleteGroupMembership(ByVal rzDBAccessor As Cimera.Common.DBAccessor,
                                                 ByVal rzActivity As Cimera.Common.Activity,
                                                 ByVal rzMember As Cimera.Common.CacheObject,
                                                 ByVal rzRole As Cimera.Common.Role,
                                                 ByVal rzGroup As Cimera.Common.Group,
                                                 ByVal rzErr As Cimera.Common.ErrorInfo) As Integer

        Dim zAction As Cimera.Common.Action
        zAction = New Cimera.Common.Action(rzActivity.ID,
                                           New Cimera.Common.CimeraDateTime(Now,
                                                                            Cimera.Common.CimeraDateTime.TimeZoneMode.Utc).ToString,
                                           Cimera.Common.Action.ActionType.DeleteGroupMembership,
                                           rzMember.ObjectID,
                                           rzMember.ToString,
                                           rzGroup.ObjectID,
                                           rzGroup.ToString,
                                           rzRole.ObjectID,
                                           rzRole.ToString)
        rzActivity.Actions.Add(zAction)

        Dim strSQL As String =
                    " DELETE FROM      " & rzDBAccessor.GetTableRef("GRM") & " " &
                    "WHERE  GRMObjID='" & Replace(rzMember.ObjectID, "'", "''") & "' AND    " &
                            "GRMGRPID='" & Replace(rzGroup.ObjectID, "'", "''") & "' AND    " &
                            "GRMROLID='" & Replace(rzRole.ObjectID, "'", "''") & "'"

        Dim lngRV As Integer = rzDBAccessor.ExecuteCommand(strSQL, False, "", rzErr)
        If lngRV > 4 Then Return lngRV

        Return 0

    End Function
End Class
