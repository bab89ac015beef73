' Builds a query returning the CIID of any CI row whose CIUID equals the given value, so the
' caller can judge uniqueness by whether any row comes back.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_CHECK_CIUID_UNIQUE
	Inherits DBRequest

	Sub New(ByVal rzDbInfo As DbInfo, rstrCIUID As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "SELECT CIID FROM " & rzDbInfo.GetTableRef("CI") & " WHERE CIUID=" & rzDbInfo.GetParmRef("CIUID")

		Me.AddParm("CIUID", DbType.AnsiString, rstrCIUID)

	End Sub

End Class
