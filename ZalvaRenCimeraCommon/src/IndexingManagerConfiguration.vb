' Serializable holder of settings in plain public fields with no logic of its own, so nothing
' checks the values and any field left unset keeps its language default (Nothing, 0 or False).
Option Strict On
Option Explicit On


<Serializable()>
Public Class IndexingManagerConfiguration

    Public TextExtensions As Strings
    Public TextExtensionToString As String
    Public SleepPeriodMs As Integer
    Public OptimizePeriodMins As Integer
    Public ItemBatchCount As Integer
    Public LogActions As Boolean
    Public LogFilePath As String
    Public EmailLogFilePath As String
    Public StopWordList As String
    Public MaximumFileChars As Integer
    Public SMTPServer As String
    Public SMTPServerUser As String
    Public SMTPServerPassword As String
    Public EmailAddressFrom As String
    Public EmailAddressNotifyOnError As String
    Public EmailAddressNotifyOnWarning As String
    Public EmailAddressNotifyOnInformation As String

End Class
