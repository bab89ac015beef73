' Hands out sequential numbers per key name from the NAK table. Each attempt locks the key's row,
' reads its stored next number, returns it and stores the number plus one. When no row exists, it
' inserts the key with 2 and returns 1. A failed attempt is noted in rzErr and retried after 200
' ms, up to seven attempts, before the last attempt's errors are returned.
Imports ZalvaRen.Cimera.Common

Public Class NAKControl

    ''' <summary>
    ''' Returns 0 on success with the number in rintNextAvailableNumber; rzErr may still hold notes
    ''' from earlier failed attempts.
    ''' </summary>
    Public Shared Function GetNextAvailableNumber(ByVal rstrKeyName As String, ByRef rzDBAccessor As DBAccessor,
                                                  ByRef rintNextAvailableNumber As Integer, ByRef rzErr As ErrorInfo) As Integer

        Dim intCount As Integer = 0
        Do
            Dim rzDataReader As System.Data.IDataReader = Nothing
            Dim strProgress As String = ""
            ' A fresh error holder for each attempt, so only the current attempt's errors are
            ' reported or returned.
            Dim rzInnerErr As ErrorInfo = New ErrorInfo

            Try
                ' The step reached is kept so that the error report shows where an attempt failed.
                strProgress = "Lock " & rstrKeyName
                ' Quotes are doubled for the SQL literal, e.g. key A'B becomes 'A''B'.
                Dim strSafeKeyName As String = Replace(rstrKeyName, "'", "''")
                ' Writing the row before reading it locks the row until the transaction ends, so
                ' a second caller waits here and then reads the number this one stored.
                If rzDBAccessor.ExecuteRequest(New DBRequest_LOCK_NAK(rzDBAccessor.DbInfo, rstrKeyName), False, "NAKControl::GetNextAvailableNumber", rzInnerErr) > 4 Then Exit Try

                strProgress = "Select " & rstrKeyName
                Dim strSQL As String = "SELECT NAKKeyName,NAKNextNumber FROM " & rzDBAccessor.GetTableRef("NAK") &
                                       " WHERE NAKKeyName='" & strSafeKeyName & "'"

                strProgress = "Get"
                If rzDBAccessor.ExecuteQuery(strSQL, rzDataReader, False, "NAKControl::GetNextAvailableNumber", rzInnerErr) > 4 Then Exit Try
                If rzDataReader.Read = True Then
                    ' A stored 57 returns 57 and writes back 58.
                    rintNextAvailableNumber = Convert.ToInt32(rzDataReader.GetValue(1))
                    rzDataReader.Close()

                    Dim rzParms As DBRequestParmList = New DBRequestParmList()
                    rzParms.Add("NAKNextNumber", DbType.Int32, rintNextAvailableNumber + 1)
                    strProgress = "Update"
                    If rzDBAccessor.ExecuteUPDATE("NAK", rzParms, "NAKKeyName='" & strSafeKeyName & "'", False, "NAKControl::GetNextAvailableNumber", rzInnerErr) > 4 Then Exit Try
                Else
                    rzDataReader.Close()

                    Dim rzParms As DBRequestParmList = New DBRequestParmList()
                    rzParms.Add("NAKKeyName", DbType.AnsiString, rstrKeyName)
                    rzParms.Add("NAKNextNumber", DbType.Int32, 2)
                    strProgress = "Insert"
                    If rzDBAccessor.ExecuteINSERT("NAK", rzParms, False, "NAKControl::GetNextAvailableNumber", rzInnerErr) > 4 Then Exit Try
                    rintNextAvailableNumber = 1
                End If

                Exit Do
            Catch ex As Exception
                rzInnerErr.AddError(CimeraServerError.CIS261(ex, rstrKeyName, rintNextAvailableNumber, strProgress))
            Finally
                If rzDataReader IsNot Nothing AndAlso rzDataReader.IsClosed = False Then rzDataReader.Close()
            End Try

            ' intCount goes from 0 to 6 over the first six failures; the seventh failure sees 6 >
            ' 5 and returns.
            If intCount > 5 Then
                Return rzErr.AddError(rzInnerErr)
            Else
                intCount += 1
                rzErr.AddError(CimeraServerError.CIS271(rstrKeyName, rintNextAvailableNumber, intCount, rzInnerErr.ToString(True, True)))
            End If
            Try
                Threading.Thread.Sleep(200)
            Catch ex As Threading.ThreadInterruptedException
            Catch ex As Threading.ThreadAbortException
            End Try
        Loop

        Return 0
    End Function
End Class
