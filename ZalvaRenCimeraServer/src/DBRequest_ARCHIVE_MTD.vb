Imports ZalvaRen.Cimera.Common

''' <summary>
''' Copies an object's current metadata into MTX before it is changed or removed.
''' </summary>
Public Class DBRequest_ARCHIVE_MTD
	Inherits DBRequest

	Public Sub New(ByVal rzDbInfo As DbInfo, ByVal rstrMTDObjID As String)
		MyBase.New(rzDbInfo)

		' The timestamp is fixed when the request is built, not when it runs. The parameter
		' reference appears twice; ODBC binds by position, so it gets the value once per reference.
		Me.Sql = "INSERT INTO " & rzDbInfo.GetTableRef("MTX") & " (MTXTimeStamp,MTXObjID,MTXData) " & " SELECT '" & (New CimeraDateTime(Now)).ToString() & "'," & rzDbInfo.GetParmRef("MTDObjID") & ",MTDData FROM " & rzDbInfo.GetTableRef("MTD") & " WHERE MTDObjID=" & rzDbInfo.GetParmRef("MTDObjID")

		Me.AddParm("MTDObjID", DbType.AnsiString, rstrMTDObjID)
		If rzDbInfo.ConnectionType = DbInfo.DBConnectionType.ODBC Then Me.AddParm("MTDObjID", DbType.AnsiString, rstrMTDObjID)
	End Sub
End Class
