''' <summary>
''' Handles exceptions raised by the Query methods (e.g. invalid field spec)
''' </summary>
''' <remarks></remarks>
Public Class RelatedQueryParametersException
  Inherits Exception

  ''' <summary>
  ''' Only a message is kept; no parameter details are stored separately.
  ''' </summary>
  Public Sub New(ByVal rstrMsg As String)
    MyBase.New(rstrMsg)
  End Sub

End Class
