Imports ZalvaRen.Cimera.Common

''' <summary>
''' Writes a NAK row onto itself, so that the row stays locked until the transaction ends.
''' </summary>
Public Class DBRequest_LOCK_NAK
	Inherits DBRequest

	Sub New(ByVal rzDbInfo As DbInfo, rstrKeyName As String)
		MyBase.New(rzDbInfo)

		Me.Sql = "UPDATE " & rzDbInfo.GetTableRef("NAK") & " SET NAKNextNumber=NAKNextNumber WHERE NAKKeyName=" & rzDbInfo.GetParmRef("NAKKeyName")

		Me.AddParm("NAKKeyName", DbType.AnsiString, rstrKeyName)
	End Sub

End Class
