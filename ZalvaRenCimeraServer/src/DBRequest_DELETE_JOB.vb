' Builds a DELETE that removes the JOB row whose JOBID equals the given id. If no row matches,
' nothing is deleted.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_DELETE_JOB
	Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrJOBID As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "DELETE FROM " & rzDbInfo.GetTableRef("JOB") & " WHERE JOBID=" & rzDbInfo.GetParmRef("JOBID")

		Me.AddParm("JOBID", DbType.AnsiString, rstrJOBID)
	End Sub
End Class
