''' <summary>
''' ExitMessage: the message an exit leaves in its args for the server, which reports it as
''' CIS185 when the exit returns a non-zero code. Text must not be Nothing (CIS185 trims it).
''' </summary>
Public Class ExitMessage

    Public Property Text As String = ""
    Public Property Diagnostics As String = ""

End Class
