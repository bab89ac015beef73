''' <summary>
''' Defines a message-only exception for invalid Cimera time zones, and a plain holder pairing an
''' index with a Windows time zone name and an Olson name.
''' </summary>
Public Class InvalidCimeraTimeZoneException
    Inherits Exception

    Public Sub New(rstrMsg As String)
        MyBase.New(rstrMsg)
    End Sub
End Class

Public Class CimeraTimeZoneInfo
    Public Index As Integer
    Public WindowsName As String
    Public OlsonName As String

    Public Sub New(rintIndex As Integer, rstrWindowsName As String, rstrOlsonName As String)
        Index = rintIndex
        WindowsName = rstrWindowsName
        OlsonName = rstrOlsonName
    End Sub
End Class
