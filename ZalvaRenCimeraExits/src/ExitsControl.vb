''' <summary>
''' ExitsControl: the return codes of the exit points. QueryServer imports this class for
''' ErrorCodes; a code above EC_FAILURE stops the batch, codes from 1 up to it are recorded
''' and processing goes on (the same level as the server's warning, 4).
''' </summary>
Public Class ExitsControl

    Public Enum ErrorCodes
        EC_FAILURE = 4
    End Enum

End Class
