Imports System.ServiceModel
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Exits
Imports Lucene.Net.Analysis
Imports Lucene.Net.Documents
Imports Lucene.Net.Search
Imports Lucene.Net.Search.Highlight
Imports Lucene.Net.Util
Imports Lucene.Net.QueryParsers.Classic
Imports Query = Lucene.Net.Search.Query

<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, InstanceContextMode:=InstanceContextMode.PerCall)>
Public Class IndexQueryServer
    Implements IIndexQueryServer, IProcessIndexQueryServerRequests

    Private Function IIndexQueryServer_Test() As String Implements IIndexQueryServer.Test
        Return "TEST OK"
    End Function

    Private Function IIndexQueryServer_ProcessRequests(ByVal rzSecurityToken As SecurityToken, rzCimeraDb As CimeraDb, ByRef rzServerRequests As ServerRequests, ByRef rzStatus As CimeraStatus, ByRef rzErr As ErrorInfo) As Integer Implements IIndexQueryServer.ProcessRequests

        Dim rc As Integer
        Dim rzCimDataMgr As CimeraDataManager = Nothing
        Dim rzExitData As New ExitData

        Try

            rzCimDataMgr = New CimeraDataManager(rzCimeraDb)
            rc = rzCimDataMgr.Start(rzErr)
            If rc > ReturnCode.Warning Then
                Return rc
            End If

            rc = ProcessRequests(rzCimDataMgr, rzServerRequests, rzExitData, rzErr)

            '	Get current system status including count of DB connections
            rc = SystemStatusControl.GetSystemStatus(rzCimDataMgr.DBAccessor, rzStatus, rzErr)

            If rc > ReturnCode.Warning Then
                Return rc
            End If

            Return rzErr.RC

        Catch ex As Exception
            Return rzErr.AddError _
                (CimeraServerError.CIS001(ex))
        Finally
            If Not rzCimDataMgr Is Nothing AndAlso rzCimDataMgr.IsStarted Then
                rzCimDataMgr.Cancel(rzErr)
            End If
        End Try

    End Function


    Private Function ProcessRequests(riDataManager As ICimeraDataManager,
                                                           rzServerRequests As ServerRequests,
                                                           rzExitData As ExitData,
                                                           rzErr As ErrorInfo) As Integer Implements IProcessIndexQueryServerRequests.ProcessRequests
        Dim rc As Integer

        Try

            Dim preProcExitArgs = New IndexQueryServerPreProcExitArgs(Me, riDataManager, rzServerRequests, rzExitData)
            rc = IndexQueryServerExits.BeforeProcessingRequests(preProcExitArgs)
            If rc > 0 Then
                rzErr.AddError _
                  (CimeraServerError.CIS185("IndexQueryServerPreProcExit", rc,
                  preProcExitArgs.ExitMessage.Text,
                  preProcExitArgs.ExitMessage.Diagnostics))

                If rc > ReturnCode.Warning Then
                    Return rc
                End If
            End If

            Dim cimDataMgr As CimeraDataManager = riDataManager

            For Each rzRequest As ServerRequest In rzServerRequests.List
                rc = ProcessRequest(rzRequest, cimDataMgr, rzErr)
                If rc > ReturnCode.Warning Then
                    Return rc
                End If
            Next


            Dim postProcExitArgs = New IndexQueryServerPostProcExitArgs(Me, riDataManager, rzServerRequests, rzExitData)
            rc = IndexQueryServerExits.AfterProcessingRequests(postProcExitArgs)
            If rc > 0 Then
                rzErr.AddError _
                  (CimeraServerError.CIS185("IndexQueryServerPostProcExit", rc,
                  postProcExitArgs.ExitMessage.Text,
                  postProcExitArgs.ExitMessage.Diagnostics))

                If rc > ReturnCode.Warning Then
                    Return rc
                End If
            End If

            Return rzErr.RC

        Catch ex As Exception
            Return rzErr.AddError _
                (CimeraServerError.CIS001(ex))
        End Try
    End Function


    Friend Shared Function ProcessRequest(rzRequest As ServerRequest, rzDataManager As CimeraDataManager, rzErr As ErrorInfo) As Integer
        Dim rc As Integer
        Select Case True

            '   INDEX QUERY:  Execute index query and return results
            Case TypeOf rzRequest Is ServerRequest_IndexQuery
                rc = ExecuteIndexQuery(rzRequest, rzDataManager, rzErr)

                '   INDEX QUERY GET ATTACHMENT PREVIEW:  Return highlighted string from index attachment file.
            Case TypeOf rzRequest Is ServerRequest_IndexQueryGetAttachmentPreview
                rc = GetAttachmentPreview(rzRequest, rzDataManager, rzErr)

                '   UNKNOWN OPERATION
            Case Else
                Return rzErr.AddError _
                    (CimeraServerError.CIS162(rzRequest.GetType.Name))
        End Select
        Return rc
    End Function

    Public Shared Function ExecuteIndexQuery(ByVal rzRequest As ServerRequest_IndexQuery, rzDataManager As CimeraDataManager, rzErr As ErrorInfo) As Integer
        Dim rc As Integer
        Dim rzIndexSearcher As IndexSearcher = Nothing
        Dim rzDir As Lucene.Net.Store.SimpleFSDirectory
        Try
            Dim strIndexDir As String = rzDataManager.DBAccessor.DbInfo.CimeraDb.GetIndexDir
            rzDir = New Lucene.Net.Store.SimpleFSDirectory(New System.IO.DirectoryInfo(strIndexDir))

            '	Create index reader and search for query string
            Try
                rzIndexSearcher = New IndexSearcher(Lucene.Net.Index.DirectoryReader.Open(rzDir))
            Catch ex As System.IO.IOException
                Return rzErr.AddError _
                    (CimeraServerError.CIS202(ex))
            End Try

            '   WARN IF NO QUERY STRING SPECIFIED, USUALLY CAUSED BY PASSING QUERY OBJECT ON START CALL, NEED TO PASS QuerySpec
            If rzRequest.QueryString.Trim = "" Then
                Return rzErr.AddError _
                        (CimeraServerError.CIS203())
            End If

            '   Get stopwords
            Const INDEXING_STOPWORDS_KEY As String = "IndexingStopWords"
            Dim indexingStopWords As String
            indexingStopWords = System.Configuration.ConfigurationManager.AppSettings("IndexingStopWords_" & rzDataManager.DBAccessor.DbInfo.CimeraDb.DBID)
            If indexingStopWords = "" Then
                indexingStopWords = System.Configuration.ConfigurationManager.AppSettings(INDEXING_STOPWORDS_KEY)
            End If

            '	Create the query parser and parse the query string into a query object
            Dim analyzer As CimeraAnalyzer = CimeraAnalyzer.CreateAnalyzer(Lucene.Net.Util.LuceneVersion.LUCENE_30, indexingStopWords)
            Dim parser As New CimeraQueryParser(Lucene.Net.Util.LuceneVersion.LUCENE_30, "CONTENTS", analyzer)
            parser.DefaultOperator = Lucene.Net.QueryParsers.Classic.Operator.AND
            Dim query As Query = Nothing
            rc = GetIndexQuery(parser, rzRequest.QueryString, query, rzErr)
            If rc > ReturnCode.Warning Then
                Return rc
            End If

            '	WARN IF NO VALID INDEX TERMS OR PHRASES SPECIFIED, TOO SHORT OR ALL STOP WORDS
            If TypeOf query Is BooleanQuery Then
                Dim bQuery As BooleanQuery = CType(query, BooleanQuery)
                If bQuery.Clauses.Count = 0 Then
                    Return rzErr.AddError _
                        (CimeraServerError.CIS319())
                End If
            End If

            '	EXECUTE THE QUERY AND RETURN STARTING FROM RESULT START POINT AND THE NUMBER REQUESTED PLUS ONE TO CHECK IF THERE ARE MORE PAGES
            Dim rzTopDocs As TopDocs
            Try
                rzTopDocs = rzIndexSearcher.Search(query, rzRequest.ResultStartPoint + rzRequest.ResultsRequired + 1)  ' hits
            Catch ex As BooleanQuery.TooManyClausesException
                Return rzErr.AddError _
                    (CimeraServerError.CIS208())
            Catch ex As Exception
                Return rzErr.AddError _
                    (CimeraServerError.CIS207(ex))
            End Try

            '	RETURN EARLY IF NO MATCHES
            If rzTopDocs.TotalHits < rzRequest.ResultStartPoint + 1 Then
                rzRequest.Results = Nothing
                Return ReturnCode.Success
            End If

            Dim MAX_FRAGMENT_SIZE As Integer = 70

            '	SETUP HIGHLITER TO HIGHLIGHT QUERY MATCH TEXT. USE DOCUMENT HIGHLITER FOR FIELD TO WORK ACROSS ENTIRE LONG FIELD.
            Dim formatter As New SimpleHTMLFormatter("<span class='highlight'>", "</span>")
            Dim scorer As New QueryScorer(query)
            Dim highlighter As New Highlighter(formatter, scorer)
            highlighter.MaxDocCharsToAnalyze = Integer.MaxValue
            highlighter.TextFragmenter = New SimpleFragmenter(Integer.MaxValue)

            Dim highlighterSmallFragment As New Highlighter(formatter, scorer)
            highlighterSmallFragment.MaxDocCharsToAnalyze = Integer.MaxValue
            highlighterSmallFragment.TextFragmenter = New SimpleFragmenter(MAX_FRAGMENT_SIZE)

            '	Process from start point for requested number
            Dim rzResultPage As New IndexQueryPage(rzTopDocs.TotalHits)
            Dim lastres As Integer = Math.Min(rzTopDocs.TotalHits, rzRequest.ResultStartPoint + rzRequest.ResultsRequired) - 1
            For scoreDocNum As Integer = rzRequest.ResultStartPoint To lastres

                '	Get the document found for the specified SCORE document
                Dim indexDoc As Document = rzIndexSearcher.Doc(rzTopDocs.ScoreDocs(scoreDocNum).Doc)

                '	Get its ID, Item will start with CI and Link with CL and add as a result
                Dim recordID = indexDoc.Get("_ID")
                Dim rzQueryResult As IndexQueryResult = Nothing
                If recordID.StartsWith("CI") Then
                    ' Index doc does NOT tell us the buckets and item types a user is allowed to view, so check manually here.
                    ' If not allowed we still want to indicate how many hidden records were encountered so we know when we are finished so hanlde it that way.
                    If IsUserAllowedToViewItem(indexDoc, rzRequest.ReadPermittedBucketsAndItemTypes) Then
                        rzQueryResult = New IndexQueryResult_Item(scoreDocNum, recordID, indexDoc.Get("O$CITYPE"))
                    Else
                        rzResultPage.IncrementHiddenResultsCount()
                    End If
                Else
                    rzQueryResult = New IndexQueryResult_Link(scoreDocNum,
                                        recordID, indexDoc.Get("_LKSOURCEOBJID"),
                                        indexDoc.Get("_LKTARGETOBJID"),
                                        indexDoc.Get("O$LKVALIDLINK") & ":" & indexDoc.Get("_LKDIR"))
                End If
                If Not rzQueryResult Is Nothing Then

                    '	Add result to page
                    rzResultPage.Results.Add(rzQueryResult)

                    '	Loop thru all the fields in this document
                    For Each strFld As String In New Strings(indexDoc.Get("_FIELDS"))

                        '   Get the field name and find the format
                        Dim strFldName As String = "FLD:" & strFld
                        Dim fmt As FieldDef.FieldFormat = FieldDef.GetFieldFormat(strFldName)

                        '   IF ATTACHMENT OR TEXT ATTACHMENT FIELD, SEACH THE EXTRACTED INDEXED TEXT FOR THE END OF THE FILE TO CREATE THE PREVIEW (RTF, HTML OR TXT FORMAT)
                        If fmt = FieldDef.FieldFormat.History OrElse fmt = FieldDef.FieldFormat.Attachments Then

                            '	FOR ORIGINAL ATTACHMENT FIELDS SEARCH THE INDEXED TEXT FOR START OF THE FILE TO CREATE THE PREVIEW (RTF, HTML OR TXT FORMAT)
                            If FieldDef.GetFieldFormat(strFldName) = FieldDef.FieldFormat.History Then

                                ' Get ORIGINAL attachment field's text in case want to display if file not present
                                Dim strFieldValueText = indexDoc.Get(String.Format("_{0}_TEXT", strFld))
                                strFieldValueText = strFieldValueText.Replace("<", "&lt;").Replace(">", "&gt;")
                                If strFieldValueText <> "" Then
                                    Dim toks As TokenStream = analyzer.TokenStream("CONTENTS", New System.IO.StringReader(strFieldValueText))
                                    Dim strMatchText = highlighterSmallFragment.GetBestFragments(toks, strFieldValueText, 3, "...")

                                    '	Return the field and matching text for display in order to assist the user in finding the result
                                    If strMatchText <> "" Then
                                        rzQueryResult.FieldMatches.Add _
                                           (New IndexQueryFieldMatchNonAttachment(strFldName, strMatchText))
                                    End If
                                End If
                            End If

                            '   Now do attachment field
                            Dim rzAttachMatch As New IndexQueryFieldMatchAttachment(strFldName)

                            '   Get list of EXTRACTED attachments  values from index document
                            Dim strModVerContents As String = indexDoc.Get("_" & strFld)
                            If Not strModVerContents Is Nothing Then

                                '   Loop thru each EXTRACTED attachment info present and highlight searched for text in the preview.
                                Dim strEXTRACTs() As String = strModVerContents.Split("|"c)
                                For Each StrEXTRACT In strEXTRACTs

                                    '   Get the contents Modver and the ILMID
                                    Dim strNameAndILMID() As String = StrEXTRACT.Split("/"c)
                                    Dim strAttachmentName = strNameAndILMID(0)
                                    Dim strExtractILMID = strNameAndILMID(1)

                                    '   Get the path to the index text directory
                                    Dim strIndexTextDir As String = rzDataManager.DBAccessor.DbInfo.CimeraDb.GetIndexTextDir()

                                    '   Create the document fragment name from the ILMID
                                    Dim strFragmentName As String = strExtractILMID.Substring(4) & ".txt"

                                    '   Get the path to the fragment file and ensure it exists
                                    Dim strIndxTxtFILE As String = System.IO.Path.Combine(strIndexTextDir, strFragmentName)
                                    If IsPathInsideFolder(strIndexTextDir, strIndxTxtFILE) AndAlso System.IO.File.Exists(strIndxTxtFILE) Then

                                        '   Read the start of the extracted file (and escape html)
                                        Dim strExtractText As String = ""
                                        Try
                                            Using SR As System.IO.StreamReader = System.IO.File.OpenText(strIndxTxtFILE)
                                                strExtractText = SR.ReadToEnd
                                            End Using
                                            strExtractText = strExtractText.Replace("<", "&lt;").Replace(">", "&gt;")
                                        Catch ex As System.IO.IOException
                                            Return rzErr.AddError _
                                              (CimeraServerError.CIS221(ex))
                                        End Try

                                        '   Get highlightted matching fragment, if one exists, for the extracted document start and for the index text
                                        Dim strAttachmentNameHtml As String = strAttachmentName.Replace("<", "&lt;").Replace(">", "&gt;")
                                        Dim toks As TokenStream = analyzer.TokenStream("CONTENTS", New System.IO.StringReader(strAttachmentNameHtml))
                                        Dim strMatchStart = highlighter.GetBestFragments(toks, strAttachmentNameHtml, 1, "...")

                                        '   Now the extracted index text
                                        Dim strMatchText As String = ""
                                        If strExtractText <> "" Then
                                            toks = analyzer.TokenStream("CONTENTS", New System.IO.StringReader(strExtractText))
                                            strMatchText = highlighterSmallFragment.GetBestFragments(toks, strExtractText, 3, "...")
                                        End If

                                        '	Add to fields as attachment match if possible
                                        If strMatchStart <> "" OrElse strMatchText <> "" Then
                                            rzAttachMatch.Matches.Add _
                                                (New IndexQueryAttachmentMatch(strAttachmentName, strMatchStart, strExtractILMID, strMatchText))
                                        End If

                                    End If

                                Next

                            End If

                            '	Add the field if any previews were created
                            If rzAttachMatch.Matches.Count > 0 Then
                                rzQueryResult.FieldMatches.Add(rzAttachMatch)
                            End If

                            '   ELSE NON-ATTACHMENT FIELD, SEARCH THE STORED VALUE FOR THE HIGHLIGHT TEXT
                        Else

                            '	Get the value stored in lucene for this result (not the associated text, see just below)
                            Dim strFieldValueText = indexDoc.Get(strFld).Replace("<", "&lt;").Replace(">", "&gt;")
                            If strFieldValueText <> "" Then
                                Dim toks As TokenStream = analyzer.TokenStream("CONTENTS", New System.IO.StringReader(strFieldValueText))
                                Dim strMatchText = highlighterSmallFragment.GetBestFragments(toks, strFieldValueText, 3, "...")

                                ' Sometimes we have to get the result more directly from the fields. Sometimes
                                ' since we store the locked field, etc. it may not be part of the CONTENTS index
                                ' field which is ok since we defaulted to the CONTENTS search.
                                ' But SounEx and other searches get into the specific fields, etc. so we have troubles.
                                ' So we have this special section that handles various cases so we still get a good
                                ' highlight value.
                                If strMatchText = "" Then

                                    ' Get the field format
                                    Dim fldFormat = FieldDef.GetFieldFormat(strFldName)

                                    ' For date, Boolean, float and integer values try to get the highlight text from the field
                                    ' instead of the contents field. These can't just be anything as you can in text fields.
                                    ' Therefore we look here in the specific field.
                                    If fldFormat = FieldDef.FieldFormat.Date OrElse
                                       fldFormat = FieldDef.FieldFormat.Boolean OrElse
                                       fldFormat = FieldDef.FieldFormat.Float OrElse
                                       fldFormat = FieldDef.FieldFormat.Integer Then

                                        toks = analyzer.TokenStream(strFld, New System.IO.StringReader(strFieldValueText))
                                        strMatchText = highlighterSmallFragment.GetBestFragments(toks, strFieldValueText, 3, "...")

                                    End If

                                End If


                                If strMatchText <> "" Then
                                    '	only add searchable fields to query results
                                    If strFld.StartsWith("O") Then
                                        ' No highlight for a O fields, omit highlighting;
                                        rzQueryResult.FieldMatches.Add _
                                            (New IndexQueryFieldMatchNonAttachment(strFldName, strFieldValueText))
                                    Else
                                        '	Return the field and matching text for display in order to assist the user in finding the result
                                        rzQueryResult.FieldMatches.Add _
                                            (New IndexQueryFieldMatchNonAttachment(strFldName, strMatchText))
                                    End If
                                End If
                            End If

                        End If

                    Next

                End If
            Next

            '	Get a list of all objects for which item info is returned
            Dim lstKeys As New KeyList                                              ' 09/23/2014   Object IDs were not always in order
            For Each rzResult As IndexQueryResult In rzResultPage.Results
                Select Case True
                    Case TypeOf rzResult Is IndexQueryResult_Item
                        lstKeys.AddIfNotPresent(CType(rzResult, IndexQueryResult_Item).ObjectID)
                    Case TypeOf rzResult Is IndexQueryResult_Link
                        lstKeys.AddIfNotPresent(CType(rzResult, IndexQueryResult_Link).SourceItemObjectID)
                        lstKeys.AddIfNotPresent(CType(rzResult, IndexQueryResult_Link).TargetItemObjectID)
                End Select
            Next

            '	GET THE ITEM INFO FOR THE QUERY RESULTS BY DOING A QUERY
            If lstKeys.Count > 0 Then

                '   Create the query condition and query
                Dim rzQryCondition As New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.eIN, lstKeys)
                Dim rzSubQuery As New CIQuery(CIObject.CIObjectType.Item, ge_CIDetail.Attributes, ge_CIDetail.Attributes, ge_CIDetail.None, rzQryCondition, False, False, Nothing, False)

                '	Execute the query in case allowed for this user and the caller does not
                Dim rzLiveObjs As LiveObjects = Nothing
                rc = CIControl.Query(rzDataManager.DBAccessor, rzSubQuery, rzLiveObjs, Nothing, Nothing, Nothing, rzErr)
                If rc > ReturnCode.Warning Then
                    Return rc
                End If

                '   get the file paths
                Dim lstPaths As StringCollection = Nothing
                rc = CIControl.GetItemPaths(rzDataManager.DBAccessor, lstKeys, lstPaths, rzErr)
                If rc > ReturnCode.Warning Then
                    Return rc
                End If

                '	GET THE OBJECT SPEC FOR EACH MATCH AND SET SPECIFICATION IN INDEX RESULT, ALSO UPDATE FIELD TITLES (item type field title may have changed or field maybe no longer exists)
                For Each rzResult As IndexQueryResult In rzResultPage.Results
                    Select Case True
                        Case TypeOf rzResult Is IndexQueryResult_Item
                            Dim rzItemResult As IndexQueryResult_Item = CType(rzResult, IndexQueryResult_Item)
                            If rzLiveObjs.Exists(rzItemResult.ObjectID) Then
                                rzItemResult.ObjectSpec = rzLiveObjs.GetObjectSpec(rzItemResult.ObjectID).ToString()
                            End If
                            If lstPaths.Exists(rzItemResult.ObjectID) Then
                                rzItemResult.Path = lstPaths(rzItemResult.ObjectID)
                            End If
                        Case TypeOf rzResult Is IndexQueryResult_Link
                            Dim rzLinkResult As IndexQueryResult_Link = CType(rzResult, IndexQueryResult_Link)
                            If rzLiveObjs.Exists(rzLinkResult.SourceItemObjectID) Then
                                rzLinkResult.SourceItemObjectSpec = rzLiveObjs.GetObjectSpec(rzLinkResult.SourceItemObjectID).ToString()
                            End If
                            If rzLiveObjs.Exists(rzLinkResult.TargetItemObjectID) Then
                                rzLinkResult.TargetItemObjectSpec = rzLiveObjs.GetObjectSpec(rzLinkResult.TargetItemObjectID).ToString()
                            End If
                    End Select
                Next

            End If

            rzRequest.Results = rzResultPage

            Return ReturnCode.Success

        Catch ex As Exception
            Return rzErr.AddError _
                (CimeraServerError.CIS001(ex))
        Finally
            If Not rzIndexSearcher Is Nothing Then
                rzIndexSearcher.IndexReader.Dispose()
            End If
        End Try

    End Function

    Public Shared Function GetAttachmentPreview(ByVal rzRequest As ServerRequest_IndexQueryGetAttachmentPreview, rzDataManager As CimeraDataManager, rzErr As ErrorInfo) As Integer
        Dim rc As Integer

        Dim rzIndexSearcher As IndexSearcher = Nothing
        Try

            '   Get the path to the text fragment ILMID for the index
            Dim strIndxTxtILMdir As String = rzDataManager.DBAccessor.DbInfo.CimeraDb.GetIndexTextDir()

            '   Get the path to the text fragment ILMID for the index
            Dim strIndxTxtFILE As String = System.IO.Path.Combine(strIndxTxtILMdir, rzRequest.ILMID.Substring(4) & ".txt")

            '   Ensure the file exists.
            If Not IsPathInsideFolder(strIndxTxtILMdir, strIndxTxtFILE) OrElse Not System.IO.File.Exists(strIndxTxtFILE) Then
                Return rzErr.AddError _
                    (CimeraServerError.CIS226(strIndxTxtFILE))
            End If

            '   Read the file (and escape html)
            Dim strText As String
            Try
                Using SR As System.IO.StreamReader = System.IO.File.OpenText(strIndxTxtFILE)
                    strText = SR.ReadToEnd
                End Using
                strText = strText.Replace("<", "&lt;").Replace(">", "&gt;")
            Catch ex As System.IO.IOException
                Return rzErr.AddError _
                    (CimeraServerError.CIS221(ex))
            End Try

            '   If text is empty then file is empty so leave empty and return
            If strText = "" Then
                rzRequest.HighlitText = ""
                Return ReturnCode.Success
            End If

            Dim strIndexDir As String = rzDataManager.DBAccessor.DbInfo.CimeraDb.GetIndexDir
            Dim rzDir As New Lucene.Net.Store.SimpleFSDirectory(New System.IO.DirectoryInfo(strIndexDir))

            '	Create index reader and search for query string
            Try
                rzIndexSearcher = New IndexSearcher(Lucene.Net.Index.DirectoryReader.Open(rzDir))
            Catch ex As System.IO.IOException
                Return rzErr.AddError _
                    (CimeraServerError.CIS202(ex))
            End Try

            ' Get stopwords
            Dim indexingStopWords As String
            indexingStopWords = System.Configuration.ConfigurationManager.AppSettings("IndexingStopWords_" & rzDataManager.DBAccessor.DbInfo.CimeraDb.DBID)
            If indexingStopWords = "" Then
                indexingStopWords = System.Configuration.ConfigurationManager.AppSettings("IndexingStopWords")
            End If

            '	CREATE THE QUERY PARSER AND PARSE THE QUERY STRING INTO A QUERY OBJECT
            Dim analyzer As CimeraAnalyzer = CimeraAnalyzer.CreateAnalyzer(Lucene.Net.Util.LuceneVersion.LUCENE_30, indexingStopWords)
            Dim parser As New CimeraQueryParser(Lucene.Net.Util.LuceneVersion.LUCENE_30, "CONTENTS", analyzer)
            parser.DefaultOperator = Lucene.Net.QueryParsers.Classic.Operator.AND
            Dim rzIndexQuery As Query = Nothing
            rc = GetIndexQuery(parser, rzRequest.Query, rzIndexQuery, rzErr)
            If rc > ReturnCode.Warning Then
                Return rc
            End If

            ' SETUP HIGHLITER TO HIGHLIGHT QUERY MATCH TEXT. USE DOCUMENT HIGHLITER FOR FIELD TO WORK ACROSS ENTIRE LONG FIELD.
            Dim formatter As New SimpleHTMLFormatter("<span class='highlight'>", "</span>")
            Dim scorer As New QueryScorer(rzIndexQuery)
            Dim highlighter As New Highlighter(formatter, scorer)
            highlighter.MaxDocCharsToAnalyze = Integer.MaxValue
            highlighter.TextFragmenter = New SimpleFragmenter(Integer.MaxValue)

            Dim toks As TokenStream = New Lucene.Net.Analysis.Core.SimpleAnalyzer(Lucene.Net.Util.LuceneVersion.LUCENE_30).GetTokenStream("CONTENTS", New System.IO.StringReader(strText))
            rzRequest.HighlitText = highlighter.GetBestFragments(toks, strText, 1, "")

            ' IF NOTHING FROM HIGHLIGHTER JUST RETURN THE ATTACHMENT TEXT SO THERE IS SOMETHING TO SEE
            If rzRequest.HighlitText = "" Then
                rzRequest.HighlitText = strText
            End If

            Return ReturnCode.Success

        Catch ex As Exception
            Return rzErr.AddError _
                (CimeraServerError.CIS001(ex))
        Finally
            If Not rzIndexSearcher Is Nothing Then
                rzIndexSearcher.IndexReader.Dispose()
            End If
        End Try

    End Function

    Private Shared Function IsPathInsideFolder(ByVal strBaseDir As String, ByVal strPath As String) As Boolean
        Dim strBase As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(strBaseDir), ".", strBaseDir))
        If Not strBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            strBase &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim strFull As String = System.IO.Path.GetFullPath(strPath)
        Return strFull.StartsWith(strBase, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function GetIndexQuery(ByVal rzParser As CimeraQueryParser, ByVal rstrQuery As String, ByRef rzIndexQuery As Query, rzErr As ErrorInfo) As Integer

        Try
            rzIndexQuery = rzParser.Parse(rstrQuery)

        Catch ex As ParseException
            Return rzErr.AddError _
                (CimeraServerError.CIS204(ex.Message.Replace(vbLf, " ")))

        Catch ex As Server.LongIntegerFieldParseException
            Return rzErr.AddError _
                (CimeraServerError.CIS222(ex.Message))

        Catch ex As Server.BooleanFieldParseException
            Return rzErr.AddError _
                (CimeraServerError.CIS222(ex.Message))

        Catch ex As Server.FloatFieldParseException
            Return rzErr.AddError _
                (CimeraServerError.CIS222(ex.Message))

        Catch ex As Exception
            Return rzErr.AddError _
                (CimeraServerError.CIS206(ex))

        End Try

        Return ReturnCode.Success

    End Function

    Public Shared Function IsUserAllowedToViewItem(rzDoc As Document, rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes) As Boolean
        '   READ PERMISSIONS NOT COVERED BY INDEX, MANUALLY EXCLUDE
        Dim userAllowedToView As Boolean

        userAllowedToView = True

        ' If the user cannot read all buckets and the item's bucket is present, check to see the specific bucket is OK. If not, do not allow item to be returned
        If Not rzReadPermittedBucketsAndItemTypes.BucketsUserCanReadAll AndAlso rzDoc.Get("_FIELDS").IndexOf("O$CIBUCKET", StringComparison.OrdinalIgnoreCase) >= 0 Then
            If Not rzReadPermittedBucketsAndItemTypes.IsUserAllowedToViewBucket(rzDoc.Get("O$CIBUCKET")) Then
                userAllowedToView = False
            End If
        End If
        If Not userAllowedToView Then Return userAllowedToView

        If userAllowedToView Then

            '   If the user cannot read all item types and the item's item type is present, check to see the specific item type is OK. If not, do not allow item to be returned
            If Not rzReadPermittedBucketsAndItemTypes.ItemTypesUserCanReadAll AndAlso rzDoc.Get("_FIELDS").IndexOf("O$CITYPE", StringComparison.OrdinalIgnoreCase) >= 0 Then
                If Not rzReadPermittedBucketsAndItemTypes.IsUserAllowedToViewItemType(rzDoc.Get("O$CITYPE")) Then
                    userAllowedToView = False
                End If
            End If

            Return userAllowedToView

        End If

    End Function


End Class
