''' <summary>
''' Plain serializable holder for scheduler settings, kept as public fields with no logic.
''' </summary>
<Serializable()>
Public Class SchedulerConfiguration
    Public Userid As String
    Public SleepPeriodMs As Integer
    Public LogFilePath As String
    Public DBBusyRetryCount As Integer
    Public EmailAddressNotifyOnError As String
    Public MaxConcurrentJobs As Integer
End Class
