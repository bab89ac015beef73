''' <summary>
''' Exception whose message names a property and its rejected value; the integer overload turns the
''' value into text and reuses the string form.
''' </summary>
Public Class InvalidObjectStateException
    Inherits Exception
    Public Sub New(ByVal rstrPropertyName As String, ByVal rstrPropertyValue As String)
        MyBase.New("Property " & rstrPropertyName & " has an invalid value: " & rstrPropertyValue)
    End Sub


    Public Sub New(ByVal rstrPropertyName As String, ByVal rintPropertyValue As Integer)
        Me.New(rstrPropertyName, CStr(rintPropertyValue))
    End Sub
End Class
