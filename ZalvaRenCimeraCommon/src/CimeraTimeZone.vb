''' <summary>
''' Class to manage timezones in one place, based on the data in Infragistics ComboBoxTimezone.xml file for
''' the Infragistics TimeZoneEdit control.
''' We can then cross-reference with .NET timezones
''' </summary>
''' <remarks></remarks>
Public Class CimeraTimeZone

    ''' <summary>
    ''' Each row is {two-digit index, Windows time zone ID, IANA tz database name}, and the lookups
    ''' compare the index column after CInt, so "01" answers to 1. The index column is not in row
    ''' order: zero-based row 35 holds 85 for GMT Standard Time and row 84 holds 36 for US Eastern
    ''' Standard Time. Code must therefore search by value and never use an index as an array
    ''' position.
    ''' </summary>
    Private Shared mstrTimeZoneData As String(,) = New String(,) {
    {"01", "AUS Central Standard Time", "Australia/Darwin"},
    {"02", "AUS Eastern Standard Time", "Australia/Sydney"},
    {"03", "Afghanistan Standard Time", "Asia/Kabul"},
    {"04", "Alaskan Standard Time", "America/Anchorage"},
    {"05", "Arab Standard Time", "Asia/Riyadh"},
    {"06", "Arabian Standard Time", "Asia/Dubai"},
    {"07", "Arabic Standard Time", "Asia/Baghdad"},
    {"08", "Argentina Standard Time", "America/Buenos_Aires"},
    {"09", "Atlantic Standard Time", "America/Halifax"},
    {"10", "Azerbaijan Standard Time", "Asia/Baku"},
    {"11", "Azores Standard Time", "Atlantic/Azores"},
    {"12", "Bahia Standard Time", "America/Bahia"},
    {"13", "Bangladesh Standard Time", "Asia/Dhaka"},
    {"14", "Canada Central Standard Time", "America/Regina"},
    {"15", "Cape Verde Standard Time", "Atlantic/Cape_Verde"},
    {"16", "Caucasus Standard Time", "Asia/Yerevan"},
    {"17", "Cen. Australia Standard Time", "Australia/Adelaide"},
    {"18", "Central America Standard Time", "America/Guatemala"},
    {"19", "Central Asia Standard Time", "Asia/Almaty"},
    {"20", "Central Brazilian Standard Time", "America/Cuiaba"},
    {"21", "Central Europe Standard Time", "Europe/Budapest"},
    {"22", "Central European Standard Time", "Europe/Warsaw"},
    {"23", "Central Pacific Standard Time", "Pacific/Guadalcanal"},
    {"24", "Central Standard Time (Mexico)", "America/Mexico_City"},
    {"25", "Central Standard Time", "America/Chicago"},
    {"26", "China Standard Time", "Asia/Shanghai"},
    {"27", "Dateline Standard Time", "Etc/GMT+12"},
    {"28", "E. Africa Standard Time", "Africa/Nairobi"},
    {"29", "E. Australia Standard Time", "Australia/Brisbane"},
    {"30", "E. South America Standard Time", "America/Sao_Paulo"},
    {"31", "Eastern Standard Time", "America/New_York"},
    {"32", "Egypt Standard Time", "Africa/Cairo"},
    {"33", "Ekaterinburg Standard Time", "Asia/Yekaterinburg"},
    {"34", "FLE Standard Time", "Europe/Kiev"},
    {"35", "Fiji Standard Time", "Pacific/Fiji"},
    {"85", "GMT Standard Time", "Europe/London"},
    {"37", "GTB Standard Time", "Europe/Bucharest"},
    {"38", "Georgian Standard Time", "Asia/Tbilisi"},
    {"39", "Greenland Standard Time", "America/Godthab"},
    {"40", "Greenwich Standard Time", "Atlantic/Reykjavik"},
    {"41", "Hawaiian Standard Time", "Pacific/Honolulu"},
    {"42", "India Standard Time", "Asia/Calcutta"},
    {"43", "Iran Standard Time", "Asia/Tehran"},
    {"44", "Israel Standard Time", "Asia/Jerusalem"},
    {"45", "Jordan Standard Time", "Asia/Amman"},
    {"46", "Kaliningrad Standard Time", "Europe/Kaliningrad"},
    {"47", "Korea Standard Time", "Asia/Seoul"},
    {"48", "Libya Standard Time", "Africa/Tripoli"},
    {"49", "Magadan Standard Time", "Asia/Magadan"},
    {"50", "Mauritius Standard Time", "Indian/Mauritius"},
    {"51", "Middle East Standard Time", "Asia/Beirut"},
    {"52", "Montevideo Standard Time", "America/Montevideo"},
    {"53", "Morocco Standard Time", "Africa/Casablanca"},
    {"54", "Mountain Standard Time (Mexico)", "America/Chihuahua"},
    {"55", "Mountain Standard Time", "America/Denver"},
    {"56", "Myanmar Standard Time", "Asia/Rangoon"},
    {"57", "N. Central Asia Standard Time", "Asia/Novosibirsk"},
    {"58", "Namibia Standard Time", "Africa/Windhoek"},
    {"59", "Nepal Standard Time", "Asia/Katmandu"},
    {"60", "New Zealand Standard Time", "Pacific/Auckland"},
    {"61", "Newfoundland Standard Time", "America/St_Johns"},
    {"62", "North Asia East Standard Time", "Asia/Irkutsk"},
    {"63", "North Asia Standard Time", "Asia/Krasnoyarsk"},
    {"64", "Pacific SA Standard Time", "America/Santiago"},
    {"65", "Pacific Standard Time (Mexico)", "America/Santa_Isabel"},
    {"66", "Pacific Standard Time", "America/Los_Angeles"},
    {"67", "Pakistan Standard Time", "Asia/Karachi"},
    {"68", "Paraguay Standard Time", "America/Asuncion"},
    {"69", "Romance Standard Time", "Europe/Paris"},
    {"70", "Russian Standard Time", "Europe/Moscow"},
    {"71", "SA Eastern Standard Time", "America/Cayenne"},
    {"72", "SA Pacific Standard Time", "America/Bogota"},
    {"73", "SA Western Standard Time", "America/La_Paz"},
    {"74", "SE Asia Standard Time", "Asia/Bangkok"},
    {"75", "Samoa Standard Time", "Pacific/Apia"},
    {"76", "Singapore Standard Time", "Asia/Singapore"},
    {"77", "South Africa Standard Time", "Africa/Johannesburg"},
    {"78", "Sri Lanka Standard Time", "Asia/Colombo"},
    {"79", "Syria Standard Time", "Asia/Damascus"},
    {"80", "Taipei Standard Time", "Asia/Taipei"},
    {"81", "Tasmania Standard Time", "Australia/Hobart"},
    {"82", "Tokyo Standard Time", "Asia/Tokyo"},
    {"83", "Tonga Standard Time", "Pacific/Tongatapu"},
    {"84", "Turkey Standard Time", "Europe/Istanbul"},
    {"36", "US Eastern Standard Time", "America/Indianapolis"},
    {"86", "US Mountain Standard Time", "America/Phoenix"},
    {"87", "UTC", "Etc/GMT"},
    {"88", "UTC+12", "Etc/GMT-12"},
    {"89", "UTC-02", "Etc/GMT+2"},
    {"90", "UTC-11", "Etc/GMT+11"},
    {"91", "Ulaanbaatar Standard Time", "Asia/Ulaanbaatar"},
    {"92", "Venezuela Standard Time", "America/Caracas"},
    {"93", "Vladivostok Standard Time", "Asia/Vladivostok"},
    {"94", "W. Australia Standard Time", "Australia/Perth"},
    {"95", "W. Central Africa Standard Time", "Africa/Lagos"},
    {"96", "W. Europe Standard Time", "Europe/Berlin"},
    {"97", "West Asia Standard Time", "Asia/Tashkent"},
    {"98", "West Pacific Standard Time", "Pacific/Port_Moresby"},
    {"99", "Yakutsk Standard Time", "Asia/Yakutsk"}
}

    ''' <summary>
    ''' Scans the rows from the top and returns a new CimeraTimeZoneInfo built from the first row
    ''' whose index column converts to rintTimeZoneIndex, passing the caller's number rather than
    ''' the stored string. Example: 82 matches row "82" and yields (82, "Tokyo Standard Time",
    ''' "Asia/Tokyo"); 85 is found at zero-based row 35 and yields GMT Standard Time with
    ''' Europe/London.
    ''' </summary>
    Public Shared Function GetTimeZone(ByVal rintTimeZoneIndex As Integer) As CimeraTimeZoneInfo

        ' Search for the index
        For lintScan As Integer = 0 To mstrTimeZoneData.GetUpperBound(0)
            ' CInt parses the stored string on every comparison; each stored index is two digits,
            ' so the conversion cannot fail for the rows shown.
            If CInt(mstrTimeZoneData(lintScan, 0)) = rintTimeZoneIndex Then
                Return New CimeraTimeZoneInfo(rintTimeZoneIndex, mstrTimeZoneData(lintScan, 1), mstrTimeZoneData(lintScan, 2))
            End If
        Next

        ' Reached only when no row matches, e.g. 0 or 100. Unknown indexes get no default, so
        ' callers must catch InvalidCimeraTimeZoneException or pass only values taken from this
        ' table.
        Throw New InvalidCimeraTimeZoneException("Invalid Time Zone index " & rintTimeZoneIndex)

    End Function

    ''' <summary>
    ''' Accepts either naming scheme: the argument is tested against the Windows ID column and then
    ''' the IANA column of each row, the first match wins, and the index is recovered with CInt from
    ''' the first column. Example: both "Tokyo Standard Time" and "Asia/Tokyo" give (82, "Tokyo
    ''' Standard Time", "Asia/Tokyo").
    ''' </summary>
    Public Shared Function GetTimeZone(ByVal rstrTimeZoneName As String) As CimeraTimeZoneInfo

        ' Search for the name
        For lintScan As Integer = 0 To mstrTimeZoneData.GetUpperBound(0)
            ' The comparison is whole-string with VB's = operator, so partial names such as
            ' "Tokyo" do not match. A Nothing argument compares like an empty string, and since no
            ' cell is empty it ends in the exception below.
            If mstrTimeZoneData(lintScan, 1) = rstrTimeZoneName OrElse mstrTimeZoneData(lintScan, 2) = rstrTimeZoneName Then
                Return New CimeraTimeZoneInfo(CInt(mstrTimeZoneData(lintScan, 0)), mstrTimeZoneData(lintScan, 1), mstrTimeZoneData(lintScan, 2))
            End If
        Next

        ' Unknown names throw rather than falling back to a default zone; the message carries the
        ' name as passed.
        Throw New InvalidCimeraTimeZoneException("Invalid Time Zone name " & rstrTimeZoneName)

    End Function

    ''' <summary>
    ''' Return a list of all known time zones with equivalent .NET Time Zone
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllTimeZones() As List(Of CimeraTimeZoneInfo)

        ' A fresh list is built on each call, so callers may change it without affecting later
        ' calls or the shared table. It follows row order, not index order, so 85 appears between
        ' 35 and 37.
        Dim lzList As New List(Of CimeraTimeZoneInfo)
        For lintScan As Integer = 0 To mstrTimeZoneData.GetUpperBound(0)
            lzList.Add(New CimeraTimeZoneInfo(CInt(mstrTimeZoneData(lintScan, 0)), mstrTimeZoneData(lintScan, 1), mstrTimeZoneData(lintScan, 2)))
        Next
        Return lzList

    End Function

End Class
