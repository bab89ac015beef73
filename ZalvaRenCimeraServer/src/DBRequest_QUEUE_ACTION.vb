' Builds a query returning the JOBID of any JOB row whose JOBName equals the given name. Its SQL
' and parameter are the same as in DBRequest_SELECT_JOB_ByName.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_QUEUE_ACTION
	Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrJobName As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "SELECT JOBID FROM " & rzDbInfo.GetTableRef("JOB") & " WHERE JOBName=" & rzDbInfo.GetParmRef("JOBName")

		Me.AddParm("JOBName", DbType.String, rstrJobName)
	End Sub
End Class
