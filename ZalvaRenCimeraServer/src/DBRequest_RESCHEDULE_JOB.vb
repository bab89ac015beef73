' Builds an UPDATE that sets JOBLastRun and JOBNextRunDue on the JOB row with the given JOBID. All
' other columns are left unchanged.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_RESCHEDULE_JOB
	Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrJOBID As String, ByVal rzJOBLastRun As CimeraDateTime, ByVal rzJOBNextRunDue As CimeraDateTime)
		MyBase.New(rzDbInfo)

		Me.Sql = "UPDATE " & rzDbInfo.GetTableRef("JOB") & " SET JOBLastRun=" & rzDbInfo.GetParmRef("JOBLastRun") & ",JOBNextRunDue=" & rzDbInfo.GetParmRef("JOBNextRunDue") & " WHERE JOBID=" & rzDbInfo.GetParmRef("JOBID")

		' Both times are stored as the text from CimeraDateTime.ToString and bound as AnsiString,
		' not as database date values. This is the same text form DBRequest_UPDATE_JOB uses for
		' JOBNextRunDue.
		Me.AddParm("JOBLastRun", DbType.AnsiString, rzJOBLastRun.ToString())
		Me.AddParm("JOBNextRunDue", DbType.AnsiString, rzJOBNextRunDue.ToString())
		Me.AddParm("JOBID", DbType.AnsiString, rstrJOBID)
	End Sub
End Class
