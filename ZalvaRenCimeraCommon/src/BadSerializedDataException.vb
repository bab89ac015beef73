''' <summary>
''' Plain exception, created either without a message or with the caller's text.
''' </summary>
Public Class BadSerializedDataException
    Inherits Exception
    Public Sub New
        MyBase.New
    End Sub

    Public Sub New(ByVal rMsg As String)
        MyBase.New(rMsg)
    End Sub
End Class
