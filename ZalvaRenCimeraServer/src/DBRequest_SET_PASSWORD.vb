' Builds an UPDATE that writes the password's SecurelyEncoded value into PSWPassword for the PSW
' row keyed by its UserObjectID. It changes an existing row only; if no row matches, no row is
' added.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_SET_PASSWORD
    Inherits DBRequest

	Sub New(ByVal rzDbInfo As DbInfo, ByVal rzPassword As Password)
		MyBase.New(rzDbInfo)

		Me.Sql = "UPDATE " & rzDbInfo.GetTableRef("PSW") & " SET PSWPassword=" & rzDbInfo.GetParmRef("PSWPassword") & " WHERE PSWUSRID=" & rzDbInfo.GetParmRef("PSWUSRID")

		Me.AddParm("PSWPassword", DbType.AnsiString, rzPassword.SecurelyEncoded)
		Me.AddParm("PSWUSRID", DbType.AnsiString, rzPassword.UserObjectID)

	End Sub

End Class
