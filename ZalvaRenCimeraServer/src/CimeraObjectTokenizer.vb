' Splits the reader's text into lowercased tokens at each '/' and records each token's character
' offsets. Each IncrementToken call returns one token. mintTokenStart carries the next token's
' offset from one call to the next, and mblnDone ends output once the reader runs out. Reset
' clears both fields so the tokenizer can be reused.
Imports Lucene.Net.Analysis.TokenAttributes

Public Class CimeraObjectTokenizer
    Inherits Lucene.Net.Analysis.Tokenizer

    Private mintTokenStart As Integer
    Private mblnDone As Boolean
    Private mzTermAttr As ICharTermAttribute
    Private mzOffsetAttr As IOffsetAttribute

    Public Sub New(ByVal input As System.IO.TextReader)
        MyBase.New(input)

        Me.mintTokenStart = 0
        Me.mblnDone = False

        Me.mzTermAttr = Me.AddAttribute(Of ICharTermAttribute)()
        Me.mzOffsetAttr = Me.AddAttribute(Of IOffsetAttribute)()
    End Sub

    Public Overrides Sub Reset()
        MyBase.Reset()
        Me.ClearAttributes()
        Me.mintTokenStart = 0
        Me.mblnDone = False
    End Sub

    Public NotOverridable Overrides Function IncrementToken() As Boolean
        Dim intItem As Integer
        Dim chrItem As Char
        Dim strItem As String

        If Me.mblnDone = True Then
            Return False
        End If

        Dim strToken As String = ""
        intItem = Me.m_input.Read

        While intItem > 0
            chrItem = ChrW(intItem)

            If chrItem = "/" Then
                Me.mzTermAttr.SetEmpty().Append(strToken.ToLower)
                Me.mzOffsetAttr.SetOffset(Me.mintTokenStart, Me.mintTokenStart + strToken.Length)

                ' This skips the token and its '/'. For example, "a/bc" gives "a" at 0-1 and then
                ' "bc" at 2-4.
                Me.mintTokenStart += strToken.Length + 1

                Return True
            Else
                strItem = chrItem
            End If

            strToken &= strItem
            intItem = Me.m_input.Read
        End While

        Me.mblnDone = True

        ' A '/' right after another '/' still gives an empty token, but text that ends with '/'
        ' gives no final empty token.
        If strToken <> "" Then
            Me.mzTermAttr.SetEmpty().Append(strToken.ToLower)
            Me.mzOffsetAttr.SetOffset(Me.mintTokenStart, Me.mintTokenStart + strToken.Length)
            Return True
        Else
            Return False
        End If
    End Function
End Class
