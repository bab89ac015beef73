' Builds a DELETE that removes the PUB row with the given PUBID. It leaves the PUG rows that refer
' to that item in place.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_DELETE_PublishableItem
	Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrPUBID As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "DELETE FROM " & rzDbInfo.GetTableRef("PUB") & " WHERE PUBID=" & rzDbInfo.GetParmRef("PUBID")

		Me.AddParm("PUBID", DbType.AnsiString, rstrPUBID)
	End Sub
End Class
