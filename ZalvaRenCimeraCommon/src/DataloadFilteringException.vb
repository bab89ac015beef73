''' <summary>
''' Message-only exceptions; the data-load column resolver throws DataloadInvalidDataException for
''' references it cannot resolve.
''' </summary>
Public Class DataloadInvalidDataException
    Inherits Exception

    Public Sub New(rMsg As String)
        MyBase.New(rMsg)
    End Sub
End Class

Public Class DataloadItemNotFoundException
    Inherits Exception

    Public Sub New(rMsg As String)
        MyBase.New(rMsg)
    End Sub
End Class
