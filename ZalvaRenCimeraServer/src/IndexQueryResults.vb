Imports ZalvaRen.Cimera.Common
Imports System.IO

Imports Lucene.Net.Analysis.Standard
Imports Lucene.Net.Documents
Imports Lucene.Net.Index
Imports Lucene.Net.QueryParsers
Imports Lucene.Net.Search
Imports Lucene.Net.Search.Highlight
Imports Lucene.Net.Store
Imports Lucene.Net.Analysis
Imports Query = Lucene.Net.Search.Query

''' <summary>
''' Holds one finished Lucene search (searcher, parsed query and every hit) and serves it page by
''' page. GetPage builds a page of item and link results with highlighted field matches and object
''' names, and GetHighlitAttachment highlights one whole text file. Close or Dispose releases the
''' index reader; after that IsClosed is true and both methods return CIM224.
''' </summary>
Public Class IndexQueryResults
    Inherits FullTextSearchResultsRef
    Implements IDisposable

    Private mzAnalyzer As CimeraAnalyzer
    ''' <summary>
    ''' Owns the index reader behind the hits; Nothing marks the results as closed.
    ''' </summary>
    Private mzIndexSearcher As IndexSearcher
    Private mzParsedQuery As Query
    ''' <summary>
    ''' Doc IDs in ScoreDocs are only valid while mzIndexSearcher's reader stays open.
    ''' </summary>
    Private mzHits As TopDocs
    Private mzAllTextHighlighter As Highlighter
    Private mzFragmentHighlighter As Highlighter
    Private mintResultsPerPage As Integer
    ''' <summary>
    ''' Number of pages, worked out once in the constructor; pages are numbered from 1.
    ''' </summary>
    Private mintPageCount As Integer
    ''' <summary>
    ''' Folder holding the .txt files that GetPage and GetHighlitAttachment read for attachment
    ''' text.
    ''' </summary>
    Private mstrTextFilesPath As String

    Public Sub New(ByVal rzAnalyzer As CimeraAnalyzer, _
                          ByVal rzIndexSearcher As IndexSearcher, _
                          ByVal rzParsedQuery As Query, _
                          ByVal rzHits As TopDocs, ByVal rintResultsPerPage As Integer, _
                          ByVal rstrTextFilesPath As String)
        mzAnalyzer = rzAnalyzer
        mzIndexSearcher = rzIndexSearcher
        mzParsedQuery = rzParsedQuery
        ' Like Hits, rzHits is to hold every hit: search with n = the reader's MaxDoc.
        mzHits = rzHits
        mintResultsPerPage = rintResultsPerPage
        ' Example with 10 per page: 25 hits gives Fix(24.9/10)+1 = 3, 20 hits gives Fix(19.9/10)+1
        ' = 2, and 0 hits gives Fix(-0.01)+1 = 1, so an empty search still reports one page.
        mintPageCount = Fix((rzHits.ScoreDocs.Length - 0.1) / rintResultsPerPage) + 1
        mstrTextFilesPath = rstrTextFilesPath

        ' this causes a performance hit in the GetHighlitAttachment method, but it is the only way 
        ' to get it to highlight words like "oil" to "spilled".
        Dim lzQuery = rzParsedQuery.Rewrite(rzIndexSearcher.IndexReader)

        ' Both highlighters share this formatter, so every matched term comes back wrapped in a
        ' span with the class highlight.
        Dim lzFormatter = New SimpleHTMLFormatter("<span class='highlight'>", "</span>")
        ' The scorer is built from the rewritten query, so expanded terms from multi-term queries
        ' are scored and highlighted as concrete terms.
        Dim lzScorer = New QueryScorer(lzQuery)

        mzAllTextHighlighter = New Highlighter(lzFormatter, lzScorer)
        ' max fragment size for highlighting the text file
        mzAllTextHighlighter.MaxDocCharsToAnalyze = Integer.MaxValue
        ' With no fragment size limit and no character cap, the whole text becomes a single
        ' fragment, which GetHighlitAttachment and the history value highlighting rely on.
        mzAllTextHighlighter.TextFragmenter = New SimpleFragmenter(Integer.MaxValue)

        mzFragmentHighlighter = New Highlighter(lzFormatter, lzScorer)
        mzFragmentHighlighter.MaxDocCharsToAnalyze = Integer.MaxValue
        ' set small fragment limit (70 characters)
        mzFragmentHighlighter.TextFragmenter = New SimpleFragmenter(70)

    End Sub

    Public Function GetPage(ByVal rzDataManager As CimeraDataManager, _
                            ByVal rintPage As Integer, _
                            ByRef rzPage As IndexQueryPage, _
                            ByVal rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes, _
                            ByVal rzErr As ErrorInfo) As Integer
        ' Any call after Close or Dispose fails here before touching the released searcher.
        If IsClosed() Then Return rzErr.AddError(CimeraError.CIM224())

        ' Only the upper bound is checked here; pages run from 1 to mintPageCount.
        If rintPage > mintPageCount Then Return rzErr.AddError(CimeraError.CIM225(rintPage, mintPageCount))

        ' So, we need to:
        '   (1) match which items we need to return 
        '   (2) for each item returned, find those fields matching
        '   (3) for each field returned, map which of those are attachments, and info respective to those attachments
        '   (4) build up the results with the fields, with attachment info in some cases.
        Dim lzPage As New IndexQueryPage(mzHits.TotalHits)
        ' Example: page 3 with 10 per page and 25 hits starts at index 20.
        Dim lintStart As Integer = (rintPage - 1) * mintResultsPerPage
        ' Continuing the example, the end is Min(25, 30) - 1 = 24, so the last page holds hits 20
        ' to 24 only.
        Dim lintEnd As Integer = Math.Min(mzHits.ScoreDocs.Length, lintStart + mintResultsPerPage) - 1

        For lintCount As Integer = lintStart To lintEnd
            ' Loads the stored fields of the hit; lintCount is the hit's position across the whole
            ' result set, not within the page.
            Dim lzDoc As Lucene.Net.Documents.Document = mzIndexSearcher.Doc(mzHits.ScoreDocs(lintCount).Doc)

            Dim lstrID As String = lzDoc.Get("_ID")

            ' Make the entry object (we'll return it)
            Dim lzResult As IndexQueryResult = Nothing

            ' IDs starting with "CI" are items and are filtered by the user's read permissions;
            ' every other ID is treated as a link and is added with no permission check.
            If lstrID.StartsWith("CI") Then
                If IsUserAllowedToViewItem(lzDoc, rzReadPermittedBucketsAndItemTypes) Then
                    ' A filtered-out item leaves lzResult as Nothing, so a page can hold fewer
                    ' results than mintResultsPerPage.
                    lzResult = New IndexQueryResult_Item(lintCount, lstrID, lzDoc.Get("O$CITYPE"))
                End If
            Else
                ' The last argument joins the link's validity and direction with a "-" between
                ' them.
                lzResult = New IndexQueryResult_Link(lintCount, _
                                                     lstrID, _
                                                     lzDoc.Get("_LKSOURCEOBJID"), _
                                                     lzDoc.Get("_LKTARGETOBJID"), _
                                                     lzDoc.Get("O$LKVALIDLINK") & "-" & lzDoc.Get("_LKDIR"))

            End If

            ' Field matches are gathered only for results the user may see.
            If lzResult IsNot Nothing Then
                lzPage.Results.Add(lzResult)

                ' Now add the field matches.
                For Each strFieldName As String In New ZalvaRen.Cimera.Common.Strings(lzDoc.Get("_FIELDS"))

                    ' FieldDef looks fields up by their "FLD:" prefixed name, while the index
                    ' stores them without it.
                    Dim strFieldNameWithPrefix As String = "FLD:" & strFieldName

                    ' History fields store their attachments in the "_" prefixed index field, as
                    ' "|" separated entries of the form value/path.
                    If FieldDef.GetFieldFormat(strFieldNameWithPrefix) = FieldDef.FieldFormat.History Then
                        Dim lstrValuesWithPaths As String = lzDoc.Get("_" & strFieldName)

                        Dim lstrValuePaths() As String = lstrValuesWithPaths.Split("|"c)

                        Dim lzMatchData = New IndexQueryFieldMatchAttachment("FLD:" & strFieldName)

                        For Each lstrValueWithPath In lstrValuePaths

                            ' Element 0 is the attachment's value and element 1 its path.
                            Dim larrNameAndPath() As String = lstrValueWithPath.Split("/"c)

                            Dim lstrValue As String = larrNameAndPath(0)
                            Dim lstrPath As String = larrNameAndPath(1)
                            ' The first four characters of the path are dropped and ".txt" is
                            ' added, so a path "abcd123" maps to 123.txt under mstrTextFilesPath.
                            Dim lstrILMTextFileName As String = Path.Combine(mstrTextFilesPath, lstrPath.Substring(4) & ".txt")

                            ' An attachment with no text file is skipped silently and adds no
                            ' match.
                            If File.Exists(lstrILMTextFileName) Then
                                Dim lstrFileContents As String = ""
                                Try
                                    Using lstreamReader As StreamReader = File.OpenText(lstrILMTextFileName)
                                        ' Angle brackets are escaped before highlighting, so the
                                        ' span tags added by the formatter stay as the only markup
                                        ' in the output.
                                        lstrFileContents = lstreamReader.ReadToEnd().Replace("<", "&lt;").Replace(">", "&gt;")
                                    End Using
                                Catch excIO As IOException
                                    ' A read failure ends the whole call with CIM221, and rzPage
                                    ' is left unassigned.
                                    Return rzErr.AddError(CimeraError.CIM221(excIO))
                                End Try

                                Dim lstrValueHtml As String = lstrValue.Replace("<", "&lt;").Replace(">", "&gt;")
                                Dim lzFieldTokenStream As TokenStream = mzAnalyzer.TokenStream("CONTENTS", New StringReader(lstrValueHtml))
                                ' The value itself is highlighted whole, as one fragment.
                                Dim lstrHighlitContentsAll As String = mzAllTextHighlighter.GetBestFragments(lzFieldTokenStream, lstrValueHtml, 1, "...")

                                Dim lstrHighlitContentsPartial As String = ""
                                ' This throws an error if the value is blank, so... just leave it as blank in that case.
                                If lstrFileContents <> "" Then
                                    lzFieldTokenStream = mzAnalyzer.TokenStream("CONTENTS", New StringReader(lstrFileContents))
                                    ' The file text gets up to 3 fragments of about 70 characters
                                    ' each, joined by "...".
                                    lstrHighlitContentsPartial = mzFragmentHighlighter.GetBestFragments(lzFieldTokenStream, lstrFileContents, 3, "...")
                                End If

                                ' The attachment counts as a match when either its value or its
                                ' file text produced a highlight.
                                If lstrHighlitContentsAll <> "" OrElse lstrHighlitContentsPartial <> "" Then
                                    lzMatchData.Matches.Add(New IndexQueryAttachmentMatch(lstrValue, lstrHighlitContentsAll, lstrPath, lstrHighlitContentsPartial))
                                End If
                            End If
                        Next

                        ' if we got a successful highlight on a TEXT-FILE based attachment, add it.
                        If lzMatchData.Matches.Count > 0 Then lzResult.FieldMatches.Add(lzMatchData)
                    Else
                        ' Non-history fields are read by their own name, without the "_" prefix
                        ' used for history fields.
                        Dim lstrValue As String = lzDoc.Get(strFieldName).Replace("<", "&lt;").Replace(">", "&gt;")
                        If lstrValue <> "" Then
                            ' 5.0. This is only good for regex fields or string fields.
                            Dim lzFieldTokenStream As TokenStream = mzAnalyzer.TokenStream("CONTENTS", New StringReader(lstrValue))
                            ' Analyzed under the shared "CONTENTS" field name first.
                            Dim lstrHighlitContents As String = mzFragmentHighlighter.GetBestFragments(lzFieldTokenStream, lstrValue, 3, "...")

                            ' but phone numbers do highlight...
                            If lstrHighlitContents = "" Then
                                ' When that gives no highlight, boolean, float, integer and object
                                ' fields get a second try with the value analyzed under the
                                ' field's own name; any other format stays unhighlighted and is
                                ' dropped.
                                Select Case FieldDef.GetFieldFormat(strFieldNameWithPrefix)
                                    Case FieldDef.FieldFormat.[Boolean], FieldDef.FieldFormat.Float, _
                                        FieldDef.FieldFormat.[Integer], FieldDef.FieldFormat.CimeraObject
                                        ' 4.0. This is what we have been using up to this point for query results.
                                        lzFieldTokenStream = mzAnalyzer.TokenStream(strFieldName, New StringReader(lstrValue))
                                        lstrHighlitContents = mzFragmentHighlighter.GetBestFragments(lzFieldTokenStream, lstrValue, 3, "...")

                                    Case Else

                                End Select
                            End If
                            If lstrHighlitContents <> "" Then
                                ' Fields whose name starts with "O" report the whole escaped
                                ' value; all others report the highlighted fragments.
                                If strFieldName.StartsWith("O") Then
                                    lzResult.FieldMatches.Add(New IndexQueryFieldMatchNonAttachment("FLD:" & strFieldName, lstrValue))
                                Else
                                    lzResult.FieldMatches.Add(New IndexQueryFieldMatchNonAttachment("FLD:" & strFieldName, lstrHighlitContents))
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next lintCount

        ' Get here, any results, but no link names.  
        Dim lobjs As New ZalvaRen.Cimera.Common.Strings()
        ' now, get results

        For Each lzResult As IndexQueryResult In lzPage.Results
            ' Select Case True runs the first case whose type test holds for the result.
            Select Case True
                Case TypeOf lzResult Is IndexQueryResult_Item
                    ' AddIfNotPresent keeps each object ID once, so an item that is also a link
                    ' end is queried once.
                    lobjs.AddIfNotPresent(CType(lzResult, IndexQueryResult_Item).ObjectID)
                Case TypeOf lzResult Is IndexQueryResult_Link
                    lobjs.AddIfNotPresent(CType(lzResult, IndexQueryResult_Link).SourceItemObjectID)
                    lobjs.AddIfNotPresent(CType(lzResult, IndexQueryResult_Link).TargetItemObjectID)
            End Select
        Next

        ' The name query is skipped when the page is empty or every item was filtered out.
        If lobjs.Count > 0 Then
            ' Only do the query to get the names if needed... takes some time.

            Dim lzQuery As New CIQuery(CIObject.CIObjectType.NonVersionableCI, ge_CIDetail.SummaryView, ge_CIDetail.SummaryView, ge_CIDetail.None, New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.In, lobjs))

            Dim lzLiveObjects As LiveObjects = Nothing
            ' One query fetches the summary view of every collected ID in a single In condition.
            Dim lintError As Integer = CIControl.Query(rzDataManager.DBAccessor, lzQuery, lzLiveObjects, Nothing, Nothing, Nothing, rzErr)
            ' Return codes up to 4 are let through and the page is still built; higher codes end
            ' the call with rzPage unassigned.
            If lintError > 4 Then Return lintError

            For Each lzResult As IndexQueryResult In lzPage.Results
                Select Case True
                    Case TypeOf lzResult Is IndexQueryResult_Item
                        Dim lzItemResult As IndexQueryResult_Item = CType(lzResult, IndexQueryResult_Item)

                        ' An ID missing from the live objects keeps its spec unset rather than
                        ' failing the page.
                        If lzLiveObjects.Exists(lzItemResult.ObjectID) Then
                            lzItemResult.ObjectSpec = lzLiveObjects.GetObjectSpec(lzItemResult.ObjectID).ToString()
                        End If
                    Case TypeOf lzResult Is IndexQueryResult_Link
                        Dim lzLinkResult As IndexQueryResult_Link = CType(lzResult, IndexQueryResult_Link)
                        If lzLiveObjects.Exists(lzLinkResult.SourceItemObjectID) Then
                            lzLinkResult.SourceItemObjectSpec = lzLiveObjects.GetObjectSpec(lzLinkResult.SourceItemObjectID).ToString()
                        End If
                        If lzLiveObjects.Exists(lzLinkResult.TargetItemObjectID) Then lzLinkResult.TargetItemObjectSpec = lzLiveObjects.GetObjectSpec(lzLinkResult.TargetItemObjectID).ToString()
                End Select

            Next
        End If

        ' rzPage is assigned only on this success path.
        rzPage = lzPage

        Return 0
    End Function

    ''' <summary>
    ''' Starts from allowed and only turns false when a check applies and fails, so a document with
    ''' no bucket or type field is always shown.
    ''' </summary>
    Public Function IsUserAllowedToViewItem(ByVal rzDoc As Lucene.Net.Documents.Document, ByVal rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes) As Boolean
        Dim lblnAllowed As Boolean = True

        ' Only check bucket and type id if both aren't all buckets/types.
        If Not rzReadPermittedBucketsAndItemTypes.BucketsUserCanReadAll AndAlso _
            rzDoc.Get("_FIELDS").IndexOf("O$CIBUCKET") >= 0 AndAlso _
            Not rzReadPermittedBucketsAndItemTypes.IsUserAllowedToViewBucket(rzDoc.Get("O$CIBUCKET")) Then
            ' The bucket test runs only when the user cannot read all buckets and the document's
            ' field list mentions O$CIBUCKET (a plain substring search of _FIELDS).
            lblnAllowed = False
        End If

        ' A failed bucket check skips the item type check.
        If Not lblnAllowed Then Return lblnAllowed

        If Not rzReadPermittedBucketsAndItemTypes.ItemTypesUserCanReadAll AndAlso _
            rzDoc.Get("_FIELDS").IndexOf("O$CITYPE") >= 0 AndAlso _
            Not rzReadPermittedBucketsAndItemTypes.IsUserAllowedToViewItemType(rzDoc.Get("O$CITYPE")) Then
            ' The item type check follows the same rule as the bucket check, using O$CITYPE.
            lblnAllowed = False
        End If

        Return lblnAllowed

    End Function


    ''' <summary>
    ''' Uses the same ID-to-file mapping as GetPage: the first four characters of rstrILMID are
    ''' dropped and ".txt" is added under mstrTextFilesPath.
    ''' </summary>
    Public Function GetHighlitAttachment(ByVal rstrILMID As String, ByRef rstrHighlitText As String, ByVal rzErr As ErrorInfo) As Integer

        If IsClosed() Then Return rzErr.AddError(CimeraError.CIM224())

        Dim lstrPath As String
        lstrPath = Path.Combine(mstrTextFilesPath, rstrILMID.Substring(4) & ".txt")

        ' A missing file is an error here (CIM226), unlike in GetPage, where it is skipped.
        If File.Exists(lstrPath) Then
            Dim lstrFileContents As String
            Try
                Using lstreamReader As StreamReader = File.OpenText(lstrPath)
                    lstrFileContents = lstreamReader.ReadToEnd().Replace("<", "&lt;").Replace(">", "&gt;")
                End Using
            Catch excIO As IOException
                Return rzErr.AddError(CimeraError.CIM221(excIO))
            End Try

            ' This throws an error if the value is blank, so... just leave it as blank in that case.
            If lstrFileContents <> "" Then
                Dim lzFieldTokenStream As TokenStream = mzAnalyzer.TokenStream("CONTENTS", New StringReader(lstrFileContents))
                ' The whole file comes back as one highlighted fragment; for an empty file
                ' rstrHighlitText is left as the caller passed it.
                rstrHighlitText = mzAllTextHighlighter.GetBestFragments(lzFieldTokenStream, lstrFileContents, 1, "")
            End If
        Else
            Return rzErr.AddError(CimeraError.CIM226(lstrPath))
        End If

        Return 0
    End Function

    Public Function IsClosed() As Boolean
        ' Closed state is tied only to the searcher, which Close and Dispose both set to Nothing.
        Return mzIndexSearcher Is Nothing
    End Function

    Public ReadOnly Property PageCount() As Integer
        Get
            Return mintPageCount
        End Get
    End Property

    ''' <summary>
    ''' Releases the highlighters, hits and query, then disposes the index reader, after which
    ''' IsClosed returns true.
    ''' </summary>
    Public Sub Close()
        mzParsedQuery = Nothing
        mzHits = Nothing
        mzAllTextHighlighter = Nothing
        mzFragmentHighlighter = Nothing


        mzIndexSearcher.IndexReader.Dispose()
        mzIndexSearcher = Nothing
    End Sub

#Region " IDisposable Members "
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' The Nothing check lets Dispose run safely after Close or more than once.
        If mzIndexSearcher IsNot Nothing Then mzIndexSearcher.IndexReader.Dispose()
        mzIndexSearcher = Nothing
        mzHits = Nothing
        mzAllTextHighlighter = Nothing
        mzFragmentHighlighter = Nothing
        mzParsedQuery = Nothing
    End Sub
#End Region

End Class
