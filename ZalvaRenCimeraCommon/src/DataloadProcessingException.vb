''' <summary>
''' Exception for data-load processing failures; it passes its message on unchanged.
''' </summary>
Public Class DataloadProcessingException
    Inherits Exception

    Public Sub New(rMsg As String)
        MyBase.New(rMsg)
    End Sub
End Class
