' Builds a query returning the EXTID of any EXT row whose EXTName equals the given name.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_CHECK_EXT_UNIQUE
	Inherits DBRequest

	Sub New(ByVal rzDbInfo As DbInfo, rstrEXTName As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "SELECT EXTID FROM " & rzDbInfo.GetTableRef("EXT") & " WHERE EXTName=" & rzDbInfo.GetParmRef("EXTName")

		Me.AddParm("EXTName", DbType.String, rstrEXTName)
	End Sub

End Class
