' Builds a DELETE that removes the STA row whose STAID equals the given id. If no row matches,
' nothing is deleted.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_DELETE_STA
	Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrSTAID As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "DELETE FROM " & rzDbInfo.GetTableRef("STA") & " WHERE STAID=" & rzDbInfo.GetParmRef("STAID")

		Me.AddParm("STAID", DbType.AnsiString, rstrSTAID)
	End Sub
End Class
