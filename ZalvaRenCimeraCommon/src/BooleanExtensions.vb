''' <summary>
''' Extension methods that turn a Boolean into display text: True always gives "Yes", and False
''' gives either "No" or an empty string.
''' </summary>
Public Module BooleanExtensions
  <Runtime.CompilerServices.Extension()> _
    Public Function ToStringYesNo(ByVal this As Boolean) As String
    If this Then
      Return "Yes"
    End If
    Return "No"
  End Function
  <Runtime.CompilerServices.Extension()> _
  Public Function ToStringYesBlank(ByVal this As Boolean) As String
    If this Then
      Return "Yes"
    End If
    Return ""
  End Function
End Module
