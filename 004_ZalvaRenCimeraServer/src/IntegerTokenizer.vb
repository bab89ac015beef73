Imports System.IO
Imports Lucene.Net.Analysis
Imports Lucene.Net.Analysis.Tokenattributes
Imports Lucene.Net.Util

''' <summary>
''' Emits the whole field value as one normalized token, so a yes/no value is never split into
''' words.
''' </summary>
Public Class BooleanTokenizer
    Inherits Tokenizer

    ''' <summary>
    ''' Set on the first call so the stream yields exactly one token and then ends.
    ''' </summary>
    Private mblnDone As Boolean = False
    Dim mzTermAttr As ITermAttribute
    Dim mzOffsetAttr As IOffsetAttribute

    Public Sub New(ByVal input As TextReader)
        MyBase.New(input)

        ' Attributes are registered here so consumers see the same instances that IncrementToken
        ' fills.
        mzTermAttr = AddAttribute(Of ITermAttribute)()
        mzOffsetAttr = AddAttribute(Of IOffsetAttribute)()

    End Sub
    Public Overrides Function IncrementToken() As Boolean
        If Not mblnDone Then
            mblnDone = True

            ' Empty input still yields one token, holding whatever the formatter returns for an
            ' empty string.
            Dim strInput As String = input.ReadToEnd()

            Dim strOutput As String = IndexFormatFunctions.FormatBoolean(strInput)

            mzTermAttr.SetTermBuffer(strOutput)
            ' Offsets span the raw input rather than the formatted term, since the two lengths can
            ' differ.
            mzOffsetAttr.SetOffset(0, strInput.Length)

            Return True

        Else
            Return False
        End If
    End Function

End Class

Public Class IntegerTokenizer
    Inherits Tokenizer

    Private mblnDone As Boolean = False
    Dim mzTermAttr As ITermAttribute
    Dim mzOffsetAttr As IOffsetAttribute

    Public Sub New(ByVal input As TextReader)
        MyBase.New(input)

        mzTermAttr = AddAttribute(Of ITermAttribute)()
        mzOffsetAttr = AddAttribute(Of IOffsetAttribute)()

    End Sub
    Public Overrides Function IncrementToken() As Boolean
        If Not mblnDone Then
            mblnDone = True

            Dim strInput As String = input.ReadToEnd()

            Dim strOutput As String = IndexFormatFunctions.FormatLong(strInput)

            mzTermAttr.SetTermBuffer(strOutput)
            mzOffsetAttr.SetOffset(0, strInput.Length)

            Return True

        Else
            Return False
        End If
    End Function

End Class

Public Class FloatTokenizer
    Inherits Tokenizer

    Private mblnDone As Boolean = False
    Dim mzTermAttr As ITermAttribute
    Dim mzOffsetAttr As IOffsetAttribute

    Public Sub New(ByVal input As TextReader)
        MyBase.New(input)

        mzTermAttr = AddAttribute(Of ITermAttribute)()
        mzOffsetAttr = AddAttribute(Of IOffsetAttribute)()

    End Sub

    Public Overrides Function IncrementToken() As Boolean
        If Not mblnDone Then
            mblnDone = True

            Dim strInput As String = input.ReadToEnd()

            Dim strOutput As String = IndexFormatFunctions.FormatDouble(strInput)

            mzTermAttr.SetTermBuffer(strOutput)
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
    Dim mzTermAttr As ITermAttribute
    Dim mzOffsetAttr As IOffsetAttribute

    Public Sub New(ByVal input As TextReader)
        MyBase.New(input)

        mzTermAttr = AddAttribute(Of ITermAttribute)()
        mzOffsetAttr = AddAttribute(Of IOffsetAttribute)()

    End Sub
    Public Overrides Function IncrementToken() As Boolean
        If Not mblnDone Then
            mblnDone = True

            ' The whole value is lowered and kept as one term, so matches ignore case but must
            ' equal the full text.
            Dim strInput As String = input.ReadToEnd().ToLower
            Dim strOutput As String = strInput

            mzTermAttr.SetTermBuffer(strOutput)
            mzOffsetAttr.SetOffset(0, strInput.Length)

            Return True

        Else
            Return False
        End If
    End Function

End Class
