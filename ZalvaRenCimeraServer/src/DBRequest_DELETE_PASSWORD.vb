' Builds a DELETE that removes every PSW row whose PSWUSRID equals the given user object id.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_DELETE_PASSWORD
	Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, rstrUserObjID As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "DELETE FROM " & rzDbInfo.GetTableRef("PSW") & " WHERE PSWUSRID=" & rzDbInfo.GetParmRef("PSWUSRID")

		Me.AddParm("PSWUSRID", DbType.AnsiString, rstrUserObjID)

	End Sub

End Class
