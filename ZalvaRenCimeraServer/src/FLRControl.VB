Public Class FLRControl
    Public Shared Function WriteFieldValues(ByVal rzDBAccessor As Cimera.Common.DBAccessor,
                                            ByVal rstrObjID As String,
                                            ByRef rzFieldDefs As Cimera.Common.FieldDefCollection,
                                            ByVal rzFields As Cimera.Common.IAccessFields,
                                            ByRef rzErr As Cimera.Common.ErrorInfo) As Integer
        Try

            For Each zFieldDef As Cimera.Common.FieldDef In rzFieldDefs
                Dim strFieldID As String = zFieldDef.ID
                Dim strOrigValue As String = ""
                Dim strNewValue As String = ""

                Try

                    If Cimera.Common.FieldDef.IsSystemField(zFieldDef.ID) Then
                        Continue For
                    End If

                    Select Case zFieldDef.Format
                        Case Cimera.Common.FieldDef.FieldFormat.HTML
                            'Don't validate HTML
                            Continue For

                        Case Cimera.Common.FieldDef.FieldFormat.Text
                            'Don't validate Text
                            Continue For
                    End Select

                    If rzFields.Fields.Exists(zFieldDef.ID) Then
                        Dim zFieldData As Cimera.Common.FieldData = rzFields.Fields(zFieldDef.ID)
                        If zFieldData.IsChanged Then

                            If zFieldData.OriginalValue <> "" Then
                                strOrigValue = zFieldData.OriginalValue
                                Dim strSQL As String = "DELETE FROM " &
                                                       rzDBAccessor.GetTableRef("FLR") &
                                                       " WHERE FLRObjectID='" & Replace(rstrObjID, "'", "''") & "' AND " &
                                                             "FLRField='" & Replace(zFieldData.FieldObjectID, "'", "''") & "'"

                                Dim lngRV As Integer = rzDBAccessor.ExecuteCommand(strSQL,
                                                                                   False,
                                                                                   "FLRControl::WriteFieldValues",
                                                                                   rzErr)
                                If lngRV > 4 Then Return lngRV
                            End If

                            If zFieldData.Value <> "" Then

                                strNewValue = zFieldData.Value


                                Dim zSqlParmRequest As Cimera.Common.DBRequestParm = Nothing

                                Select Case zFieldDef.Format
                                    Case Cimera.Common.FieldDef.FieldFormat.Alphanumeric,
                                        Cimera.Common.FieldDef.FieldFormat.ObjectReference

                                        zSqlParmRequest = New Cimera.Common.DBRequestParm("FLRText",
                                                                                           Data.DbType.String,
                                                                                           zFieldData.Value.ToUpper)

                                    Case Cimera.Common.FieldDef.FieldFormat.Number
                                        zSqlParmRequest = New Cimera.Common.DBRequestParm("FLRInteger",
                                                                                           Data.DbType.Int64,
                                                                                           CLng(zFieldData.Value))

                                    Case Cimera.Common.FieldDef.FieldFormat.Float
                                        zSqlParmRequest = New Cimera.Common.DBRequestParm("FLRFloat",
                                                                                           Data.DbType.Double,
                                                                                           CDbl(zFieldData.Value))

                                    Case Cimera.Common.FieldDef.FieldFormat.BoolList
                                        'voodoo magic
                                        Dim strBoolValue As String = zFieldData.Value

                                        If strBoolValue.ToUpper = "TRUE" Then strBoolValue = "1"
                                        If strBoolValue.ToUpper = "FALSE" Then strBoolValue = "0"

                                        zSqlParmRequest = New Cimera.Common.DBRequestParm("FLRInteger",
                                                                                           Data.DbType.Int64,
                                                                                           CLng(strBoolValue))

                                    Case Cimera.Common.FieldDef.FieldFormat.FileAttachment
                                        Dim zFIC As Cimera.Common.FileAttachmentCollection
                                        zFIC = New Cimera.Common.FileAttachmentCollection(New Cimera.Common.SerializedData(zFieldData.Value))

                                        For i As Integer = 1 To zFIC.Count
                                            Dim zRequestParms As Cimera.Common.DBRequestParmList = New Cimera.Common.DBRequestParmList
                                            zRequestParms.Add("FLRObjectID", Data.DbType.AnsiString, rstrObjID)
                                            zRequestParms.Add("FLRField", Data.DbType.AnsiString, zFieldData.FieldObjectID)
                                            zRequestParms.Add("FLRFieldType", Data.DbType.Int16, CInt(zFieldDef.Type))
                                            zRequestParms.Add("FLRText", Data.DbType.String, zFIC(i).Name.ToUpper)

                                            Dim lngRV As Integer = rzDBAccessor.ExecuteINSERT("FLR",
                                                                                              zRequestParms,
                                                                                              False,
                                                                                              "FLRControl::WriteFieldValues",
                                                                                              rzErr)

                                            If lngRV > 4 Then Return lngRV
                                        Next


                                    Case Else
                                        Return rzErr.AddError(CimeraServerError.CIS004(zFieldData.FieldObjectID))
                                End Select


                                If Not zSqlParmRequest Is Nothing Then

                                    Dim zRequestParms As Cimera.Common.DBRequestParmList = New Cimera.Common.DBRequestParmList
                                    zRequestParms.Add("FLRObjectID", Data.DbType.AnsiString, rstrObjID)
                                    zRequestParms.Add("FLRField", Data.DbType.AnsiString, zFieldData.FieldObjectID)
                                    zRequestParms.Add("FLRFieldType", Data.DbType.Int16, CInt(zFieldDef.Type))
                                    zRequestParms.Add(zSqlParmRequest)

                                    Dim lngRV As Integer = rzDBAccessor.ExecuteINSERT("FLR",
                                                                                      zRequestParms,
                                                                                      False,
                                                                                      "FLRControl::WriteFieldValues",
                                                                                      rzErr)
                                    If lngRV > 4 Then Return lngRV

                                End If

                            End If


                        End If
                    End If

                Catch ex As Exception
                    Return rzErr.AddError(CimeraServerError.CIS999(ex,
                                                                   "Error adding a field to the FLR table",
                                                                   "FieldID=" & strFieldID & vbCrLf &
                                                                        "Original Field Value=" & strOrigValue & vbCrLf &
                                                                        "Field Value=" & strNewValue))
                End Try
            Next

            Return 0

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function
    Public Shared Function DeleteFieldValues(ByVal rzDBAccessor As Cimera.Common.DBAccessor,
                                         ByVal rstrObjID As String,
                                         ByRef rzErr As Cimera.Common.ErrorInfo) As Integer

        Dim strSQL As String = "DELETE FROM " &
                               rzDBAccessor.GetTableRef("FLR") &
                               " WHERE FLRObjectID='" & Replace(rstrObjID, "'", "''") & "'"

        Dim lngRV As Integer = rzDBAccessor.ExecuteCommand(strSQL,
                                                           False,
                                                           "FLRControl::DeleteFieldValues",
                                                           rzErr)

        If lngRV > 4 Then Return lngRV

        Return 0

    End Function
End Class
