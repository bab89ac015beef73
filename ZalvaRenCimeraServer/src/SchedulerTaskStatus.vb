''' <summary>
''' Lists scheduler task stages in declared order, valued 0 (Preparing) through 4 (Complete).
''' </summary>
Public Enum SchedulerTaskStatus
  Preparing
  Running
  Finished
  NotificationsSent
  Complete
End Enum
