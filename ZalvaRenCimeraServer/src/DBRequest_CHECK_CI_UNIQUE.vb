' Builds a query returning the CIID of CI rows that match a type, a name, a variant and a serial,
' and optionally a parent. Variant and serial are matched by value when given and by IS NULL when
' empty. Each clause is appended to Sql together with its parameter, so parameters are added in
' the same order as their references in the text.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_CHECK_CI_UNIQUE
	Inherits DBRequest

	Sub New(ByVal rzDbInfo As DbInfo, rstrCIType As String, rstrCIName As String, rstrCIVariant As String, rstrCISerial As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "SELECT CIID FROM " & rzDbInfo.GetTableRef("CI") & " WHERE CIType=" & rzDbInfo.GetParmRef("CIType") & " AND CIName=" & rzDbInfo.GetParmRef("CIName")

		Me.AddParm("CIType", DbType.AnsiString, rstrCIType)
		Me.AddParm("CIName", DbType.String, rstrCIName)

		' In VB a Nothing string also compares equal to "", so both mean "no variant" and give IS
		' NULL, because CIVariant=NULL would match no row. For example, variant "" and serial "X1"
		' give "... AND CIVariant IS NULL AND CISerial=<ref>" with the parameters CIType, CIName
		' and CISerial.
		If rstrCIVariant = "" Then
			Me.Sql = Me.Sql & " AND CIVariant IS NULL"
		Else
			Me.Sql = Me.Sql & " AND CIVariant=" & rzDbInfo.GetParmRef("CIVariant")
			Me.AddParm("CIVariant", DbType.String, rstrCIVariant)
		End If

		If rstrCISerial = "" Then
			Me.Sql = Me.Sql & " AND CISerial IS NULL"
		Else
			Me.Sql = Me.Sql & " AND CISerial=" & rzDbInfo.GetParmRef("CISerial")
			Me.AddParm("CISerial", DbType.String, rstrCISerial)
		End If

	End Sub

	''' <summary>
	''' Runs the four-value constructor first, so the parent clause comes last in both the SQL text
	''' and the parameter list.
	''' </summary>
	Sub New(ByVal rzDbInfo As DbInfo, rstrCIParent As String, rstrCIType As String, rstrCIName As String, rstrCIVariant As String, rstrCISerial As String)
		Me.New(rzDbInfo, rstrCIType, rstrCIName, rstrCIVariant, rstrCISerial)

		' Unlike variant and serial, an empty parent adds no clause at all, so the check then
		' matches rows with any CIParent, including NULL.
		If rstrCIParent <> "" Then
			Me.Sql = Me.Sql & " AND CIParent=" & rzDbInfo.GetParmRef("CIParent")
			Me.AddParm("CIParent", DbType.String, rstrCIParent)
		End If

	End Sub

End Class
