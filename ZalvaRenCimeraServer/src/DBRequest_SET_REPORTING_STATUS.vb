' Builds an UPDATE of SYS that sets the last queue id, the last-updated time and the cache level.
' It has no WHERE clause, so every SYS row is changed, while SYSStatus and SYSDBSchema keep their
' values.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_SET_REPORTING_STATUS
	Inherits DBRequest

	Sub New(ByVal rzDbInfo As DbInfo, rintLastQueueId As Integer, rdteLastUpdated As Date, ByVal rintCacheLevel As Integer)
		MyBase.New(rzDbInfo)

		Me.Sql = "UPDATE " & rzDbInfo.GetTableRef("SYS") & " SET SYSLastQueueId=" & rzDbInfo.GetParmRef("SYSLastQueueId") & ",SYSLastUpdated=" & rzDbInfo.GetParmRef("SYSLastUpdated") & ",SYSCacheLevel=" & rzDbInfo.GetParmRef("SYSCacheLevel")

		Me.AddParm("SYSLastQueueId", DbType.Int32, rintLastQueueId)
		Me.AddParm("SYSLastUpdated", DbType.DateTime, rdteLastUpdated)
		Me.AddParm("SYSCacheLevel", DbType.Int32, rintCacheLevel)
	End Sub

End Class
