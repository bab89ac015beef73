' Holds settings as public fields in two serializable classes: one for the reporting manager
' (sleep period, database retry count, SQL timeout, log paths, SMTP server and notification
' addresses) and one for polling an update server at an address, port and URI.
Option Explicit On
Option Strict On


<Serializable()>
Public Class ReportingManagerConfiguration

    Public SleepPeriodMs As Integer
    Public DbUnavailableRetryCount As Integer

    Public SqlTimeoutSecs As Integer
    Public LogFilePath As String
    Public EmailLogFilePath As String
    Public SMTPServer As String
    Public SMTPServerUser As String
    Public SMTPServerPassword As String
    Public EmailAddressFrom As String
    Public EmailAddressNotifyOnError As String
    Public EmailAddressNotifyOnWarning As String
    Public EmailAddressNotifyOnInformation As String
End Class

<Serializable()>
Public Class ReportingServerConfiguration

    Public UpdateServerPollPeriodSec As Integer

    Public UpdateServerAddress As String
    Public UpdateServerPort As Integer
    Public UpdateServerUri As String
End Class
