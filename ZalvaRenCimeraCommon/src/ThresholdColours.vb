''' <summary>
''' Holds a foreground and background colour pair; the parameterless constructor sets both to
''' Color.Empty, which GetColours returns when no condition holds.
''' </summary>
Public Class ThresholdColours
	Public ForeColour As Drawing.Color
	Public BackColour As Drawing.Color

	Public Sub New()
		ForeColour = Drawing.Color.Empty
		BackColour = Drawing.Color.Empty
	End Sub

	Public Sub New(ByVal rzForeColour As Drawing.Color, ByVal rzBackColour As Drawing.Color)
		ForeColour = rzForeColour
		BackColour = rzBackColour
	End Sub

End Class
