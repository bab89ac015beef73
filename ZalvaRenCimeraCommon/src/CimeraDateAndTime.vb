''' <summary>
''' Defines date and time value types that can be null, plus exceptions that put the name of the
''' failing type in front of their messages. CimeraDate and CimeraTime each hold integer parts and a
''' null flag. They are built from a Date or from text ('yyyy-MM-dd', 'hh:mm' or 'hh:mm:ss'), and
''' bad text becomes a CimeraDateException or CimeraTimeException. CimeraDate's range test compares
''' its zero-padded text forms, while its arithmetic converts to a CimeraDateTime with a null time
''' in UTC mode and hands the work to that type. CimeraTime compares values by total seconds through
''' its operators.
''' </summary>
Public Class CimeraTimeException
    Inherits Exception

    Public Sub New(rstrMsg As String)
        MyBase.New("CimeraTime Exception: " & rstrMsg)
    End Sub

End Class

Public Class CimeraDateException
    Inherits Exception

    Public Sub New(rstrMsg As String)
        MyBase.New("CimeraDate Exception: " & rstrMsg)
    End Sub

End Class


''' <summary>
''' Stores year, month and day as separate integers instead of a Date, so that a null date can exist
''' alongside real ones.
''' </summary>
<Serializable()> Public Structure CimeraDate
    Private mintYear As Integer
    Private mintMonth As Integer
    Private mintDay As Integer
    ''' <summary>
    ''' True means the date holds a value; it is kept inverted so a default-initialised structure,
    ''' whose Boolean field is False, reports IsNull.
    ''' </summary>
    Private mblnNOTIsNull As Boolean

    Public Sub New(rdteDate As Date)
        ' In Visual Basic a Date equals Nothing when it is the default value, midnight on 1
        ' January 0001, so that exact value becomes a null date.
        If rdteDate = Nothing Then
            mintYear = 0
            mintMonth = 0
            mintDay = 0

            SetIsNull(True)
        Else
            mintYear = rdteDate.Year
            mintMonth = rdteDate.Month
            mintDay = rdteDate.Day

            SetIsNull(False)
        End If
    End Sub

    Public Sub New(rstrDateyyyy_MM_dd As String)
        Try
            If rstrDateyyyy_MM_dd = "" Then
                mintYear = 0
                mintMonth = 0
                mintDay = 0
                SetIsNull(True)
            Else
                ' Missing parts, such as '2024-03' with no day, fail when the split array is
                ' indexed and end in the Catch below, as non-numeric parts do.
                Dim zDate = rstrDateyyyy_MM_dd.Split("-"c)
                mintYear = CInt(zDate(0))
                mintMonth = CInt(zDate(1))
                ' Only the first two characters of the day part are read, so trailing text is
                ' ignored: '2024-03-07 12:00' gives day part '07 12:00', then '07', then 7, while
                ' a one-digit '5' pads to '5 ' and trims back to 5.
                mintDay = CInt((zDate(2).PadRight(2, " "c).Substring(0, 2)).TrimEnd)

                SetIsNull(False)
                ' The result is discarded; parsing the rebuilt text makes an impossible day such
                ' as 2023-02-30 throw, which the Catch reports as an invalid date.
                Dim zdate2 As DateTime = DateTime.Parse(Me.ToString)
            End If
        Catch ex As Exception
            Throw New CimeraDateException("'" & rstrDateyyyy_MM_dd & "' is not a valid date. A new date must be valid and in the format 'yyyy-MM-dd'.")
        End Try
    End Sub

    Public Shared Function MinDate() As CimeraDate
        '      yyyy-mm-dd
        ' date may only range from 1/1/1 to 31/12/9999 due to the 4 digit year which is so we can easily sort the value

        Return New CimeraDate(Date.MinValue)
    End Function

    Public Shared Function MaxDate() As CimeraDate
        Return New CimeraDate(Date.MaxValue)
    End Function


    Public Shared Function MinDateInfragistics() As CimeraDate
        ' Narrower bounds, 1753-01-01 through 9998-12-31, built through the string constructor so
        ' they pass the same validation as loaded text.
        Return New CimeraDate("1753-01-01")
    End Function

    Public Shared Function MaxDateInfragistics() As CimeraDate
        Return New CimeraDate("9998-12-31")
    End Function


#Region "Math"


    Public Function Subtract(rzTimespan As TimeSpan) As CimeraDateTime
        Return Subtract(Me, rzTimespan)
    End Function

    Public Shared Function Subtract(rdtCimeraDate As CimeraDate, rzTimespan As TimeSpan) As CimeraDateTime
        ' The date becomes a CimeraDateTime with a null time before subtracting, which is why the
        ' result is a CimeraDateTime rather than a CimeraDate.
        Return CimeraDateTime.Subtract(rdtCimeraDate.ToCimeraDateTime, rzTimespan)
    End Function

    '       example a.Compare(b) returns a minus b (difference between two dates)
    Public Function Compare(rdtCimeraDateInFuture As CimeraDate) As TimeSpan
        Return Compare(Me, rdtCimeraDateInFuture)
    End Function


    '       example a.Compare(b) returns a minus b (difference between two dates)
    Public Shared Function Compare(rdtCimeraDate_Start As CimeraDate, rdtCimeraDate_End As CimeraDate) As TimeSpan
        Return CimeraDateTime.Compare(rdtCimeraDate_Start.ToCimeraDateTime, rdtCimeraDate_End.ToCimeraDateTime)
    End Function


    ''' <summary>
    ''' A null bound leaves that side open, so two null bounds accept any non-null date; a null date
    ''' to test is always outside the range.
    ''' </summary>
    Public Shared Function IsDateInDateRange(rdtDateToTest As CimeraDate, rdtStartDate As CimeraDate, rdtEndDate As CimeraDate) As Boolean
        '      false if the date to test is before the start date or after the end date
        If rdtDateToTest.IsNull Then Return False

        ' Compares text forms; zero-padded month and day make text order match date order for
        ' four-digit years, e.g. '2024-03-07' < '2024-11-01'.
        If rdtStartDate.IsNotNull AndAlso rdtDateToTest.ToString < rdtStartDate.ToString Then
            Return False
        End If
        If rdtEndDate.IsNotNull AndAlso rdtDateToTest.ToString > rdtEndDate.ToString Then
            Return False
        End If
        Return True
    End Function

#End Region


    Public Overrides Function ToString() As String
        If IsNull Then
            Return ""
        Else
            ' Month and day are padded to two digits but the year is not, so 7 March 2024 gives
            ' '2024-03-07'.
            Return CStr(mintYear) & "-" & CStr(mintMonth).PadLeft(2, "0"c) & "-" & CStr(mintDay).PadLeft(2, "0"c)
        End If
    End Function

    Public Overloads Function ToString(rstrDateFormat As String) As String
        If IsNull Then
            Return ""
        Else
            Return Me.ToDate.ToString(rstrDateFormat)
        End If
    End Function

    Public Function ToStringddMMyyyy() As String
        If IsNull Then
            Return ""
        Else
            ' The 'd' standard format gives the current culture's short date pattern, so the
            ' layout follows culture settings rather than always day-month-year.
            Return Me.ToDate.ToString("d")
        End If
    End Function

    Public Function ToStringddMMMyyyy() As String
        If IsNull Then
            Return ""
        Else
            Return Me.ToDate.ToString("dd MMM yyyy")
        End If
    End Function

    Public Function ToDate() As Date
        ' Callers must check IsNull first: a null date holds zeros, which the Date constructor
        ' rejects with ArgumentOutOfRangeException; the ToString overloads make that check.
        Return New Date(mintYear, mintMonth, mintDay)
    End Function

    Public Function ToCimeraDateTime() As CimeraDateTime
        ' An empty string builds a null CimeraTime, so the result carries only the date.
        Return New CimeraDateTime(Me, New CimeraTime(""), CimeraDateTime.TimeZoneMode.eUTC)
    End Function


    Public ReadOnly Property Year() As Integer
        Get
            ' Year ranges from 1/1/1 to 31/12/9999 due to the 4 digit year so we can easily sort the value
            Return mintYear

        End Get

    End Property

    Public ReadOnly Property Month() As Integer
        Get
            Return mintMonth
        End Get
    End Property

    Public ReadOnly Property Day() As Integer
        Get
            Return mintDay

        End Get
    End Property

    Private Sub SetIsNull(rblnIsNull As Boolean)
        mblnNOTIsNull = Not rblnIsNull
    End Sub

    Public ReadOnly Property IsNull() As Boolean
        Get
            Return Not mblnNOTIsNull
        End Get
    End Property

    Public ReadOnly Property IsNotNull As Boolean
        Get
            Return mblnNOTIsNull
        End Get
    End Property

End Structure

''' <summary>
''' Stores a time of day as hours, minutes and whole seconds, with the same inverted null flag as
''' CimeraDate.
''' </summary>
<Serializable()> Public Structure CimeraTime
    Private mintHours As Integer
    Private mintMinutes As Integer
    Private mintSeconds As Integer
    Private mblnNOTIsNull As Boolean

    Public Sub New(rstrTime As String)
        Try
            ' Return leaves the constructor here, so a null time skips the range check below.
            If rstrTime = "" Then
                mintHours = 0
                mintMinutes = 0
                mintSeconds = 0
                SetIsNull(True)
                Return
            Else
                ' '7:5' parses to 07:05 with seconds 0; text with no colon fails at zzTimes(1) and
                ' is reported as a format error.
                Dim zzTimes = rstrTime.Split(":"c)
                mintHours = CInt(zzTimes(0))
                mintMinutes = CInt(zzTimes(1))
                If zzTimes.Length > 2 Then
                    mintSeconds = CInt(zzTimes(2))
                Else
                    mintSeconds = 0
                End If
                SetIsNull(False)

            End If
            'CimeraTime ranges from 00:00:00 to 23:59:59 
        Catch ex As Exception
            Throw New CimeraTimeException("'" & rstrTime & "' is not in the right format for a time. A new time must be in the format 'hh:mm' or 'hh:mm:ss'.")
        End Try
        ' The range check sits outside the Try so its message is not replaced by the format
        ' message; '24:00' parses but fails here as '24:00 is not a valid time'.
        If Me.Hours > 23 OrElse Me.Hours < 0 OrElse
           Me.Minutes > 59 OrElse Me.Minutes < 0 OrElse
           Me.Seconds > 59 OrElse Me.Seconds < 0 Then
            Throw New CimeraTimeException(Me.ToString & " is not a valid time")
        End If
    End Sub

    ''' <summary>
    ''' Only the time of day is taken; the date part and fractions of a second are dropped, and the
    ''' result is never null.
    ''' </summary>
    Public Sub New(rdteTime As Date)
        mintHours = rdteTime.Hour
        mintMinutes = rdteTime.Minute
        mintSeconds = rdteTime.Second
        SetIsNull(False)
    End Sub

    Public Shared Function MinTime() As CimeraTime
        'CimeraTime ranges from 00:00:00 to 23:59:59 
        Return New CimeraTime(Date.MinValue)
    End Function

    ''' <summary>
    ''' Date.MaxValue ends at 23:59:59 plus a fraction of a second, and the fraction is dropped,
    ''' giving 23:59:59.
    ''' </summary>
    Public Shared Function MaxTime() As CimeraTime
        'CimeraTime ranges from 00:00:00 to 23:59:59 
        Return New CimeraTime(Date.MaxValue)
    End Function

    Public Function ShortTime() As String
        Return String.Format("{0}:{1}", mintHours.ToString("00"), mintMinutes.ToString("00"))
    End Function

    Public Overrides Function ToString() As String
        If IsNull Then
            Return ""
        ElseIf mintSeconds = 0 Then
            Return ShortTime()
        Else
            Return String.Format("{0}:{1}", ShortTime, mintSeconds.ToString("00"))
        End If
    End Function

    Public Function ToTimespan() As TimeSpan
        If IsNull Then
            ' A null time yields a zero TimeSpan, the same as midnight.
            Return New TimeSpan
        Else
            Return New TimeSpan(mintHours, mintMinutes, mintSeconds)
        End If
    End Function

    Public ReadOnly Property Hours() As Integer
        Get
            Return mintHours

        End Get

    End Property

    Public ReadOnly Property Minutes() As Integer
        Get
            Return mintMinutes

        End Get

    End Property

    Public ReadOnly Property Seconds() As Integer
        Get
            Return mintSeconds

        End Get

    End Property

    Private Sub SetIsNull(rblnIsNull As Boolean)
        mblnNOTIsNull = Not rblnIsNull
    End Sub

    Public ReadOnly Property IsNull() As Boolean
        Get
            Return Not mblnNOTIsNull
        End Get
    End Property

    Public ReadOnly Property IsNotNull As Boolean
        Get
            Return mblnNOTIsNull
        End Get
    End Property


    Public Function ToSeconds() As Integer
        ' For example 01:02:03 gives 3600 + 120 + 3 = 3723; a null time has zero parts and gives
        ' 0.
        Return (Me.Hours * 3600) + (Me.Minutes * 60) + Me.Seconds
    End Function

    Public Shared Operator >(rzTime1 As CimeraTime, rzTime2 As CimeraTime) As Boolean
        Return rzTime1.ToSeconds() > rzTime2.ToSeconds()
    End Operator

    Public Shared Operator >=(rzTime1 As CimeraTime, rzTime2 As CimeraTime) As Boolean
        Return rzTime1.ToSeconds() >= rzTime2.ToSeconds()
    End Operator

    Public Shared Operator <(rzTime1 As CimeraTime, rzTime2 As CimeraTime) As Boolean
        Return rzTime1.ToSeconds() < rzTime2.ToSeconds()
    End Operator

    Public Shared Operator <=(rzTime1 As CimeraTime, rzTime2 As CimeraTime) As Boolean
        Return rzTime1.ToSeconds() <= rzTime2.ToSeconds()
    End Operator

    ''' <summary>
    ''' Equality ignores the null flag, so a null time equals 00:00 here and in the ordering
    ''' operators.
    ''' </summary>
    Public Shared Operator =(rzTime1 As CimeraTime, rzTime2 As CimeraTime) As Boolean
        Return rzTime1.ToSeconds() = rzTime2.ToSeconds()
    End Operator

    Public Shared Operator <>(rzTime1 As CimeraTime, rzTime2 As CimeraTime) As Boolean
        Return Not rzTime1.ToSeconds() = rzTime2.ToSeconds()
    End Operator

End Structure
