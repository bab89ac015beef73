Imports ZalvaRen.Cimera.Common

Public Class ExternalDataSourceControl

#Region " Publicly Accessible Methods "

  ''' <summary>Retrieves all currently set up External Data Sources from the database.</summary>
  ''' <param name="rzDBAccessor">the supplier of the database connection to be used for database interaction</param>
  ''' <param name="rzExtDataSrcs">a ExternalDataSourceCollection object to be populated</param>
  ''' <param name="rzErr">receives information on any error that occurs when processing this request.</param>
  ''' <returns>an integer error code</returns>
  Public Shared Function GetAllExternalDataSources(ByRef rzDBAccessor As DBAccessor,
                                                   ByRef rzExtDataSrcs As ExternalDataSourceCollection,
                                                   ByRef rzErr As ErrorInfo) As Integer
    Dim rs As IDataReader = Nothing
    Try
      Dim strSelect As String = "SELECT EXTID,EXTName,EXTDesc,EXTType,EXTConnString,EXTSql,EXTTYPID,EXTOptions,EXTLastSuccessfulRun,EXTTimeZoneID,EXTUpdateLevel FROM " & rzDBAccessor.GetTableRef("EXT")
      Dim intRC As Integer = rzDBAccessor.ExecuteQuery(strSelect, rs, False, "ExternalDataSourceControl::GetAllExternalDataSources", rzErr)
      If intRC > 4 Then Return intRC

      rzExtDataSrcs = New ExternalDataSourceCollection

      While rs.Read
        Dim strDesc As String = ""
        If Not rs.IsDBNull(2) Then strDesc = rs.GetString(2)
        Dim strLastSuccessfulRun As String = ""
        If Not rs.IsDBNull(8) Then strLastSuccessfulRun = rs.GetString(8)

        Dim zExtDataSrc As New ExternalDataSource(rs.GetString(0),
                                            rs.GetString(1),
                                            strDesc,
                                            CType(rs.GetValue(3), ExternalDataSource.DataSourceType),
                                            rs.GetString(4),
                                            rs.GetString(5),
                                            rs.GetString(6),
                                            CType(rs.GetValue(7), ExternalDataSource.ReconcileOptions),
                                            New CimeraDateTime(strLastSuccessfulRun),
                                            CType(rs.GetValue(9), Integer),
                                            CType(rs.GetValue(10), Integer))

        rzExtDataSrcs.Add(zExtDataSrc)
      End While

      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    Finally
      If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
    End Try
  End Function

  ''' <summary>Retrieves a specific External Data Source from the database.</summary>
  ''' <param name="rzDBAccessor">the supplier of the database connection to be used for database interaction</param>
  ''' <param name="rstrObjectID">the ObjectID of the External Data Source to be fetched</param>
  ''' <param name="rzExtDataSrc">returns the External Data Source fetched</param>
  ''' <returns>an integer error code</returns>
  Public Shared Function GetExternalDataSource(ByRef rzDBAccessor As DBAccessor,
                                               ByVal rstrObjectID As String,
                                               ByRef rzExtDataSrc As ExternalDataSource,
                                               ByRef rzErr As ErrorInfo) As Integer
    Dim rs As IDataReader = Nothing
    Try
      Dim strSelect As String = "SELECT EXTID,EXTName,EXTDesc,EXTType,EXTConnString,EXTSql,EXTTYPID,EXTOptions,EXTLastSuccessfulRun,EXTTimeZoneID,EXTUpdateLevel FROM " &
                                 rzDBAccessor.GetTableRef("EXT") & " WHERE EXTID='" & Replace(rstrObjectID, "'", "''") & "'"
      Dim intRC As Integer = rzDBAccessor.ExecuteQuery(strSelect, rs, False, "ExternalDataSourceControl::GetExternalDataSource", rzErr)
      If intRC > 4 Then Return intRC

      If rs.Read Then
        Dim strDesc As String = ""
        If Not rs.IsDBNull(2) Then strDesc = rs.GetString(2)
        Dim strLastSuccessfulRun As String = ""
        If Not rs.IsDBNull(8) Then strLastSuccessfulRun = rs.GetString(8)
        rzExtDataSrc = New ExternalDataSource(rs.GetString(0),
                                            rs.GetString(1),
                                            strDesc,
                                            CType(rs.GetValue(3), ExternalDataSource.DataSourceType),
                                            rs.GetString(4),
                                            rs.GetString(5),
                                            rs.GetString(6),
                                            CType(rs.GetValue(7), ExternalDataSource.ReconcileOptions),
                                            New CimeraDateTime(strLastSuccessfulRun),
                                            CType(rs.GetValue(9), Integer),
                                            CType(rs.GetValue(10), Integer))
      Else
        Return rzErr.AddError(CimeraServerError.CIS003(rstrObjectID, rzDBAccessor.DbInfo))
      End If

      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    Finally
      If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
    End Try
  End Function

  ''' <summary>Tests an External Data Source, by connecting to the Data Source using the Set-up's Connection String.</summary>
  ''' <param name="rzDataSourceType">Type of Data Source to be connected to</param>
  ''' <param name="rstrConnString">the Connection String to use when opening the connection to the Data Source</param>
  ''' <param name="rzErr">receives information on any error that occurs when processing this request.</param>
  ''' <returns>an integer error code</returns>
  Public Shared Function TestExternalDataSourceConnection(ByVal rzDataSourceType As ExternalDataSource.DataSourceType,
                                                          ByVal rstrConnString As String,
                                                          ByRef rzErr As ErrorInfo) As Integer
    Dim riDBConn As IDbConnection = Nothing
    Try
      Dim intRC As Integer = ConnectToExternalDataSource(rzDataSourceType, rstrConnString, riDBConn, rzErr)
      If intRC > 4 Then Return intRC

      Return rzErr.AddError(CimeraServerError.CIS161(rzDataSourceType, rstrConnString))

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    Finally
      If riDBConn IsNot Nothing Then
        If riDBConn.State <> ConnectionState.Closed Then
          riDBConn.Close()
        End If
        riDBConn.Dispose()
      End If
    End Try
  End Function

  ''' <summary>Tests an External Data Source, by connecting to the Data Source using the Set-up's Connection String and  running the Set-up's Sql.</summary>
  ''' <param name="rzDataSourceType">Type of Data Source to be connected to</param>
  ''' <param name="rstrConnString">the Connection String to use when opening the connection to the Data Source</param>
  ''' <param name="rstrSQL">the SQL to be run against the Data Source</param>
  ''' <param name="rzLastSuccessfulRunUTC">a CimeraDateTime (in UTC) relating to the last successful run of this Data Source (or longago if it has not run yet)</param>
  ''' <param name="rintTimeZoneIndex">an index to the CimeraDateTime.CimeraTimeZones collection indicating the Time Zone to be used when running this Data Source</param>
  ''' <param name="rdsResults">gets populated with the DataSet of results from the Query</param>
  ''' <param name="rzErr">this gets populated with error information</param>
  ''' <returns>Error Code</returns>
  Public Shared Function TestExternalDataSource(ByVal rzDataSourceType As ExternalDataSource.DataSourceType,
                                                ByVal rstrConnString As String,
                                                ByVal rstrSQL As String,
                                                ByVal rzLastSuccessfulRunUTC As CimeraDateTime,
                                                ByVal rintTimeZoneIndex As Integer,
                                                ByRef rdsResults As DataSet,
                                                ByRef rzErr As common.ErrorInfo) As Integer
    Try
      Dim strResolvedSql As String = ExternalDataSource.GetResolvedSql(rstrSQL, rzLastSuccessfulRunUTC, rintTimeZoneIndex)

      Dim intRC As Integer = QueryExternalDataSource(rzDataSourceType, rstrConnString, strResolvedSql, rdsResults, rzErr)
      If intRC > 4 Then Return intRC

      Dim dt As DataTable = rdsResults.Tables(0)
      If dt.Rows.Count > 500 Then
        rzErr.AddError(CimeraServerError.CIS166(dt.Rows.Count))
        While dt.Rows.Count > 500
          dt.Rows.RemoveAt(500)
        End While
        Return rzErr.RC
      End If

      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

  ''' <summary> Queries an External Data Source, by connecting to the Data Source using the Set-up's Connection String then running the passed in Sql.</summary>
  ''' <param name="rzDataSourceType">Type of Data Source to be connected to</param>
  ''' <param name="rstrConnString">the Connection String to use when opening the connection to the Data Source</param>
  ''' <param name="rstrSQL">the resolved SQL to be run against the Data Source</param>
  ''' <param name="rzResults">a blank DataSet object, which will be populated on a successful return</param>
  ''' <param name="rzErr">receives information on any error that occurs when processing this request.</param>
  ''' <returns>an integer error code</returns>
  Public Shared Function QueryExternalDataSource(ByVal rzDataSourceType As ExternalDataSource.DataSourceType,
                                                 ByVal rstrConnString As String,
                                                 ByVal rstrSQL As String,
                                                 ByRef rzResults As DataSet,
                                                 ByRef rzErr As ErrorInfo) As Integer
    Dim riDBConn As IDbConnection = Nothing
    Try
      Dim intRC As Integer = ConnectToExternalDataSource(rzDataSourceType, rstrConnString, riDBConn, rzErr)
      If intRC > 4 Then Return intRC

      Dim idbcmd As IDbCommand = riDBConn.CreateCommand
      idbcmd.CommandText = rstrSQL

      Dim idba As IDataAdapter = Nothing
      intRC = common.DBAccessor.GetDataAdapter(idbcmd, idba, rzErr)
      If intRC > 4 Then Return intRC

      rzResults = New DataSet
      Try
        idba.Fill(rzResults)
      Catch ex As Exception
        Return rzErr.AddError(CimeraServerError.CIS265(idbcmd.CommandText, rstrConnString, ex))
      End Try

      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    Finally
      If riDBConn IsNot Nothing Then
        If riDBConn.State <> ConnectionState.Closed Then
          riDBConn.Close()
        End If
        riDBConn.Dispose()
      End If
    End Try
  End Function

  ''' <summary>Creates a new External Data Reference and persists the object to the database.</summary>
  ''' <param name="rzUserCreds">qualifies as the authentication of the instigator of the request.</param>
  ''' <param name="rzCache">the Cimera Server Cache object</param>
  ''' <param name="rzRAM">the Resource Access Manager object on the current server instance</param>
  ''' <param name="rzDBAccessor">the supplier of the database connection to be used for database interaction</param>
  ''' <param name="rzActivity">encapsulates information about this request that will be used when processing the request</param>
  ''' <param name="rzNewDataSource">gets populated with the details of the new External Data Source object</param>
  ''' <param name="rzErr">receives information on any error that occurs when processing this request.</param>
  ''' <returns>integer error code</returns>
  Public Shared Function CreateExternalDataSource(ByRef rzUserCreds As UserCredentials,
                                                  ByRef rzCache As Cache,
                                                  ByRef rzRAM As ResourceAccessManager,
                                                  ByRef rzDBAccessor As DBAccessor,
                                                  ByRef rzActivity As Activity,
                                                  ByRef rzNewDataSource As ExternalDataSource,
                                                  ByRef rzErr As ErrorInfo) As Integer
    Try
      If Not rzRAM.GetUser(rzUserCreds.UserObjectID).IsAdministrator Then
        Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
      End If

      Dim intRC As Integer = Validate(rzNewDataSource, rzCache, rzErr)
      If intRC > 4 Then Return intRC

      intRC = CheckUniqueName(rzDBAccessor, rzNewDataSource.Name, rzErr)
      If intRC > 4 Then Return intRC

      Dim intID As Integer
      intRC = NAKControl.GetNextAvailableNumber("EXT", rzDBAccessor, intID, rzErr)
      If intRC > 4 Then Return intRC
      Dim strID As String = "EXT:" & intID

      Dim sqlParms As New DBRequestParmList
      sqlParms.Add("EXTID", DbType.AnsiString, strID)
      sqlParms.Add("EXTName", DbType.String, rzNewDataSource.Name)
      sqlParms.Add("EXTDesc", DbType.String, rzNewDataSource.Description)
      sqlParms.Add("EXTType", DbType.Int32, CType(rzNewDataSource.Type, Integer))
      sqlParms.Add("EXTConnString", DbType.String, rzNewDataSource.ConnectionString)
      sqlParms.Add("EXTSql", DbType.String, rzNewDataSource.SQL)
      sqlParms.Add("EXTTYPID", DbType.AnsiString, rzNewDataSource.ItemType)
      sqlParms.Add("EXTOptions", DbType.Int32, CType(rzNewDataSource.Options, Integer))
      sqlParms.Add("EXTLastSuccessfulRun", DbType.AnsiString, rzNewDataSource.LastSuccessfulRunUTC.ToString)
      sqlParms.Add("EXTTimeZoneID", DbType.Int32, rzNewDataSource.TimeZoneIndex)
      sqlParms.Add("EXTUpdateLevel", DbType.Int32, rzNewDataSource.UpdateLevel)
      intRC = rzDBAccessor.ExecuteINSERT("EXT", sqlParms, False, "ExternalDataSourceControl::CreateExternalDataSource", rzErr)
      If intRC > 4 Then Return intRC

      'add the Activity record
      Dim xa As New Action(rzActivity.ID, New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString, Action.ActionType.CreateExternalDataSource, strID, rzNewDataSource.ToString, "", "", "", "", rzNewDataSource.GetAuditDetailsForCreate)
      rzActivity.Actions.Add(xa)

      'set the primary object for this activity
      rzActivity.SetPrimaryObject(strID, rzNewDataSource.ToString)

      rzNewDataSource.SetObjectID(strID)
      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

  ''' <summary> Updates an existing External Data Source by persisting it's new state to the database.</summary>
  ''' <param name="rzUserCreds">qualifies as the authentication of the instigator of the request.</param>
  ''' <param name="rzCache">the Cimera Server Cache object</param>
  ''' <param name="rzRAM">the Resource Access Manager object on the current server instance</param>
  ''' <param name="rzDBAccessor">the supplier of the database connection to be used for database interaction</param>
  ''' <param name="rzActivity">encapsulates information about this request that will be used when processing the request</param>
  ''' <param name="rzOriginalDataSource">the External Data Source's state prior to the update</param>
  ''' <param name="rzUpdatedDataSource">the External Data Source's updated state</param>
  ''' <param name="rzErr">receives information on any error that occurs when processing this request.</param>
  ''' <returns>integer error code</returns>
  Public Shared Function UpdateExternalDataSource(ByRef rzUserCreds As UserCredentials,
                                                  ByRef rzCache As Cache,
                                                  ByRef rzRAM As ResourceAccessManager,
                                                  ByRef rzDBAccessor As DBAccessor,
                                                  ByRef rzActivity As Activity,
                                                  ByRef rzOriginalDataSource As ExternalDataSource,
                                                  ByRef rzUpdatedDataSource As ExternalDataSource,
                                                  ByRef rzErr As ErrorInfo) As Integer
    Try
      If Not rzRAM.GetUser(rzUserCreds.UserObjectID).IsAdministrator Then
        Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
      End If

      If rzUpdatedDataSource.UpdateLevel <> rzOriginalDataSource.UpdateLevel Then Return rzErr.AddError(CimeraServerError.CIS164())

      If Not rzUpdatedDataSource.IsChanged(rzOriginalDataSource) Then Return rzErr.AddError(CimeraServerError.CIS099())

      Dim intRC As Integer = Validate(rzUpdatedDataSource, rzCache, rzErr)
      If intRC > 4 Then Return intRC

      If rzUpdatedDataSource.Name <> rzOriginalDataSource.Name Then
        intRC = CheckUniqueName(rzDBAccessor, rzUpdatedDataSource.Name, rzErr)
        If intRC > 4 Then Return intRC
      End If

      rzUpdatedDataSource.UpdateLevel += 1

      Dim sqlParms As New DBRequestParmList
      sqlParms.Add("EXTName", DbType.String, rzUpdatedDataSource.Name)
      sqlParms.Add("EXTDesc", DbType.String, rzUpdatedDataSource.Description)
      sqlParms.Add("EXTType", DbType.Int32, CType(rzUpdatedDataSource.Type, Integer))
      sqlParms.Add("EXTConnString", DbType.String, rzUpdatedDataSource.ConnectionString)
      sqlParms.Add("EXTSQL", DbType.String, rzUpdatedDataSource.SQL)
      sqlParms.Add("EXTTYPID", DbType.AnsiString, rzUpdatedDataSource.ItemType)
      sqlParms.Add("EXTOptions", DbType.Int32, CType(rzUpdatedDataSource.Options, Integer))
      sqlParms.Add("EXTLastSuccessfulRun", DbType.AnsiString, rzUpdatedDataSource.LastSuccessfulRunUTC.ToString)
      sqlParms.Add("EXTTimeZoneID", DbType.Int32, rzUpdatedDataSource.TimeZoneIndex)
      sqlParms.Add("EXTUpdateLevel", DbType.Int32, rzUpdatedDataSource.UpdateLevel)

      intRC = rzDBAccessor.ExecuteUPDATE("EXT", sqlParms, "EXTID='" & Replace(rzUpdatedDataSource.ObjectID, "'", "''") & "'", False, "ExternalDataSourceControl::UpdateExternalDataSource", rzErr)
      If intRC > 4 Then Return intRC

      'add the Activity record
      Dim xa As New Action(rzActivity.ID,
                           New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString,
                           Action.ActionType.UpdateExternalDataSource,
                           rzUpdatedDataSource.ObjectID,
                           rzUpdatedDataSource.ToString,
                           "", "", "", "",
                           rzUpdatedDataSource.GetAuditDetailsForUpdate(rzOriginalDataSource))
      rzActivity.Actions.Add(xa)

      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

  ''' <summary> Sets the Date Time of the last successful run for this Data Source</summary>
  ''' <param name="rzDBAccessor">the supplier of the database connection to be used for database interaction</param>
  ''' <param name="rstrDataSourceID">the ID of the Data Source to be updatede</param>
  ''' <param name="rzDateTime">the Date Time to be set in the Data Source record</param>
  ''' <param name="rzErr">receives information on any error that occurs when processing this request.</param>
  ''' <returns>integer error code</returns>
  Public Shared Function SetLastSuccessfulRunDateTime(ByRef rzDBAccessor As DBAccessor,
                                                      ByVal rstrDataSourceID As String,
                                                      ByRef rzDateTime As CimeraDateTime,
                                                      ByRef rzErr As ErrorInfo) As Integer
    Try
      Dim sqlParms As New DBRequestParmList
      sqlParms.Add("EXTLastSuccessfulRun", DbType.AnsiString, rzDateTime.ToString)

      Dim intRC As Integer = rzDBAccessor.ExecuteUPDATE("EXT", sqlParms, "EXTID='" & Replace(rstrDataSourceID, "'", "''") & "'", False, "ExternalDataSourceControl::SetLastSuccessfulRunDateTime", rzErr)
      If intRC > 4 Then Return intRC

      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

  ''' <summary>Deletes an External Data Source, identified by the ObjectID in rzDataSource, from the database.</summary>
  ''' <param name="rzUserCreds">qualifies as the authentication of the instigator of the request.</param>
  ''' <param name="rzCache">the Cimera Server Cache object</param>
  ''' <param name="rzRAM">the Resource Access Manager object on the current server instance</param>
  ''' <param name="rzDBAccessor">the supplier of the database connection to be used for database interaction</param>
  ''' <param name="rzActivity">encapsulates information about this request that will be used when processing the request</param>
  ''' <param name="rzDataSourceToDelete">encapsulates information about the Data Source to be deleted</param>
  ''' <param name="rzErr">receives information on any error that occurs when processing this request.</param>
  ''' <returns>integer error code</returns>
  Public Shared Function DeleteExternalDataSource(ByRef rzUserCreds As UserCredentials,
                                                  ByRef rzCache As Cache,
                                                  ByRef rzRAM As ResourceAccessManager,
                                                  ByRef rzDBAccessor As DBAccessor,
                                                  ByRef rzActivity As Activity,
                                                  ByRef rzDataSourceToDelete As ExternalDataSource,
                                                  ByRef rzErr As ErrorInfo) As Integer

    Try
      If Not rzRAM.GetUser(rzUserCreds.UserObjectID).IsAdministrator Then
        Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
      End If

      Dim strDELETE As String = "DELETE FROM " & rzDBAccessor.GetTableRef("EXT") & " WHERE EXTID='" & Replace(rzDataSourceToDelete.ObjectID, "'", "''") & "'"
      Dim intRC As Integer = rzDBAccessor.ExecuteCommand(strDELETE, False, "ExternalDataSourceControl::DeleteExternalDataSource", rzErr)
      If intRC > 4 Then Return intRC

      'add the Activity record
      Dim xa As New Action(rzActivity.ID, New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString, Action.ActionType.DeleteExternalDataSource, rzDataSourceToDelete.ObjectID, rzDataSourceToDelete.ToString, "", "", "", "", rzDataSourceToDelete.GetAuditDetailsForDelete)
      rzActivity.Actions.Add(xa)
      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

#End Region

#Region " Internal Functions "

  Private Shared Function ConnectToExternalDataSource(ByVal rzDataSourceType As ExternalDataSource.DataSourceType,
                                                      ByVal rstrConnString As String,
                                                      ByRef riDBConn As IDbConnection,
                                                      ByRef rzErr As common.ErrorInfo) As Integer
    Try
      Select Case rzDataSourceType
        Case ExternalDataSource.DataSourceType.Odbc
          riDBConn = New Odbc.OdbcConnection
        Case ExternalDataSource.DataSourceType.OleDb
          riDBConn = New OleDb.OleDbConnection
        Case ExternalDataSource.DataSourceType.Sql
          riDBConn = New SqlClient.SqlConnection
      End Select

      Try
        riDBConn.ConnectionString = rstrConnString
        riDBConn.Open()

      Catch ex As Exception
        Return rzErr.AddError(CimeraServerError.CIS160(rzDataSourceType, rstrConnString, ex))
      End Try

      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    End Try
  End Function

  Private Shared Function Validate(ByRef rzDataSource As ExternalDataSource, ByRef rzCache As Cache, ByRef rzErr As ErrorInfo) As Integer
    Dim intRC As Integer = 0

    If rzDataSource.Name = "" OrElse rzDataSource.Name.Length > 50 Then intRC = rzErr.AddError(CimeraServerError.CIS281("Name", "Either not supplied or greater than 50 characters"))
    If rzDataSource.Description.Length > 255 Then intRC = rzErr.AddError(CimeraServerError.CIS281("Description", "Exceeds maximum length of 255 characters"))
    If rzDataSource.ItemType = "" Then
      intRC = rzErr.AddError(CimeraServerError.CIS281("Item Type", "Not supplied"))
    ElseIf Not rzCache.CITypes.Exists(rzDataSource.ItemType) Then
      intRC = rzErr.AddError(CimeraServerError.CIS281("Item Type", "Not a valid Item Type"))
    End If
    If rzDataSource.ConnectionString = "" OrElse rzDataSource.ConnectionString.Length > 255 Then intRC = rzErr.AddError(CimeraServerError.CIS281("Connection String", "Either not supplied or greater than 255 characters"))
    If rzDataSource.SQL = "" Then intRC = rzErr.AddError(CimeraServerError.CIS281("SQL", "Not supplied"))

    Return intRC
  End Function

  Private Shared Function CheckUniqueName(ByVal rzDBAccessor As DBAccessor, ByRef rstrName As String, ByRef rzErr As common.ErrorInfo) As Integer
    Dim rs As IDataReader = Nothing
    Try
      Dim xReq As DBRequest = New DBRequest_CHECK_EXT_UNIQUE(rzDBAccessor.DbInfo, rstrName)
      Dim intRC As Integer = rzDBAccessor.ExecuteQueryRequest(xReq, rs, False, "ExternalDataSourceControl::CheckUniqueName", rzErr)
      If intRC > 4 Then Return intRC

      If rs.Read Then Return rzErr.AddError(CimeraServerError.CIS163(rstrName))

      Return 0

    Catch ex As Exception
      Return rzErr.AddError(CimeraServerError.CIS001(ex))
    Finally
      If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
    End Try
  End Function

#End Region

End Class
