''' <summary>
''' Supplies the field delimiters and the escaping for the bracketed text format used by the
''' serializers. A field is wrapped in "[" and "]", and inside it "/" escapes those two characters
''' and itself. Subclasses call EscapeString when writing and DeEscapeString when reading. The
''' ChrW(1)/ChrW(2) pair marks the unescaped format, which readers detect by its first character.
''' </summary>
Public MustInherit Class SerializedBase
    Public Const START_FIELD_CHAR As Char = "["c
    Public Const END_FIELD_CHAR As Char = "]"c
    Public Const ESCAPE_CHAR As Char = "/"c
    Public Const START_FIELD_CHAR_OLD_FORMAT As Char = ChrW(1)
    Public Const END_FIELD_CHAR_OLD_FORMAT As Char = ChrW(2)

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Prefixes each "[", "]" and "/" with "/". For example a[b/c becomes a/[b//c, so a field's
    ''' content never holds an unescaped delimiter.
    ''' </summary>
    Protected Shared Function EscapeString(ByVal rstrString As String) As String
        Dim lzResult As New Text.StringBuilder
        For Each c As Char In rstrString.ToCharArray
            Select Case c
                Case START_FIELD_CHAR
                    lzResult.Append(ESCAPE_CHAR & START_FIELD_CHAR)
                Case END_FIELD_CHAR
                    lzResult.Append(ESCAPE_CHAR & END_FIELD_CHAR)
                Case ESCAPE_CHAR
                    lzResult.Append(ESCAPE_CHAR & ESCAPE_CHAR)
                Case Else
                    lzResult.Append(c)
            End Select
        Next
        Return lzResult.ToString
    End Function

    ''' <summary>
    ''' Reverses EscapeString, so a/[b//c gives back a[b/c. A "/" before any other character is kept
    ''' together with that character, and a trailing lone "/" is kept, so unescaped text passes
    ''' through almost unchanged.
    ''' </summary>
    Protected Shared Function DeEscapeString(ByVal rzString As Text.StringBuilder) As String
        If rzString.Length = 0 Then
            Return ""
        Else
            Dim lzDeEscapedString As New Text.StringBuilder
            Dim llEscapeCharFound As Boolean = False
            For ii As Int32 = 0 To rzString.Length - 1
                Dim lc As Char = rzString.Chars(ii)

                If llEscapeCharFound Then
                    Select Case lc
                        Case START_FIELD_CHAR
                            lzDeEscapedString.Append(START_FIELD_CHAR)
                        Case END_FIELD_CHAR
                            lzDeEscapedString.Append(END_FIELD_CHAR)
                        Case ESCAPE_CHAR
                            lzDeEscapedString.Append(ESCAPE_CHAR)
                        Case Else
                            lzDeEscapedString.Append(ESCAPE_CHAR)
                            lzDeEscapedString.Append(lc)
                    End Select
                    llEscapeCharFound = False
                Else
                    If lc = ESCAPE_CHAR Then
                        llEscapeCharFound = True
                    Else
                        lzDeEscapedString.Append(lc)
                    End If
                End If
            Next
            If llEscapeCharFound Then
                lzDeEscapedString.Append(ESCAPE_CHAR)
            End If
            Return lzDeEscapedString.ToString
        End If
    End Function

End Class
