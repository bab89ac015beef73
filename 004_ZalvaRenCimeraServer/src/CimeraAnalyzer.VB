Imports System.IO
Imports Lucene.Net.Analysis
Imports Lucene.Net.Analysis.Standard

Public Class CimeraAnalyzer
    Inherits StandardAnalyzer

    Public Shared Function CreateAnalyzer(ByVal rzVersion As Global.Lucene.Net.Util.Version, ByVal rstrStopWordList As String) As CimeraAnalyzer
        Dim zStopWords As Generic.ISet(Of String) = Nothing

        If Not rstrStopWordList Is Nothing AndAlso rstrStopWordList.Trim() <> "" Then
            Try
                zStopWords = StopFilter.MakeStopSet(rstrStopWordList)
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

    Public Sub New(ByVal rzVersion As Global.Lucene.Net.Util.Version)
        MyBase.New(rzVersion)
    End Sub

    Public Sub New(ByVal rzVersion As Global.Lucene.Net.Util.Version, ByVal rzStopWords As Generic.ISet(Of String))
        MyBase.New(rzVersion, rzStopWords)
    End Sub

    Public Overrides Function TokenStream(fieldName As String, reader As TextReader) As TokenStream

        Dim zTok As TokenStream = Nothing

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
                zTok = MyBase.TokenStream(fieldName, reader)

        End Select

        Return zTok


    End Function

End Class
