' Reads, creates, updates, deletes and reschedules the scheduled jobs held in the JOB table. Each
' method returns an integer status and records failures in the caller's ErrorInfo. Every public
' method treats a status above cintCimeraSystemMaxErrorLevel as failure and stops there, and it
' turns any exception into a CIS001 error. Create, update and delete first require the calling
' user to be an administrator. They then run the private Validate and CheckUniqueName checks where
' those apply and write through the DBAccessor. Only after a successful write do they append an
' audit Action to the caller's Activity. The read methods rebuild ScheduledJob objects from one
' twelve-column row layout.
Imports ZalvaRen.Cimera.Common

Public Class ScheduleControl

  ''' <summary>
  ''' Loads every job, or only the active ones that are due, into a new collection. rzJobs is
  ''' replaced only after the query succeeds, so on a query failure the caller's collection is left
  ''' as it was.
  ''' </summary>
  Public Shared Function GetAllJobs(ByRef rzDBAccessor As DBAccessor, ByRef rzJobs As ScheduledJobCollection, ByRef rblnOnlyThoseDueToRun As Boolean, ByRef rzErr As ErrorInfo) As Integer
    Dim rtn As Integer
    Dim rstrSQL As String
    Dim rstrDescription As String
    Dim rstrLastRun As String
    Dim rstrSuccessNotifyees As String
    Dim rstrFailureNotifyees As String
    Dim rzReader As IDataReader = Nothing

    Try
      ' The column order here fixes the reader indexes used below: 0 is JOBID, 2 is JOBDesc, 4 is
      ' JOBLastRun, 8 and 9 are the notifyee lists, 10 is JOBCalendar and 11 is JOBUpdateLevel.
      rstrSQL = "SELECT JOBID,JOBName,JOBDesc,JOBStatus,JOBLastRun,JOBNextRunDue,JobItem,JOBHighestRC,JOBSuccessNotifyees,JOBFailureNotifyees,JOBCalendar,JOBUpdateLevel FROM " & rzDBAccessor.GetTableRef("JOB")
      If rblnOnlyThoseDueToRun = True Then
        ' JOBNextRunDue is stored as text, so the filter compares it against the current local
        ' time formatted by CimeraDateTime.ToString. It also keeps only rows whose status equals
        ' the Active enum value.
        rstrSQL &= " WHERE JOBNextRunDue <= '" & New ZalvaRen.Cimera.Common.CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString() & "' AND JOBStatus=" & ScheduledJob.JobStatus.Active
      End If

      ' The caller label is passed to ExecuteQuery alongside the error object, presumably for
      ' error reporting. A status at or below the max error level counts as success here.
      rtn = rzDBAccessor.ExecuteQuery(rstrSQL, rzReader, False, "ScheduleControl::GetAllJobs", rzErr)
      If rtn > Constants.cintCimeraSystemMaxErrorLevel Then
        Return rtn
      End If
      rzJobs = New ScheduledJobCollection()

      While rzReader.Read()
        rstrDescription = ""
        ' Only description, last run and the two notifyee columns are checked for DBNull. They
        ' fall back to an empty string, so a job that has never run gets a CimeraDateTime built
        ' from an empty string.
        If rzReader.IsDBNull(2) = False Then
          rstrDescription = rzReader.GetString(2)
        End If

        rstrLastRun = ""
        If rzReader.IsDBNull(4) = False Then
          rstrLastRun = rzReader.GetString(4)
        End If

        rstrSuccessNotifyees = ""
        If rzReader.IsDBNull(8) = False Then
          rstrSuccessNotifyees = rzReader.GetString(8)
        End If

        rstrFailureNotifyees = ""
        If rzReader.IsDBNull(9) = False Then
          rstrFailureNotifyees = rzReader.GetString(9)
        End If

        ' The remaining columns are read without a null check. Any exception they raise ends the
        ' loop and is reported through the Catch block, which discards the partly filled
        ' collection from the result.
        Dim rzJob As New ScheduledJob(rzReader.GetString(0), rzReader.GetString(1), rstrDescription, rzReader.GetValue(3), New CimeraDateTime(rstrLastRun), New CimeraDateTime(rzReader.GetString(5)), rzReader.GetString(6), rzReader.GetValue(7), New Strings(rstrSuccessNotifyees), New Strings(rstrFailureNotifyees), New Calendar(New XMLSerializedObject(rzReader.GetString(10))), rzReader.GetValue(11))
        rzJobs.Add(rzJob)
      End While

      Return ErrorInfo.cintNoError
    Catch rzException As Exception
      Return rzErr.AddError(CIS001(rzException))
    Finally
      ' Closing in Finally releases the reader on success, on an early Return and on an exception
      ' alike. The null check covers a query that failed before assigning a reader.
      If (rzReader IsNot Nothing) Then
        If rzReader.IsClosed = False Then
          rzReader.Close()
        End If
      End If
    End Try
  End Function

  ''' <summary>
  ''' Fetches a single job by its ID. The ID is embedded in the SQL with each single quote doubled,
  ''' so an ID such as A'B becomes 'A''B'.
  ''' </summary>
  Public Shared Function GetJob(ByRef rzDBAccessor As DBAccessor, ByVal rstrJOBID As String, ByRef rzScheduledJob As ScheduledJob, ByRef rzErr As ErrorInfo) As Integer
    Dim rtn As Integer
    Dim rstrSQL As String
    Dim rstrDescription As String
    Dim rstrLastRun As String
    Dim rstrSuccessNotifyees As String
    Dim rstrFailureNotifyees As String
    Dim rzReader As IDataReader = Nothing

    Try
      rstrSQL = "SELECT JOBID,JOBName,JOBDesc,JOBStatus,JOBLastRun,JOBNextRunDue,JobItem,JOBHighestRC,JOBSuccessNotifyees,JOBFailureNotifyees,JOBCalendar,JOBUpdateLevel FROM " & rzDBAccessor.GetTableRef("JOB") & " WHERE JOBID='" & Replace(rstrJOBID, "'", "''") & "'"

      rtn = rzDBAccessor.ExecuteQuery(rstrSQL, rzReader, False, "ScheduleControl::GetJob", rzErr)
      If rtn > Constants.cintCimeraSystemMaxErrorLevel Then
        Return rtn
      End If

      ' Only the first matching row is read. The row-to-object mapping matches GetAllJobs, so a
      ' column change must be made in both places.
      If rzReader.Read() = True Then
        rstrDescription = ""
        If rzReader.IsDBNull(2) = False Then
          rstrDescription = rzReader.GetString(2)
        End If

        rstrLastRun = ""
        If rzReader.IsDBNull(4) = False Then
          rstrLastRun = rzReader.GetString(4)
        End If

        rstrSuccessNotifyees = ""
        If rzReader.IsDBNull(8) = False Then
          rstrSuccessNotifyees = rzReader.GetString(8)
        End If

        rstrFailureNotifyees = ""
        If rzReader.IsDBNull(9) = False Then
          rstrFailureNotifyees = rzReader.GetString(9)
        End If

        rzScheduledJob = New ScheduledJob(rzReader.GetString(0), rzReader.GetString(1), rstrDescription, rzReader.GetValue(3), New CimeraDateTime(rstrLastRun), New CimeraDateTime(rzReader.GetString(5)), rzReader.GetString(6), rzReader.GetValue(7), New Strings(rstrSuccessNotifyees), New Strings(rstrFailureNotifyees), New Calendar(New XMLSerializedObject(rzReader.GetString(10))), rzReader.GetValue(11))

      Else
        ' A missing job is an error (CIS003, reported with the ID and database info), not an empty
        ' result. rzScheduledJob is left unchanged.
        Return rzErr.AddError(CIS003(rstrJOBID, rzDBAccessor.DbInfo))
      End If

      Return ErrorInfo.cintNoError
    Catch rzException As Exception
      Return rzErr.AddError(CIS001(rzException))
    Finally
      If (rzReader IsNot Nothing) Then
        If rzReader.IsClosed = False Then
          rzReader.Close()
        End If
      End If
    End Try
  End Function

  ''' <summary>
  ''' Delegates the state change to a DBRequest. Any status not above the failure threshold is
  ''' collapsed to cintNoError, so lower warning codes are not passed back.
  ''' </summary>
  Public Shared Function DisableJob(ByRef rzDBAccessor As DBAccessor, ByVal rstrJobID As String, ByRef rzErr As ErrorInfo) As Integer
    Dim rtn As Integer

    Try
      Dim rzRequest As DBRequest = New DBRequest_DISABLE_JOB(rzDBAccessor.DbInfo, rstrJobID)

      rtn = rzDBAccessor.ExecuteRequest(rzRequest, False, "", rzErr)
      If rtn > Constants.cintCimeraSystemMaxErrorLevel Then
        Return rtn
      Else
        Return ErrorInfo.cintNoError
      End If

    Catch rzException As Exception
      Return rzErr.AddError(CIS001(rzException))
    End Try
  End Function

  ''' <summary>
  ''' Writes both run dates for one job in a single request. The scheduler uses this path, via
  ''' ReScheduleJob, after a run.
  ''' </summary>
  Public Shared Function SetRunDates(ByVal rzDBAccessor As DBAccessor, ByVal rstrJobID As String, ByVal rzLastRun As CimeraDateTime, ByVal rzNextRun As CimeraDateTime, ByRef rzErr As ErrorInfo) As Integer
    Dim rtn As Integer

    Try
      Dim rzRequest As DBRequest = New DBRequest_RESCHEDULE_JOB(rzDBAccessor.DbInfo, rstrJobID, rzLastRun, rzNextRun)

      rtn = rzDBAccessor.ExecuteRequest(rzRequest, False, "", rzErr)
      If rtn > Constants.cintCimeraSystemMaxErrorLevel Then
        Return rtn
      Else
        Return ErrorInfo.cintNoError
      End If

    Catch rzException As Exception
      Return rzErr.AddError(CIS001(rzException))
    End Try
  End Function

  Public Shared Function CreateScheduledJob(ByRef rzUserCreds As UserCredentials, ByRef rzCache As Cache, ByRef rzRAM As ResourceAccessManager, ByRef rzDBAccessor As DBAccessor, ByRef rzActivity As Activity, ByRef rzNewJob As ScheduledJob, ByRef rzErr As ErrorInfo) As Integer
    Dim rtn As Integer

    Try
      ' Permission is checked before any validation or database work, so a non-administrator gets
      ' CIS091 and nothing else.
      If rzRAM.GetUser(rzUserCreds.UserObjectID).IsAdministrator = False Then Return rzErr.AddError(CIS091(rzUserCreds.Userid))

      rtn = Validate(rzNewJob, rzErr)
      If rtn > cintCimeraSystemMaxErrorLevel Then Return rtn

      rtn = CheckUniqueName(rzDBAccessor, rzNewJob.Name, rzErr)
      If rtn > cintCimeraSystemMaxErrorLevel Then Return rtn

      Dim lngNextAvailableJobNum As Integer
      ' The numeric part of the new ID comes from NAKControl. A returned number of 42 yields the
      ' ID JOB:42.
      rtn = NAKControl.GetNextAvailableNumber("JOB", rzDBAccessor, lngNextAvailableJobNum, rzErr)
      If rtn > cintCimeraSystemMaxErrorLevel Then Return rtn
      Dim rstrJobID As String = "JOB:" & lngNextAvailableJobNum

      'create parmcollection for INSERT request
      Dim rzParmList As New DBRequestParmList
      ' Parameter names mirror the columns read back by GetAllJobs and GetJob. The calendar is
      ' stored as serialized XML text, which the readers turn back into a Calendar through
      ' XMLSerializedObject.
      rzParmList.Add("JOBID", DbType.AnsiString, rstrJobID)
      rzParmList.Add("JOBName", DbType.String, rzNewJob.Name)
      rzParmList.Add("JOBDesc", DbType.String, rzNewJob.Description)
      rzParmList.Add("JOBStatus", DbType.Int32, CInt(rzNewJob.Status))
      rzParmList.Add("JOBLastRun", DbType.AnsiString, rzNewJob.LastRun.ToString())
      rzParmList.Add("JOBNextRunDue", DbType.AnsiString, rzNewJob.NextRunDue.ToString())
      rzParmList.Add("JobItem", DbType.AnsiString, rzNewJob.ItemToRun)
      rzParmList.Add("JOBHighestRC", DbType.Int32, rzNewJob.HighestRC)
      rzParmList.Add("JOBSuccessNotifyees", DbType.String, rzNewJob.SuccessNotifyees.ToString())
      rzParmList.Add("JOBFailureNotifyees", DbType.String, rzNewJob.FailureNotifyees.ToString())
      rzParmList.Add("JOBCalendar", DbType.String, rzNewJob.Calendar.XMLSerializeObject(New CimeraXMLSerializer()).OuterXml)
      rzParmList.Add("JOBUpdateLevel", DbType.Int32, rzNewJob.UpdateLevel)

      rtn = rzDBAccessor.ExecuteINSERT("JOB", rzParmList, False, "", rzErr)
      If rtn > cintCimeraSystemMaxErrorLevel Then Return rtn

      ' Add it to the Audit History
      Dim rzAction As New Action(rzActivity.ID, New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString(), Action.ActionType.SCHEDULED_JOB_CREATE, rstrJobID, rzNewJob.ToString(), "", "", "", "", rzNewJob.GetAuditDetailsForCreate())
      ' The audit entry, primary object and ObjectID are set only after the INSERT succeeds. A
      ' failed insert therefore leaves rzNewJob without an ID and the Activity untouched.
      rzActivity.Actions.Add(rzAction)
      rzActivity.SetPrimaryObject(rstrJobID, rzNewJob.ToString())
      rzNewJob.SetObjectID(rstrJobID)

      Return ErrorInfo.cintNoError
    Catch rzException As Exception
      Return rzErr.AddError(CIS001(rzException))
    End Try
  End Function

  Public Shared Function UpdateScheduledJob(ByRef rzUserCreds As UserCredentials, ByRef rzCache As Cache, ByRef rzRAM As ResourceAccessManager, ByRef rzDBAccessor As DBAccessor, ByRef rzActivity As Activity, ByRef rzOriginalJob As ScheduledJob, ByRef rzUpdatedJob As ScheduledJob, ByRef rzErr As ErrorInfo) As Integer
    Dim rtn As Integer

    Try
      If rzRAM.GetUser(rzUserCreds.UserObjectID).IsAdministrator = False Then Return rzErr.AddError(CIS091(rzUserCreds.Userid))

      ' Check to see if the person making the change is working from an out of date copy of the data
      If rzUpdatedJob.UpdateLevel <> rzOriginalJob.UpdateLevel Then Return rzErr.AddError(CIS216())

      ' An update with no differences from the original is refused with CIS099 rather than
      ' written.
      If rzUpdatedJob.IsChanged(rzOriginalJob) = False Then Return rzErr.AddError(CIS099())

      rtn = Validate(rzUpdatedJob, rzErr)
      If rtn > cintCimeraSystemMaxErrorLevel Then Return rtn

      'If this is a rename then check whether the new name is unique
      If rzUpdatedJob.Name <> rzOriginalJob.Name Then
        rtn = CheckUniqueName(rzDBAccessor, rzUpdatedJob.Name, rzErr)
        If rtn > cintCimeraSystemMaxErrorLevel Then Return rtn
      End If

      ' The level is raised on the caller's object before the request runs, so the written row
      ' carries the new level. The object keeps that increment even if the request then fails.
      rzUpdatedJob.UpdateLevel += 1

      Dim rzRequest As DBRequest = New DBRequest_UPDATE_JOB(rzDBAccessor.DbInfo, rzOriginalJob.ObjectID, rzUpdatedJob)

      rtn = rzDBAccessor.ExecuteRequest(rzRequest, False, "", rzErr)
      If rtn > cintCimeraSystemMaxErrorLevel Then Return rtn

      ' Add it to the Audit History
      Dim rzAction As New Action(rzActivity.ID, New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString(), Action.ActionType.SCHEDULED_JOB_UPDATE, rzUpdatedJob.ObjectID, rzUpdatedJob.ToString(), "", "", "", "", rzUpdatedJob.GetAuditDetailsForUpdate(rzOriginalJob))
      rzActivity.Actions.Add(rzAction)

      Return ErrorInfo.cintNoError
    Catch rzException As Exception
      Return rzErr.AddError(CIS001(rzException))
    End Try
  End Function

  Public Shared Function DeleteScheduledJob(ByRef rzUserCreds As UserCredentials, ByRef rzCache As Cache, ByRef rzRAM As ResourceAccessManager, ByRef rzDBAccessor As DBAccessor, ByRef rzActivity As Activity, ByRef rzJobToDelete As ScheduledJob, ByRef rzErr As ErrorInfo) As Integer
    Dim rtn As Integer

    Try
      If rzRAM.GetUser(rzUserCreds.UserObjectID).IsAdministrator = False Then Return rzErr.AddError(CIS091(rzUserCreds.Userid))

      ' Only the ObjectID drives the delete. The rest of rzJobToDelete is used solely to describe
      ' the job in the audit entry.
      Dim rzRequest As DBRequest = New DBRequest_DELETE_JOB(rzDBAccessor.DbInfo, rzJobToDelete.ObjectID)

      rtn = rzDBAccessor.ExecuteRequest(rzRequest, False, "", rzErr)
      If rtn > cintCimeraSystemMaxErrorLevel Then Return rtn

      ' Add it to the Audit History
      Dim rzAction As New Action(rzActivity.ID, New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.Local).ToString(), Action.ActionType.SCHEDULED_JOB_DELETE, rzJobToDelete.ObjectID, rzJobToDelete.ToString(), "", "", "", "", rzJobToDelete.GetAuditDetailsForDelete())
      rzActivity.Actions.Add(rzAction)

      Return ErrorInfo.cintNoError
    Catch rzException As Exception
      Return rzErr.AddError(CIS001(rzException))
    End Try
  End Function

  ''' <summary>
  ''' All three checks run, so several CIS281 errors can be added in one call, and the return holds
  ''' the code from the last failing check. When nothing fails, the function returns the Integer
  ''' default of 0.
  ''' </summary>
  Private Shared Function Validate(ByRef rzJob As ScheduledJob, ByRef rzErr As ErrorInfo) As Integer

    ' A name of 50 characters passes, while 51 characters or an empty name fails. Description
    ' allows up to 255 characters.
    If rzJob.Name = "" OrElse rzJob.Name.Length > 50 Then Validate = rzErr.AddError(CIS281("Name", "Either not supplied or greater than 50 characters"))
    If rzJob.Description.Length > 255 Then Validate = rzErr.AddError(CIS281("Description", "Exceeds maximum length of 255 characters"))
    If rzJob.ItemToRun = "" Then Validate = rzErr.AddError(CIS281("Item To Run", "Not supplied"))

  End Function

  Private Shared Function CheckUniqueName(ByVal rzDBAccessor As DBAccessor, ByRef rstrName As String, ByRef rzErr As ErrorInfo) As Integer
    Dim rtn As Integer
    Dim rzReader As IDataReader = Nothing

    Try
      Dim rzRequest As New DBRequest_SELECT_JOB_ByName(rzDBAccessor.DbInfo, rstrName)
      rtn = rzDBAccessor.ExecuteQueryRequest(rzRequest, rzReader, False, "", rzErr)
      If rtn > cintCimeraSystemMaxErrorLevel Then Return rtn

      ' Any row returned for the name means it is taken, and the result is CIS215. The comparison
      ' rules, such as case handling, are left to DBRequest_SELECT_JOB_ByName.
      If rzReader.Read() = True Then
        Return rzErr.AddError(CIS215(rstrName))
      End If

      Return ErrorInfo.cintNoError
    Catch rzException As Exception
      Return rzErr.AddError(CIS001(rzException))
    Finally
      If (rzReader IsNot Nothing) Then
        If rzReader.IsClosed = False Then
          rzReader.Close()
        End If
      End If
    End Try
  End Function

  ''' <summary>
  ''' The name SchedulerNEW uses for SetRunDates.
  ''' </summary>
  Public Shared Function ReScheduleJob(ByVal rzDBAccessor As DBAccessor, ByVal rstrJobID As String, ByVal rzLastRun As CimeraDateTime, ByVal rzNextRun As CimeraDateTime, ByRef rzErr As ErrorInfo) As Integer
    ' Passes every argument through unchanged, so its status codes and errors are exactly those of
    ' SetRunDates.
    Return SetRunDates(rzDBAccessor, rstrJobID, rzLastRun, rzNextRun, rzErr)
  End Function

End Class
