' Turns query text into a flat list of typed tokens that a parser can walk with a cursor, and
' defines the token classes and a keyed collection of reason rules. CQLTokenizer scans the text
' one character at a time, tracking line and column in a shared TextPos, and each recognised piece
' becomes a ParserToken subclass stamped with its start position. GetTokens collects these into a
' ParserTokenStream, drops comments and checks that parentheses balance. The stream's cursor
' methods (peek, consume, look back) let a parser move through the tokens in order. Operator
' tokens convert themselves to QueryCondition operators, and logical operators carry a precedence.
Imports ZalvaRen.CIMERA.WebServices.Data

''' <summary>
''' Build one instance per query text and call GetTokens once; the read position is never reset, so
''' a second call starts at the end and returns an empty stream.
''' </summary>
Public Class CQLTokenizer
    ''' <summary>
    ''' Holds the input with one extra trailing space, so one-character lookahead past the last real
    ''' character stays inside the string.
    ''' </summary>
    Private mstrCQL As String = ""
    ''' <summary>
    ''' Index of the next unread character in mstrCQL and mchrCQL; only GetNextToken advances it.
    ''' </summary>
    Private mintCurrentPos As Integer = 0
    Private mchrCQL() As Char
    ''' <summary>
    ''' Index of the last real input character; any index above it points at the added trailing
    ''' space.
    ''' </summary>
    Private mintLastChar As Integer = 0
    ''' <summary>
    ''' Line and column of mintCurrentPos, moved forward in step with it so errors and tokens can
    ''' report where they are.
    ''' </summary>
    Private mzPos As New TextPos

    Public Class TokenizerException : Inherits Exception
        Public Sub New(rzPos As TextPos, rstrMessage As String)
            MyBase.New(rstrMessage + ". Position: " + rzPos.ToString)
        End Sub
    End Class
    ''' <summary>
    ''' An empty string gives mintLastChar = -1 and text " ", so the first GetNextToken call returns
    ''' Nothing and no tokens are produced.
    ''' </summary>
    Public Sub New(rstrCQL As String)
        mintLastChar = rstrCQL.Length - 1
        mstrCQL = rstrCQL + " "
        mchrCQL = mstrCQL.ToCharArray
    End Sub

    ''' <summary>
    ''' Pulls tokens until GetNextToken returns Nothing, counting parenthesis depth as it goes and
    ''' keeping every token except comments.
    ''' </summary>
    Public Function GetTokens() As ParserTokenStream
        Dim zTS As New ParserTokenStream
        Dim zPT As ParserToken
        Dim lngParenLevel As Integer = 0

        zPT = GetNextToken()
        Do Until zPT Is Nothing
            If TypeOf (zPT) Is ParserToken_OpenParenthesis Then
                lngParenLevel += 1
            End If
            If TypeOf (zPT) Is ParserToken_CloseParenthesis Then
                lngParenLevel -= 1
            End If
            If Not TypeOf (zPT) Is parserToken_Comment Then
                'Ignore Comment Tokens
                zTS.Add(zPT)
            End If
            zPT = GetNextToken()
        Loop
        ' Only the final depth is checked, and the error carries the position reached at the end
        ' of the input, not the position of the unmatched parenthesis.
        If lngParenLevel <> 0 Then
            Throw New TokenizerException(mzPos, "Mismatched parentheses")
        End If
        Return zTS
    End Function
    ''' <summary>
    ''' Returns the next token starting at mintCurrentPos, or Nothing once only the trailing space
    ''' remains; errors raise TokenizerException.
    ''' </summary>
    Private Function GetNextToken() As ParserToken
        Dim zPT As ParserToken
        Dim zPosStart As TextPos
        Dim chrNextChar As Char
        Dim zSB As System.Text.StringBuilder
        Dim zCommentSB As System.Text.StringBuilder
        Dim zStringSB As System.Text.StringBuilder
        Dim zTokenSB As System.Text.StringBuilder

        ' Only spaces and CR LF pairs count as whitespace; a tab, a lone CR or a lone LF falls
        ' through to the invalid character error further down.
        Do While mchrCQL(mintCurrentPos) = " "c OrElse mstrCQL.Substring(mintCurrentPos, 2) = vbCrLf
            ' The trailing space keeps this loop running one step past the real text, so end of
            ' input is always detected here.
            If mintCurrentPos > mintLastChar Then
                'End of string
                Return Nothing
            End If
            If mchrCQL(mintCurrentPos) = " "c Then
                mintCurrentPos += 1
                mzPos.Char += 1
            Else
                mintCurrentPos += 2
                mzPos.NewLine()
            End If
        Loop

        ' Copied, because mzPos keeps changing; without the copy every token would share one
        ' object and report the final position.
        zPosStart = New TextPos(mzPos)

        chrNextChar = mchrCQL(mintCurrentPos)
        Select Case (chrNextChar)
            Case ","c
                mintCurrentPos += 1
                mzPos.Char += 1
                zPT = New ParserToken_Comma(zPosStart)
            Case "("c
                mintCurrentPos += 1
                mzPos.Char += 1
                zPT = New ParserToken_OpenParenthesis(zPosStart)
            Case ")"c
                mintCurrentPos += 1
                mzPos.Char += 1
                zPT = New ParserToken_CloseParenthesis(zPosStart)
            Case "="c
                mintCurrentPos += 1
                mzPos.Char += 1
                zPT = New ParserToken_EQ(zPosStart)
            ' Lookahead is always in range, because the trailing space follows the last character.
            Case ">"c
                If mchrCQL(mintCurrentPos + 1) = "=" Then
                    mintCurrentPos += 2
                    mzPos.Char += 2
                    zPT = New ParserToken_GE(zPosStart)
                Else
                    mintCurrentPos += 1
                    mzPos.Char += 1
                    zPT = New ParserToken_GT(zPosStart)
                End If
            ' "<=" gives LE and "<>" gives NE; any other following character leaves a plain LT,
            ' which uses only one character.
            Case "<"c
                If mchrCQL(mintCurrentPos + 1) = "=" Then
                    mintCurrentPos += 2
                    mzPos.Char += 2
                    zPT = New ParserToken_LE(zPosStart)
                ElseIf mchrCQL(mintCurrentPos + 1) = ">" Then
                    mintCurrentPos += 2
                    mzPos.Char += 2
                    zPT = New ParserToken_NE(zPosStart)
                Else
                    mintCurrentPos += 1
                    mzPos.Char += 1
                    zPT = New ParserToken_LT(zPosStart)
                End If
            ' A bracketed name is read up to the next "]" on the same line, with no escape for "]"
            ' inside it.
            Case "["c
                mintCurrentPos += 1
                mzPos.Char += 1
                zStringSB = New System.Text.StringBuilder()
                ' The trailing space stops the loop if no "]" appears, and the check below then
                ' reports the missing bracket.
                Do Until mchrCQL(mintCurrentPos) = "]" OrElse mintCurrentPos > mintLastChar
                    If mstrCQL.Substring(mintCurrentPos, 2) = vbCrLf Then
                        Throw New TokenizerException(mzPos, "Unexpected line break found")
                    Else
                        zStringSB.Append(mchrCQL(mintCurrentPos))
                        mintCurrentPos += 1
                        mzPos.Char += 1
                    End If
                Loop
                If mchrCQL(mintCurrentPos) = "]" Then
                    mintCurrentPos += 1
                    mzPos.Char += 1
                    ' Surrounding spaces are trimmed, so "[ Part No ]" becomes the String token
                    ' "Part No".
                    zPT = New ParserToken_String(zPosStart, zStringSB.ToString.Trim)
                Else
                    Throw New TokenizerException(mzPos, "No closing ']' found")
                End If
            Case "/"c
                If mchrCQL(mintCurrentPos + 1) = "*" Then
                    mintCurrentPos += 2
                    mzPos.Char += 2
                    zCommentSB = New System.Text.StringBuilder()

                    Do Until mintCurrentPos >= mintLastChar OrElse mstrCQL.Substring(mintCurrentPos, 2) = "*/"
                        If mstrCQL.Substring(mintCurrentPos, 2) = vbCrLf Then
                            zCommentSB.Append(vbCrLf)
                            mintCurrentPos += 2
                            mzPos.NewLine()
                        Else
                            zCommentSB.Append(mchrCQL(mintCurrentPos))
                            mintCurrentPos += 1
                            mzPos.Char += 1
                        End If
                    Loop
                    If mintCurrentPos >= mintLastChar Then
                        Throw New TokenizerException(zPosStart, "Comment not terminated with */")
                    Else
                        mintCurrentPos += 2
                        mzPos.Char += 2
                        zPT = New parserToken_Comment(zPosStart, zCommentSB.ToString)
                    End If
                Else
                    ' A lone "/" is not a token of its own, so it is reported like any other
                    ' unknown character.
                    Throw New TokenizerException(mzPos, "Invalid character '" & mchrCQL(mintCurrentPos) & "' found")
                End If
            ' A quoted string must close on the same line, and the quotes themselves are not kept
            ' in the Value.
            Case "'"c
                mintCurrentPos += 1
                mzPos.Char += 1
                zSB = New System.Text.StringBuilder()
                ' A quote ends the string only if the next character is not also a quote; the
                ' trailing space ends the loop if no closing quote exists.
                Do Until (mchrCQL(mintCurrentPos) = "'"c AndAlso mchrCQL(mintCurrentPos + 1) <> "'"c) OrElse mintCurrentPos > mintLastChar
                    If mstrCQL.Substring(mintCurrentPos, 2) = vbCrLf Then
                        Throw New TokenizerException(mzPos, "Unexpected line break found")
                    Else
                        ' Two quotes in a row stand for one: 'O''Brien' skips the first of the
                        ' pair and appends the second, giving the Value O'Brien.
                        If mchrCQL(mintCurrentPos) = "'"c AndAlso mchrCQL(mintCurrentPos + 1) = "'"c Then
                            'Doubled Quote - include only one 
                            mintCurrentPos += 1
                            mzPos.Char += 1
                        End If
                        zSB.Append(mchrCQL(mintCurrentPos))
                        mintCurrentPos += 1
                        mzPos.Char += 1
                    End If
                Loop
                If mchrCQL(mintCurrentPos) = "'"c Then
                    mintCurrentPos += 1
                    mzPos.Char += 1
                    zPT = New ParserToken_String(zPosStart, zSB.ToString)
                Else
                    Throw New TokenizerException(mzPos, "No closing quote found")
                End If
            ' A word starts with a letter, a digit or "-" and then runs on through letters, digits
            ' and the characters . : $ @ _ -, so "ITEM.Name" or "-12.5" is read as a single word.
            Case Else
                If Char.IsLetterOrDigit(mchrCQL(mintCurrentPos)) _
                    OrElse mchrCQL(mintCurrentPos) = "-"c Then
                    zTokenSB = New System.Text.StringBuilder
                    ' The loop always ends, at the latest on the trailing space, which is not in
                    ' the accepted set.
                    Do Until Not (Char.IsLetterOrDigit(mchrCQL(mintCurrentPos)) _
                            OrElse Char.IsDigit(mchrCQL(mintCurrentPos)) _
                            OrElse mchrCQL(mintCurrentPos) = "."c _
                            OrElse mchrCQL(mintCurrentPos) = ":"c _
                            OrElse mchrCQL(mintCurrentPos) = "$"c _
                            OrElse mchrCQL(mintCurrentPos) = "@"c _
                            OrElse mchrCQL(mintCurrentPos) = "_"c _
                            OrElse mchrCQL(mintCurrentPos) = "-"c)
                        zTokenSB.Append(mchrCQL(mintCurrentPos))
                        mintCurrentPos += 1
                        mzPos.Char += 1
                    Loop
                    Dim TokenString As String = zTokenSB.ToString

                    ' Keywords match in any case, so "find" and "Find" both give a FIND token,
                    ' whose Value is the fixed upper-case text.
                    Select Case TokenString.ToUpper
                        Case "FIND"
                            zPT = New parserToken_FIND(zPosStart)
                        Case "WHERE"
                            zPT = New parserToken_WHERE(zPosStart)
                        Case "ITEM"
                            zPT = New parserToken_ITEM(zPosStart)
                        Case "VERSION"
                            zPT = New parserToken_VERSION(zPosStart)
                        Case "AND"
                            zPT = New parserToken_AND(zPosStart)
                        Case "OR"
                            zPT = New parserToken_OR(zPosStart)
                        Case "NOT"
                            zPT = New parsertoken_NOT(zPosStart)
                        Case "IN"
                            zPT = New parserToken_IN(zPosStart)
                        Case "NOTIN"
                            zPT = New parserToken_NOTIN(zPosStart)
                        Case "LIKE"
                            zPT = New parserToken_LIKE(zPosStart)
                        Case "INLIKE"
                            zPT = New parserToken_INLIKE(zPosStart)
                        Case "ISNULL"
                            zPT = New ParserToken_ISNULL(zPosStart)
                        Case "ISNOTNULL"
                            zPT = New ParserToken_ISNOTNULL(zPosStart)
                        Case Else
                            ' Any other word, including numbers, becomes a String token that keeps
                            ' its original spelling.
                            zPT = New ParserToken_String(zPosStart, TokenString)
                    End Select
                Else
                    ' The error position is the offending character, which has not been consumed.
                    Throw New TokenizerException(mzPos, "Invalid character '" & mchrCQL(mintCurrentPos) & "' found")
                End If
        End Select
        Return zPT
    End Function
End Class
Public Class TextPos
    Public Line As Integer = 1
    Public [Char] As Integer = 1

    Public Sub New()

    End Sub
    Public Sub New(rzPos As TextPos)
        Me.Line = rzPos.Line
        Me.Char = rzPos.Char
    End Sub
    Public Sub New(rintLine As Integer, rintChar As Integer)
        Me.Line = rintLine
        Me.Char = rintChar
    End Sub
    ''' <summary>
    ''' Moves to column 1 of the next line; the tokenizer calls it for each CR LF pair.
    ''' </summary>
    Public Sub NewLine()
        Line += 1
        [Char] = 1
    End Sub
    Public Overrides Function ToString() As String
        Return "Line " & Line & ",Character " & [Char]
    End Function
End Class
''' <summary>
''' A token list with a read cursor; the cursor only moves forward, through ConsumeToken.
''' </summary>
Public Class ParserTokenStream : Inherits ArrayList
    Public Class NoMoreTokensException : Inherits Exception
    End Class
    ''' <summary>
    ''' Index of the token GetCurrentToken returns next; it equals Count once everything is
    ''' consumed.
    ''' </summary>
    Private mintCurrentToken As Integer = 0
    Public InitialPos As New TextPos

    Public Sub New()

    End Sub
    Public Sub New(zInitialPos As TextPos)
        InitialPos = zInitialPos
    End Sub
    Private Overloads Sub Add(obj As Object) 'Supress primitive overloads
    End Sub
    Private Overloads Sub AddRange(c As ICollection)
        'Supress primitive overloads
    End Sub
    Private Overloads Sub Insert(index As Integer, obj As Object)
        'Supress primitive overloads
    End Sub
    Private Overloads Sub InsertRange(index As Integer, c As ICollection)
        'Supress primitive overloads
    End Sub
    ''' <summary>
    ''' The typed overload GetTokens uses to append; it stores the token in the underlying
    ''' ArrayList.
    ''' </summary>
    Public Overloads Sub Add(rzToken As ParserToken)
        MyBase.Add(rzToken)
    End Sub
    ''' <summary>
    ''' Peeks without moving the cursor; throws NoMoreTokensException once all tokens are consumed.
    ''' </summary>
    Public Function GetCurrentToken() As ParserToken
        If EOF Then
            Throw New NoMoreTokensException
        End If
        Return MyBase.Item(mintCurrentToken)
    End Function
    ReadOnly Property CurrentTokenIndex As Integer
        Get
            Return mintCurrentToken
        End Get
    End Property
    ''' <summary>
    ''' Returns the token most recently consumed; it throws only when nothing has been consumed yet.
    ''' </summary>
    Public Function GetPreviousToken() As ParserToken
        If mintCurrentToken = 0 Then
            Throw New NoMoreTokensException
        End If
        Return MyBase.Item(mintCurrentToken - 1)
    End Function
    ''' <summary>
    ''' Returns the token under the cursor and moves the cursor past it, so the next GetCurrentToken
    ''' sees the following token.
    ''' </summary>
    Public Function ConsumeToken() As ParserToken
        If EOF Then
            Throw New NoMoreTokensException
        End If
        mintCurrentToken += 1
        Return MyBase.Item(mintCurrentToken - 1)
    End Function
    Public Function GetEOFPos() As TextPos
        If Me.Count = 0 Then
            Return New TextPos
        Else
            Dim zTok As ParserToken = MyBase.Item(Me.Count - 1)
            Dim zPos As New TextPos(zTok.Pos)
            zPos.Char += zTok.Value.Length
            Return zPos
        End If
    End Function
    ''' <summary>
    ''' True when the cursor has passed the last token, which is also the case for an empty stream.
    ''' </summary>
    ReadOnly Property EOF As Boolean
        Get
            If mintCurrentToken >= MyBase.Count Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' With 5 tokens and 2 consumed this gives 3; it ignores the cursor direction and never goes
    ''' below zero, because the cursor never passes Count.
    ''' </summary>
    ReadOnly Property TokensRemaining As Integer
        Get
            Return Me.Count - mintCurrentToken
        End Get
    End Property

    ''' <summary>
    ''' Reads by absolute index and leaves the cursor unchanged.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As ParserToken
        Get
            Return MyBase.Item(rintIndex)
        End Get
    End Property
End Class
''' <summary>
''' Pos is the start of the token in the query text; Value is the token text, fixed for punctuation
''' and keywords and taken from the input for strings and comments.
''' </summary>
Public MustInherit Class ParserToken
    Public Pos As TextPos
    Public Value As String
    Protected Sub New(rzPos As TextPos, rstrValue As String)
        Pos = rzPos
        Value = rstrValue
    End Sub
End Class
Public Class parserToken_Comment : Inherits ParserToken
    Public Sub New(rzPos As TextPos, rstrComment As String)
        MyBase.New(rzPos, rstrComment)
    End Sub
End Class
Public Class parserToken_FIND : Inherits ParserToken
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "FIND")
    End Sub
End Class
Public Class parserToken_WHERE : Inherits ParserToken
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "WHERE")
    End Sub
End Class
Public Class parserToken_ITEM : Inherits ParserToken
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "ITEM")
    End Sub
End Class
Public Class parserToken_VERSION : Inherits ParserToken
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "VERSION")
    End Sub
End Class
Public Class ParserToken_CloseParenthesis : Inherits ParserToken
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, ")")
    End Sub
End Class
Public Class ParserToken_Comma : Inherits ParserToken
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, ",")
    End Sub
End Class
''' <summary>
''' Base of every comparison operator; the three abstract subclasses below group the operators by
''' how many values follow them in the code's grouping.
''' </summary>
Public MustInherit Class ParserToken_Operator : Inherits ParserToken
    Protected Sub New(rzPos As TextPos, rstrValue As String)
        MyBase.New(rzPos, rstrValue)
    End Sub
    ''' <summary>
    ''' Picks the enum member by testing the concrete type of this token, one TypeOf check per case,
    ''' in order.
    ''' </summary>
    Public Function ToQueryOperator() As QueryCondition.QueryOperator
        Select Case True
            Case TypeOf (Me) Is ParserToken_EQ
                Return QueryCondition.QueryOperator.eEQ
            Case TypeOf (Me) Is ParserToken_GE
                Return QueryCondition.QueryOperator.eGE
            Case TypeOf (Me) Is ParserToken_GT
                Return QueryCondition.QueryOperator.eGT
            Case TypeOf (Me) Is ParserToken_LE
                Return QueryCondition.QueryOperator.eLE
            Case TypeOf (Me) Is ParserToken_LT
                Return QueryCondition.QueryOperator.eLT
            Case TypeOf (Me) Is ParserToken_NE
                Return QueryCondition.QueryOperator.eNE
            Case TypeOf (Me) Is parserToken_IN
                Return QueryCondition.QueryOperator.eIN
            Case TypeOf (Me) Is parserToken_NOTIN
                Return QueryCondition.QueryOperator.eNOTIN
            Case TypeOf (Me) Is ParserToken_ISNULL
                Return QueryCondition.QueryOperator.eISNULL
            Case TypeOf (Me) Is ParserToken_ISNOTNULL
                Return QueryCondition.QueryOperator.eISNOTNULL
            Case TypeOf (Me) Is parserToken_LIKE
                Return QueryCondition.QueryOperator.eLIKE
            Case TypeOf (Me) Is parserToken_INLIKE
                Return QueryCondition.QueryOperator.eINLIKE
            ' Reached only by an operator subclass that is not listed above.
            Case Else
                Throw New InvalidObjectStateException("TypeOf Me", Me.GetType.Name)
        End Select
    End Function
End Class
''' <summary>
''' Groups IN, NOTIN and INLIKE so one TypeOf test can recognise all three.
''' </summary>
Public MustInherit Class ParserToken_Operator_MultipleValues : Inherits ParserToken_Operator
    Protected Sub New(rzPos As TextPos, rstrValue As String)
        MyBase.New(rzPos, rstrValue)
    End Sub
End Class
Public Class parserToken_IN : Inherits ParserToken_Operator_MultipleValues
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "IN")
    End Sub
End Class
Public Class parserToken_NOTIN : Inherits ParserToken_Operator_MultipleValues
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "NOTIN")
    End Sub
End Class
Public Class parserToken_INLIKE : Inherits ParserToken_Operator_MultipleValues
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "INLIKE")
    End Sub
End Class
''' <summary>
''' Groups =, &lt;, &gt;, &lt;=, &gt;=, &lt;&gt; and LIKE.
''' </summary>
Public MustInherit Class ParserToken_Operator_SingleValue : Inherits ParserToken_Operator
    Protected Sub New(rzPos As TextPos, rstrValue As String)
        MyBase.New(rzPos, rstrValue)
    End Sub
End Class
Public Class ParserToken_EQ : Inherits ParserToken_Operator_SingleValue
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "=")
    End Sub
End Class
Public Class ParserToken_LT : Inherits ParserToken_Operator_SingleValue
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "<")
    End Sub
End Class
Public Class ParserToken_GT : Inherits ParserToken_Operator_SingleValue
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, ">")
    End Sub
End Class
Public Class ParserToken_LE : Inherits ParserToken_Operator_SingleValue
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "<=")
    End Sub
End Class
Public Class ParserToken_GE : Inherits ParserToken_Operator_SingleValue
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, ">=")
    End Sub
End Class
Public Class ParserToken_NE : Inherits ParserToken_Operator_SingleValue
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "<>")
    End Sub
End Class
Public Class parserToken_LIKE : Inherits ParserToken_Operator_SingleValue
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "LIKE")
    End Sub
End Class
''' <summary>
''' Groups ISNULL and ISNOTNULL.
''' </summary>
Public MustInherit Class ParserToken_Operator_NoValues : Inherits ParserToken_Operator
    Protected Sub New(rzPos As TextPos, rstrValue As String)
        MyBase.New(rzPos, rstrValue)
    End Sub
End Class
Public Class ParserToken_ISNULL : Inherits ParserToken_Operator_NoValues
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "ISNULL")
    End Sub
End Class
Public Class ParserToken_ISNOTNULL : Inherits ParserToken_Operator_NoValues
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "ISNOTNULL")
    End Sub
End Class
''' <summary>
''' Logical operators rank NOT 3, AND 2, OR 1, so NOT binds tightest and OR loosest.
''' </summary>
Public MustInherit Class parserToken_LogicalOperator : Inherits ParserToken
    Public MustOverride ReadOnly Property Precedence As Integer
    Protected Sub New(rzPos As TextPos, rstrValue As String)
        MyBase.New(rzPos, rstrValue)
    End Sub
End Class
''' <summary>
''' The open parenthesis is treated as a logical operator with precedence -1, below every real
''' operator; the close parenthesis is a plain token.
''' </summary>
Public Class ParserToken_OpenParenthesis : Inherits parserToken_LogicalOperator
    Public Overrides ReadOnly Property Precedence As Integer
        Get
            Return -1
        End Get
    End Property
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "(")
    End Sub
End Class
Public Class parserToken_AND : Inherits parserToken_LogicalOperator
    Public Overrides ReadOnly Property Precedence As Integer
        Get
            Return 2
        End Get
    End Property
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "AND")
    End Sub
End Class
Public Class parserToken_OR : Inherits parserToken_LogicalOperator
    Public Overrides ReadOnly Property Precedence As Integer
        Get
            Return 1
        End Get
    End Property
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "OR")
    End Sub
End Class
Public Class parsertoken_NOT : Inherits parserToken_LogicalOperator
    Public Overrides ReadOnly Property Precedence As Integer
        Get
            Return 3
        End Get
    End Property
    Public Sub New(rzPos As TextPos)
        MyBase.New(rzPos, "NOT")
    End Sub
End Class
''' <summary>
''' Produced for quoted text, bracketed names and any word that is not a keyword.
''' </summary>
Public Class ParserToken_String : Inherits ParserToken
    Public Sub New(rzPos As TextPos, rstrText As String)
        MyBase.New(rzPos, rstrText)
    End Sub
End Class
''' <summary>
''' A keyed collection of ReasonRule objects that can be rebuilt from either serialized form or from
''' runtime serialization.
''' </summary>
<Serializable>
Public Class ReasonRuleCollection : Inherits XMLSerializableKeyedCollectionBase
    Public Sub New()

    End Sub
    Public Sub New(rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub
    Public Sub New(rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject)
    End Sub
    Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Called for each serialized member while loading; each one becomes a ReasonRule stored under
    ''' its ID through Add.
    ''' </summary>
    Protected Overloads Overrides Sub NewMember(rzSO As SerializedObject)
        Me.Add(New ReasonRule(rzSO))
    End Sub
    Protected Overloads Overrides Sub NewMember(rzXMLSerializedObject As XMLSerializedObject)
        Me.Add(New ReasonRule(rzXMLSerializedObject))
    End Sub

    ''' <summary>
    ''' The rule's ID is the key, so FindRule lookups succeed only for rules whose IDs follow the
    ''' key format built there.
    ''' </summary>
    Public Overloads Sub Add(rzReasonRule As ReasonRule)
        AddItem(rzReasonRule, rzReasonRule.ID)
    End Sub
    Default Public Overloads ReadOnly Property Item(rintIndex As Integer) As ReasonRule
        Get
            Return DirectCast(MyBase.Item(rintIndex), ReasonRule)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(rstrKey As String) As ReasonRule
        Get
            Return DirectCast(MyBase.Item(rstrKey), ReasonRule)
        End Get
    End Property
    ''' <summary>
    ''' The key is the two enum values as integers joined by dots, for example type 3 and activity 5
    ''' give "3.5"; the key with the state ID, "3.5.S1", is tried first, then "3.5", then Nothing is
    ''' returned.
    ''' </summary>
    Public Function FindRule(reCIObjType As CIObject.CIObjectType, reActivityType As Activity.ActivityType, rstrToStateObjID As String) As ReasonRule
        Dim strKey As String = CInt(reCIObjType) & "." & CInt(reActivityType)
        Dim strKeyWithstate As String = strKey & "." & rstrToStateObjID
        If Exists(strKeyWithstate) Then
            Return Me.Item(strKeyWithstate)
        ElseIf Exists(strKey) Then
            Return Me.Item(strKey)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same lookup without the state step: only the "type.activity" key is tried.
    ''' </summary>
    Public Function FindRule(reCIObjType As CIObject.CIObjectType, reActivityType As Activity.ActivityType) As ReasonRule
        Dim strKey As String = CInt(reCIObjType) & "." & CInt(reActivityType)
        If Exists(strKey) Then
            Return Me.Item(strKey)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Each rule checks itself against the cache and gets this collection too, with problems
    ''' reported into rzCacheMsgs.
    ''' </summary>
    Public Sub CacheValidation(rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
        For Each zReasonRule As ReasonRule In Me
            zReasonRule.CacheValidation(rzCache, Me, rzCacheMsgs)
        Next
    End Sub
End Class
