' Models a working calendar: worked weekdays, daily start and end times, and holiday dates. It
' uses them to do date arithmetic in working time. AddMinutes and SubtractMinutes first move an
' off-hours time to the next or last working period. They then strip whole working days by walking
' the calendar a day at a time, and fit the remaining minutes into the current or adjacent working
' day. The day and hour variants convert to minutes, using WorkingMinutesPerDay as one day. The
' serialization constructors restore stored values without the parameterized constructor's checks.
Imports System.Math

<Serializable()>
Public Class WorkingCalendar
    Implements Runtime.Serialization.ISerializable, ICimeraSerializable
    Implements IEquatable(Of WorkingCalendar)

    ''' <summary>String representing the working hours start (24Clock, expected to be strictly before mzWorkingHoursEnd)</summary>
    Private mzWorkingHoursStart As CimeraTime = New CimeraTime("08:00")

    ''' <summary>String representing the working hours end (24Clock, expected to be strictly after mzWorkingHoursStart)</summary>
    Private mzWorkingHoursEnd As CimeraTime = New CimeraTime("18:00")

    ''' <summary>
    ''' One character per weekday, Monday first, with X marking a day off, so the default is Monday
    ''' to Friday.
    ''' </summary>
    Private mstrWorkingDays As String = "MTWTFXX"

    ''' <summary>
    ''' When built by the parameterized constructor, this holds sorted yyyy-MM-dd strings.
    ''' </summary>
    Private mzHolidays As New Strings

    Public Sub New()

    End Sub
    Public Sub New(ByVal rstrWorkingDays As String, ByVal rzWorkingHoursStart As CimeraTime, ByVal rzWorkingHoursEnd As CimeraTime, ByVal rstrHolidays As String)
        ' Days and hours are checked before anything is stored. The days string is upper-cased
        ' because IsWorkingDay only treats an upper-case X as a day off.
        If Not IsWorkingDaysValid(rstrWorkingDays) Then Throw New ArgumentException("Invalid argument value: " & rstrWorkingDays, "rstrWorkingDays")
        If Not IsWorkingTimeValid(rzWorkingHoursStart, rzWorkingHoursEnd) Then
            Throw New ArgumentException("Invalid arguments (Start time must be before End time or both set to 00:00 to indicate 24 hours working)")
        Else
            mstrWorkingDays = rstrWorkingDays.ToUpper
            mzWorkingHoursStart = rzWorkingHoursStart
            mzWorkingHoursEnd = rzWorkingHoursEnd
        End If

        ' Parsed last. An unparsable entry throws ArgumentException from ValidateAndSortHolidays.
        mzHolidays = ValidateAndSortHolidays(rstrHolidays)
    End Sub
    ''' <summary>
    ''' Needs exactly seven characters, not all X. Each position must be X or that weekday's letter
    ''' in Monday-first order, ignoring case. "MTWTFSX" (Monday to Saturday) passes; "TMWTFXX" fails
    ''' at the first position.
    ''' </summary>
    Public Shared Function IsWorkingDaysValid(rstrWorkingDays As String) As Boolean
        Select Case True
            Case rstrWorkingDays.Length <> 7 : Return False
            Case rstrWorkingDays.ToUpper = "XXXXXXX" : Return False
            Case Else
                Dim arrChars As Char() = "MTWTFSS".ToCharArray
                For intCharIndex As Integer = 0 To 6

                    Dim sChar As String = rstrWorkingDays.Substring(intCharIndex, 1).ToUpper
                    If sChar <> arrChars(intCharIndex) AndAlso sChar <> "X" Then Return False
                Next
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Compares minutes since midnight. 08:00-18:00 gives 480 &lt; 1080 and passes, while
    ''' 18:00-08:00 fails. An end of 00:00 passes only with a 00:00 start, which stands for a
    ''' 24-hour day.
    ''' </summary>
    Public Shared Function IsWorkingTimeValid(rzWorkingHoursStart As CimeraTime, rzWorkingHoursEnd As CimeraTime) As Boolean
        Dim intWorkingStartMinutesInDay As Integer = rzWorkingHoursStart.Hours * 60 + rzWorkingHoursStart.Minutes
        Dim intWorkingEndMinutesInDay As Integer = rzWorkingHoursEnd.Hours * 60 + rzWorkingHoursEnd.Minutes

        If intWorkingStartMinutesInDay = 0 AndAlso intWorkingEndMinutesInDay = 0 Then Return True
        Return intWorkingStartMinutesInDay < intWorkingEndMinutesInDay
    End Function

#Region "Implements ISerializable and ICimeraSerializable"
    ''' <summary>
    ''' Restores from the single string GetObjectData stores under BASE, parsing it into a
    ''' SerializedObject and reusing the positional constructor.
    ''' </summary>
    Public Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        ' called when deserializing (serialized items implement this constructor)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overridable Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        ' default implementation of GetObjectData
        info.AddValue("BASE", Me.SerializeObject.ToString, GetType(String))
    End Sub

    ''' <summary>
    ''' Reads start, end, working days and holidays from indexes 0-3, the order SerializeObject
    ''' writes them.
    ''' </summary>
    Public Sub New(rzSO As SerializedObject)
        mzWorkingHoursStart = New CimeraTime(rzSO.GetString(0))
        mzWorkingHoursEnd = New CimeraTime(rzSO.GetString(1))
        mstrWorkingDays = rzSO.GetString(2)
        mzHolidays = New Strings(rzSO.GetSO(3))
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(Me.GetType.Name, Nothing, {mzWorkingHoursStart.ToString, mzWorkingHoursEnd.ToString, mstrWorkingDays, mzHolidays})
    End Function
#End Region

    Public ReadOnly Property WorkingHoursStart As CimeraTime
        Get
            Return mzWorkingHoursStart
        End Get
    End Property

    Public ReadOnly Property WorkingHoursEnd As CimeraTime
        Get
            Return mzWorkingHoursEnd
        End Get
    End Property


#Region "Enhancement to CimeraCalendar"
    Public ReadOnly Property WorkingDays As String
        Get
            Return mstrWorkingDays
        End Get
    End Property

    Public Function GetHolidays() As Date()
        Dim arrHolidays(mzHolidays.Count) As Date
        For intH As Integer = 0 To mzHolidays.Count
            arrHolidays(intH) = mzHolidays(intH)
        Next
        Return arrHolidays
    End Function

    ''' <summary>Insert available holidays into <paramref name="rstrHolidays"></paramref>. Can contain extra formatting characters.</summary>
    Public Shared Function ValidateAndSortHolidays(rstrHolidays As String) As Strings
        ' Splits on spaces, commas and semicolons. Each token is parsed with CDate, which follows
        ' the current culture, and rewritten as yyyy-MM-dd. This collapses duplicates written in
        ' different formats, and sorting those strings gives date order.
        Dim zHolidays As New Strings(rstrHolidays, {" "c, ","c, ";"c}, True, True)
        Dim zHolidaysSorted As New Strings
        For Each strHoliday As String In zHolidays
            Try
                ' Test if date valid
                zHolidaysSorted.AddIfNotPresent(CDate(strHoliday).ToString("yyyy-MM-dd"))
            Catch ex As Exception
                Throw New ArgumentException("Invalid holiday date: " & strHoliday, "rstrHolidays")
            End Try
        Next
        zHolidaysSorted.Sort()
        Return zHolidaysSorted
    End Function

    Public Shared Function GetHolidaysList(rzHolidays As Strings) As String
        Dim zHolidaysList As New Strings
        For Each strHoliday As String In rzHolidays
            ' Shows each holiday in the current culture's short date form, dropping repeats,
            ' joined with ", ".
            zHolidaysList.AddIfNotPresent(CDate(strHoliday).ToShortDateString)
        Next
        Return zHolidaysList.ToString(", ")
    End Function
    Public Function GetHolidaysList() As String
        Return GetHolidaysList(mzHolidays)
    End Function
#End Region

    Public Function WorkingMinutesPerDay() As Integer
        ' A zero end time means a 24-hour day, giving 1440. Otherwise the default 08:00-18:00
        ' gives 600.
        If mzWorkingHoursEnd.ToTimespan.TotalMinutes = 0 Then
            ' Basically end time 00:00 = working 24 hours a day
            Return 24 * 60
        End If

        Return Int(mzWorkingHoursEnd.ToTimespan.Subtract(mzWorkingHoursStart.ToTimespan).TotalMinutes)
    End Function

    Public Function RemainingWorkingMinutesToday(rdteLocal As Date) As Integer
        If IsBeforeWorkingHours(rdteLocal) Then
            ' Before working day: return full day
            Return WorkingMinutesPerDay()
        End If

        If IsAfterWorkingHours(rdteLocal) Then
            ' No more work can be done on that day
            Return 0
        End If

        ' During working day
        Return Int(mzWorkingHoursEnd.ToTimespan.Subtract(New TimeSpan(rdteLocal.Hour, rdteLocal.Minute, 0)).TotalMinutes)
    End Function

    Public Function WorkingMinutesSoFarToday(rdteLocal As Date) As Integer
        If IsAfterWorkingHours(rdteLocal) Then
            Return WorkingMinutesPerDay()
        End If

        If IsBeforeWorkingHours(rdteLocal) Then
            Return 0
        End If

        ' Mirror of RemainingWorkingMinutesToday: at 15:30 with an 08:00 start this returns 450.
        Return Int(New TimeSpan(rdteLocal.Hour, rdteLocal.Minute, 0).Subtract(mzWorkingHoursStart.ToTimespan).TotalMinutes)
    End Function

    Public Function IsWorkingDay(rdteDate As Date) As Boolean
        ' dteDate.DayOfWeek values: (WED 2012-09-26) Monday index = 1, Tuesday index = 2, Sunday index = 0
        Return (mstrWorkingDays.Substring((rdteDate.DayOfWeek + 6) Mod 7, 1) <> "X") And Not IsHoliday(rdteDate)
    End Function

    Public Function IsHoliday(rdteDate As Date) As Boolean
        Return mzHolidays.Exists(New CimeraDate(rdteDate).ToString)
    End Function

    Public Function IsInWorkingHours(rdteLocal As Date) As Boolean
        Return IsWorkingDay(rdteLocal) AndAlso Not IsBeforeWorkingHours(rdteLocal) AndAlso Not IsAfterWorkingHours(rdteLocal)
    End Function

    ''' <summary>
    ''' Both bounds are strict, so a time exactly at the start or end counts as inside working
    ''' hours. Neither check looks at whether the day is a working day.
    ''' </summary>
    Public Function IsBeforeWorkingHours(rdtelocal As Date) As Boolean
        Return rdtelocal.TimeOfDay < mzWorkingHoursStart.ToTimespan
    End Function

    Public Function IsAfterWorkingHours(rdtelocal As Date) As Boolean
        Return rdtelocal.TimeOfDay > mzWorkingHoursEnd.ToTimespan
    End Function

    Public Overloads Function Equals(other As WorkingCalendar) As Boolean Implements IEquatable(Of WorkingCalendar).Equals
        If other Is Nothing Then Return False

        If WorkingHoursStart.ToString <> other.WorkingHoursStart.ToString Then Return False
        If WorkingHoursEnd.ToString <> other.WorkingHoursEnd.ToString Then Return False
        ' Compared exactly, so the same days in different letter case count as different.
        If WorkingDays <> other.WorkingDays Then Return False
        If Not Me.mzHolidays.Equals(other.mzHolidays, True) Then Return False
        Return True
    End Function


#Region "Arithmetics"
    ''' <summary>Return absolute dte after rintDays working days ahead of rdteLocal. Return rdteLocal if rintDays = 0</summary>
    ''' <param name="rintDays">Can be a negative number to go backwards in the calendar</param>
    Public Function AddDays(rdteLocal As Date, rintDays As Integer) As Date
        ' With 08:00-18:00, 2 days become 1200 minutes, which AddMinutes then splits back into
        ' whole days.
        Return AddMinutes(rdteLocal, WorkingMinutesPerDay() * rintDays)
    End Function

    Public Function AddHours(rdteLocal As Date, rintHours As Integer) As Date
        Return AddMinutes(rdteLocal, rintHours * 60)
    End Function

    Public Function AddMinutes(rdteLocal As Date, rintMinutes As Integer) As Date
        ' Start by getting rid of whole business days and then take care of remainder
        Dim intBusinessDays As Integer = rintMinutes \ WorkingMinutesPerDay()
        Dim intRemainingBusinessMinutes As Integer = rintMinutes Mod WorkingMinutesPerDay()
        ' An off-hours start such as Saturday 10:00 is first moved to Monday 08:00, so whole days
        ' and the remainder count from there.
        If Not IsInWorkingHours(rdteLocal) Then
            rdteLocal = AdvanceToNextWorkingPeriod(rdteLocal)
        End If
        If intBusinessDays > 0 Then
            rdteLocal = AddBusinessDays(rdteLocal, intBusinessDays)
        End If

        ' Then process the remainder
        Dim intRemainingMinutesInDay As Integer = RemainingWorkingMinutesToday(rdteLocal)

        ' Only when the remainder does not fit in today is the rest of today consumed and the time
        ' moved to the next working day's start.
        If intRemainingBusinessMinutes > intRemainingMinutesInDay Then
            rdteLocal = AdvanceToNextWorkingPeriod(rdteLocal)
            intRemainingBusinessMinutes -= intRemainingMinutesInDay
        End If

        ' Return the result 
        rdteLocal = rdteLocal.AddMinutes(intRemainingBusinessMinutes)
        Return rdteLocal
    End Function

    ''' <summary>
    ''' Steps one calendar day at a time, counting only days IsWorkingDay accepts (so holidays are
    ''' skipped), and keeps the time of day.
    ''' </summary>
    Private Function AddBusinessDays(rdteLocal As Date, rintDays As Integer) As Date
        If rintDays = 0 Then Return rdteLocal

        Dim dteResult As Date = rdteLocal
        Do While rintDays > 0
            dteResult = dteResult.AddDays(1)
            If IsWorkingDay(dteResult) Then
                rintDays -= 1
            End If
        Loop

        Return dteResult
    End Function

    ''' <summary>
    ''' Returns today at the start time if today is a working day not yet begun. Otherwise returns
    ''' the next working day at the start time, with seconds reset to 0.
    ''' </summary>
    Private Function AdvanceToNextWorkingPeriod(rdteLocal As Date) As Date
        ' Skip today if before work day starts
        If IsWorkingDay(rdteLocal) AndAlso IsBeforeWorkingHours(rdteLocal) Then
            Return New Date(Year(rdteLocal), Month(rdteLocal), Day(rdteLocal), mzWorkingHoursStart.Hours, mzWorkingHoursStart.Minutes, 0)
        End If

        ' Skip to next day
        rdteLocal = rdteLocal.AddDays(1)

        ' Move to the next working day
        Do Until IsWorkingDay(rdteLocal)
            rdteLocal = rdteLocal.AddDays(1)
        Loop

        ' Reset hour to start of work day
        rdteLocal = New Date(rdteLocal.Year, rdteLocal.Month, rdteLocal.Day, mzWorkingHoursStart.Hours, mzWorkingHoursStart.Minutes, 0)
        Return rdteLocal
    End Function
    ''' <summary>Return absolute dte before rintDays working days ago from rdteLocal. Return rdteLocal if rintDays = 0</summary>
    ''' <param name="rintDays">Can be a negative number to go forward in the calendar</param>
    Public Function SubtractDays(rdteLocal As Date, rintDays As Integer) As Date
        Return SubtractMinutes(rdteLocal, WorkingMinutesPerDay() * rintDays)
    End Function
    Public Function SubtractHours(rdteLocal As Date, rintHours As Integer) As Date
        Return SubtractMinutes(rdteLocal, rintHours * 60)
    End Function

    ''' <summary>Returns the date that is rintMinutes of working hours earlier than rdteLocal</summary>
    Public Function SubtractMinutes(rdteLocal As Date, rintMinutes As Integer) As Date
        ' Start by getting rid of whole business days and then take care of remainder
        Dim intBusinessDays As Integer = rintMinutes \ WorkingMinutesPerDay()
        ' Mirror of AddMinutes. Monday 09:00 minus 180 has only 60 worked so far today, so it
        ' rewinds to Friday 18:00 and subtracts the other 120, giving Friday 16:00.
        Dim intRemainingBusinessMinutes As Integer = rintMinutes Mod WorkingMinutesPerDay()

        ' An off-hours start is first moved back to the end of the last working period.
        If Not IsInWorkingHours(rdteLocal) Then
            rdteLocal = RewindToLastWorkingPeriod(rdteLocal)
        End If
        If intBusinessDays > 0 Then
            rdteLocal = SubtractBusinessDays(rdteLocal, intBusinessDays)
        End If

        ' Then process the remainder
        Dim intRemainingMinutesInDay As Integer = WorkingMinutesSoFarToday(rdteLocal)

        If intRemainingBusinessMinutes > intRemainingMinutesInDay Then
            rdteLocal = RewindToLastWorkingPeriod(rdteLocal)
            intRemainingBusinessMinutes -= intRemainingMinutesInDay
        End If

        ' Return the result 
        rdteLocal = rdteLocal.AddMinutes(-intRemainingBusinessMinutes)
        Return rdteLocal
    End Function
    ''' <summary>
    ''' Walks backward a day at a time, counting only working days, and keeps the time of day.
    ''' </summary>
    Private Function SubtractBusinessDays(rdteLocal As Date, rintDays As Integer) As Date
        If rintDays = 0 Then Return rdteLocal

        Dim dteResult As Date = rdteLocal
        Do While rintDays > 0
            dteResult = dteResult.AddDays(-1)
            If IsWorkingDay(dteResult) Then
                rintDays -= 1
            End If
        Loop

        Return dteResult
    End Function

    ''' <summary>
    ''' Returns today at the end time if today is a working day already past its end. Otherwise
    ''' returns the previous working day at the end time.
    ''' </summary>
    Private Function RewindToLastWorkingPeriod(rdteLocal As Date) As Date
        ' Skip today if after work day ends
        If IsWorkingDay(rdteLocal) AndAlso IsAfterWorkingHours(rdteLocal) Then
            Return New Date(Year(rdteLocal), Month(rdteLocal), Day(rdteLocal), mzWorkingHoursEnd.Hours, mzWorkingHoursEnd.Minutes, 0)
        End If

        ' Skip to prior day
        rdteLocal = rdteLocal.AddDays(-1)

        ' Move to the prior working day
        Do Until IsWorkingDay(rdteLocal)
            rdteLocal = rdteLocal.AddDays(-1)
        Loop

        ' Reset hour to end of work day
        rdteLocal = New Date(rdteLocal.Year, rdteLocal.Month, rdteLocal.Day, mzWorkingHoursEnd.Hours, mzWorkingHoursEnd.Minutes, 0)
        Return rdteLocal
    End Function


#End Region


End Class
