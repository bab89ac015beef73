' Builds an UPDATE that sets the JOBStatus of one JOB row, chosen by JOBID, to a fixed disabled
' status. No other column of the row changes.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_DISABLE_JOB
	Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrJOBID As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "UPDATE " & rzDbInfo.GetTableRef("JOB") & " SET JOBStatus=" & rzDbInfo.GetParmRef("JOBStatus") & " WHERE JOBID=" & rzDbInfo.GetParmRef("JOBID")

		' The status is always the DisabledAfterFailure member of ScheduledJob.JobStatus, passed
		' as its integer value.
		Me.AddParm("JOBStatus", DbType.Byte, CInt(ScheduledJob.JobStatus.DisabledAfterFailure))
		Me.AddParm("JOBID", DbType.AnsiString, rstrJOBID)
	End Sub
End Class
