' Builds one UPDATE that rewrites ten columns of a JOB row from a ScheduledJob object. The row is
' chosen by the separate JOBID argument, not by any value read from the job object. JOBLastRun is
' not among the columns, so only DBRequest_RESCHEDULE_JOB changes it.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_UPDATE_JOB
    Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrJOBID As String, ByVal rzUpdatedJob As ScheduledJob)
		MyBase.New(rzDbInfo)

		Me.Sql = "UPDATE " & rzDbInfo.GetTableRef("JOB") & " SET JOBName=" & rzDbInfo.GetParmRef("JOBName") & ",JOBDesc=" & rzDbInfo.GetParmRef("JOBDesc") & ",JOBStatus=" & rzDbInfo.GetParmRef("JOBStatus") & ",JOBNextRunDue=" & rzDbInfo.GetParmRef("JOBNextRunDue") & ",JobItem=" & rzDbInfo.GetParmRef("JobItem") & ",JOBHighestRC=" & rzDbInfo.GetParmRef("JOBHighestRC") & ",JOBSuccessNotifyees=" & rzDbInfo.GetParmRef("JOBSuccessNotifyees") & ",JOBFailureNotifyees=" & rzDbInfo.GetParmRef("JOBFailureNotifyees") & ",JOBCalendar=" & rzDbInfo.GetParmRef("JOBCalendar") & ",JOBUpdateLevel=" & rzDbInfo.GetParmRef("JOBUpdateLevel") & " WHERE JOBID=" & rzDbInfo.GetParmRef("JOBID")
        Me.AddParm("JOBName", DbType.String, rzUpdatedJob.Name)
		Me.AddParm("JOBDesc", DbType.String, rzUpdatedJob.Description)
		Me.AddParm("JOBStatus", DbType.Int32, CInt(rzUpdatedJob.Status))
		' Next-run time is stored as CimeraDateTime text in the same form DBRequest_RESCHEDULE_JOB
		' writes, so both requests stay comparable.
		Me.AddParm("JOBNextRunDue", DbType.AnsiString, rzUpdatedJob.NextRunDue.ToString())
		Me.AddParm("JobItem", DbType.AnsiString, rzUpdatedJob.ItemToRun)
		Me.AddParm("JOBHighestRC", DbType.Int32, rzUpdatedJob.HighestRC)
		' Each notifyee list is stored as the text returned by its ToString, in a String column.
		Me.AddParm("JOBSuccessNotifyees", DbType.String, rzUpdatedJob.SuccessNotifyees.ToString())
		Me.AddParm("JOBFailureNotifyees", DbType.String, rzUpdatedJob.FailureNotifyees.ToString())
		' The calendar is stored as serialized XML text.
		Me.AddParm("JOBCalendar", DbType.String, rzUpdatedJob.Calendar.XMLSerializeObject(New CimeraXMLSerializer()).OuterXml)
		Me.AddParm("JOBUpdateLevel", DbType.Int32, rzUpdatedJob.UpdateLevel)
		' JOBID is added last because its reference is last in the SQL. Any new column must keep
		' the AddParm calls in the same order as the references, or parameters bound by position
		' get the wrong values.
		Me.AddParm("JOBID", DbType.AnsiString, rstrJOBID)
	End Sub
End Class
