' Builds a DELETE that removes every MTD row whose MTDObjID equals the given object id. It deletes
' only; it does not archive.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_DELETE_MTD
    Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrMTDObjID As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "DELETE FROM " & rzDbInfo.GetTableRef("MTD") & " WHERE MTDObjID=" & rzDbInfo.GetParmRef("MTDObjID")

		Me.AddParm("MTDObjID", DbType.AnsiString, rstrMTDObjID)
	End Sub
End Class
