' Reads, adds, changes and removes user passwords in the PSW table through a DBAccessor. Each
' shared function returns 0 on success, or passes back unchanged the first database status above
' CimeraError.ErrorLevel_Warning. GetAllPasswords fills a collection the caller supplies with user
' ID and password pairs. SetUserPassword either inserts a new row or runs a DBRequest_SET_PASSWORD
' for an existing user, and can then log the change on an activity. DeleteUserPassword runs a
' DBRequest_DELETE_PASSWORD. Any exception becomes a CIS001 entry on rzErr, and the value from
' AddError is returned.
Imports System.Data.OleDb
Imports ZalvaRen.Cimera.Common

Public Class PasswordControl


    ''' <summary>
    ''' Adds rows to rzPasswords and never replaces it, so the caller must pass an instance. If the
    ''' loop fails partway, the pairs already added stay in the collection.
    ''' </summary>
    Public Shared Function GetAllPasswords(ByRef rzDBAccessor As DBAccessor, _
                                           ByRef rzPasswords As PasswordCollection, _
                                           ByRef rzErr As ErrorInfo) As Integer

        ' Declared outside the Try so that the Finally block can close the reader on every exit,
        ' including the early return and any exception.
        Dim idrData As IDataReader = Nothing
        Dim lngStatus As Integer

        Try

            Dim lstrSQL As String = "SELECT PSWUSRID,PSWPassword FROM " & rzDBAccessor.GetTableRef("PSW")

            lngStatus = rzDBAccessor.ExecuteQuery(lstrSQL, idrData, False, _
                                                 "PasswordControl::GetAllPasswords", rzErr)
            ' Statuses up to CimeraError.ErrorLevel_Warning count as success. A higher one is returned
            ' before any row is read.
            If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus

            While idrData.Read
                Dim lzPassword As New Password(idrData.GetString(0), idrData.GetString(1))

                rzPasswords.Add(lzPassword)

            End While
            ' Returns 0 even when ExecuteQuery reported a warning-level status. That status itself
            ' is not passed back.
            Return 0

        Catch e As Exception

            Return rzErr.AddError(CimeraServerError.CIS001(e))

        Finally

            ' The Nothing check covers an exception thrown before ExecuteQuery assigned a reader.
            ' IsClosed avoids a second Close.
            If Not (idrData Is Nothing) Then
                If Not idrData.IsClosed Then idrData.Close()
            End If

        End Try


    End Function
    ''' <summary>
    ''' Set user password
    ''' </summary>
    ''' <param name="rzDBAccessor">The DB accessor object</param>
    ''' <param name="rzPassword">User password</param>
    ''' <param name="rblnNewUser">New user or modify existing?</param>
    ''' <param name="rzActivity">Client activity object, can be null. Used for audit logging</param>
    ''' <param name="rzErr">Error info object</param>
    ''' <returns>Message code</returns>
    ''' <remarks></remarks>
    Public Shared Function SetUserPassword(ByRef rzDBAccessor As DBAccessor,
                                             ByRef rzPassword As Password,
                                             ByVal rblnNewUser As Boolean,
                                             ByVal rzActivity As Activity,
                                             ByRef rzErr As ErrorInfo) As Integer
        Try
            Dim lngStatus As Integer

            ' rblnNewUser chooses between inserting both columns as a new row and a prebuilt
            ' set-password request against an existing row. The audit action is added only after
            ' that database step succeeds. For example, an INSERT status above the warning level
            ' returns before rzActivity is touched.
            If rblnNewUser Then
                Dim lzDBReqKeyParms As DBRequestParmList

                lzDBReqKeyParms = New DBRequestParmList()
                lzDBReqKeyParms.Add("PSWUSRID", DbType.AnsiString, rzPassword.UserObjectID)
                lzDBReqKeyParms.Add("PSWPassword", DbType.AnsiString, rzPassword.Password)
                lngStatus = rzDBAccessor.ExecuteINSERT("PSW", lzDBReqKeyParms, False,
                                                         "", rzErr)
                If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus

            Else

                Dim lzDBRequest As DBRequest = New DBRequest_SET_PASSWORD(rzDBAccessor.DbInfo,
                                                                          rzPassword)
                lngStatus = rzDBAccessor.ExecuteRequest(lzDBRequest, False, "", rzErr)
                If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus
            End If

            '  Log activity
            If Not rzActivity Is Nothing Then
                Dim lzAction As ZalvaRen.Cimera.Common.Action
                ' The action reuses the activity's own primary object ID and spec. The four
                ' group/user text fields are empty and the field list is empty, so no password
                ' value goes into the audit record.
                lzAction = New ZalvaRen.Cimera.Common.Action(rzActivity.ID,
                        New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString(), ZalvaRen.Cimera.Common.Action.ActionType.SetPassword,
                        rzActivity.PrimaryObjectID, rzActivity.PrimaryObjectSpec, "", "", "", "", New FieldActionsList())
                rzActivity.Actions.Add(lzAction)
            End If


            Return 0

        Catch e As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(e))
        End Try



    End Function

    Public Shared Function DeleteUserPassword(ByRef rzDBAccessor As DBAccessor,
                                            ByVal rstrUserObjID As String,
                                            ByRef rzErr As ErrorInfo) As Integer
        Try
            Dim lngStatus As Integer

            ' A single request does the whole delete. A warning-level status still yields 0, and
            ' no audit action is written.
            Dim lzDBRequest As DBRequest = New DBRequest_DELETE_PASSWORD(rzDBAccessor.DbInfo, rstrUserObjID)
            lngStatus = rzDBAccessor.ExecuteRequest(lzDBRequest, False, "", rzErr)
            If lngStatus > CimeraError.ErrorLevel_Warning Then Return lngStatus

            Return 0

        Catch e As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(e))
        End Try
    End Function

End Class
