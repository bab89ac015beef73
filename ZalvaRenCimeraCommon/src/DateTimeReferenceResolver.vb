' Expands bracketed date symbols such as [NOW-2H] or [TODAY+3WD] inside a text into quoted
' literals, and leaves other bracketed text as it was. ResolveDateTimeSymbolics finds each bracket
' token with a regular expression and passes it to ResolveDateAndTimeSymbolics, which chooses date
' or date-time output. ResolveSpecialDateTimeField turns the symbol's prefix into a base date.
' ResolveSpecialDateTimeFieldModifiers then splits the remaining text into signed modifiers and
' applies each one through ResolveDateTimeFieldModifier. Working-day, working-hour and
' working-minute steps go to the WorkingCalendar given to the constructor.
Imports System.Text.RegularExpressions



Public Class DateTimeReferenceResolver

    Private Enum TimeUnits
        Days
        Hours
        Minutes
        WorkingDays
        WorkingHours
        WorkingMinutes
        Months
        Years
    End Enum

    ''' <summary>
    ''' Each *_DATETIME name begins with its date counterpart, so every prefix test must check the
    ''' longer name first, or inside the branch of the shorter one.
    ''' </summary>
    Public Const NOW_DATETIME As String = "NOW"
    Public Const TODAY_DATE As String = "TODAY"
    Public Const TODAY_DATETIME As String = "TODAY_DATETIME"
    Public Const SOMONTH_DATE As String = "SOMONTH"
    Public Const SOMONTH_DATETIME As String = "SOMONTH_DATETIME"
    Public Const EOMONTH_DATE As String = "EOMONTH"
    Public Const EOMONTH_DATETIME As String = "EOMONTH_DATETIME"
    Public Const SOWEEK_DATE As String = "SOWEEK"
    Public Const SOWEEK_DATETIME As String = "SOWEEK_DATETIME"

    Private mWorkingCalendar As WorkingCalendar


    Public Sub New(ByVal rWorkingCalendar As WorkingCalendar)
        mWorkingCalendar = rWorkingCalendar
    End Sub


    Public Function ResolveDateTimeSymbolics(ByVal rstrExpression As String) As String

        Dim wstrPattern As String

        ' Matches '[' then one or more characters that are neither '/' nor '[', then ']'; a token
        ' containing '/' or a nested '[' is not matched and stays in the text.
        wstrPattern = "\[[^/[]+\]"

        Return Regex.Replace(rstrExpression, wstrPattern, AddressOf ResolveDateAndTimeSymbolics)

    End Function


    Private Function ResolveDateAndTimeSymbolics(ByVal match As Match) As String

        Dim wstrDate_Field As String
        Dim wdteDateTime As DateTime

        ' Trim removes every leading '[' and trailing ']', and upper-casing makes the prefix tests
        ' case-insensitive.
        wstrDate_Field = match.Value.Trim("[", "]").ToUpper()

        Try

            ' The date-time test runs first because a name such as TODAY_DATETIME also starts with
            ' TODAY and would otherwise be formatted as a date only.
            If IsADateTimeSymbolicReference(wstrDate_Field) = True Then
                wdteDateTime = ResolveSpecialDateTimeField(wstrDate_Field)
                ' Date-time results are converted from local time to UTC before formatting, while
                ' date-only results below are formatted as local dates. Example: [NOW-2H] becomes
                ' the UTC time two hours ago, in quotes.
                wdteDateTime = wdteDateTime.ToUniversalTime
                Return "'" & wdteDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "'"

            ElseIf IsADateSymbolicReference(wstrDate_Field) = True Then
                wdteDateTime = ResolveSpecialDateTimeField(wstrDate_Field)
                Return "'" & wdteDateTime.ToString("yyyy-MM-dd") & "'"

            Else
                Return match.Value
            End If

        Catch ex As System.Exception
            ' Any failure, such as a bad modifier, leaves the original bracketed text in place
            ' instead of stopping the whole replacement.
            Return match.Value
        End Try

    End Function

    ''' <summary>
    ''' An unknown prefix throws ArgumentException here; a modifier error surfaces as
    ''' ArgumentException from ResolveDateTimeFieldModifier.
    ''' </summary>
    Public Function ResolveSpecialDateTimeField(ByVal rstrField As String) As Date

        Dim wstrDate_Field As String
        Dim wdteSpecialDateBasis As Date
        Dim wstrDateModifiers As String

        wstrDate_Field = rstrField.ToUpper()

        If wstrDate_Field.StartsWith(NOW_DATETIME) Then
            wdteSpecialDateBasis = Now
            wstrDateModifiers = wstrDate_Field.Substring(NOW_DATETIME.Length)

        ElseIf wstrDate_Field.StartsWith(DateTimeReferenceResolver.TODAY_DATE) Then
            ' TODAY and TODAY_DATETIME share the midnight base and differ only in which prefix is
            ' stripped and in how the caller formats the result.
            wdteSpecialDateBasis = Date.Today

            If wstrDate_Field.StartsWith(DateTimeReferenceResolver.TODAY_DATETIME) Then
                wstrDateModifiers = wstrDate_Field.Substring(DateTimeReferenceResolver.TODAY_DATETIME.Length)
            Else
                wstrDateModifiers = wstrDate_Field.Substring(DateTimeReferenceResolver.TODAY_DATE.Length)
            End If

        ElseIf wstrDate_Field.StartsWith(DateTimeReferenceResolver.SOMONTH_DATE) Then
            wdteSpecialDateBasis = New Date(Today.Year, Date.Today.Month, 1)

            If wstrDate_Field.StartsWith(DateTimeReferenceResolver.SOMONTH_DATETIME) Then
                wstrDateModifiers = wstrDate_Field.Substring(DateTimeReferenceResolver.SOMONTH_DATETIME.Length)
            Else
                wstrDateModifiers = wstrDate_Field.Substring(DateTimeReferenceResolver.SOMONTH_DATE.Length)
            End If

        ElseIf wstrDate_Field.StartsWith(DateTimeReferenceResolver.EOMONTH_DATE) Then
            ' Day 0 of the next month backs up to the last day of the current month. For December,
            ' month 13 rolls into January of the next year, and day 0 lands on the last day of
            ' December.
            wdteSpecialDateBasis = DateSerial(Today.Year, Date.Today.Month + 1, 0)

            If wstrDate_Field.StartsWith(DateTimeReferenceResolver.EOMONTH_DATETIME) Then
                wstrDateModifiers = wstrDate_Field.Substring(DateTimeReferenceResolver.EOMONTH_DATETIME.Length)
            Else
                wstrDateModifiers = wstrDate_Field.Substring(DateTimeReferenceResolver.EOMONTH_DATE.Length)
            End If

        ElseIf wstrDate_Field.StartsWith(DateTimeReferenceResolver.SOWEEK_DATE) Then
            ' DayOfWeek counts Sunday as 0, so (day + 6) Mod 7 is the number of days since Monday:
            ' Monday gives 0, Wednesday 2 and Sunday 6. The base is therefore the Monday on or
            ' before today.
            wdteSpecialDateBasis = Today.AddDays(0 - ((CInt(Date.Today.DayOfWeek) + 6) Mod 7))

            If wstrDate_Field.StartsWith(DateTimeReferenceResolver.SOWEEK_DATETIME) Then
                wstrDateModifiers = wstrDate_Field.Substring(DateTimeReferenceResolver.SOWEEK_DATETIME.Length)
            Else
                wstrDateModifiers = wstrDate_Field.Substring(DateTimeReferenceResolver.SOWEEK_DATE.Length)
            End If

        Else
            Throw New ArgumentException("Invalid date symbolic: " & rstrField, "rstrField")
        End If

        Return ResolveSpecialDateTimeFieldModifiers(wdteSpecialDateBasis, wstrDateModifiers)

    End Function


    ''' <summary>
    ''' Splits the modifier text at each '+' or '-' and keeps the sign with the piece that follows
    ''' it. Example: '+1D - 2H' becomes '+1D' and '-2H', so one day is added before two hours are
    ''' taken away.
    ''' </summary>
    Private Function ResolveSpecialDateTimeFieldModifiers(ByVal rdteBaseDate As Date,
                                                          ByVal rstrDateModifiers As String) As Date

        Dim wlstrsModifiers As Strings
        Dim wstrModifier As String
        Dim wchrChar As Char

        wlstrsModifiers = New Strings
        wstrModifier = ""

        For Each wchrChar In rstrDateModifiers
            Select Case wchrChar
                ' ignore spaces
                Case " "
                    Continue For
                ' A sign starts a new piece; the emptiness check means a leading sign does not
                ' produce an empty piece.
                Case "+", "-"
                    If wstrModifier.Trim() <> "" Then
                        wlstrsModifiers.Add(wstrModifier.ToUpper())
                        wstrModifier = ""
                    End If
            End Select

            wstrModifier = wstrModifier & wchrChar
        Next

        ' Flushes the last piece, which has no following sign to trigger it.
        If wstrModifier.Trim() <> "" Then wlstrsModifiers.Add(wstrModifier.ToUpper())

        ' Pieces are applied left to right. Text before the first sign, such as 'X' in NOWX+1D,
        ' also becomes a piece, and it then fails because it does not start with a sign.
        For Each wstrModifier In wlstrsModifiers
            rdteBaseDate = ResolveDateTimeFieldModifier(rdteBaseDate, wstrModifier)
        Next

        Return rdteBaseDate

    End Function


    Private Function ResolveDateTimeFieldModifier(ByVal rdteBaseDate As Date,
                                                  ByVal rstrDateModifier As String) As Date

        Dim wstrDateModifier As String
        Dim weTimeUnits As TimeUnits

        wstrDateModifier = rstrDateModifier.ToUpper

        weTimeUnits = TimeUnits.Days

        ' Two-letter suffixes are tested first so that 'WD', 'WH' and 'WM' are not read as plain
        ' days, hours or minutes. 'MO' means months while a lone 'M' means minutes. With no
        ' recognized suffix the number counts as days, so '+3' adds three days.
        Select Case Right(wstrDateModifier, 2)
            Case "WH"
                weTimeUnits = TimeUnits.WorkingHours
                wstrDateModifier = Left(wstrDateModifier, wstrDateModifier.Length - 2)

            Case "WM"
                weTimeUnits = TimeUnits.WorkingMinutes
                wstrDateModifier = Left(wstrDateModifier, wstrDateModifier.Length - 2)

            Case "WD"
                weTimeUnits = TimeUnits.WorkingDays
                wstrDateModifier = Left(wstrDateModifier, wstrDateModifier.Length - 2)

            Case "MO"
                weTimeUnits = TimeUnits.Months
                wstrDateModifier = Left(wstrDateModifier, wstrDateModifier.Length - 2)

            Case Else

                Select Case Right(wstrDateModifier, 1)
                    Case "H"
                        weTimeUnits = TimeUnits.Hours
                        wstrDateModifier = Left(wstrDateModifier, wstrDateModifier.Length - 1)

                    Case "M"
                        weTimeUnits = TimeUnits.Minutes
                        wstrDateModifier = Left(wstrDateModifier, wstrDateModifier.Length - 1)

                    Case "D"
                        wstrDateModifier = Left(wstrDateModifier, wstrDateModifier.Length - 1)

                    Case "Y"
                        weTimeUnits = TimeUnits.Years
                        wstrDateModifier = Left(wstrDateModifier, wstrDateModifier.Length - 1)
                End Select

        End Select

        Try
            ' Once the suffix is removed, the text must be a sign followed by an integer. An empty
            ' or non-numeric remainder makes the index or CInt throw, and every such error is
            ' rethrown as ArgumentException naming the original modifier.
            Select Case wstrDateModifier(0)
                Case "+"
                    Select Case weTimeUnits
                        Case DateTimeReferenceResolver.TimeUnits.Days
                            Return rdteBaseDate.AddDays(CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.Hours
                            Return rdteBaseDate.AddHours(CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.Minutes
                            Return rdteBaseDate.AddMinutes(CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.WorkingDays
                            Return mWorkingCalendar.AddDays(rdteBaseDate, CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.WorkingHours
                            Return mWorkingCalendar.AddHours(rdteBaseDate, CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.WorkingMinutes
                            Return mWorkingCalendar.AddMinutes(rdteBaseDate, CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.Months
                            Return rdteBaseDate.AddMonths(CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.Years
                            Return rdteBaseDate.AddYears(CInt(wstrDateModifier.Substring(1)))
                        Case Else
                            Throw New UnexpectedEnumValueException(Of TimeUnits)(weTimeUnits)
                    End Select
                Case "-"
                    Select Case weTimeUnits
                        Case DateTimeReferenceResolver.TimeUnits.Days
                            Return rdteBaseDate.AddDays(0 - CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.Hours
                            Return rdteBaseDate.AddHours(0 - CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.Minutes
                            Return rdteBaseDate.AddMinutes(0 - CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.WorkingDays
                            ' The calendar's Subtract methods take the positive count, whereas the
                            ' plain units add a negated count.
                            Return mWorkingCalendar.SubtractDays(rdteBaseDate, CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.WorkingHours
                            Return mWorkingCalendar.SubtractHours(rdteBaseDate, CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.WorkingMinutes
                            Return mWorkingCalendar.SubtractMinutes(rdteBaseDate, CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.Months
                            Return rdteBaseDate.AddMonths(0 - CInt(wstrDateModifier.Substring(1)))
                        Case DateTimeReferenceResolver.TimeUnits.Years
                            Return rdteBaseDate.AddYears(0 - CInt(wstrDateModifier.Substring(1)))
                        Case Else
                            Throw New UnexpectedEnumValueException(Of TimeUnits)(weTimeUnits)
                    End Select
                Case Else
                    Throw New ArgumentException("Date modifier does not begin with + or -", "rstrDateModifier")
            End Select
        Catch ex As Exception
            Throw New ArgumentException("DateModifier has invalid format: " & rstrDateModifier, "rstrDateModifier")
        End Try

    End Function


    ''' <summary>
    ''' Also returns True for the *_DATETIME names, since they share these prefixes; callers that
    ''' must tell the two apart test IsADateTimeSymbolicReference first.
    ''' </summary>
    Public Shared Function IsADateSymbolicReference(ByVal ref As String) As Boolean

        If ref.StartsWith(TODAY_DATE, StringComparison.OrdinalIgnoreCase) Then Return True
        If ref.StartsWith(SOMONTH_DATE, StringComparison.OrdinalIgnoreCase) Then Return True
        If ref.StartsWith(EOMONTH_DATE, StringComparison.OrdinalIgnoreCase) Then Return True
        If ref.StartsWith(SOWEEK_DATE, StringComparison.OrdinalIgnoreCase) Then Return True

        Return False

    End Function


    Public Shared Function IsADateTimeSymbolicReference(ByVal ref As String) As Boolean

        If ref.StartsWith(NOW_DATETIME, StringComparison.OrdinalIgnoreCase) Then Return True
        If ref.StartsWith(TODAY_DATETIME, StringComparison.OrdinalIgnoreCase) Then Return True
        If ref.StartsWith(SOMONTH_DATETIME, StringComparison.OrdinalIgnoreCase) Then Return True
        If ref.StartsWith(EOMONTH_DATETIME, StringComparison.OrdinalIgnoreCase) Then Return True
        If ref.StartsWith(SOWEEK_DATETIME, StringComparison.OrdinalIgnoreCase) Then Return True

        Return False

    End Function


    ''' <summary>
    ''' NOW is the only date-time name without a date counterpart; the other *_DATETIME names are
    ''' already caught by the date-prefix test.
    ''' </summary>
    Public Shared Function IsADateOrDateTimeSymbolicReference(ByVal ref As String) As Boolean

        If ref.StartsWith(NOW_DATETIME, StringComparison.OrdinalIgnoreCase) Then Return True

        Return IsADateSymbolicReference(ref)

    End Function

End Class
