Imports Lucene.Net.QueryParsers.Classic

Public Class CimeraQueryParser
    Inherits QueryParser

    ''' <summary>
    ''' The field f is the default for clauses written without a "field:" prefix, and the analyzer a
    ''' only reaches fields that fall to the base parser.
    ''' </summary>
    Public Sub New(ByVal rzVersion As Lucene.Net.Util.LuceneVersion, ByVal f As String, ByVal a As Lucene.Net.Analysis.Analyzer)
        MyBase.New(rzVersion, f, a)
        ' "term~" without a number meant similarity 0.5 in Lucene 3.0; 4.8 would take 2 edits.
        FuzzyMinSim = 0.5F
    End Sub

    ''' <summary>
    ''' Unlike the first constructor, this one and the next leave FuzzyMinSim at the base parser's
    ''' default.
    ''' </summary>
    Public Sub New(ByVal stream As Lucene.Net.QueryParsers.Classic.ICharStream)
        MyBase.New(stream)
    End Sub

    Public Sub New(ByVal tm As Lucene.Net.QueryParsers.Classic.QueryParserTokenManager)
        MyBase.New(tm)
    End Sub

    ''' <summary>
    ''' quoted only matters for fields handed to the base parser; for the lettered fields a quoted
    ''' phrase still becomes one exact term.
    ''' </summary>
    Protected Overrides Function GetFieldQuery(ByVal field As String, ByVal CQL As String, ByVal quoted As Boolean) As Lucene.Net.Search.Query
        ' Only the first character counts, so "Icount" and "iTotal" both take the integer path.
        Select Case field.ToUpper.Substring(0, 1)
            Case "B"
                ' Values go through IndexFormatFunctions rather than the analyzer, so a bad value
                ' surfaces as that class's exception, not as a ParseException.
                Return New Lucene.Net.Search.TermQuery(New Lucene.Net.Index.Term(field, IndexFormatFunctions.FormatBoolean(CQL)))
            Case "F"
                Return New Lucene.Net.Search.TermQuery(New Lucene.Net.Index.Term(field, IndexFormatFunctions.FormatDouble(CQL)))
            Case "I"
                Return New Lucene.Net.Search.TermQuery(New Lucene.Net.Index.Term(field, IndexFormatFunctions.FormatLong(CQL)))
            Case "_", "O"
                ' The whole value becomes one lowercased term; it is not split at slashes.
                Return New Lucene.Net.Search.TermQuery(New Lucene.Net.Index.Term(field, CQL.ToLower))
            Case Else
                Return MyBase.GetFieldQuery(field, CQL, quoted)
        End Select

    End Function

    Protected Overrides Function GetRangeQuery(ByVal field As String, ByVal part1 As String, ByVal part2 As String, ByVal startInclusive As Boolean, ByVal endInclusive As Boolean) As Lucene.Net.Search.Query
        Dim strFrom As String
        Dim strTo As String

        Select Case field.ToUpper.Substring(0, 1)
            Case "B"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform range query on a boolean field")
            Case "F"
                strFrom = IndexFormatFunctions.FormatDouble(part1)
                strTo = IndexFormatFunctions.FormatDouble(part2)
            Case "I"
                strFrom = IndexFormatFunctions.FormatLong(part1)
                strTo = IndexFormatFunctions.FormatLong(part2)
            ' O, _ and all other fields are lowercased here and never reach the analyzer.
            Case Else
                strFrom = part1.ToLower
                strTo = part2.ToLower
        End Select

        ' Bounds given in descending order are swapped, so [10 TO 1] searches the same span as [1
        ' TO 10]. Formatted numbers sort in numeric order, so comparing the strings is enough.
        If strTo > strFrom Then
            ' Equal bounds fail the test above and take the other branch, which builds the same
            ' single-value span.
            Return Lucene.Net.Search.TermRangeQuery.NewStringRange(field, strFrom, strTo, startInclusive, endInclusive)
        Else
            ' Each inclusive flag moves with its bound, so {10 TO 1] becomes [1 TO 10}.
            Return Lucene.Net.Search.TermRangeQuery.NewStringRange(field, strTo, strFrom, endInclusive, startInclusive)
        End If
    End Function

    ''' <summary>
    ''' minSimilarity is the number written after "~", or FuzzyMinSim when the clause gives none.
    ''' </summary>
    Protected Overrides Function GetFuzzyQuery(ByVal field As String, ByVal termStr As String, ByVal minSimilarity As Single) As Lucene.Net.Search.Query
        Select Case field.ToUpper.Substring(0, 1)
            Case "B"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform fuzzy query on a boolean field")
            Case "F"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform fuzzy query on a float field")
            Case "I"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform fuzzy query on an integer field")
            Case "O"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform fuzzy query on a Cimera object field")
            Case "_"
                ' Only "_" fields accept fuzzy, prefix and wildcard terms. The term is passed as
                ' given, without the lowercasing the field query applies.
                Return New Lucene.Net.Sandbox.Queries.SlowFuzzyQuery(New Lucene.Net.Index.Term(field, termStr), minSimilarity)
            ' Fields without a recognised letter keep the base parser's fuzzy handling.
            Case Else
                Return MyBase.GetFuzzyQuery(field, termStr, minSimilarity)
        End Select
    End Function

    ''' <summary>
    ''' For "ab*" the parser passes termStr as "ab"; a _ field keeps its case, while the field query
    ''' would have lowercased it.
    ''' </summary>
    Protected Overrides Function GetPrefixQuery(ByVal field As String, ByVal termStr As String) As Lucene.Net.Search.Query
        Select Case field.ToUpper.Substring(0, 1)
            Case "B"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform prefix query on a boolean field")
            Case "F"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform prefix query on a float field")
            Case "I"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform prefix query on an integer field")
            Case "O"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform prefix query on an Cimera object field")
            Case "_"
                Return New Lucene.Net.Search.PrefixQuery(New Lucene.Net.Index.Term(field, termStr))
            Case Else
                Return MyBase.GetPrefixQuery(field, termStr)
        End Select
    End Function

    ''' <summary>
    ''' The pattern keeps its "*" and "?" characters and is matched against the stored terms as
    ''' written, without lowercasing.
    ''' </summary>
    Protected Overrides Function GetWildcardQuery(ByVal field As String, ByVal termStr As String) As Lucene.Net.Search.Query
        Select Case field.ToUpper.Substring(0, 1)
            Case "B"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform wildcard query on a boolean field")
            Case "F"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform wildcard query on a float field")
            Case "I"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform wildcard query on an integer field")
            Case "O"
                Throw New Lucene.Net.QueryParsers.Classic.ParseException("Cannot perform wildcard query on an Cimera object field")
            Case "_"
                Return New Lucene.Net.Search.WildcardQuery(New Lucene.Net.Index.Term(field, termStr))
            Case Else
                Return MyBase.GetWildcardQuery(field, termStr)
        End Select
    End Function
End Class
