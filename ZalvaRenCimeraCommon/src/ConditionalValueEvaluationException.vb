''' <summary>
''' An exception whose message names the field and the conditional value whose evaluation failed,
''' then adds the underlying exception text, one part per line.
''' </summary>
Public Class ConditionalValueEvaluationException
  Inherits Exception

  Public Sub New(rstrConditionalValue As String, rstrFieldId As String, rstrExceptionText As String)
    MyBase.New("Exception evaluating Condition Value for a field. Contact your Cimera administrator." & vbCrLf _
               & "Field ID: " & rstrFieldId & vbCrLf _
               & "Conditional Value being evaluated: " & rstrConditionalValue & vbCrLf _
               & "Exception: " & vbCrLf & rstrExceptionText & vbCrLf & vbCrLf)
  End Sub

End Class
