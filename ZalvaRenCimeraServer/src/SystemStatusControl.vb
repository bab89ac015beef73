' Reads and writes the database's system status, kept in the SYS table. GetSystemStatus selects
' status, cache level and schema level from the first SYS row into a new CimeraStatus, and closes
' the reader in every case. SetSystemStatus sends a single request carrying the new status. Both
' functions return 0 on success and pass on any rc above 4. They convert exceptions into a CIS001
' error and return the code that adding it gives.
Imports ZalvaRen.Cimera.Common

Public Class SystemStatusControl

    Public Shared Function GetSystemStatus(ByVal rzDBAccessor As DBAccessor, ByRef rzSystemStatus As CimeraStatus, ByVal rzErr As ErrorInfo) As Integer

        Dim zrdr As IDataReader = Nothing
        Try
            Dim zstrSQL As String
            Dim zintRc As Integer

            zstrSQL = "SELECT SYSStatus,SYSCacheLevel,SYSDBSchema FROM " & rzDBAccessor.GetTableRef("SYS")
            zintRc = rzDBAccessor.ExecuteQuery(zstrSQL, zrdr, False, "SystemStatusControl::GetSystemStatus", rzErr)
            ' An rc of 1 to 4 is tolerated, and reading goes ahead.
            If zintRc > 4 Then
                Return zintRc
            End If
            ' Only the first row is used. With no row, CIS065 is recorded and rzSystemStatus keeps
            ' whatever the caller passed in.
            If zrdr.Read Then
                rzSystemStatus = New CimeraStatus
                rzSystemStatus.Status = CInt(zrdr.GetValue(0))
                rzSystemStatus.CacheLevel = CInt(zrdr.GetValue(1))
                ' The schema level comes back as a string and is parsed by SchemaLevel.
                rzSystemStatus.DBSchemaLevel = New SchemaLevel(CStr(zrdr.GetValue(2)))
            Else    ' sys row not found
                Return rzErr.Errors.Add(CimeraServerError.CIS065(rzDBAccessor.DbInfo.Name))
            End If
            Return 0

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            If Not zrdr Is Nothing AndAlso Not zrdr.IsClosed Then
                zrdr.Close()
            End If
        End Try

    End Function

    Public Shared Function SetSystemStatus(ByRef rzDBAccessor As DBAccessor, ByRef reStatus As CimeraStatus.DBStatus, ByRef rzErr As ErrorInfo) As Integer

        Try
            Dim zintRc As Integer

            Dim zDbRequest As DBRequest_SET_SYSTEM_STATUS = New DBRequest_SET_SYSTEM_STATUS(rzDBAccessor.DbInfo, reStatus)
            zintRc = rzDBAccessor.ExecuteRequest(zDbRequest, False, "", rzErr)
            ' As in GetSystemStatus, an rc of 1 to 4 counts as success and 0 is returned.
            If zintRc > 4 Then
                Return zintRc
            End If
            Return 0
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

End Class
