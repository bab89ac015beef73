Imports ZalvaRen.Cimera.Common

Public Class ReportingCacheObjectControl

    ''' <summary>
    ''' rzCacheObjects is ByRef, so the delegated call may replace the caller's collection.
    ''' </summary>
    Public Shared Function GetAllCacheObjects(ByVal rzDBAccessor As DBAccessor, ByRef rzCacheObjects As CacheObjectCollection, ByVal rzErr As ErrorInfo) As Integer


        Return CacheObjectControl.GetAllCacheObjects(rzDBAccessor, rzCacheObjects, rzErr)


    End Function

    Public Shared Function AddCacheObject(ByVal rzDBAccessor As DBAccessor, ByVal rzCacheObject As CacheObject, ByVal rzErr As ErrorInfo) As Integer

        Try

            Dim lintStatus As Integer

            'Convert the cache object into a string in order to store it in 
            'the database - done by serializing to XML
            Dim lstrCacheObjectXML As String
            lstrCacheObjectXML = rzCacheObject.XMLSerializeObject(New CimeraXMLSerializer()).OuterXml

            'Build request parameters
            Dim lzParms As New DBRequestParmList
            ' The identifier is bound as non-Unicode text, while the XML is bound as Unicode text.
            lzParms.Add("MTDObjID", DbType.AnsiString, rzCacheObject.ObjectID)
            lzParms.Add("MTDData", DbType.String, lstrCacheObjectXML)

            'Run the insert query
            lintStatus = rzDBAccessor.ExecuteINSERT("MTD", lzParms, False, "ReportingCacheObjectControl::AddCacheObject", rzErr)

            ' Statuses 0 to 4 all count as success and are returned as 0. Only values above 4 go
            ' back to the caller as the result.
            If lintStatus > 4 Then
                Return lintStatus
            End If

            Return 0


        Catch ex As Exception
            ' Any exception, including one from XML serialization, is recorded in rzErr, and the
            ' code AddError returns becomes the result instead of the exception propagating.
            Return rzErr.AddError(CIS001(ex))
        End Try

    End Function

    Public Shared Function UpdateCacheObject(ByVal rzDBAccessor As DBAccessor, ByVal rzUpdatedCacheObject As CacheObject, ByVal rzErr As ErrorInfo) As Integer

        Try

            Dim lintStatus As Integer

            'Convert the edited cache object into a string
            'in order to store it in the database 
            Dim lstrCacheObjectXML As String
            lstrCacheObjectXML = rzUpdatedCacheObject.XMLSerializeObject(New CimeraXMLSerializer()).OuterXml

            'Build request parameters
            Dim lzParms As New DBRequestParmList

            'Set Data as the serialized XML from the edited cache object
            lzParms.Add("MTDData", DbType.String, lstrCacheObjectXML)

            'Run the update query
            lintStatus = rzDBAccessor.ExecuteUPDATE("MTD", lzParms, "MTDObjID='" & Replace(rzUpdatedCacheObject.ObjectID, "'", "''") & "'", False, "ReportingCacheObjectControl::UpdateCacheObject", rzErr)

            ' The object ID is written into the WHERE text with each single quote doubled, so it
            ' stays inside the literal. Statuses above 4 are returned; anything lower becomes 0.
            If lintStatus > 4 Then
                Return lintStatus
            End If

            Return 0

        Catch ex As Exception
            Return rzErr.AddError(CIS001(ex))
        End Try

    End Function

    Public Shared Function DeleteCacheObject(ByVal rzDBAccessor As DBAccessor, ByVal rstrCacheObjId As String, ByVal rzErr As ErrorInfo) As Integer

        Try

            Dim lintStatus As Integer

            'Build request
            Dim lzDBRequest As DBRequest
            lzDBRequest = New DBRequest_DELETE_MTD(rzDBAccessor.DbInfo, rstrCacheObjId)

            'Run the delete query
            lintStatus = rzDBAccessor.ExecuteRequest(lzDBRequest, False, "ReportingCacheObjectControl::DeleteCacheObject", rzErr)

            ' This uses the same status rule as insert and update.
            If lintStatus > 4 Then
                Return lintStatus
            Else
                Return 0
            End If

        Catch ex As Exception
            Return rzErr.AddError(CIS001(ex))
        End Try

    End Function

End Class
