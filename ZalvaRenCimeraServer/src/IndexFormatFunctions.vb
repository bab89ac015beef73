''' <summary>
''' Turns typed values into text whose string order matches value order, so term range queries work
''' on numbers.
''' </summary>
Public MustInherit Class IndexFormatFunctions
    Public Shared Function FormatBoolean(ByVal rstrValue As String) As String
        Dim blnValue As Boolean

        Try
            blnValue = CBool(rstrValue)
        Catch ex As Exception
            'not a boolean value
            Throw New BooleanFieldParseException("'" & rstrValue & "' is not a boolean value")
        End Try

        ' Every accepted spelling, such as "true" or "1", becomes the single term "True".
        Return blnValue.ToString
    End Function

    Public Shared Function FormatDouble(ByVal rstrValue As String) As String
        Dim dblValue As Double
        Dim lngValue As Long
        Dim intExp As Integer
        Dim strSign As String
        Dim strItems() As String

        Try
            dblValue = CDbl(rstrValue)
        Catch ex As Exception
            'not a number
            Throw New FloatFieldParseException("'" & rstrValue & "' is not a floating point number")
        End Try

        ' "1" sorts after every negative ("0...") and before every other positive ("1..."), which
        ' is where zero belongs.
        If dblValue = 0 Then
            Return "1" 'special case for 0
        End If

        ' 1.5 gives "1.5000000000000000E+000": mantissa 15000000000000000, exponent 0.
        strItems = dblValue.ToString("E16").Split(CChar("E"))
        lngValue = CLng(strItems(0).Replace(".", ""))
        intExp = CInt(strItems(1))

        If lngValue < 0 Then
            strSign = "0"
            lngValue = Long.MaxValue + lngValue '2's complement
            intExp = 500 - intExp 'negative numbers - bigger exponent is smaller
        Else
            strSign = "1"
            intExp = 500 + intExp 'positive numbers - bigger exponent is bigger
        End If

        ' A Double exponent lies between -324 and 308, so the adjusted exponent stays within 176
        ' to 824 and always has three digits. 1.5 becomes "1500" & "15000000000000000"; -1.5
        ' becomes "0500" & "9208372036854775807".
        Return strSign & intExp.ToString.PadLeft(3, "0"c) & lngValue.ToString
    End Function

    Public Shared Function FormatLong(ByVal rstrValue As String) As String
        Dim lngValue As Long

        '//convert to long so it will throw if it isnt a number
        Try
            lngValue = CLng(rstrValue)
        Catch ex As Exception
            'not an integer
            Throw New LongIntegerFieldParseException("'" & rstrValue & "' is not an integer")
        End Try

        'pad with numbers as there are so many possibilities
        If lngValue < 0 Then
            '2's complement each negative value so that
            '-1 (0)9223372036854775807 becomes 0-9223372036854775808
            'this way anything starting with a 0 is negative and anything
            'with a 1 is positive meaning that -1 (01) will be higher than -2 (00)
            'when their value is checked as strings
            lngValue = lngValue - Long.MinValue
            ' Subtracting Long.MinValue maps -9223372036854775808..-1 onto 0..9223372036854775807
            ' without overflow; -2 gives "09223372036854775806".
            Return CStr(lngValue).PadLeft(20, "0"c) 'highest number 18,446,744,073,709,551,615 (20 digits)
        Else
            ' Zero and positive values also take 20 characters: 5 gives "10000000000000000005".
            Return "1" & CStr(lngValue).PadLeft(19, "0"c)
        End If
    End Function
End Class

Public Class LongIntegerFieldParseException
    Inherits System.Exception

    Public Sub New(ByVal rstrMsg As String)
        MyBase.New(rstrMsg)
    End Sub
End Class

Public Class FloatFieldParseException
    Inherits System.Exception

    Public Sub New(ByVal rstrMsg As String)
        MyBase.New(rstrMsg)
    End Sub
End Class

Public Class BooleanFieldParseException
    Inherits System.Exception

    Public Sub New(ByVal rstrMsg As String)
        MyBase.New(rstrMsg)
    End Sub
End Class
