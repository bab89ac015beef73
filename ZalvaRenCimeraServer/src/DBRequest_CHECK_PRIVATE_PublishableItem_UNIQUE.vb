' Builds a query for other PUB rows that have the same name, the same owner and the same category
' as the given item. The item's own PUBID is excluded, so checking an item against its stored row
' finds no clash with itself.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_CHECK_PRIVATE_PublishableItem_UNIQUE
	Inherits DBRequest

	Sub New(ByVal rzDbInfo As DbInfo, rstrPUBID As String, rstrPUBOwner As String, rstrPUBName As String, rstrPUBCategory As String)
		MyBase.New(rzDbInfo)

		' PUBName comes before PUBOwner here, although the constructor takes the owner first. The
		' AddParm calls below follow this SQL order.
		Me.Sql = "SELECT PUBID FROM " & rzDbInfo.GetTableRef("PUB") & " WHERE PUBID<>" & rzDbInfo.GetParmRef("PUBID") & " AND PUBName=" & rzDbInfo.GetParmRef("PUBName") & " AND PUBOwner=" & rzDbInfo.GetParmRef("PUBOwner")

		Me.AddParm("PUBID", DbType.AnsiString, rstrPUBID)
		Me.AddParm("PUBName", DbType.AnsiString, rstrPUBName)
		Me.AddParm("PUBOwner", DbType.AnsiString, rstrPUBOwner)

		' Empty category means IS NULL, because an equality test against NULL never matches.
		If rstrPUBCategory = "" Then
			Me.Sql = Me.Sql & " AND PUBCategory IS NULL"
		Else
			Me.Sql = Me.Sql & " AND PUBCategory=" & rzDbInfo.GetParmRef("PUBCategory")
			Me.AddParm("PUBCategory", DbType.AnsiString, rstrPUBCategory)
		End If
	End Sub
End Class
