''' <summary>
''' Identifies one end of a valid link: the valid link id plus the direction it is followed in.
''' Its string form is the id, a colon and the direction letter, e.g. "VLK:$HISTORY:F"; link sets
''' are keyed by that string.
''' </summary>
Public Class ValidLinkKey

    Public Id As String
    Public Direction As ValidLink.Direction

    Public Sub New(ByVal rstrValidLinkId As String, ByVal reDirection As ValidLink.Direction)
        Id = rstrValidLinkId
        Direction = reDirection
    End Sub

    Public Sub New(ByVal rstrValidLinkId As String, ByVal rstrDirection As String)
        Me.New(rstrValidLinkId, CType([Enum].Parse(GetType(ValidLink.Direction), rstrDirection, True), ValidLink.Direction))
    End Sub

    ''' <summary>
    ''' Takes the string form; the direction follows the last colon. Text without a direction
    ''' throws.
    ''' </summary>
    Public Sub New(ByVal rstrKey As String)
        Me.New(rstrKey.Substring(0, rstrKey.LastIndexOf(":"c)), rstrKey.Substring(rstrKey.LastIndexOf(":"c) + 1))
    End Sub

    Public Shared Function GetReverseDirection(ByVal reDirection As ValidLink.Direction) As ValidLink.Direction
        Select Case reDirection
            Case ValidLink.Direction.F : Return ValidLink.Direction.R
            Case ValidLink.Direction.R : Return ValidLink.Direction.F
            Case Else : Return reDirection
        End Select
    End Function

    ''' <summary>
    ''' The same valid link followed the other way.
    ''' </summary>
    Public Function ToReverseKey() As ValidLinkKey
        Return New ValidLinkKey(Id, GetReverseDirection(Direction))
    End Function

    Public Overrides Function ToString() As String
        Return Id & ":" & Direction.ToString
    End Function

End Class
