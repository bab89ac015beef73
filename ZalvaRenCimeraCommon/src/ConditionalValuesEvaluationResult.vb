''' <summary>
''' Returned from the ConditionalValues.Evaluate function
''' </summary>
''' <remarks></remarks>
Public Class ConditionalValuesEvaluationResult
    ''' <summary>
    ''' These defaults describe the no-match result: no rule matched, and the value and message are
    ''' empty.
    ''' </summary>
    Public MatchingRule As Boolean = False
    Public EvaluatedValue As String = ""
    Public Message As String = ""

End Class
