' Holds a weekly day mask, an optional repeat interval and a time window, and computes the next
' run time from the last one. The three constructors fill the same fields from a blank state, a
' positional SerializedObject or a named XML object. SerializeObject and XMLSerializeObject write
' the fields back in the matching order and under the matching names. CalculateNextRun checks the
' mask and the window, then calls AddPeriod repeatedly until the result reaches the current time.
' The RunX properties and ToString all read and write the same RunOnDay array.
#Region " Imports "

Imports System
Imports System.Xml

#End Region

''' <summary>
''' Daily schedule. RunOnDay is indexed like Date.DayOfWeek (0 is Sunday, 6 is Saturday).
''' Minutes 0 means one run per enabled day. Otherwise a run repeats every Minutes inside the
''' StartTime–EndTime window.
''' </summary>
<Serializable()>
Public Class CalendarEntry_Daily
	Inherits CalendarEntry

	''' <summary>
	''' Seven flags, sized by ReDim (6) in every constructor. The day-skipping loops in AddPeriod
	''' depend on at least one of them being True.
	''' </summary>
	Public RunOnDay As Boolean()
	Public StartTime As CimeraTime
	Public EndTime As CimeraTime
	''' <summary>
	''' Zero selects the once-per-day path in AddPeriod; any other value is the step in minutes.
	''' </summary>
	Public Minutes As Integer

	Public Sub New()
		MyBase.New()
		ReDim Me.RunOnDay(6)
	End Sub

	''' <summary>
	''' Reads values by position: 0 to 6 are the day flags with Sunday first, 7 and 8 are the start
	''' and end times, and 9 is the minutes. This matches the argument order written by
	''' SerializeObject, so changing one order without the other shifts every field.
	''' </summary>
	Public Sub New(ByVal rzSO As SerializedObject)
		ReDim Me.RunOnDay(6)
		Me.RunOnDay(0) = CBool(rzSO.GetString(0))
		Me.RunOnDay(1) = CBool(rzSO.GetString(1))
		Me.RunOnDay(2) = CBool(rzSO.GetString(2))
		Me.RunOnDay(3) = CBool(rzSO.GetString(3))
		Me.RunOnDay(4) = CBool(rzSO.GetString(4))
		Me.RunOnDay(5) = CBool(rzSO.GetString(5))
		Me.RunOnDay(6) = CBool(rzSO.GetString(6))
		Me.StartTime = New CimeraTime(rzSO.GetString(7))
		Me.EndTime = New CimeraTime(rzSO.GetString(8))
		Me.Minutes = CType(rzSO.GetString(9), Integer)
	End Sub

	''' <summary>
	''' Reads the same fields by node name; the names must stay identical to those written by
	''' XMLSerializeObject.
	''' </summary>
	Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
		ReDim Me.RunOnDay(6)
		Me.RunOnDay(0) = CType(rzXMLSerializedObject.GetValue("RunSunday"), Boolean)
		Me.RunOnDay(1) = CType(rzXMLSerializedObject.GetValue("RunMonday"), Boolean)
		Me.RunOnDay(2) = CType(rzXMLSerializedObject.GetValue("RunTuesday"), Boolean)
		Me.RunOnDay(3) = CType(rzXMLSerializedObject.GetValue("RunWednesday"), Boolean)
		Me.RunOnDay(4) = CType(rzXMLSerializedObject.GetValue("RunThursday"), Boolean)
		Me.RunOnDay(5) = CType(rzXMLSerializedObject.GetValue("RunFriday"), Boolean)
		Me.RunOnDay(6) = CType(rzXMLSerializedObject.GetValue("RunSaturday"), Boolean)
		Me.StartTime = New CimeraTime(rzXMLSerializedObject.GetValue("StartTime"))
		Me.EndTime = New CimeraTime(rzXMLSerializedObject.GetValue("EndTime"))
		Me.Minutes = CType(rzXMLSerializedObject.GetValue("Minutes"), Integer)
	End Sub

	Public Overrides Function SerializeObject() As SerializedObject
		Return New SerializedObject(Me.GetType.Name, Nothing, RunOnDay(0), RunOnDay(1), RunOnDay(2), RunOnDay(3), RunOnDay(4), RunOnDay(5), RunOnDay(6), StartTime.ToString, EndTime.ToString, Minutes)
	End Function

	Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As XmlNode
		Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing,
												rzXMLSerializer.CreateNode("RunSunday", CType(RunOnDay(0), String)),
												rzXMLSerializer.CreateNode("RunMonday", CType(RunOnDay(1), String)),
												rzXMLSerializer.CreateNode("RunTuesday", CType(RunOnDay(2), String)),
												rzXMLSerializer.CreateNode("RunWednesday", CType(RunOnDay(3), String)),
												rzXMLSerializer.CreateNode("RunThursday", CType(RunOnDay(4), String)),
												rzXMLSerializer.CreateNode("RunFriday", CType(RunOnDay(5), String)),
												rzXMLSerializer.CreateNode("RunSaturday", CType(RunOnDay(6), String)),
												rzXMLSerializer.CreateNode("StartTime", StartTime.ToString),
												rzXMLSerializer.CreateNode("EndTime", EndTime.ToString),
												rzXMLSerializer.CreateNode("Minutes", CType(Minutes, String)))
	End Function

	''' <summary>
	''' Returns Date.MaxValue when no day is enabled or when the end time is earlier than the start,
	''' so a caller can treat that value as never running.
	''' </summary>
	Public Overrides Function CalculateNextRun(ByVal rdteLastRun As Date) As Date
		Dim lngStartTicks As Long
		Dim lngEndTicks As Long
		Dim rdteStartTime As Date
		Dim rdteEndTime As Date
		Dim zAnyDayEnabled As Boolean
		Dim zNext As Date

		zAnyDayEnabled = False
		For zIterator As Integer = 0 To 6 'have to loop through instead of check each one individually in case we start with sunday at 0
			If Me.RunOnDay(zIterator) = True Then
				zAnyDayEnabled = True
				Exit For
			End If
		Next
		' Exiting early here is what keeps the Do Until RunOnDay loops in AddPeriod from looping
		' forever.
		If zAnyDayEnabled = False Then
			Return Date.MaxValue
		End If

		' Only the time of day matters here; TimeOfDay.Ticks gives the ticks since midnight, so
		' 08:30 becomes 8.5 hours of ticks. An hour above 23 or a minute above 59 makes the Date
		' constructor throw.
		rdteStartTime = New Date(1, 1, 1, Me.StartTime.Hours, Me.StartTime.Minutes, 0)
		lngStartTicks = rdteStartTime.TimeOfDay.Ticks

		rdteEndTime = New Date(1, 1, 1, Me.EndTime.Hours, Me.EndTime.Minutes, 0)
		lngEndTicks = rdteEndTime.TimeOfDay.Ticks

		' An equal start and end is accepted and leaves a single allowed time on each enabled day.
		If lngEndTicks < lngStartTicks Then
			Return Date.MaxValue
		End If

		' Steps forward one period at a time from the last run until the result is not earlier
		' than Now. A last run several days in the past therefore still gives a time on the
		' schedule rather than Now itself.
		zNext = AddPeriod(rdteLastRun, lngStartTicks, lngEndTicks)
		Do Until zNext >= Now
			zNext = AddPeriod(zNext, lngStartTicks, lngEndTicks)
		Loop

		'strip off the seconds to be less future and not close. This causes issues with the scheduler that does not run every second.
		If zNext.Second > 0 Then
			' Example: 08:00:45 becomes 08:00:00; milliseconds are left as they are.
			zNext = zNext.AddSeconds(-zNext.Second)
		End If

		Return zNext
	End Function

	''' <summary>
	''' Advances one step from the previous time, then moves the result into the window and onto an
	''' enabled day. It is called only after CalculateNextRun has confirmed that an enabled day
	''' exists.
	''' </summary>
	Private Function AddPeriod(ByVal rdtePreviousTime As Date,
							   ByVal rlngStartTicks As Long,
							   ByVal rlngEndTicks As Long) As Date
		Dim rdteNext As Date
		Dim rlngTicks As Long

		rdteNext = rdtePreviousTime
		' This path adds days and keeps the last run's time of day. It skips days that are
		' not enabled in RunOnDay and does not consult the window.
		If Me.Minutes = 0 Then
			rdteNext = rdteNext.AddDays(1)
			Do Until Me.RunOnDay(rdteNext.DayOfWeek)
				rdteNext = rdteNext.AddDays(1)
			Loop
			Return rdteNext
		End If
		' The window checks compare only the time of day. Example with Minutes 30 and a window of
		' 08:00 to 17:00: 16:45 becomes 17:15, which is past the end, so it moves to 08:00 on the
		' next enabled day. 06:00 becomes 06:30, before the start, so it moves to 08:00 on the
		' same date if that day is enabled. A result of exactly 17:00 stays.
		rdteNext = rdteNext.AddMinutes(Me.Minutes)
		rlngTicks = rdteNext.TimeOfDay.Ticks
		If rlngTicks > rlngEndTicks Then
			' Date drops the time of day, so adding the start ticks lands exactly on StartTime.
			rdteNext = rdteNext.Date.AddDays(1).AddTicks(rlngStartTicks)
			' The day is checked after the move, so with only weekdays enabled a jump from Friday
			' evening lands on Monday at StartTime.
			Do Until Me.RunOnDay(rdteNext.DayOfWeek)
				rdteNext = rdteNext.AddDays(1)
			Loop
		ElseIf rlngTicks < rlngStartTicks Then
			rdteNext = rdteNext.Date.AddTicks(rlngStartTicks)
			Do Until Me.RunOnDay(rdteNext.DayOfWeek)
				rdteNext = rdteNext.AddDays(1)
			Loop
		End If

		Return rdteNext
	End Function

	''' <summary>
	''' Each named day property maps to the RunOnDay index given by Date.DayOfWeek.
	''' </summary>
	Public Property RunSunday() As Boolean
		Get
			Return Me.RunOnDay(0)
		End Get
		Set(ByVal value As Boolean)
			Me.RunOnDay(0) = value
		End Set
	End Property

	Public Property RunMonday() As Boolean
		Get
			Return Me.RunOnDay(1)
		End Get
		Set(ByVal value As Boolean)
			Me.RunOnDay(1) = value
		End Set
	End Property

	Public Property RunTuesday() As Boolean
		Get
			Return Me.RunOnDay(2)
		End Get
		Set(ByVal value As Boolean)
			Me.RunOnDay(2) = value
		End Set
	End Property

	Public Property RunWednesday() As Boolean
		Get
			Return Me.RunOnDay(3)
		End Get
		Set(ByVal value As Boolean)
			Me.RunOnDay(3) = value
		End Set
	End Property

	Public Property RunThursday() As Boolean
		Get
			Return Me.RunOnDay(4)
		End Get
		Set(ByVal value As Boolean)
			Me.RunOnDay(4) = value
		End Set
	End Property

	Public Property RunFriday() As Boolean
		Get
			Return Me.RunOnDay(5)
		End Get
		Set(ByVal value As Boolean)
			Me.RunOnDay(5) = value
		End Set
	End Property

	Public Property RunSaturday() As Boolean
		Get
			Return Me.RunOnDay(6)
		End Get
		Set(ByVal value As Boolean)
			Me.RunOnDay(6) = value
		End Set
	End Property

	''' <summary>
	''' Builds a Monday-first mask: position i reads RunOnDay(i Mod 7), so the seventh character
	''' takes Sunday from index 0. Example: with only Monday and Sunday enabled the mask is M-----S.
	''' </summary>
	Public Overloads Overrides Function ToString() As String
		Dim zDayString As Char()
		zDayString = "MTWTFSS".ToCharArray
		For zIterator As Integer = 1 To 7
			If Me.RunOnDay(zIterator Mod 7) = False Then
				zDayString(zIterator - 1) = "-"c
			End If
		Next
		Return String.Format("Days({0}) StartTime({1}) EndTime({2}) Minutes({3})",
							 New String(zDayString),
							 Me.StartTime.ToString,
							 Me.EndTime.ToString,
							 Me.Minutes)
	End Function

End Class
