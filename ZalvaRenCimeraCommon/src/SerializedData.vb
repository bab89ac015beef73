' Holds a flat, ordered list of string values and converts it to and from the bracketed text
' format. ToString escapes each value and wraps it in "[" and "]", and the string constructor
' parses that text back into the same list. Text that starts with ChrW(1), or that comes with
' explicit delimiters, goes to DeSerializeOldStyle, which reads fields without any escaping.
' Brackets nested inside a field are tracked by depth, so an embedded bracketed child stays one
' value.
Option Explicit On
Public Class SerializedData : Inherits SerializedBase

    Private mzValues As Strings

    Public Sub New()
        MyBase.New()
        mzValues = New Strings
    End Sub

    ''' <summary>
    ''' A call with exactly one String argument binds to the parsing constructor below rather than
    ''' to this one. To store a single raw value, pass a String array.
    ''' </summary>
    Public Sub New(ByVal ParamArray rstrValues() As String)
        Me.New()
        For Each mstrValue As String In rstrValues
            Me.mzValues.Add(mstrValue)
        Next
    End Sub

    Public Sub New(ByVal rstrSerializedString As String)
        Me.New()
        ' Null or empty input leaves the list empty, so IsEmpty returns True.
        If Not String.IsNullOrEmpty(rstrSerializedString) Then
            If rstrSerializedString.StartsWith(START_FIELD_CHAR_OLD_FORMAT) Then
                DeSerializeOldStyle(rstrSerializedString, START_FIELD_CHAR_OLD_FORMAT, END_FIELD_CHAR_OLD_FORMAT)
                Exit Sub
            End If

            ' State 0 is between fields, where only spaces and an unescaped "[" are accepted and
            ' anything else throws. State 1 is inside a top-level field, and each state from 2 up
            ' is one more level of unescaped nesting inside that field.
            Dim mintState As Int32 = 0 ' starting state 
            Dim mzStringBuilder As New Text.StringBuilder
            Dim mcaTrueSerializedString() As Char = rstrSerializedString.ToCharArray
            For ii As Int32 = 0 To mcaTrueSerializedString.Length - 1
                Dim lc As Char = mcaTrueSerializedString(ii)
                Dim lcIsEscapeChar As Boolean = False
                ' The escape character and the character after it are read as one unit, so an
                ' escaped bracket never changes the state. Inside a field, both characters are
                ' copied as they are and resolved later by DeEscapeString.
                If lc = ESCAPE_CHAR Then
                    lcIsEscapeChar = True
                    ii = ii + 1
                    lc = mcaTrueSerializedString(ii)
                End If
                Select Case mintState
                    Case 0
                        If Not lcIsEscapeChar AndAlso lc = START_FIELD_CHAR Then
                            mintState = 1
                        Else
                            If lc = " "c Then
                                ' OK
                            Else
                                Throw New BadSerializedDataException
                            End If
                        End If
                    Case 1
                        If Not lcIsEscapeChar AndAlso lc = END_FIELD_CHAR Then
                            ' Tracing "[a] [b/]c]" gives state 1 on "[" and the value "a" at the
                            ' first "]". The space is skipped, "/]" is copied as escaped text, and
                            ' the final unescaped "]" adds DeEscapeString("b/]c"), which is "b]c".
                            ' Text left in an unclosed field at the end is not added.
                            mzValues.Add(DeEscapeString(mzStringBuilder))
                            mzStringBuilder = New Text.StringBuilder
                            mintState = 0
                        Else
                            If lcIsEscapeChar Then
                                mzStringBuilder.Append(ESCAPE_CHAR)
                            End If
                            mzStringBuilder.Append(lc)
                            If Not lcIsEscapeChar AndAlso lc = START_FIELD_CHAR Then
                                mintState = 2
                            End If
                        End If
                    ' Nested brackets are copied as they are; depth rises on "[" and falls on "]".
                    ' The field closes only when depth has returned to 1 and state 1 then sees an
                    ' unescaped "]".
                    Case Else
                        If lcIsEscapeChar Then
                            mzStringBuilder.Append(ESCAPE_CHAR)
                        End If
                        mzStringBuilder.Append(lc)
                        If Not lcIsEscapeChar Then
                            If lc = START_FIELD_CHAR Then
                                mintState += 1
                            ElseIf lc = END_FIELD_CHAR Then
                                mintState -= 1
                            End If
                        End If
                End Select
            Next
        End If
    End Sub

    Public Sub New(ByVal rstrSerializedString As String, ByVal rStartChar As Char, ByVal rEndChar As Char)
        Me.New()
        DeSerializeOldStyle(rstrSerializedString, rStartChar, rEndChar)
    End Sub

    ''' <summary>
    ''' The states are the same as in the escaped parser, but characters are taken literally and
    ''' values are stored without de-escaping.
    ''' </summary>
    Private Sub DeSerializeOldStyle(ByVal rstrSerializedString As String, ByVal rStartChar As Char, ByVal rEndChar As Char)
        ' This method implements the old style serialization method,
        ' where each field is enclosed by rStartChar and rEndChar without escaping.
        Dim mintState As Int32 = 0 ' starting state 
        Dim mzStringBuilder As New Text.StringBuilder
        Dim mcaTrueSerializedString() As Char = rstrSerializedString.ToCharArray

        For Each c As Char In mcaTrueSerializedString
            Select Case mintState
                Case 0
                    If c = rStartChar Then
                        mintState = 1
                    ElseIf c = " "c Then
                        ' OK
                    Else
                        Throw New BadSerializedDataException
                    End If

                Case 1
                    If c = rEndChar Then
                        mzValues.Add(mzStringBuilder.ToString)
                        mzStringBuilder = New Text.StringBuilder
                        mintState = 0
                    Else
                        mzStringBuilder.Append(c)
                        If c = rStartChar Then
                            ' we have an embedded child here.
                            mintState = 2
                        End If
                    End If

                Case Else
                    mzStringBuilder.Append(c)
                    If c = rStartChar Then
                        mintState += 1
                    ElseIf c = rEndChar Then
                        mintState -= 1
                    End If

            End Select
        Next
    End Sub

    Public Overrides Function ToString() As String
        Dim lzResult As New Text.StringBuilder
        For Each mstrValue As String In mzValues
            lzResult.Append(START_FIELD_CHAR)
            lzResult.Append(EscapeString(mstrValue))
            lzResult.Append(END_FIELD_CHAR)
        Next
        Return lzResult.ToString
    End Function
    ''' <summary>
    ''' Values are written without escaping, so a value that contains rStartChar or rEndChar is read
    ''' back by DeSerializeOldStyle as nesting.
    ''' </summary>
    Public Overloads Function ToString(ByVal rStartChar As Char, ByVal rEndChar As Char) As String
        Dim lzResult As New Text.StringBuilder
        For Each mstrValue As String In mzValues
            lzResult.Append(rStartChar)
            lzResult.Append(mstrValue) 'don't have to escape the string for old style
            lzResult.Append(rEndChar)
        Next
        Return lzResult.ToString
    End Function
    Public ReadOnly Property Values() As Strings
        Get
            Return mzValues
        End Get
    End Property
    Public Overloads Function IsEmpty() As Boolean
        Return mzValues.Count = 0
    End Function

End Class
