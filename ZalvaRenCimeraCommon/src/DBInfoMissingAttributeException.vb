''' <summary>
''' Exception whose message is simply the attribute name passed to its constructor.
''' </summary>
Public Class DBInfoMissingAttributeException
    Inherits System.Exception

    Public Sub New(ByVal rstrAttributeName As String)
        MyBase.New(rstrAttributeName)
    End Sub

End Class
