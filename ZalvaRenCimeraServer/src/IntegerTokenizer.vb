' Turns the whole text of a field into one index term, and each class normalizes it differently.
' Boolean, integer and floating-point values go through the matching IndexFormatFunctions routine,
' while keywords are lowercased. In all four, the constructor registers the term and offset
' attributes, Reset clears them and rearms the done flag, and IncrementToken yields a token on its
' first call and False afterwards. Reset must run before a reused tokenizer reads new input, or it
' reports no tokens.
Imports System.IO
Imports Lucene.Net.Analysis
Imports Lucene.Net.Analysis.TokenAttributes
Imports Lucene.Net.Util

Public Class BooleanTokenizer
    Inherits Tokenizer

    ''' <summary>
    ''' Set by the first IncrementToken call so the single token is emitted once per input; only
    ''' Reset clears it.
    ''' </summary>
    Private mblnDone As Boolean = False
    Dim mzTermAttr As ICharTermAttribute
    Dim mzOffsetAttr As IOffsetAttribute

    Public Sub New(ByVal input As TextReader)
        MyBase.New(input)

        ' AddAttribute returns the instance shared with downstream consumers, so writing into
        ' these fields is how the token's text and offsets reach them.
        mzTermAttr = AddAttribute(Of ICharTermAttribute)()
        mzOffsetAttr = AddAttribute(Of IOffsetAttribute)()

    End Sub

    Public Overrides Sub Reset()
        MyBase.Reset()
        ClearAttributes()
        mblnDone = False
    End Sub
    Public NotOverridable Overrides Function IncrementToken() As Boolean
        If Not mblnDone Then
            mblnDone = True

            ' The reader is drained in one call, so empty input still produces one token, built
            ' from an empty string.
            Dim strInput As String = m_input.ReadToEnd()

            Dim strOutput As String = IndexFormatFunctions.FormatBoolean(strInput)

            mzTermAttr.SetEmpty().Append(strOutput)
            ' Offsets span the raw input rather than the formatted text, so they cover the
            ' original characters even when the term's length differs.
            mzOffsetAttr.SetOffset(0, strInput.Length)

            Return True

        Else
            Return False
        End If
    End Function

End Class

''' <summary>
''' Same single-token flow as BooleanTokenizer; only the formatting routine differs.
''' </summary>
Public Class IntegerTokenizer
    Inherits Tokenizer

    Private mblnDone As Boolean = False
    Dim mzTermAttr As ICharTermAttribute
    Dim mzOffsetAttr As IOffsetAttribute

    Public Sub New(ByVal input As TextReader)
        MyBase.New(input)

        mzTermAttr = AddAttribute(Of ICharTermAttribute)()
        mzOffsetAttr = AddAttribute(Of IOffsetAttribute)()

    End Sub

    Public Overrides Sub Reset()
        MyBase.Reset()
        ClearAttributes()
        mblnDone = False
    End Sub
    Public NotOverridable Overrides Function IncrementToken() As Boolean
        If Not mblnDone Then
            mblnDone = True

            Dim strInput As String = m_input.ReadToEnd()

            Dim strOutput As String = IndexFormatFunctions.FormatLong(strInput)

            mzTermAttr.SetEmpty().Append(strOutput)
            mzOffsetAttr.SetOffset(0, strInput.Length)

            Return True

        Else
            Return False
        End If
    End Function

End Class

''' <summary>
''' Same single-token flow as BooleanTokenizer, formatting through FormatDouble.
''' </summary>
Public Class FloatTokenizer
    Inherits Tokenizer

    Private mblnDone As Boolean = False
    Dim mzTermAttr As ICharTermAttribute
    Dim mzOffsetAttr As IOffsetAttribute

    Public Sub New(ByVal input As TextReader)
        MyBase.New(input)

        mzTermAttr = AddAttribute(Of ICharTermAttribute)()
        mzOffsetAttr = AddAttribute(Of IOffsetAttribute)()

    End Sub

    Public Overrides Sub Reset()
        MyBase.Reset()
        ClearAttributes()
        mblnDone = False
    End Sub

    Public NotOverridable Overrides Function IncrementToken() As Boolean
        If Not mblnDone Then
            mblnDone = True

            Dim strInput As String = m_input.ReadToEnd()

            Dim strOutput As String = IndexFormatFunctions.FormatDouble(strInput)

            mzTermAttr.SetEmpty().Append(strOutput)
            mzOffsetAttr.SetOffset(0, strInput.Length)

            Return True

        Else
            Return False
        End If
    End Function

End Class

Public Class KeywordTokenizer
    Inherits Tokenizer

    Private mblnDone As Boolean = False
    Dim mzTermAttr As ICharTermAttribute
    Dim mzOffsetAttr As IOffsetAttribute

    Public Sub New(ByVal input As TextReader)
        MyBase.New(input)

        mzTermAttr = AddAttribute(Of ICharTermAttribute)()
        mzOffsetAttr = AddAttribute(Of IOffsetAttribute)()

    End Sub

    Public Overrides Sub Reset()
        MyBase.Reset()
        ClearAttributes()
        mblnDone = False
    End Sub
    Public NotOverridable Overrides Function IncrementToken() As Boolean
        If Not mblnDone Then
            mblnDone = True

            ' ToLower without a culture argument uses the current culture, so the indexed term can
            ' depend on the server's locale settings.
            Dim strInput As String = m_input.ReadToEnd().ToLower
            ' The limit counts UTF-8 bytes, not characters: text made of two-byte characters hits
            ' it at half the character count of ASCII text. When it is exceeded, mblnDone is
            ' already True, so no token is ever emitted and the field adds no term.
            Dim strOutput As String = strInput
            ' Lucene 3.0 skipped a term too long for the index; 4.8 would refuse the whole document.
            If System.Text.Encoding.UTF8.GetByteCount(strOutput) > Global.Lucene.Net.Index.IndexWriter.MAX_TERM_LENGTH Then Return False

            mzTermAttr.SetEmpty().Append(strOutput)
            mzOffsetAttr.SetOffset(0, strInput.Length)

            Return True

        Else
            Return False
        End If
    End Function

End Class
