''' <summary>
''' An Exception subclass that adds no message, data or members beyond a parameterless constructor.
''' </summary>
Public Class DuplicateLinkException : Inherits Exception

	Public Sub New()
	End Sub

End Class
