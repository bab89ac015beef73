' Builds an UPDATE that sets SYSStatus on every SYS row, since there is no WHERE clause, to the
' integer value of the given DBStatus member.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_SET_SYSTEM_STATUS
	Inherits DBRequest

	Sub New(ByVal rzDbInfo As DbInfo, ByVal reStatus As CimeraStatus.DBStatus)
		MyBase.New(rzDbInfo)

		Me.Sql = "UPDATE " & rzDbInfo.GetTableRef("SYS") & " SET SYSStatus=" & rzDbInfo.GetParmRef("SYSStatus")

		Me.AddParm("SYSStatus", DbType.Int32, CInt(reStatus))
	End Sub

End Class
