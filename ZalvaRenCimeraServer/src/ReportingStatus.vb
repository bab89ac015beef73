' Holds the reporting status values of a database and stores them: a last queue id, a last-updated
' time, a cache level and a schema level. ReportingStatus carries these values and round-trips
' through .NET serialization by packing itself into a single SerializedObject string.
' ReportingStatusControl reads them from the SYS table through a DBAccessor. It writes them back
' with two DB requests, and only the initial one also takes the schema level. Each control method
' returns 0 or an error code and adds errors to the given ErrorInfo.
Imports System
Imports System.Text
Imports System.Data
Imports ZalvaRen.Cimera.Common

<Serializable()> _
Public Class ReportingStatus
    Implements System.Runtime.Serialization.ISerializable, ICimeraSerializable

    Public LastQueueId As Integer
    Public LastUpdated As CimeraDateTime
    Public CacheLevel As Integer
    Public DBSchemaLevel As SchemaLevel

    Public Sub New(ByVal rintLastQueueId As Integer, ByVal rzLastUpdated As CimeraDateTime, ByVal rintCacheLevel As Integer, ByVal rzSchemaLevel As SchemaLevel)
        LastQueueId = rintLastQueueId
        LastUpdated = rzLastUpdated
        CacheLevel = rintCacheLevel
        DBSchemaLevel = rzSchemaLevel
    End Sub

    ''' <summary>
    ''' Reads the "BASE" string written by GetObjectData, rebuilds the SerializedObject and hands it
    ''' to the SerializedObject constructor, so both restore paths share one reader.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("BASE", MyClass.SerializeObject().ToString, GetType(String))
    End Sub

    ''' <summary>
    ''' The indexes must match the value order in SerializeObject. CacheLevel is read as a string
    ''' and converted with CInt, so a non-numeric value throws InvalidCastException.
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)
        LastQueueId = rzSO.GetInt(0)
        LastUpdated = New CimeraDateTime(rzSO.GetString(1))
        CacheLevel = CInt(rzSO.GetString(2))
        DBSchemaLevel = New SchemaLevel(rzSO.GetSO(3))
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        ' The type name and Nothing come first. The four values follow in the order the reader
        ' takes them as indexes 0 to 3.
        Return New SerializedObject(Me.GetType.Name, Nothing, LastQueueId, LastUpdated.ToString, CacheLevel, DBSchemaLevel)
    End Function

End Class


Public Class ReportingStatusControl
    Public Shared Function GetSystemStatus(ByVal rzDBAccessor As DBAccessor, ByRef rzReportingStatus As ReportingStatus, ByVal rzErr As ErrorInfo) As Integer
        Dim zRdr As IDataReader = Nothing

        Try
            Dim intError As Integer
            Dim strSQL As String

            ' The column order here must match the ordinals 0 to 3 used when the row is read
            ' below.
            strSQL = "SELECT SYSLastQueueId,SYSLastUpdated,SYSCacheLevel,SYSDBSchema FROM " + rzDBAccessor.GetTableRef("SYS")
            intError = rzDBAccessor.ExecuteQuery(strSQL, zRdr, False, "ReportingStatusControl::GetSystemStatus", rzErr)
            ' Codes above 4 are returned unchanged. Codes of 4 or below let the read go ahead.
            If intError > 4 Then
                Return intError
            End If

            ' Only the first row is used. If there is no row, the method returns the CIS070 code
            ' with the database name and rzReportingStatus keeps its incoming value.
            If zRdr.Read Then
                rzReportingStatus = New ReportingStatus(zRdr.GetInt32(0), New CimeraDateTime(zRdr.GetDateTime(1)), zRdr.GetInt32(2), New SchemaLevel(zRdr.GetString(3)))
            Else
                Return rzErr.Errors.Add(CimeraServerError.CIS070(rzDBAccessor.DbInfo.Name))
            End If

            Return 0

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        Finally
            ' Runs on every exit, including the early returns, so an opened reader is always
            ' closed.
            If Not zRdr Is Nothing AndAlso Not zRdr.IsClosed Then zRdr.Close()

        End Try
    End Function

    Public Shared Function SetInitialSystemStatus(ByVal rzDBAccessor As DBAccessor, ByVal rintLastQueueId As Integer, ByVal rdteLastUpdated As Date, ByVal rintCacheLevel As Integer, ByVal rzSchemaLevel As SchemaLevel, ByVal rzErr As ErrorInfo) As Integer
        Try
            Dim zRequest As New DBRequest_SET_INITIAL_REPORTING_STATUS(rzDBAccessor.DbInfo, rintLastQueueId, rdteLastUpdated, rintCacheLevel, rzSchemaLevel)

            ' The second argument is True only when the accessor has no open transaction; inside a
            ' transaction False is passed.
            Dim intError As Integer = rzDBAccessor.ExecuteRequest(zRequest, Not rzDBAccessor.InTransaction, "", rzErr)
            If intError > 4 Then
                Return intError
            End If

            Return 0

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function

    Public Shared Function SetSystemStatus(ByVal rzDBAccessor As DBAccessor, ByVal rintLastQueueId As Integer, ByVal rdteLastUpdated As Date, ByVal rintCacheLevel As Integer, ByVal rzErr As ErrorInfo) As Integer
        Try
            Dim zRequest As New DBRequest_SET_REPORTING_STATUS(rzDBAccessor.DbInfo, rintLastQueueId, rdteLastUpdated, rintCacheLevel)

            ' Unlike the initial write, this passes False whether or not a transaction is open.
            Dim intError As Integer = rzDBAccessor.ExecuteRequest(zRequest, False, "", rzErr)
            If intError > 4 Then
                Return intError
            End If

            Return 0

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try
    End Function
End Class
