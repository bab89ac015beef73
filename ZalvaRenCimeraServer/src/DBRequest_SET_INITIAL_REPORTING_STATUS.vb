' Builds an INSERT that adds a row to SYS with the last queue id, the last-updated time, the cache
' level and the schema level. It inserts rather than updates, so unlike
' DBRequest_SET_REPORTING_STATUS it also writes SYSDBSchema.
Imports ZalvaRen.Cimera.Common

Public Class DBRequest_SET_INITIAL_REPORTING_STATUS
	Inherits DBRequest

	Sub New(ByVal rzDbInfo As DbInfo, rintLastQueueId As Integer, rdteLastUpdated As Date, ByVal rintCacheLevel As Integer, ByVal rzSchemaLevel As SchemaLevel)
		MyBase.New(rzDbInfo)

		Me.Sql = "INSERT INTO " & rzDbInfo.GetTableRef("SYS") & " (SYSLastQueueId,SYSLastUpdated,SYSCacheLevel,SYSDBSchema)" & " VALUES (" & rzDbInfo.GetParmRef("SYSLastQueueId") & "," & rzDbInfo.GetParmRef("SYSLastUpdated") & "," & rzDbInfo.GetParmRef("SYSCacheLevel") & "," & rzDbInfo.GetParmRef("SYSDBSchema") & ")"

		Me.AddParm("SYSLastQueueId", DbType.Int32, rintLastQueueId)
		Me.AddParm("SYSLastUpdated", DbType.DateTime, rdteLastUpdated)
		Me.AddParm("SYSCacheLevel", DbType.Int32, rintCacheLevel)
		' The schema level is stored as the text of its ToString, not as a number.
		Me.AddParm("SYSDBSchema", DbType.String, rzSchemaLevel.ToString())
	End Sub

End Class
