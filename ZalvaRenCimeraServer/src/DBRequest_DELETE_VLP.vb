' Builds a DELETE that removes every VLP row whose VLPVLKID equals the given id. That may be zero
' or several rows.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_DELETE_VLP
	Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrVLPVLKID As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "DELETE FROM " & rzDbInfo.GetTableRef("VLP") & " WHERE VLPVLKID=" & rzDbInfo.GetParmRef("VLPVLKID")

		Me.AddParm("VLPVLKID", DbType.AnsiString, rstrVLPVLKID)
	End Sub
End Class
