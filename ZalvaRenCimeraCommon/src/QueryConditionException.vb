''' <summary>
''' Exception that carries only a message supplied by the caller; there is no parameterless
''' constructor.
''' </summary>
Public Class QueryConditionException
    Inherits Exception
    Public Sub New(ByVal rMsg As String)
        MyBase.New(rMsg)
    End Sub
End Class
