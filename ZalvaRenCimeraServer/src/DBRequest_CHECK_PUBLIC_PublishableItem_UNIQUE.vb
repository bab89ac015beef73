' Builds a query for other PUB rows that have the same name and category as the given item and
' whose PUBOwner starts with "GRP". The item's own PUBID is excluded, and an empty category is
' matched with IS NULL.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_CHECK_PUBLIC_PublishableItem_UNIQUE
	Inherits DBRequest

	Sub New(ByVal rzDbInfo As DbInfo, rstrPUBID As String, rstrPUBName As String, rstrPUBCategory As String)
		MyBase.New(rzDbInfo)

		' The owner test is a fixed LIKE pattern in the SQL text, not a parameter, so no owner
		' value is bound.
		Me.Sql = "SELECT PUBID FROM " & rzDbInfo.GetTableRef("PUB") & " WHERE PUBID<>" & rzDbInfo.GetParmRef("PUBID") & " AND PUBName=" & rzDbInfo.GetParmRef("PUBName") & " AND PUBOwner LIKE 'GRP%'"

		Me.AddParm("PUBID", DbType.AnsiString, rstrPUBID)
		Me.AddParm("PUBName", DbType.AnsiString, rstrPUBName)

		If rstrPUBCategory = "" Then
			Me.Sql = Me.Sql & " AND PUBCategory IS NULL"
		Else
			Me.Sql = Me.Sql & " AND PUBCategory=" & rzDbInfo.GetParmRef("PUBCategory")
			Me.AddParm("PUBCategory", DbType.AnsiString, rstrPUBCategory)
		End If
	End Sub
End Class
