''' <summary>
''' Exception types raised when a Hide From Display Form expression fails to evaluate. Each one
''' packs the owning item's ID, its expression, the caller's details and the underlying error text
''' into one multi-line message for the administrator.
''' </summary>
Public Class SectionHideFromDisplayFormEvaluationException
        Inherits Exception
    Public Sub New(ByVal rzSection As FormSection, ByVal rstrDetails As String, ByVal rstrExceptionText As String)
		MyBase.New("Exception whilst evaluating Section's Hide From Display Form rule. Contact your Cimera administrator." & vbCrLf & _
                   "Section ID: " & rzSection.ID & vbCrLf & _
                   "Expression: " & rzSection.HideFromDisplayItemExpression & vbCrLf & _
                   rstrDetails & vbCrLf & _
                   "Hide From Display Form Evaluation Exception: " & vbCrLf & rstrExceptionText)
    End Sub
End Class

Public Class DisplayItemHideFromDisplayFormEvaluationException
    Inherits Exception
    ''' <summary>
    ''' The message reads ObjectID and HideFromDisplayItemExpression from the display item while it
    ''' is being built, so rzFdi must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal rzFdi As FormDisplayItem, ByVal rstrDetails As String, ByVal rstrExceptionText As String)
		MyBase.New("Exception whilst evaluating Section's Hide From Display Form rule. Contact your Cimera administrator." & vbCrLf & _
				   "Display Item ID: " & rzFdi.ObjectID & vbCrLf & _
				   "Expression: " & rzFdi.HideFromDisplayItemExpression & vbCrLf & _
                   rstrDetails & vbCrLf & _
				   "Hide From Display Form Evaluation Exception: " & vbCrLf & rstrExceptionText)
    End Sub
End Class
