' Serializable holder of the settings in its four public fields, with no logic or checks.
Option Strict On
Option Explicit On

<Serializable()>
Public Class IndexingServerConfiguration

    Public UpdateServerPollPeriodSec As Integer
    Public UpdateServerAddress As String
    Public UpdateServerPort As Integer
    Public UpdateServerUri As String

End Class
