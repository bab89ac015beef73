''' <summary>
''' Holds a date and time as separate date and time parts, and those parts are stored as UTC.
''' Constructors that take local input convert it with ToUniversalTime before splitting it into the
''' two parts. Methods that return local output rebuild a Date from the parts and then call
''' ToLocalTime or convert it to a named time zone. GetDateTime is the one place the parts are
''' recombined, so Subtract, Compare and the seconds-since-2000 conversion all work on UTC values. A
''' null date part makes the whole value null, and the string and date methods check for that first.
''' </summary>
<Serializable()> _
Public Class CimeraDateTime

    Private mzDate As CimeraDate
    Private mzTime As CimeraTime


    ''' <summary>
    ''' Only two underlying values exist and every other member is an alias, so AppTimeZone and
    ''' localTime behave exactly like eLocal, the machine's local zone as used by ToUniversalTime
    ''' and ToLocalTime.
    ''' </summary>
    Public Enum TimeZoneMode
        eUTC
        eLocal
        UTC = eUTC
        Universal = eUTC
        Local = eLocal
        localTime = eLocal
        AppTimeZone = eLocal
    End Enum


    ''' <summary>
    ''' The value is converted to UTC only in local mode; in UTC mode it is stored unchanged
    ''' whatever its Kind. ToUniversalTime leaves a Utc-kind value alone and treats an Unspecified
    ''' one as local.
    ''' </summary>
    Public Sub New(ByVal rdteDateTime As Date, _
                   ByVal reMode As TimeZoneMode)

        Dim wdteDateTime As Date

        Select Case reMode
            Case TimeZoneMode.eUTC
                wdteDateTime = rdteDateTime

            Case TimeZoneMode.eLocal
                wdteDateTime = rdteDateTime.ToUniversalTime

        End Select

        mzDate = New CimeraDate(wdteDateTime)
        mzTime = New CimeraTime(wdteDateTime)

    End Sub

    ''' <summary>A local date and time, e.g. Now.</summary>
    Public Sub New(ByVal rdteDateTime As Date)
        Me.New(rdteDateTime, TimeZoneMode.eLocal)
    End Sub


    ''' <summary>
    ''' Expects the date part and the time part separated by a single space; only the first two
    ''' pieces are used, and a missing time piece gives an empty time. The parts are stored without
    ''' any zone conversion, so the text is taken as UTC.
    ''' </summary>
    Public Sub New(ByVal rstrDateTimeyyyy_MM_dd_HH_mm_ss As String)

        If rstrDateTimeyyyy_MM_dd_HH_mm_ss = "" Then
            mzDate = New CimeraDate("")
            mzTime = New CimeraTime("")
            Exit Sub
        End If

        Dim wastrDateAndTime() As String
        wastrDateAndTime = rstrDateTimeyyyy_MM_dd_HH_mm_ss.Split(" ")

        mzDate = New CimeraDate(wastrDateAndTime(0))
        If wastrDateAndTime.Length > 1 Then
            mzTime = New CimeraTime(wastrDateAndTime(1))
        Else
            mzTime = New CimeraTime("")
        End If

    End Sub


    ''' <summary>
    ''' The integer counts whole seconds, not .NET ticks: it is widened to Int64, multiplied by
    ''' 10,000,000 ticks per second and added to midnight at the start of 2000, read as UTC. For
    ''' example, 90 gives 00:01:30 on that first day.
    ''' </summary>
    Public Sub New(ByVal rintTicksSince2000 As Integer)

        Me.New(New Date(ticks:=New Date(year:=2000, month:=1, day:=1).Ticks + _
            (Convert.ToInt64(rintTicksSince2000) * 10000000)), CimeraDateTime.TimeZoneMode.eUTC)

    End Sub


    Public Shared Function MinDateTime() As CimeraDateTime
        Return New CimeraDateTime(Date.MinValue, TimeZoneMode.eUTC)
    End Function


    Public Shared Function MaxDateTime() As CimeraDateTime
        Return New CimeraDateTime(Date.MaxValue, TimeZoneMode.eUTC)
    End Function


    ''' <summary>
    ''' A null date, or UTC mode, stores the given parts directly, so null parts never reach the
    ''' Date constructor below; otherwise the parts are read as local time and converted to UTC.
    ''' </summary>
    Public Sub New(ByVal rzDate As CimeraDate,
                   ByVal rzTime As CimeraTime,
                   ByVal meTimeZoneMode As TimeZoneMode)

        If meTimeZoneMode = TimeZoneMode.eUTC OrElse
            rzDate.IsNull = True Then
            mzDate = rzDate
            mzTime = rzTime
            Exit Sub
        End If

        Dim wdteDateTime As Date
        wdteDateTime = New Date(rzDate.Year, rzDate.Month, rzDate.Day, rzTime.Hours, rzTime.Minutes, rzTime.Seconds)

        ' Capture UTC Date and Time portions
        wdteDateTime = wdteDateTime.ToUniversalTime

        mzDate = New CimeraDate(wdteDateTime)
        mzTime = New CimeraTime(wdteDateTime)

    End Sub


    Public Function ToDateAndTime(ByVal reMode As TimeZoneMode) As Date

        Dim wdteDateTime As Date

        Select Case reMode
            Case TimeZoneMode.eLocal
                wdteDateTime = GetDateTime.ToLocalTime

            Case Else
                wdteDateTime = GetDateTime()

        End Select

        Return wdteDateTime

    End Function


    ''' <summary>
    ''' The rebuilt value has Unspecified Kind, which ConvertTimeFromUtc accepts as UTC; the
    ''' WindowsName found through CimeraTimeZone must be a system zone id or FindSystemTimeZoneById
    ''' throws.
    ''' </summary>
    Public Function ToDateAndTime(ByVal rintTimeZoneIndex As Integer) As DateTime
        Return TimeZoneInfo.ConvertTimeFromUtc(GetDateTime(), TimeZoneInfo.FindSystemTimeZoneById(CimeraTimeZone.GetTimeZone(rintTimeZoneIndex).WindowsName))
    End Function


    Public Function Subtract(ByVal rzTimespan As TimeSpan) As CimeraDateTime

        Return Subtract(Me, rzTimespan)

    End Function


    ''' <summary>
    ''' The subtraction is done on the UTC value and the result is stored back as UTC, with no
    ''' local-zone conversion in between.
    ''' </summary>
    Shared Function Subtract(ByVal rdtCimeraDateTime As CimeraDateTime,
                             ByVal rzTimespan As TimeSpan) As CimeraDateTime

        Dim wdteDateTimeValue As Date

        wdteDateTimeValue = rdtCimeraDateTime.ToDateAndTime(TimeZoneMode.eUTC)
        wdteDateTimeValue = wdteDateTimeValue.Subtract(rzTimespan)

        Return New CimeraDateTime(wdteDateTimeValue, CimeraDateTime.TimeZoneMode.eUTC)

    End Function


    Public Function Compare(ByVal rdtCimeraDateTimeInFuture As CimeraDateTime) As TimeSpan

        Return Compare(Me, rdtCimeraDateTimeInFuture)

    End Function


    ''' <summary>
    ''' The result is End minus Start, so it is positive when the end is later; the instance
    ''' overload passes Me as the start.
    ''' </summary>
    Public Shared Function Compare(ByVal rdtCimeraDateTime_Start As CimeraDateTime,
                                   ByVal rdtCimeraDateTime_End As CimeraDateTime) As TimeSpan

        Dim wdteDateTime_Start As Date
        Dim wdteDateTime_End As Date

        wdteDateTime_Start = rdtCimeraDateTime_Start.ToDateAndTime(CimeraDateTime.TimeZoneMode.eUTC)
        wdteDateTime_End = rdtCimeraDateTime_End.ToDateAndTime(CimeraDateTime.TimeZoneMode.eUTC)

        Return wdteDateTime_End.Subtract(wdteDateTime_Start)

    End Function


    ''' <summary>
    ''' A null value becomes Date.MinValue instead of reading the parts. The rebuilt Date has
    ''' Unspecified Kind, which ToLocalTime treats as UTC, matching how the parts are stored.
    ''' </summary>
    Private Function GetDateTime() As Date

        If Me.IsNull = True Then
            Return Date.MinValue
        Else
            Return New Date(mzDate.Year, mzDate.Month, mzDate.Day,
                            mzTime.Hours, mzTime.Minutes, mzTime.Seconds)
        End If

    End Function

    ''' <summary>
    ''' Joins the two parts' own string forms with one space, the same layout that the string
    ''' constructor splits.
    ''' </summary>
    Public Overrides Function toString() As String

        If mzDate.IsNull = True Then
            Return ""
        End If

        Return mzDate.toString & " " & mzTime.toString

    End Function


    ''' <summary>
    ''' Formats the stored UTC value; no local conversion is applied.
    ''' </summary>
    Public Overloads Function ToString(ByVal rstrDateTimeFormat As String) As String

        If mzDate.IsNull = True Then
            Return ""
        End If

        Return Me.GetDateTime.ToString(rstrDateTimeFormat)

    End Function


    Public Overloads Function ToString(ByVal reMode As TimeZoneMode) As String

        If mzDate.IsNull = True Then
            Return ""
        End If

        Return Me.ToDateAndTime(reMode).ToString("yyyy-MM-dd HH:mm:ss")

    End Function


    ''' <summary>
    ''' Inverse of the Integer constructor: the tick difference divided by 10,000,000 gives seconds,
    ''' and Convert.ToInt32 rounds the floating-point quotient to a whole second. A result outside
    ''' the Int32 range, about 68 years either side of 2000, throws OverflowException.
    ''' </summary>
    Public Function ToTicksSince2000() As Integer

        Return Convert.ToInt32((Me.ToDateAndTime(CimeraDateTime.TimeZoneMode.eUTC).Ticks -
             New Date(year:=2000, month:=1, day:=1).Ticks) / 10000000)

    End Function


    ''' <summary>
    ''' Local mode converts the whole rebuilt value, because near midnight the local date can differ
    ''' from the stored UTC date.
    ''' </summary>
    Public Function GetDate(ByVal reMode As TimeZoneMode) As CimeraDate

        If reMode = TimeZoneMode.eUTC OrElse
            mzDate.IsNull = True Then
            Return mzDate
        Else
            Return New CimeraDate(Me.GetDateTime.ToLocalTime)
        End If

    End Function


    Public Function GetTime(ByVal reMode As TimeZoneMode) As CimeraTime

        If reMode = TimeZoneMode.eUTC OrElse
            mzDate.IsNull = True Then
            Return mzTime
        Else
            Return New CimeraTime(Me.GetDateTime.ToLocalTime)
        End If

    End Function


    Public ReadOnly Property IsNull() As Boolean
        Get
            Return mzDate.IsNull
        End Get
    End Property


    Public ReadOnly Property IsNotNull() As Boolean
        Get
            Return mzDate.IsNotNull
        End Get
    End Property

End Class
