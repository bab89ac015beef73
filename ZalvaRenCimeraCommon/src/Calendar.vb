' Keeps a job's schedule as a list of CalendarEntry objects and reports the earliest next run
' across them. When the calendar is rebuilt from a SerializedObject or XMLSerializedObject, the
' NewMember overrides turn each child into an entry. They recognise only the CalendarEntry_Daily
' class name and skip any other. GetNextRunDate asks every entry for its next run from the same
' last-run time and keeps the minimum. ToString gives one line per entry, and ScheduledJob
' compares that text in its audit details.
#Region " Option Statements "
Option Explicit On
Option Strict On
Option Infer Off
#End Region

#Region " Imports "

Imports System.Runtime.Serialization

#End Region

<Serializable()>
Public Class Calendar
    Inherits XMLSerializableTypedArrayList

#Region " Construction / Destruction (New, Dispose) "

    Public Sub New()
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject)
    End Sub

    ''' <summary>
    ''' Children are matched on the short type name. A child with any other class name is dropped
    ''' without error, so a new entry subclass needs a branch here and in the XML overload below.
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        If rzSO.ClassName = GetType(CalendarEntry_Daily).Name Then
            Me.Add(New CalendarEntry_Daily(rzSO))
        End If
    End Sub
    Protected Overrides Sub NewMember(ByVal rzXMLSerializedObject As XMLSerializedObject)
        If rzXMLSerializedObject.ClassName = GetType(CalendarEntry_Daily).Name Then
            Me.Add(New CalendarEntry_Daily(rzXMLSerializedObject))
        End If
    End Sub

#End Region

#Region " Public Procedures and Functions "

    ''' <summary>
    ''' This is a typed overload. The cast in Item and the CalendarEntry loops below throw
    ''' InvalidCastException if a member of another type is added through a base Add.
    ''' </summary>
    Public Overloads Sub Add(ByVal rzCalendar As CalendarEntry)
        MyBase.Add(rzCalendar)
    End Sub

#End Region

#Region " Public Properties and Readonly Properties "

    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As CalendarEntry
        Get
            Return CType(MyBase.Item(rintIndex), CalendarEntry)
        End Get
    End Property

#End Region

#Region " Other Public Methods "
    ''' <summary>
    ''' Starts at DateTime.MaxValue and keeps the smallest result, so entries giving 10:00 and 08:00
    ''' yield 08:00. An empty calendar returns DateTime.MaxValue unchanged.
    ''' </summary>
    Public Function GetNextRunDate(ByVal rdteLastRun As DateTime) As DateTime
        'walk through the calendar and find the minimum run date based on the calendar date
        Dim rdteNextRunDate As DateTime = DateTime.MaxValue
        Dim rdteCalcNextRunDate As DateTime

        For Each rzCalendarEntry As CalendarEntry In Me
            rdteCalcNextRunDate = rzCalendarEntry.CalculateNextRun(rdteLastRun)
            If rdteCalcNextRunDate < rdteNextRunDate Then
                rdteNextRunDate = rdteCalcNextRunDate
            End If
        Next

        Return rdteNextRunDate

    End Function
    Public Overrides Function ToString() As String
        Dim rzStrings As New Strings

        For Each rzEntry As CalendarEntry In Me
            rzStrings.Add(rzEntry.ToString)
        Next

        Return rzStrings.ToString(vbCrLf)


    End Function

#End Region

End Class

<Serializable()>
Public MustInherit Class CalendarEntry
    ' Base class for inheritance from a single class that will determine when the job should run according
    ' to its schedule
    Implements ICimeraSerializableXML
#Region " Construction / Destruction (New, Dispose) "


#End Region

#Region "Calendar Processing Functions - MustOverride"

    ''' <summary>
    ''' This function calculates when the job should have next run
    ''' </summary>
    ''' <returns>The date on which the job should run</returns>
    ''' <remarks></remarks>
    Public MustOverride Function CalculateNextRun(ByVal rdteLastRun As DateTime) As DateTime

#End Region

#Region " Serialization & Complare"

    Public MustOverride Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
    Public MustOverride Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
#End Region

End Class
