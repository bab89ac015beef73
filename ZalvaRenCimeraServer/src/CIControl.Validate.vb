' Server-side checks for one submitted field value before it is accepted. ValidateFieldValue first
' applies the field definition's own value check, then a type-specific check, then the field's
' rule in isolation and across fields, stopping at the first failure. Bucket and status fields go
' to the private ValidateBucket and ValidateStatus helpers, whose codes above 4 are passed
' straight back. Each failure is recorded in the shared ErrorInfo and its AddError result is
' returned. A result of 0 means the value passed every check.
Imports System.Data.SqlClient
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server.Interface

Partial Public Class CIControl

    ''' <summary>
    ''' Returns 0 when valid, otherwise the code from rzErr.AddError for the first failed check.
    ''' Administrators skip the disabled-user and workflow-group checks, and any status in the item
    ''' type's lifecycle is accepted for them.
    ''' </summary>
    Public Shared Function ValidateFieldValue(ByVal rstrFieldValue As String, _
                                              ByVal rzFieldDef As FieldDef, _
                                              ByVal rzFieldRule As FieldRule, _
                                              ByVal rzFieldDefs As FieldDefCollection, _
                                              ByVal rzFields As FieldDataCollection, _
                                              ByVal rzDisplayItems As FormDisplayItemCollection, _
                                              ByVal rzItemType As ItemType, _
                                              ByVal rzCache As Cache, _
                                              ByVal rzEvaluator As ExpressionEvaluator, _
                                              ByVal rzUserCreds As UserCredentials, _
                                              ByVal rblnIsUserAdmin As Boolean, _
                                              ByVal rzRAM As ResourceAccessManager, _
                                              ByRef rzErr As ErrorInfo) As Integer

        ' Holds the helper codes. A code of 4 or below lets checking go on to the field rule, and
        ' only higher codes end the method early.
        Dim lintRet As Integer

        'validate value
        Dim lstrResult As String = rzFieldDef.ValidateFieldValue(rstrFieldValue, rzCache)
        ' A non-empty message from the definition check is the failure text shown with the field's
        ' form label.
        If lstrResult <> "" Then
            Return rzErr.AddError(CimeraServerError.CIS023(rzFieldDef, _
                                         rzDisplayItems.GetFieldLabelText(rzFieldDef.ID), _
                                         lstrResult))
        End If

        ' Only this method's copy is uppercased, so cache lookups and splits below use the
        ' uppercased form and the caller's string is unchanged.
        rstrFieldValue = rstrFieldValue.ToUpper

        Select Case rzFieldDef.Type
            Case FieldDef.FieldType.CIBucket
                lintRet = ValidateBucket(rstrFieldValue, rzItemType, rzCache, rzUserCreds, rzRAM, rzErr)
                If lintRet > 4 Then
                    Return lintRet
                End If

            Case FieldDef.FieldType.CIStatus
                ' The from-status passed is empty, so a non-admin must pick exactly the
                ' lifecycle's initial status here. For example, a lifecycle starting at A rejects
                ' B with CIS155.
                lintRet = ValidateStatus("", rstrFieldValue, rzItemType, rzCache, rblnIsUserAdmin, rzErr)
                If lintRet > 4 Then
                    Return lintRet
                End If

            Case FieldDef.FieldType.User
                ' Empty values are not looked up, so a blank user field passes this check.
                If rstrFieldValue <> "" AndAlso Not rblnIsUserAdmin Then
                    Dim lzUser As User = rzCache.Users(rstrFieldValue)
                    If lzUser.IsEnabled = False Then
                        Return rzErr.AddError(CimeraServerError.CIS023(rzFieldDef, _
                                                     rzDisplayItems.GetFieldLabelText(rzFieldDef.ID), _
                                                     "User " & lzUser.Userid & " is disabled and may not be used"))
                    End If
                End If

            Case FieldDef.FieldType.Group
                ' Only workflow groups may be chosen by non-admins; an empty value skips the
                ' lookup.
                If rstrFieldValue <> "" AndAlso Not rblnIsUserAdmin Then
                    Dim lzGroup As Group = rzCache.Groups(rstrFieldValue)
                    If lzGroup.IsWorkflow = False Then
                        Return rzErr.AddError(CimeraServerError.CIS023(rzFieldDef, _
                                                     rzDisplayItems.GetFieldLabelText(rzFieldDef.ID), _
                                                     "Group " & lzGroup.Name & " is not a workflow group and may not be used"))
                    End If
                End If

            Case FieldDef.FieldType.Group_User, FieldDef.FieldType.Group_OptUser
                If rstrFieldValue <> "" Then
                    ' Splits into at most two parts at the first "/", so "G1/U1/X" gives group
                    ' "G1" and user "U1/X".
                    Dim lastrGroupUser As String() = rstrFieldValue.Split(New Char() {"/"c}, 2)
                    Dim lstrGroupID As String = lastrGroupUser(0)

                    If Not rblnIsUserAdmin Then
                        Dim lzGroup As Group = rzCache.Groups(lstrGroupID)
                        If lzGroup.IsWorkflow = False Then
                            Return rzErr.AddError(CimeraServerError.CIS023(rzFieldDef, _
                                                         rzDisplayItems.GetFieldLabelText(rzFieldDef.ID), _
                                                         "Group " & lzGroup.Name & " is not a workflow group and may not be used"))
                        End If
                    End If

                    ' The group check above runs before the user part is read.
                    Dim lstrUserID As String = lastrGroupUser(1)
                    ' An empty user part, as in "G1/", accepts the group alone with no user or
                    ' membership check.
                    If lstrUserID <> "" Then
                        If Not rblnIsUserAdmin Then
                            Dim lzUser As User = rzCache.Users(lstrUserID)
                            If lzUser.IsEnabled = False Then
                                Return rzErr.AddError(CimeraServerError.CIS023(rzFieldDef, _
                                                             rzDisplayItems.GetFieldLabelText(rzFieldDef.ID), _
                                                             "User " & lzUser.Userid & " is disabled and may not be used"))
                            End If
                        End If

                        ' Unlike the enabled check, membership is enforced for administrators too.
                        If rzRAM.IsUserMemberOfGroup(lstrUserID, lstrGroupID) = False Then
                            Return rzErr.AddError(CimeraServerError.CIS023(rzFieldDef, _
                                                         rzDisplayItems.GetFieldLabelText(rzFieldDef.ID), _
                                                         "User " & lstrUserID & " is not a member of group " & lstrGroupID))
                        End If
                    End If
                End If
        End Select

        'validate it in isolation
        If Not rzFieldRule Is Nothing Then
            ' The rule is evaluated against the value stored in rzFields under this field's ID,
            ' not against the uppercased local copy.
            lstrResult = rzFieldRule.ValidateInIsolation(rzEvaluator, rzFields.Item(rzFieldDef.ID))
            If lstrResult <> "" Then
                Return rzErr.AddError(CimeraServerError.CIS023(rzFieldDef, _
                                             rzDisplayItems.GetFieldLabelText(rzFieldDef.ID), _
                                             lstrResult))
            End If

            'validate it across fields
            lstrResult = rzFieldRule.ValidateCrossField(rzEvaluator, rzFieldDefs, rzFields, rzItemType, rzCache)
            ' Cross-field checks run only after the isolated check passes, so the two messages
            ' never both appear for one call.
            If lstrResult <> "" Then
                Return rzErr.AddError(CimeraServerError.CIS023(rzFieldDef, _
                                             rzDisplayItems.GetFieldLabelText(rzFieldDef.ID), _
                                             lstrResult))
            End If
        End If

        ' Reached only when every applicable check passed or a helper returned 4 or less.
        Return 0

    End Function

    ''' <summary>
    ''' Returns 0 if moving from rstrFromStatusID to rstrToStatusID is allowed under the item type's
    ''' lifecycle, otherwise the AddError code.
    ''' </summary>
    Private Shared Function ValidateStatus(ByVal rstrFromStatusID As String, _
                                           ByVal rstrToStatusID As String, _
                                           ByVal rzItemType As ItemType, _
                                           ByVal rzCache As Cache, _
                                           ByVal rblnIsUserAdmin As Boolean, _
                                           ByVal rzErr As ErrorInfo) As Integer

        ' The lifecycle is found through the item type, so the allowed statuses depend on the
        ' item's type.
        Dim lzLifeCycle As LifeCycle = rzCache.LifeCycles(rzItemType.LifeCycleObjectId)
        ' Administrators may set any status that belongs to the lifecycle, with no transition
        ' rules.
        If rblnIsUserAdmin Then
            If Not lzLifeCycle.GetAllStatusIDs().Contains(rstrToStatusID) Then
                Return rzErr.AddError(CimeraServerError.CIS039(rzCache.Statuses(rstrFromStatusID), rzCache.Statuses(rstrToStatusID)))
            Else
                Return 0
            End If
        ElseIf rstrFromStatusID = "" Then
            Dim lstrInitialStatus As String = lzLifeCycle.InitialStatusObjectId
            If rstrToStatusID <> lstrInitialStatus Then
                Return rzErr.AddError(CimeraServerError.CIS155(rzCache.Statuses(lstrInitialStatus), rzCache.Statuses(rstrToStatusID)))
            Else
                Return 0
            End If
        Else
            ' In this branch the admin flag is always False, since the admin case returned
            ' earlier, so only non-admin transitions are offered.
            If lzLifeCycle.GetAllStatusIDs().Contains(rstrFromStatusID) Then
                ' The target must be among the transitions allowed from the current status.
                If lzLifeCycle.GetValidTransitions(rstrFromStatusID, rblnIsUserAdmin).Exists(rstrToStatusID) = False Then
                    Return rzErr.AddError(CimeraServerError.CIS039(rzCache.Statuses(rstrFromStatusID), rzCache.Statuses(rstrToStatusID)))
                End If
            Else
                ' If the current status is not part of the lifecycle, only a move to the initial
                ' status is accepted.
                If rstrToStatusID <> lzLifeCycle.InitialStatusObjectId Then
                    Return rzErr.AddError(CimeraServerError.CIS039(rzCache.Statuses(rstrFromStatusID), rzCache.Statuses(rstrToStatusID)))
                End If
            End If

            Return 0
        End If

    End Function

    ''' <summary>
    ''' Returns 0 if the bucket exists, takes this item type and is readable by the user; checks run
    ''' in that order and stop at the first failure.
    ''' </summary>
    Private Shared Function ValidateBucket(ByVal rstrBucketID As String, _
                                           ByVal rzItemType As ItemType, _
                                           ByVal rzCache As Cache, _
                                           ByVal rzUserCreds As UserCredentials, _
                                           ByVal rzRAM As ResourceAccessManager, _
                                           ByVal rzErr As ErrorInfo) As Integer

        'check for existence
        If Not rzCache.Exists(rstrBucketID) Then
            ' Existence is checked before the bucket lookup below, so that lookup always has a
            ' bucket to return.
            Return rzErr.AddError(CimeraServerError.CIS006(rstrBucketID))
        End If

        'check that the bucket accepts the item type
        Dim lzBucket As Bucket = rzCache.Buckets(rstrBucketID)
        ' The item type must be listed by object ID in the bucket's accepted types.
        If Not lzBucket.ValidItemTypes.Contains(rzItemType.ObjectID) Then
            Return rzErr.AddError(CimeraServerError.CIS011(rzItemType.Name, lzBucket.Name))
        End If

        'check that user can use bucket
        Dim lzProfile As ResourceAccessProfile = Nothing
        Dim lstrAccessMsg As String = ""
        ' A result above 4 counts as refused. CheckAccess fills lzProfile and lstrAccessMsg, which are
        ' then used in the message.
        If rzRAM.CheckAccess(rzUserCreds, _
                             Nothing, _
                             ResourceAccessProfile.BUCKETS, _
                             rstrBucketID, _
                             ge_AccessLevel.Read, _
                             ge_AccessLevel.None, _
                             lzProfile, lstrAccessMsg, rzErr) > 4 Then
            ' The access message has its object references resolved before being placed in the
            ' error, together with the refusing profile's description.
            Return rzErr.AddError(CimeraServerError.CIS012(rzUserCreds.Userid, lzBucket.ToString, rzCache.ResolveObjectReferences(lstrAccessMsg), lzProfile.ToString(rzCache)))
        End If

        ' Zero lets ValidateFieldValue go on to the field rule checks.
        Return 0

    End Function

End Class
