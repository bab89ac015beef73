' Stand-in for the maker's ZalvaRen.Utilities library, which no registry serves.
' It has only the members the code calls: ErrorHandling's return-code levels, three file helpers,
' the user's time zone and a stopwatch.
Namespace ZalvaRen.Utilities

    ''' <summary>
    ''' Return-code levels: 0 is success; a code at or above a level has that severity.
    ''' </summary>
    Public NotInheritable Class ErrorHandling
        Public Const RC_Warning As Integer = 4
        Public Const RC_Error As Integer = 8
        Public Const RC_Severe As Integer = 12
        Public Const RC_Crash As Integer = 16
    End Class

    Public NotInheritable Class FileOperations

        ''' <summary>
        ''' A new, empty file in the temp folder with the given extension (without the dot);
        ''' the caller deletes it.
        ''' </summary>
        Public Shared Function GetTempFileName(ByVal rstrExtension As String) As String
            Dim strPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & "." & rstrExtension)
            IO.File.WriteAllText(strPath, "")
            Return strPath
        End Function

        Public Shared Function File_To_String(ByVal rstrPath As String) As String
            Return IO.File.ReadAllText(rstrPath)
        End Function

        ''' <summary>
        ''' Reads the whole file into rstrText; returns 0, or 8 with rstrText empty when the file
        ''' cannot be read.
        ''' </summary>
        Public Shared Function File_To_String(ByVal rstrPath As String, ByRef rstrText As String) As Integer
            Try
                rstrText = IO.File.ReadAllText(rstrPath)
                Return 0
            Catch ex As Exception
                rstrText = ""
                Return ErrorHandling.RC_Error
            End Try
        End Function

        Public Shared Sub TurnOffReadOnly(ByVal rstrPath As String)
            Dim zInfo As New IO.FileInfo(rstrPath)
            If zInfo.Exists Then zInfo.IsReadOnly = False
        End Sub

    End Class

    Public NotInheritable Class Globals

        ''' <summary>
        ''' The time zone the user sees dates in: the machine's local zone.
        ''' </summary>
        Public Shared Function GetUsersTimeZone() As TimeZoneInfo
            Return TimeZoneInfo.Local
        End Function

        ''' <summary>
        ''' Moves a date into the user's time zone. A date of unspecified kind is taken as local.
        ''' </summary>
        Public Shared Function ConvertDateToUsersTimeZone(ByVal rdtDate As Date) As Date
            If rdtDate.Kind = DateTimeKind.Unspecified Then rdtDate = DateTime.SpecifyKind(rdtDate, DateTimeKind.Local)
            Return TimeZoneInfo.ConvertTime(rdtDate, GetUsersTimeZone())
        End Function

    End Class

    Public NotInheritable Class DateAndTime

        ''' <summary>
        ''' Measures elapsed time from its creation.
        ''' </summary>
        Public Class StopWatch
            Inherits System.Diagnostics.Stopwatch

            Public Sub New()
                MyBase.New()
                Start()
            End Sub
        End Class

    End Class

End Namespace
