' Builds a query returning the JOBID of any JOB row whose JOBName equals the given name. The name
' is bound as a String parameter.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_SELECT_JOB_ByName
	Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrJobName As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "SELECT JOBID FROM " & rzDbInfo.GetTableRef("JOB") & " WHERE JOBName=" & rzDbInfo.GetParmRef("JOBName")

		Me.AddParm("JOBName", DbType.String, rstrJobName)
	End Sub
End Class
