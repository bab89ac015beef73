''' <summary>
''' Reads and writes the CAU table, which holds the cache level at which each object last changed,
''' and keeps the SYS cache level in step with it. GetAllCacheLevels loads the rows in level order
''' for Cache.Start. RecordCacheUpdate writes one object's change, then the global level. A deleted
''' object keeps its row, with a "-" prefix on the ID, the same form Cache's log uses. Both methods
''' return 0 on success, an accessor code above 4 unchanged, or rzErr.AddError's result when an
''' exception is caught.
''' </summary>
Public Class CacheLevelControl

#Region " Module Cache Level Control "

#Region " Public Data Types "
    Public Enum CacheObjectAction
        eCreate = 1
        eUpdate = 2
        eDelete = 3
    End Enum
#End Region

    ' Gets the cache update list from Db 
    Public Shared Function GetAllCacheLevels(ByRef rzDBAccessor As Common.DBAccessor, ByRef rzCacheUpdates As CacheUpdateList, ByRef rzErr As Common.ErrorInfo) As Int32
        Dim rdrReader As System.Data.IDataReader = Nothing
        Try
            ' The ORDER BY matters: Cache.GetCacheUpdates binary-searches the resulting list by
            ' level.
            Dim lstrQuery As String = "SELECT CAUCacheLevel,CAUObjID FROM " & rzDBAccessor.GetTableRef("CAU") & " ORDER BY CAUCacheLevel"
            Dim lintRetVal As Int32 = rzDBAccessor.ExecuteQuery(lstrQuery, rdrReader, False, "CacheLevelControl::GetAllCacheLevels", rzErr)
            If lintRetVal > 4 Then Return lintRetVal

            ' The list is created only after the query succeeds, so on a failed query the caller's
            ' list is left as it was.
            rzCacheUpdates = New CacheUpdateList

            While rdrReader.Read()
                Dim lzCacheUpdate As New CacheUpdate(CInt(rdrReader.GetValue(0)), rdrReader.GetString(1))
                rzCacheUpdates.Add(lzCacheUpdate)
            End While
            rdrReader.Close()
            Return 0
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            ' Covers the early-return and exception paths; on the normal path the reader is
            ' already closed.
            If Not rdrReader Is Nothing AndAlso Not rdrReader.IsClosed Then rdrReader.Close()
        End Try
    End Function

    Public Shared Function RecordCacheUpdate(ByRef rzDBAccessor As Common.DBAccessor, ByVal reAction As CacheLevelControl.CacheObjectAction, ByVal rzCacheObject As Common.CacheObject, ByRef rzErr As Common.ErrorInfo) As Int32
        Try
            Dim lintRetVal As Int32
            Select Case reAction
                Case CacheObjectAction.eCreate
                    ' need to delete - in case was added but the server terminated before added to system status
                    lintRetVal = rzDBAccessor.ExecuteDELETE("CAU", "CAUObjID='-" + QuoteSqlValue(rzCacheObject.ObjectID) + "'", False, "CacheLevelControl::RecordCacheUpdate", rzErr)
                    If lintRetVal > 4 Then Return lintRetVal
                    Dim lzDBRequestParms As New Common.DBRequestParmList
                    lzDBRequestParms.Add("CAUCacheLevel", Data.DbType.Int32, rzCacheObject.CacheUpdateLevel)
                    lzDBRequestParms.Add("CAUObjID", Data.DbType.AnsiString, rzCacheObject.ObjectID)
                    lintRetVal = rzDBAccessor.ExecuteINSERT("CAU", lzDBRequestParms, False, "CacheLevelControl::RecordCacheUpdate", rzErr)
                    If lintRetVal > 4 Then Return lintRetVal
                Case CacheObjectAction.eUpdate
                    Dim lzDBRequestParms As New Common.DBRequestParmList
                    lzDBRequestParms.Add("CAUCacheLevel", Data.DbType.Int32, rzCacheObject.CacheUpdateLevel)
                    ' An update only moves the existing row to the new level; the ID is unchanged.
                    lintRetVal = rzDBAccessor.ExecuteUPDATE("CAU", lzDBRequestParms, "CAUObjID='" + QuoteSqlValue(rzCacheObject.ObjectID) + "'", False, "CacheLevelControl::RecordCacheUpdate-2", rzErr)
                    If lintRetVal > 4 Then Return lintRetVal
                Case CacheObjectAction.eDelete
                    Dim lzDBRequestParms As New Common.DBRequestParmList
                    lzDBRequestParms.Add("CAUCacheLevel", Data.DbType.Int32, rzCacheObject.CacheUpdateLevel)
                    lzDBRequestParms.Add("CAUObjID", Data.DbType.AnsiString, "-" + rzCacheObject.ObjectID)
                    ' A delete rewrites the live row in place, so ID X matched unprefixed becomes
                    ' -X at the new level.
                    lintRetVal = rzDBAccessor.ExecuteUPDATE("CAU", lzDBRequestParms, "CAUObjID='" + QuoteSqlValue(rzCacheObject.ObjectID) + "'", False, "CacheLevelControl::RecordCacheUpdate-3", rzErr)
                    If lintRetVal > 4 Then Return lintRetVal
            End Select

            ' always update the global cache level
            Dim lzDBRequestParms2 As New Common.DBRequestParmList
            lzDBRequestParms2.Add("SYSCacheLevel", Data.DbType.Int32, rzCacheObject.CacheUpdateLevel)
            ' This runs only after the CAU write has succeeded, so the global level never moves
            ' past a failed row write.
            lintRetVal = rzDBAccessor.ExecuteUPDATE("SYS", lzDBRequestParms2, "", False, "CacheLevelControl::RecordCacheUpdate-4", rzErr)
            If lintRetVal > 4 Then Return lintRetVal

            Return 0
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    ' Doubles single quotes so a value can stand inside a quoted SQL literal
    Private Shared Function QuoteSqlValue(ByVal rstrValue As String) As String
        ' Nothing becomes an empty string rather than failing on Replace; a value like it's
        ' becomes it''s.
        If rstrValue Is Nothing Then Return ""
        Return rstrValue.Replace("'", "''")
    End Function

#End Region

End Class
