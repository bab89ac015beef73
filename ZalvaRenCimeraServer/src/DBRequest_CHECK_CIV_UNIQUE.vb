' Builds a query returning CIVCIID for any CIV row that matches both the given CI id and the given
' version name. A row comes back only when that version name is already recorded for that CI, so
' an empty result means the pair is unused.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_CHECK_CIV_UNIQUE
	Inherits DBRequest

	Sub New(ByVal rzDbInfo As DbInfo, rstrCIVCIID As String, rstrCIVersionName As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "SELECT CIVCIID FROM " & rzDbInfo.GetTableRef("CIV") & " WHERE CIVCIID=" & rzDbInfo.GetParmRef("CIVCIID") & " AND CIVersionName=" & rzDbInfo.GetParmRef("CIVersionName")

		Me.AddParm("CIVCIID", DbType.AnsiString, rstrCIVCIID)
		Me.AddParm("CIVersionName", DbType.String, rstrCIVersionName)

	End Sub

End Class
