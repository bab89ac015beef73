''' <summary>
''' Extension that picks a time zone's daylight or standard display name for a given instant; zones
''' without daylight saving always give the standard name.
''' </summary>
Public Module TimeZoneInfoExtensions
<System.Runtime.CompilerServices.Extension()>
	Function GetTimeZoneName(this As TimeZoneInfo, rTimestamp As DateTime) As String
    If Not this.SupportsDaylightSavingTime Then
      Return this.StandardName
    End If
    If this.IsDaylightSavingTime(rTimestamp) Then
			Return this.DaylightName
    End If
		Return this.StandardName
	End Function
End Module
