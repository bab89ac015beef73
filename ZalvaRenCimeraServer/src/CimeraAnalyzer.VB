Imports System.IO
Imports Lucene.Net.Analysis
Imports Lucene.Net.Analysis.Standard
Imports Lucene.Net.Analysis.Core
Imports Lucene.Net.Analysis.Util

Public Class CimeraAnalyzer
    Inherits Analyzer

    Private mzVersion As Global.Lucene.Net.Util.LuceneVersion
    Private mzStopWords As CharArraySet

    Public Shared Function CreateAnalyzer(ByVal rzVersion As Global.Lucene.Net.Util.LuceneVersion, ByVal rstrStopWordList As String) As CimeraAnalyzer
        Dim zStopWords As Generic.ISet(Of String) = Nothing

        If Not rstrStopWordList Is Nothing AndAlso rstrStopWordList.Trim() <> "" Then
            Try
                zStopWords = StopFilter.MakeStopSet(rzVersion, rstrStopWordList.Split(New Char() {","c, " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
            Catch ex As Exception
                zStopWords = Nothing
            End Try
        End If

        If zStopWords Is Nothing Then
            Return New CimeraAnalyzer(rzVersion)
        Else
            Return New CimeraAnalyzer(rzVersion, zStopWords)
        End If
    End Function

    Public Sub New(ByVal rzVersion As Global.Lucene.Net.Util.LuceneVersion)
        Me.New(rzVersion, StopAnalyzer.ENGLISH_STOP_WORDS_SET)
    End Sub

    Public Sub New(ByVal rzVersion As Global.Lucene.Net.Util.LuceneVersion, ByVal rzStopWords As Generic.ISet(Of String))
        ' Per field, because the tokenizer chain depends on the field name.
        MyBase.New(PER_FIELD_REUSE_STRATEGY)
        mzVersion = rzVersion
        mzStopWords = CharArraySet.Copy(rzVersion, rzStopWords)
    End Sub

    Public Function TokenStream(fieldName As String, reader As TextReader) As TokenStream
        Return GetTokenStream(fieldName, reader)
    End Function

    Protected Overrides Function CreateComponents(fieldName As String, reader As TextReader) As TokenStreamComponents

        Dim zTok As Tokenizer = Nothing

        Select Case fieldName.ToUpper.Substring(0, 1)
            Case "B"
                zTok = New BooleanTokenizer(reader)
            Case "F"
                zTok = New FloatTokenizer(reader)
            Case "I"
                zTok = New IntegerTokenizer(reader)
            Case "O"
                zTok = New CimeraObjectTokenizer(reader)
            Case "_"
                zTok = New KeywordTokenizer(reader)
            Case Else
                ' The chain StandardAnalyzer builds.
                zTok = New StandardTokenizer(mzVersion, reader)
                Return New TokenStreamComponents(zTok, New StopFilter(mzVersion, New LowerCaseFilter(mzVersion, New StandardFilter(mzVersion, zTok)), mzStopWords))

        End Select

        Return New TokenStreamComponents(zTok)


    End Function

End Class
