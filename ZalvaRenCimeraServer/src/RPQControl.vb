' Keeps the RPQ table as a queue read from its lowest RPQID. AddQueueEntry writes the action as a
' byte and the object as serialized text, and GetNextQueueEntry reads the front row back and
' rebuilds both. DeleteQueueEntry then removes a handled row by its ID. Each method catches
' exceptions, records them in the ErrorInfo and returns the code that AddError yields.
Imports ZalvaRen.Cimera.Common

Public Class RPQControl

    Public Shared Function AddQueueEntry(ByVal rzDBAccessor As DBAccessor,
                                         ByVal rzQueueEntry As ReportingQueueEntry,
                                         ByVal rzErr As ErrorInfo) As Integer
        Try
            Dim lzParmList As New DBRequestParmList

            lzParmList.Add("RPQAction", DbType.Byte, rzQueueEntry.Action)
            ' The object is stored as serialized text; GetNextQueueEntry rebuilds it through
            ' SerializedObject and CimeraObject.GetCimeraObject.
            lzParmList.Add("RPQObject", DbType.String, rzQueueEntry.Object.SerializeObject.ToString)

            Return rzDBAccessor.ExecuteINSERT("RPQ", lzParmList, False, "RPQControl::AddQueueEntry", rzErr)

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    Public Shared Function GetNextQueueEntry(ByVal rzDBAccessor As DBAccessor,
                                             ByRef rzQueueEntry As ReportingQueueEntry,
                                             ByVal rzErr As ErrorInfo) As Integer
        Dim lrdrReader As System.Data.IDataReader = Nothing

        Try
            ' TOP 1 with ORDER BY RPQID picks the row with the lowest ID.
            Dim lstrSQL As String = "SELECT TOP 1 RPQID,RPQAction,RPQObject FROM " & rzDBAccessor.GetTableRef("RPQ") & " ORDER BY RPQID"
            ' SQLite has no TOP, so the same query is written with LIMIT 1 instead.
            If rzDBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLITE Then lstrSQL = "SELECT RPQID,RPQAction,RPQObject FROM " & rzDBAccessor.GetTableRef("RPQ") & " ORDER BY RPQID LIMIT 1"
            Dim lintReturnCode As Integer = rzDBAccessor.ExecuteQuery(lstrSQL, lrdrReader, True, "RPQControl::GetNextQueueEntry", rzErr)
            ' Codes above 4 are returned as they are, and rzQueueEntry is left as the caller
            ' passed it.
            If lintReturnCode > 4 Then Return lintReturnCode
            ' Cleared before reading, so an empty table yields Nothing with a return of 0.
            rzQueueEntry = Nothing
            If lrdrReader.Read Then
                ' Columns are read by their SELECT position, and the action byte is cast back to
                ' ReportingQueueAction.
                rzQueueEntry = New ReportingQueueEntry(lrdrReader.GetInt32(0), CType(lrdrReader.GetByte(1), ReportingQueueAction), CimeraObject.GetCimeraObject(New SerializedObject(lrdrReader.GetString(2))))
            End If

            lrdrReader.Close()

            Return 0

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            ' Closes the reader if an exception or the early return left it open.
            If lrdrReader IsNot Nothing AndAlso Not lrdrReader.IsClosed Then
                lrdrReader.Close()
            End If
        End Try

    End Function

    Public Shared Function DeleteQueueEntry(ByVal rzDBAccessor As DBAccessor,
                                            ByRef rlngQueueId As Long,
                                            ByVal rzErr As ErrorInfo) As Integer
        Try
            ' The ID is joined straight into the condition, so an ID of 42 gives RPQID=42.
            Return rzDBAccessor.ExecuteDELETE("RPQ", "RPQID=" & rlngQueueId, True, "RPQControl::DeleteQueueEntry", rzErr)

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    Public Shared Function EmptyQueue(ByVal rzDBAccessor As DBAccessor,
                                      ByVal rzErr As ErrorInfo) As Integer
        Try
            ' No condition is passed here, unlike DeleteQueueEntry, which limits the delete to one
            ' RPQID.
            Return rzDBAccessor.ExecuteDELETE("RPQ", "", True, "RPQControl::EmptyQueue", rzErr)

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function


End Class
