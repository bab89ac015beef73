' Small string helpers that treat Nothing as an empty string and turn control characters into
' spaces.
Namespace Extensions

    Module StringExtensions

        Public Function EmptyIfNull(ByVal [this] As String) As String
            ' VB string comparison treats Nothing as equal to "", so a Nothing input returns "".
            If [this] = "" Then
                Return ""
            Else
                Return [this]
            End If
        End Function

        Public Function ToUpperIfNotNull(ByVal [this] As String) As String
            Return EmptyIfNull([this]).ToUpper
        End Function

        Public Function RemoveControlChars(ByVal [this] As String) As String
            ' A CRLF pair becomes a single space first, so "a" CRLF "b" gives "a b" rather than
            ' two spaces; a Nothing input throws here.
            Dim strPrep As String = [this].Replace(vbCrLf, " ")
            Dim charArray() As Char = strPrep.ToCharArray()
            For i As Integer = 0 To charArray.Length - 1
                If charArray(i) < " "c Then charArray(i) = " "c
            Next
            Return New String(charArray)
        End Function

    End Module

End Namespace
