Imports ZalvaRen.Cimera.Common.CimeraDateTime.TimeZoneMode

Public Module DateTimeExtensions
 <Runtime.CompilerServices.Extension()> _
 Public Function LocalTimeToCimeraDateTime(this As DateTime) As CimeraDateTime
   ' The eLocal mode marks the wrapped value as local time.
   Return New CimeraDateTime(this, eLocal)
 End Function
 <Runtime.CompilerServices.Extension()> _
 Public Function UtcToCimeraDateTime(this As DateTime) As CimeraDateTime
   ' Uses eUTC instead, so pass a value that already holds UTC time.
   Return New CimeraDateTime(this, eUTC)
 End Function
End Module
