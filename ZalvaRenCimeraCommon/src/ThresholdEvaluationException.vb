' Declares an exception that carries only a caller-supplied message.
#Region " Exceptions"

Public Class ThresholdEvaluationException
  Inherits Exception

  Public Sub New(ByVal rstrExceptionText As String)
    MyBase.New(rstrExceptionText)
  End Sub

End Class

#End Region
