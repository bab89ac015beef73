Imports Lucene.Net.Analysis.TokenAttributes
Imports Lucene.Net.Search
Imports Query = Lucene.Net.Search.Query
Imports Lucene.Net.Util
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Server

''' <summary>The rules the index and the full-text search rest on: how a field's first letter picks its tokens, and how the query parser reads each kind of field.</summary>
Public Class SearchRulesTests

    ''' <summary>
    ''' Runs the analyzer over the text as the index would for that field and collects each term.
    ''' Reset before the first IncrementToken and End after the last are the order a Lucene token
    ''' stream requires.
    ''' </summary>
    Private Shared Function Tokens(ByVal rzAnalyzer As CimeraAnalyzer, ByVal rstrField As String, ByVal rstrText As String) As String()
        Dim zTokens As New List(Of String)
        Using zStream = rzAnalyzer.TokenStream(rstrField, New IO.StringReader(rstrText))
            ' The term attribute is one object that the stream overwrites at each IncrementToken,
            ' so it is read inside the loop.
            Dim zTerm = zStream.AddAttribute(Of ICharTermAttribute)()
            zStream.Reset()
            While zStream.IncrementToken()
                zTokens.Add(zTerm.ToString())
            End While
            zStream.End()
        End Using
        Return zTokens.ToArray()
    End Function

    <Fact>
    Public Sub TheFieldLetterPicksTheTokens()
        Dim zAnalyzer As New CimeraAnalyzer(LuceneVersion.LUCENE_30)
        Assert.Equal({"quick", "server", "room"}, Tokens(zAnalyzer, "CONTENTS", "The quick SERVER-room"))
        Assert.Equal({"10000000000000000042"}, Tokens(zAnalyzer, "IQTY", "42"))
        Assert.Equal({"09223372036854775806"}, Tokens(zAnalyzer, "IQTY", "-2"))
        Assert.Equal({"1500" & "15000000000000000"}, Tokens(zAnalyzer, "FPRICE", "1.5"))
        Assert.Equal({"1"}, Tokens(zAnalyzer, "FPRICE", "0"))
        Assert.Equal({"True"}, Tokens(zAnalyzer, "BFLAG", "1"))
        ' A bucket path splits at "/" and is lowercased, but "bkt:1" stays one token. _ID keeps
        ' its whole text as one lowercased token.
        Assert.Equal({"bkt:1", "sub part"}, Tokens(zAnalyzer, "O$CIBUCKET", "BKT:1/Sub Part"))
        Assert.Equal({"ci:12 the whole"}, Tokens(zAnalyzer, "_ID", "CI:12 The Whole"))
        Assert.Throws(Of LongIntegerFieldParseException)(Function() Tokens(zAnalyzer, "IQTY", "many"))
    End Sub

    <Fact>
    Public Sub NumbersIndexInTheOrderOfTheirValues()
        ' Each neighbouring pair is compared ordinally, so the string order must match the numeric
        ' order, including at Long.MinValue and Long.MaxValue. Range queries on the index depend
        ' on this.
        Dim zLongs = {Long.MinValue, -10L, -2L, -1L, 0L, 5L, 10L, Long.MaxValue}
        For intIndex As Integer = 1 To zLongs.Length - 1
            Assert.True(String.CompareOrdinal(IndexFormatFunctions.FormatLong(zLongs(intIndex - 1).ToString), IndexFormatFunctions.FormatLong(zLongs(intIndex).ToString)) < 0, zLongs(intIndex).ToString)
        Next
        ' The "R" format passes each double's exact value, so values such as -0.001 and 0.001 are
        ' not rounded together.
        Dim zDoubles = {-1.0E+300, -15.0, -2.5, -1.5, -0.001, 0.0, 0.001, 1.5, 2.5, 15.0, 1.0E+300}
        For intIndex As Integer = 1 To zDoubles.Length - 1
            Assert.True(String.CompareOrdinal(IndexFormatFunctions.FormatDouble(zDoubles(intIndex - 1).ToString("R")), IndexFormatFunctions.FormatDouble(zDoubles(intIndex).ToString("R"))) < 0, zDoubles(intIndex).ToString)
        Next
    End Sub

    <Fact>
    Public Sub TheStopWordSettingIsAListOfWords()
        ' The setting may separate words with commas or spaces, and the list replaces the usual
        ' one: "a" survives in the second case.
        Assert.Equal({"quick", "room"}, Tokens(CimeraAnalyzer.CreateAnalyzer(LuceneVersion.LUCENE_30, "server, the"), "CONTENTS", "The quick server room"))
        Assert.Equal({"a", "room"}, Tokens(CimeraAnalyzer.CreateAnalyzer(LuceneVersion.LUCENE_30, "server quick"), "CONTENTS", "A quick server room"))
        Assert.Equal({"quick", "server"}, Tokens(CimeraAnalyzer.CreateAnalyzer(LuceneVersion.LUCENE_30, ""), "CONTENTS", "The quick server"))
    End Sub

    ''' <summary>
    ''' The query comes back through rzQuery and the errors as the result. The AND default marks
    ''' each clause with "+".
    ''' </summary>
    Private Shared Function Parse(ByVal rstrQuery As String, ByRef rzQuery As Query) As ErrorInfo
        Dim zParser As New CimeraQueryParser(LuceneVersion.LUCENE_30, "CONTENTS", New CimeraAnalyzer(LuceneVersion.LUCENE_30))
        zParser.DefaultOperator = Lucene.Net.QueryParsers.Classic.Operator.AND
        Dim zErr As New ErrorInfo
        IndexQueryServer.GetIndexQuery(zParser, rstrQuery, rzQuery, zErr)
        Return zErr
    End Function

    <Fact>
    Public Sub TheParserReadsEachKindOfField()
        Dim zQuery As Query = Nothing
        Parse("IQTY:42", zQuery)
        Assert.Equal("IQTY:10000000000000000042", zQuery.ToString)
        Parse("BFLAG:1", zQuery)
        Assert.Equal("BFLAG:True", zQuery.ToString)
        Parse("O$CIBUCKET:BKT\:1", zQuery)
        Assert.Equal("O$CIBUCKET:bkt:1", zQuery.ToString)
        Parse("_TYPE:CI*", zQuery)
        Assert.IsType(Of PrefixQuery)(zQuery)
        ' Bounds given high to low come back low to high.
        Parse("IQTY:[10 TO 2]", zQuery)
        Assert.Equal("IQTY:[10000000000000000002 TO 10000000000000000010]", zQuery.ToString)
        Parse("FPRICE:{1.5 TO 2.5]", zQuery)
        Assert.Equal("FPRICE:{" & IndexFormatFunctions.FormatDouble("1.5") & " TO " & IndexFormatFunctions.FormatDouble("2.5") & "]", zQuery.ToString)
        ' "The" is dropped from the default field and the named field's value is lowercased.
        Parse("The Server A$CINAME:Rack", zQuery)
        Assert.Equal("+CONTENTS:server +A$CINAME:rack", zQuery.ToString)
    End Sub

    <Fact>
    Public Sub AQueryTheFieldCannotTakeGivesItsError()
        ' CIS204 is for syntax that a kind of field cannot take, or a broken query; CIS222 is for
        ' a value that is not of the field's kind.
        For Each strQuery In {"IQTY:5*", "BFLAG:[0 TO 1]", "O$CIBUCKET:bkt~", "FPRICE:1?5", "server AND (rack"}
            Assert.Contains("CIS204", Parse(strQuery, Nothing).ToString)
        Next
        For Each strQuery In {"IQTY:many", "FPRICE:cheap", "BFLAG:perhaps"}
            Assert.Contains("CIS222", Parse(strQuery, Nothing).ToString)
        Next
    End Sub

End Class
