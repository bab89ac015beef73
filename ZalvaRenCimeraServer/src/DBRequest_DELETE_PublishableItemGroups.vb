' Builds a DELETE that removes every PUG row whose PUGPUBID equals the given id. That may be zero,
' one or many rows.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_DELETE_PublishableItemGroups
	Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrObjId As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "DELETE FROM " & rzDbInfo.GetTableRef("PUG") & " WHERE PUGPUBID=" & rzDbInfo.GetParmRef("PUGPUBID")

		Me.AddParm("PUGPUBID", DbType.AnsiString, rstrObjId)
	End Sub
End Class
