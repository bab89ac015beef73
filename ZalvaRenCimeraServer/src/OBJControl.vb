' Saves and loads object specifications in the OBJ table. GetObjectSpec selects one row by object
' ID and builds an ObjectSpec from it. WriteObjectSpec either rewrites OBJSpec on an existing row
' through DBRequest_UPDATE_OBJ or inserts a new row. Both return 0 on success, pass accessor codes
' above 4 through unchanged, and add exceptions to the caller's ErrorInfo as CIS001.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_UPDATE_OBJ
    Inherits ZalvaRen.Cimera.Common.DBRequest
    Public Sub New(ByVal rzDbInfo As ZalvaRen.Cimera.Common.DbInfo, ByVal rzCimeraObject As ZalvaRen.Cimera.Common.CimeraObject)
        MyBase.New(rzDbInfo)

        ' DbInfo supplies the table and placeholder syntax, so each name given to GetParmRef must
        ' match a name later passed to AddParm.
        Sql = "UPDATE " & rzDbInfo.GetTableRef("OBJ") & _
            " SET OBJSpec=" & rzDbInfo.GetParmRef("OBJSpec") & _
            " WHERE OBJID=" & rzDbInfo.GetParmRef("OBJID")
        AddParm("OBJSpec", DbType.String, rzCimeraObject.ToString)
        AddParm("OBJID", DbType.AnsiString, rzCimeraObject.ObjectID)

    End Sub
End Class

Public Class OBJControl
    Public Shared Function GetObjectSpec(ByRef rzDBAccessor As DBAccessor, ByVal rstrObjID As String, ByRef rzObjectSpec As ObjectSpec, ByRef rzErr As ErrorInfo) As Integer

        Dim rdrObject As IDataReader = Nothing
        Try
            Dim intReturn As Integer
            Dim rzDBRequest As DBRequest = New DBRequest_SELECT_OBJ(rzDBAccessor.DbInfo, rstrObjID)
            intReturn = rzDBAccessor.ExecuteQueryRequest(rzDBRequest, rdrObject, False, "", rzErr)
            ' Codes 0 to 4 count as success here and the method carries on. Any higher code stops
            ' it and is returned as is.
            If intReturn > 4 Then Return intReturn

            ' An ID with no matching row is reported as CIS003 rather than left as an empty spec.
            If Not rdrObject.Read Then
                Return rzErr.AddError(CimeraServerError.CIS003(rstrObjID, rzDBAccessor.DbInfo))
            End If
            ' Columns as DBRequest_SELECT_OBJ lists them: id, item type, bucket, status, CI spec,
            ' CIV spec. Status and CIV spec may be NULL; a NULL elsewhere ends up as CIS001.
            rzObjectSpec = New ObjectSpec(rdrObject.GetString(0), rdrObject.GetString(4), If(rdrObject.IsDBNull(5), "", rdrObject.GetString(5)), rdrObject.GetString(1), rdrObject.GetString(2), If(rdrObject.IsDBNull(3), "", rdrObject.GetString(3)))
            Return 0
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            ' Runs on every exit, early returns included. The null check covers a query that
            ' failed before the reader was assigned.
            If Not rdrObject Is Nothing AndAlso Not rdrObject.IsClosed Then
                rdrObject.Close()
            End If
        End Try

    End Function

    Public Shared Function WriteObjectSpec(ByRef rzDBAccessor As DBAccessor, ByVal rzCimeraObject As CimeraObject, ByVal rblnUpdate As Boolean, ByRef rzErr As ErrorInfo) As Integer

        Try
            Dim intReturn As Integer
            If rblnUpdate Then
                Dim rzDBRequest As DBRequest = New DBRequest_UPDATE_OBJ(rzDBAccessor.DbInfo, rzCimeraObject)
                intReturn = rzDBAccessor.ExecuteRequest(rzDBRequest, False, "", rzErr)
                If intReturn > 4 Then Return intReturn
            Else
                Dim rzDBRequestParmList As New DBRequestParmList
                rzDBRequestParmList.Add("OBJID", DbType.AnsiString, rzCimeraObject.ObjectID)
                ' Uses the same ToString text that the update writes, so both paths store the spec
                ' in one format.
                rzDBRequestParmList.Add("OBJSpec", DbType.String, rzCimeraObject.ToString)
                intReturn = rzDBAccessor.ExecuteINSERT("OBJ", rzDBRequestParmList, False, "", rzErr)
                If intReturn > 4 Then Return intReturn
            End If

            Return 0
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function
End Class
