' Builds a query reading OBJID, OBJCIType, OBJBucket, OBJStatus, OBJCIObjSpec and OBJCIVObjSpec
' from OBJVIEW for the row whose OBJID equals the given id.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_SELECT_OBJ
	Inherits DBRequest

	Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrOBJID As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "SELECT OBJID,OBJCIType,OBJBucket,OBJStatus,OBJCIObjSpec,OBJCIVObjSpec FROM " & rzDbInfo.GetTableRef("OBJVIEW") & " WHERE OBJID=" & rzDbInfo.GetParmRef("OBJID")

		Me.AddParm("OBJID", DbType.AnsiString, rstrOBJID)
	End Sub

End Class
