''' <summary>
''' Configuration data to be used/set by the MessagingManager
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class MessagingConfiguration
  ''' <summary>
  ''' These are plain public fields with no checks, so whatever reads them must validate the
  ''' values.
  ''' </summary>
  Public SMTPServer As String
  Public SMTPServerUser As String
  Public SMTPServerPassword As String
  Public EmailAddress As String

  Public LogFilePath As String
  Public SleepPeriodMs As Integer
  Public RetryPeriodMs As Integer
  Public MaxFailures As Integer
End Class
