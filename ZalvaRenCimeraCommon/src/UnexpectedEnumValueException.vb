''' <summary>
''' Generic exception whose message reports the rejected value and the name of its runtime type.
''' </summary>
Public Class UnexpectedEnumValueException(Of T)
    Inherits Exception
    Public Sub New(ByVal rIllegalValue As T)
        MyBase.New("Value " & rIllegalValue.ToString & " of enum " & rIllegalValue.GetType.Name & " is not supported")
    End Sub
End Class
