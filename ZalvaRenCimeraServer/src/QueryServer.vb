' Answers read-only client queries inside one data-manager session: the service entry opens the
' session, hands the request list to the exit-aware overload, then reads system status and
' commits. That overload runs a before-exit, sends each request in list order to ProcessRequest,
' and runs an after-exit, stopping at the first code above EC_FAILURE. ProcessRequest picks a
' handler by the request's runtime type and writes results back into the request object and the
' shared object bucket. ResolveQuery first replaces sub-queries in the criteria with their result
' keys, then runs the main query and any chained related-item queries.
Imports ZalvaRen.Cimera.Exits
Imports ZalvaRen.Cimera.Exits.ExitsControl
Imports System.ServiceModel

''' <summary>
''' PerCall with Multiple concurrency gives each call its own instance, and the class holds no
''' fields, so concurrent calls share nothing through this object.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerCall, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class QueryServer
    Implements IQueryServer
    Implements IProcessQueryServerRequests


    Private Function Test() As String Implements IQueryServer.Test

        ' Returns a fixed string and touches no database, so it only shows that the service can be
        ' reached and dispatches calls.
        Return "TEST OK"

    End Function


    ''' <summary>
    ''' Results reach the client through the ByRef bucket, status and error arguments and through
    ''' the request objects held in rzServerRequests. The returned code is the error collection's
    ''' code unless an earlier step stops with its own code.
    ''' </summary>
    Private Function ProcessRequests(
                                    ByVal rzSecurityToken As Common.SecurityToken,
                                    ByVal rzCimeraDb As Common.CimeraDb,
                                    ByRef rzServerRequests As ServerRequests,
                                    ByVal rzReadPermittedBucketsAndItemTypes As Common.ReadPermittedBucketsAndItemTypes,
                                    ByRef rzObjectBucket As Common.LiveObjects,
                                    ByRef rzStatus As Common.CimeraStatus,
                                    ByRef rzErr As Common.ErrorInfo
                                     ) As Integer _
                                Implements IQueryServer.ProcessRequests

        Const ciMeth = "ProcessRequests"

        Dim riDataManager As CimeraDataManager = Nothing

        Try

            ' A fresh bucket is assigned before any work, so anything the caller passed in is
            ' dropped and only objects loaded during this call are returned.
            rzObjectBucket = New ZalvaRen.Cimera.Common.LiveObjects

            riDataManager = New CimeraDataManager(rzCimeraDb)

            ' Throughout this file, a code above EC_FAILURE stops the sequence, while lower codes
            ' let it continue with whatever rzErr has recorded.
            Dim rc = riDataManager.Start(rzErr)
            If rc > ErrorCodes.EC_FAILURE Then
                Return rc
            End If

            ' Processing gets a new ExitData, so exit state lives only for this call. Its return
            ' code is replaced by the status call below, so processing errors reach the caller
            ' through rzErr.RC at the end.
            rc = ProcessRequests(riDataManager,
                                    rzServerRequests,
                                    rzReadPermittedBucketsAndItemTypes,
                                    rzObjectBucket,
                                    New ExitData,
                                    rzErr
                                    )

            ' Status is read on the same accessor after the requests run, so it belongs to the
            ' same session as the query results.
            rc = SystemStatusControl.GetSystemStatus(riDataManager.DBAccessor,
                                                rzStatus,
                                                rzErr
                                                )
            If rc > ErrorCodes.EC_FAILURE Then
                Return rc
            End If

            ' Commit runs only after both processing and the status read succeed. Any earlier
            ' return skips it, and the Finally block then handles the session.
            rc = riDataManager.Commit(rzErr)
            If rc > ErrorCodes.EC_FAILURE Then
                Return rc
            End If

            Return rzErr.RC

        Catch ex As Exception

            ' Any unexpected exception is turned into a CIS001 entry, and the code it returns
            ' becomes the method result.
            Return rzErr.AddError(CimeraServerError.CIS001(ex))

        Finally

            ' Cleanup runs on every exit path. If an early return or an exception leaves the
            ' session started, Cancel ends it. After Commit, IsStarted alone decides whether
            ' Cancel runs.
            If riDataManager IsNot Nothing Then
                If riDataManager.IsStarted Then riDataManager.Cancel(rzErr)
            End If

        End Try

    End Function


    ''' <summary>
    ''' This overload takes a data manager that is already started and does no commit or cancel
    ''' itself. The caller owns the session's lifetime.
    ''' </summary>
    Private Function ProcessRequests(ByVal riDataManager As ICimeraDataManager,
                                      ByVal rzServerRequests As ServerRequests,
                                      ByVal rzReadPermittedBucketsAndItemTypes As Common.ReadPermittedBucketsAndItemTypes,
                                      ByVal rzObjectBucket As Common.LiveObjects,
                                      ByVal rzExitData As ExitData,
                                      ByVal rzErr As Common.ErrorInfo
                                      ) As Integer _
                                  Implements IProcessQueryServerRequests.ProcessRequests

        Try

            Dim rc As Integer
            ' The exit receives this instance, the data manager, the request list, the bucket and
            ' the exit data, so it can inspect or change them before any request runs.
            Dim preExitArgs = New QueryServerPreProcExitArgs(Me, riDataManager, rzServerRequests, rzObjectBucket, rzExitData)
            rc = QueryServerExits.BeforeProcessingRequests(preExitArgs)
            ' Any positive exit code is logged as CIS185 with the exit's message text and
            ' diagnostics. Only a code above EC_FAILURE aborts, so a lower positive code is
            ' recorded as a warning and processing goes on.
            If rc > 0 Then
                rzErr.AddError(CimeraServerError.CIS185("QueryServerPreProcExit", rc, preExitArgs.ExitMessage.Text, preExitArgs.ExitMessage.Diagnostics))
                If rc > ErrorCodes.EC_FAILURE Then Return rc
            End If

            ' The interface argument must really be a CimeraDataManager, because ProcessRequest
            ' needs the concrete type. Any other implementation fails the cast and ends up as
            ' CIS001 through the Catch.
            Dim riCDM = DirectCast(riDataManager, CimeraDataManager)

            ' Requests run strictly in list order. On the first failure the method returns at
            ' once, so earlier requests keep their filled results and later ones stay untouched.
            For Each request As QueryServerRequest In rzServerRequests.List
                rc = ProcessRequest(request, riCDM, rzObjectBucket, rzReadPermittedBucketsAndItemTypes, rzErr)
                If rc > ErrorCodes.EC_FAILURE Then Return rc
            Next

            ' The post-exit sees the bucket and requests after every request has succeeded. It
            ' follows the same warning-versus-abort rule as the pre-exit.
            Dim postExitArgs = New QueryServerPostProcExitArgs(Me, riDataManager, rzServerRequests, rzObjectBucket, rzExitData)
            rc = QueryServerExits.AfterProcessingRequests(postExitArgs)
            If rc > 0 Then
                rzErr.AddError(CimeraServerError.CIS185("QueryServerPostProcExit", rc, postExitArgs.ExitMessage.Text, postExitArgs.ExitMessage.Diagnostics))
                If rc > ErrorCodes.EC_FAILURE Then Return rc
            End If

            Return rzErr.RC

        Catch ex As Exception

            Return rzErr.AddError(CimeraServerError.CIS001(ex))

        End Try

    End Function


    ''' <summary>
    ''' Dispatches on runtime type. Select Case True tests the cases top to bottom and the first
    ''' TypeOf match wins, so a request type that derives from a listed type is handled by whichever
    ''' case comes first. Each handler writes its output into properties of the request object.
    ''' </summary>
    Friend Shared Function ProcessRequest(ByVal rzRequest As QueryServerRequest,
                                    ByVal rzDataManager As CimeraDataManager,
                                    ByVal rzObjectBucket As Common.LiveObjects,
                                    ByVal rzReadPermittedBucketsAndItemTypes As Common.ReadPermittedBucketsAndItemTypes,
                                    ByVal rzErr As Common.ErrorInfo
                                    ) As Integer

        Select Case True

            Case TypeOf rzRequest Is ServerRequest_GetReadOnlyCI

                Dim request = CType(rzRequest, ServerRequest_GetReadOnlyCI)

                ' Most arguments come straight from the request, and the loaded CI and its linked
                ' items are written back onto the request.
                Dim rc = CIControl.GetReadOnlyCI(rzReadPermittedBucketsAndItemTypes,
                                                     rzDataManager.DBAccessor, request.ID,
                                                     request.RequiredDetail,
                                                     request.CI,
                                                     rzObjectBucket,
                                                     request.LinkedItemsRequired,
                                                     request.TYP_VLK_DisplayLinkedItemsTrue,
                                                     request.IgnoreLinkedItemsInFinalState,
                                                     request.TYP_VLK_IgnoreLinkedItemsInFinalState,
                                                     request.LinkedItems,
                                                     rzErr)

                ' This runs before the return-code check, so the property is cleared even when the
                ' lookup failed.
                request.TYP_VLK_DisplayLinkedItemsTrue = Nothing       ' We don't need to return this to the client, so set to Nothing to keep serialized version as small as possible.

                ' On failure, a CIS062 entry is added on top of whatever the lookup recorded, and
                ' that code is returned. Below the threshold, the lookup's own code passes
                ' through.
                If rc > ErrorCodes.EC_FAILURE Then Return rzErr.AddError(CimeraServerError.CIS062())
                Return rc


            Case TypeOf rzRequest Is ServerRequest_GetCILink

                Dim request = CType(rzRequest, ServerRequest_GetCILink)

                ' Loads the link by its object ID into request.CILink and also adds it to the
                ' shared bucket. A failure adds CIS080.
                Dim rc = CILinkControl.GetCILink(rzDataManager.DBAccessor,
                                                    request.CILinkObjID,
                                                    request.CILink,
                                                    rzObjectBucket,
                                                    rzErr)

                If rc > ErrorCodes.EC_FAILURE Then Return rzErr.AddError(CimeraServerError.CIS080())
                Return rc


            Case TypeOf rzRequest Is ServerRequest_Query

                Dim request = CType(rzRequest, ServerRequest_Query)

                ' A general query goes through ResolveQuery so that sub-queries and related-item
                ' searches are expanded. Results, CI stems and bucket entries all land on the
                ' request or the shared bucket.
                Dim rc = ResolveQuery(request.Query,
                                             rzReadPermittedBucketsAndItemTypes,
                                             request.RelatedQueryParametersCollection,
                                             rzDataManager.DBAccessor, request.Results, request.CIStems, rzObjectBucket, rzErr)

                If rc > ErrorCodes.EC_FAILURE Then Return rzErr.AddError(CimeraServerError.CIS056())
                Return rc


            Case TypeOf rzRequest Is ServerRequest_GetExternalDataSources

                With CType(rzRequest, ServerRequest_GetExternalDataSources)
                    ' This case and the next few return the control method's code directly, with
                    ' no extra wrapping error on failure.
                    Return ExternalDataSourceControl.GetAllExternalDataSources(rzDataManager.DBAccessor, .ExternalDataSources, rzErr)
                End With


            Case TypeOf rzRequest Is ServerRequest_GetExternalDataSource

                With CType(rzRequest, ServerRequest_GetExternalDataSource)
                    Return ExternalDataSourceControl.GetExternalDataSource(rzDataManager.DBAccessor, .ObjectID, .ExternalDataSource, rzErr)
                End With


            Case TypeOf rzRequest Is ServerRequest_GetScheduledJob

                With CType(rzRequest, ServerRequest_GetScheduledJob)
                    Return ScheduleControl.GetJob(rzDataManager.DBAccessor, .ObjectID, .ScheduledJob, rzErr)
                End With


            Case TypeOf rzRequest Is ServerRequest_GetObjectSpec

                With CType(rzRequest, ServerRequest_GetObjectSpec)
                    Return CIControl.GetObjectSpec(rzDataManager.DBAccessor, .ObjectID, .ObjectSpec, rzErr)
                End With


            Case TypeOf rzRequest Is ServerRequest_TransactionQuery

                With CType(rzRequest, ServerRequest_TransactionQuery)

                    ' Transaction-log searches fill .Results and the shared bucket. A failure adds
                    ' CIS074 on top of the inner error.
                    Dim rc = TransactionLogControl.Query(rzDataManager.DBAccessor,
                                                     .Query,
                                                     .Results,
                                                     rzObjectBucket,
                                                     rzErr)
                    If rc > ErrorCodes.EC_FAILURE Then Return rzErr.AddError(CimeraServerError.CIS074())
                    Return rc

                End With


            Case TypeOf rzRequest Is ServerRequest_GetCILinkValidLinkKeys

                With CType(rzRequest, ServerRequest_GetCILinkValidLinkKeys)

                    ' Fills .ValidLinkKeys for the given CI object ID. A failure is wrapped with
                    ' CIS058.
                    Dim rc = CILinkControl.GetCILinkValidLinkKeys(rzDataManager.DBAccessor, .CIObjID, .ValidLinkKeys, rzErr)
                    If rc > ErrorCodes.EC_FAILURE Then Return rzErr.AddError(CimeraServerError.CIS058())
                    Return rc

                End With


            Case TypeOf rzRequest Is ServerRequest_GetPlugInFileList

                With CType(rzRequest, ServerRequest_GetPlugInFileList)
                    Try
                        ' Lists files from the plug-ins master directory on disk, with no database
                        ' work. Only a missing directory is caught and reported as CIS270 with the
                        ' path. Other IO exceptions go up to the caller's Catch and become CIS001.
                        .PlugInFiles = New Common.SerializableFileInfoCollection(rzDataManager.DBAccessor.DbInfo.CimeraDb.GetPluginsMasterDir())
                    Catch ex As IO.DirectoryNotFoundException
                        Return rzErr.AddError(CimeraServerError.CIS270(rzDataManager.DBAccessor.DbInfo.CimeraDb.GetPluginsMasterDir()))
                    End Try
                    Return 0
                End With

            Case TypeOf rzRequest Is ServerRequest_BandWidthTest

                With CType(rzRequest, ServerRequest_BandWidthTest)
                    ' Only builds the payload string on the request, so the response size alone
                    ' measures transfer.
                    .BuildReturnString()
                    Return 0
                End With

            Case TypeOf rzRequest Is ServerRequest_GetVisiblePublishableItems

                With CType(rzRequest, ServerRequest_GetVisiblePublishableItems)
                    ' Visible items are chosen from the given types, user object ID and group IDs,
                    ' and written to .PublishableItems.
                    Return PublishableItemControl.GetVisibleItems(rzDataManager.DBAccessor, .Types, .UserObjId, .GroupIds, .PublishableItems, rzErr)
                End With


            Case TypeOf rzRequest Is ServerRequest_GetOwnedPublishableItems

                With CType(rzRequest, ServerRequest_GetOwnedPublishableItems)
                    Return PublishableItemControl.GetItemsByOwner(rzDataManager.DBAccessor, .Types, .OwnerIds, .PublishableItems, rzErr)
                End With


            Case TypeOf rzRequest Is ServerRequest_GetPublishableItem

                With CType(rzRequest, ServerRequest_GetPublishableItem)
                    Return PublishableItemControl.GetItem(rzDataManager.DBAccessor, .QueryId, .PublishableItem, rzErr)
                End With


            Case Else

                ' A request type with no case here is rejected as CIS162 with its type name, and
                ' that code is returned.
                Return rzErr.AddError(CimeraServerError.CIS162(rzRequest.GetType.Name))

        End Select

    End Function


    ''' <summary>
    ''' Used both for client queries and, through FindAndResolveSubQueries, for nested sub-queries.
    ''' In the nested case the related-parameter, stem and bucket arguments are Nothing.
    ''' </summary>
    Private Shared Function ResolveQuery(ByRef rzQuery As Common.Query,
                                                 ByVal rzReadPermittedBucketsAndItemTypes As Common.ReadPermittedBucketsAndItemTypes,
                                                 ByVal rzRelatedQueryParametersCollection As Common.RelatedQueryParametersCollection,
                                                 ByRef rzDBAccessor As Common.DBAccessor,
                                                 ByRef rzQueryResults As Common.LiveObjects,
                                                 ByRef rzCIStems As Common.LiveObjects,
                                                 ByRef rzObjectBucket As Common.LiveObjects,
                                                 ByRef rzErr As Common.ErrorInfo
                                         ) As Integer

        ' The stems collection is always replaced first, so a caller passing Nothing still ends up
        ' with an empty collection, and earlier contents are never kept.
        rzCIStems = New Common.LiveObjects

        Try

            Dim rc As Integer

            ' Sub-queries are resolved first and the criteria are changed in place, so the main
            ' query below runs on literal key lists.
            rc = FindAndResolveSubQueries(rzQuery.Criteria, rzReadPermittedBucketsAndItemTypes, rzDBAccessor, rzErr)

            If rc > ErrorCodes.EC_FAILURE Then Return rc


            ' Matching is on the exact type name, so a query whose type is neither of these two
            ' returns 0 without filling results.
            Select Case rzQuery.GetType.Name

                Case GetType(Common.CIQuery).Name

                    rc = CIControl.Query(
                        rzDBAccessor,
                        CType(rzQuery, Common.CIQuery),
                        rzQueryResults,
                        rzObjectBucket,
                        rzCIStems,
                        rzReadPermittedBucketsAndItemTypes.AdditionalCIQueryCriteria,
                        rzErr
                        )

                    If rc > ErrorCodes.EC_FAILURE Then Return rc

                    ' Related searches run only for CI queries, and only when parameters were
                    ' supplied.
                    If rzRelatedQueryParametersCollection IsNot Nothing AndAlso rzRelatedQueryParametersCollection.Count > 0 Then

                        For Each relatedQueryParams As Common.RelatedQueryParameters In rzRelatedQueryParametersCollection
                            ' Do subsequent related searches

                            Dim rzRelatedAndRequestedItemIDs As Common.KeyList

                            Dim rzItemsFromWhichToFindRelatedItems As Common.LiveObjects
                            ' An empty reference ID starts from the main results. Otherwise the
                            ' start is the results of the related entry with that ID, which have
                            ' to be filled by an entry processed earlier in the collection's
                            ' order.
                            If relatedQueryParams.SelectItemsRelatedTo_RelatedQueryID = "" Then
                                ' Cloning leaves the source results untouched while link targets
                                ' are gathered from the copy.
                                rzItemsFromWhichToFindRelatedItems = rzQueryResults.Clone
                            Else
                                rzItemsFromWhichToFindRelatedItems = rzRelatedQueryParametersCollection(relatedQueryParams.SelectItemsRelatedTo_RelatedQueryID).RelatedQueryResults.Clone
                            End If

                            rzRelatedAndRequestedItemIDs = New Common.KeyList

                            ' Every item in the source must be a CIObject or the DirectCast
                            ' throws. Items without link sets add nothing, and AddIfNotPresent
                            ' keeps each target ID once.
                            For Each rzCI As Common.LiveObject In rzItemsFromWhichToFindRelatedItems
                                If DirectCast(rzCI, Common.CIObject).LinkSets IsNot Nothing Then
                                    rzRelatedAndRequestedItemIDs.AddIfNotPresent(DirectCast(rzCI, Common.CIObject).LinkSets.GetLinkTargets(relatedQueryParams.GetItemsRelatedByValidLinkKeys))
                                End If
                            Next

                            ' With no link targets no query runs, and this entry's
                            ' RelatedQueryResults stay as they were.
                            If rzRelatedAndRequestedItemIDs.Count > 0 Then

                                ' Build a CIQuery from the related IDs and related query parameters.
                                Dim rzRelatedQuery = BuildRelatedQuery(rzRelatedAndRequestedItemIDs, relatedQueryParams)

                                ' Execute the query
                                Dim relatedQueryResults As Common.LiveObjects = Nothing

                                rc = CIControl.Query(
                                   rzDBAccessor,
                                   rzRelatedQuery,
                                   relatedQueryResults,
                                   rzObjectBucket,
                                   rzCIStems,
                                   rzReadPermittedBucketsAndItemTypes.AdditionalCIQueryCriteria,
                                   rzErr
                                   )

                                If rc > ErrorCodes.EC_FAILURE Then Return rc

                                ' AddIfNotPresent merges the new hits into this entry's results
                                ' without duplicates, so later entries can chain from them.
                                relatedQueryParams.RelatedQueryResults.AddIfNotPresent(relatedQueryResults)
                            End If

                        Next

                        ' Runs once, after every related entry, and receives the main results.
                        rzRelatedQueryParametersCollection.RemoveAllIntermediateResults(rzQueryResults)
                    End If

                Case GetType(Common.CILinkQuery).Name

                    rc = CILinkControl.Query(
                        rzDBAccessor,
                        CType(rzQuery, Common.CILinkQuery),
                        rzQueryResults,
                        rzObjectBucket,
                        rzErr
                        )

                    If rc > ErrorCodes.EC_FAILURE Then Return rc

            End Select

            Return 0

        Catch ex As Exception

            Return rzErr.AddError(CimeraServerError.CIS001(ex))

        End Try

    End Function


    ''' <summary>
    ''' Builds an AND of conditions: object ID in the linked-ID list, plus optional item-type,
    ''' bucket and status filters taken from the parameters.
    ''' </summary>
    Private Shared Function BuildRelatedQuery(ByVal rzRelatedAndRequestedItemIDs As Common.KeyList,
                                                  ByVal rzRelatedQueryParameters As Common.RelatedQueryParameters
                                                ) As Common.CIQuery

        Dim relatedItemsQueryCriteria As New Common.QueryAND

        Dim rzRelatedItemIDs As New Common.KeyList
        ' For Undefined, the full input key list object itself becomes the ID list, with no prefix
        ' filtering.
        If rzRelatedQueryParameters.CIObjType = Common.CIObject.CIObjectType.Undefined Then
            rzRelatedItemIDs = rzRelatedAndRequestedItemIDs
        End If

        ' The ID prefix selects the object kind. For example, with only the CI flag and inputs
        ' {"CI:1","CIV:2"}, only "CI:1" stays in the list.
        If (rzRelatedQueryParameters.CIObjType And Common.CIObject.CIObjectType.CI) > 0 Then
            rzRelatedItemIDs.Add(rzRelatedAndRequestedItemIDs.GetSubset_StartsWith("CI:"))
        End If

        If (rzRelatedQueryParameters.CIObjType And Common.CIObject.CIObjectType.CIS) > 0 Then
            rzRelatedItemIDs.Add(rzRelatedAndRequestedItemIDs.GetSubset_StartsWith("CIS:"))
        End If

        If (rzRelatedQueryParameters.CIObjType And (Common.CIObject.CIObjectType.CI Or Common.CIObject.CIObjectType.CIS)) > 0 Then
            rzRelatedItemIDs.AddIfNotPresent(rzRelatedAndRequestedItemIDs.GetSubset_StartsWith("CI:"))
            rzRelatedItemIDs.AddIfNotPresent(rzRelatedAndRequestedItemIDs.GetSubset_StartsWith("CIS:"))
        End If

        If (rzRelatedQueryParameters.CIObjType And Common.CIObject.CIObjectType.CIV) > 0 Then
            rzRelatedItemIDs.AddIfNotPresent(rzRelatedAndRequestedItemIDs.GetSubset_StartsWith("CIV:"))
        End If

        ' If filtering left no IDs, a placeholder value keeps the IsInList condition from having
        ' an empty list, so the query matches nothing.
        If rzRelatedItemIDs.Count = 0 Then
            rzRelatedItemIDs.Add("DUMMY ID THAT WILL NEVER MATCH")
        End If

        Dim qc1 As New Common.QueryCondition("FLD:A$CIOBJID", Common.QueryCondition.QueryOperator.IsInList, rzRelatedItemIDs)
        relatedItemsQueryCriteria.QueryBlocks.Add(qc1)

        ' The item-type and bucket filters are skipped whenever the CIV flag is set.
        If rzRelatedQueryParameters.RestrictToItemsOfItemTypes.Count > 0 AndAlso (rzRelatedQueryParameters.CIObjType And Common.CIObject.CIObjectType.CIV) = 0 Then
            Dim qc2 As New Common.QueryCondition("FLD:O$CITYPE", Common.QueryCondition.QueryOperator.IsInList, rzRelatedQueryParameters.RestrictToItemsOfItemTypes)
            relatedItemsQueryCriteria.QueryBlocks.Add(qc2)
        End If

        If rzRelatedQueryParameters.RestrictToItemsInBuckets.Count > 0 AndAlso (rzRelatedQueryParameters.CIObjType And Common.CIObject.CIObjectType.CIV) = 0 Then
            Dim qc4 As New Common.QueryCondition("FLD:O$CIBUCKET", Common.QueryCondition.QueryOperator.IsInList, rzRelatedQueryParameters.RestrictToItemsInBuckets)
            relatedItemsQueryCriteria.QueryBlocks.Add(qc4)
        End If

        ' The status filter applies only for a restricting condition with a non-empty ID list and
        ' no CIS flag.
        If rzRelatedQueryParameters.RestrictToStatusesCondition <> Common.RelatedQueryParameters.eRestrictToStatusesCondition.AnyStatuses AndAlso
        rzRelatedQueryParameters.RestrictToStatusIDsList.Count > 0 AndAlso
        (rzRelatedQueryParameters.CIObjType And Common.CIObject.CIObjectType.CIS) = 0 Then

            Dim qc3 As New Common.QueryCondition("FLD:O$CISTATUS", Common.QueryCondition.QueryOperator.IsInList, rzRelatedQueryParameters.RestrictToStatusIDsList)
            ' StatusNotInList and NotInFinalState both negate the list test. For example, list
            ' {5,7} with StatusNotInList keeps items whose status is neither 5 nor 7.
            If rzRelatedQueryParameters.RestrictToStatusesCondition = Common.RelatedQueryParameters.eRestrictToStatusesCondition.StatusNotInList OrElse
            rzRelatedQueryParameters.RestrictToStatusesCondition = Common.RelatedQueryParameters.eRestrictToStatusesCondition.NotInFinalState Then
                qc3.NOT = True
            End If
            relatedItemsQueryCriteria.QueryBlocks.Add(qc3)
        End If

        ' The object kind and the three detail levels come from the parameters, and the remaining
        ' constructor arguments are fixed for every related query.
        Return New Common.CIQuery(
                rzRelatedQueryParameters.CIObjType,
                rzRelatedQueryParameters.CIDetail,
                rzRelatedQueryParameters.CIVersionDetail,
                rzRelatedQueryParameters.CIVersionStemDetail,
                relatedItemsQueryCriteria,
                False,
                False,
                Nothing,
                False)

    End Function


    ''' <summary>
    ''' Walks the criteria tree depth first and rewrites each condition that carries a sub-query.
    ''' Because ResolveQuery calls back into this method, sub-queries nested inside sub-queries are
    ''' resolved too, innermost first.
    ''' </summary>
    Private Shared Function FindAndResolveSubQueries(ByRef rzQueryBlock As Common.QueryBlock,
                                                         ByVal rzReadPermittedBucketsAndItemTypes As Common.ReadPermittedBucketsAndItemTypes,
                                                         ByRef rzDBAccessor As Common.DBAccessor,
                                                         ByRef rzErr As Common.ErrorInfo
                                                 ) As Integer

        Try

            Dim rc As Integer

            Select Case True

                Case TypeOf rzQueryBlock Is Common.QueryCondition

                    With DirectCast(rzQueryBlock, Common.QueryCondition)

                        ' Conditions without a sub-query are left unchanged.
                        If .SubQuery IsNot Nothing Then

                            Dim subQueryResults As Common.LiveObjects = Nothing
                            ' Sub-queries run with the same read permissions but with no related
                            ' searches, stems or bucket, so their objects are not returned to the
                            ' client.
                            rc = ResolveQuery(.SubQuery, rzReadPermittedBucketsAndItemTypes, Nothing, rzDBAccessor, subQueryResults, Nothing, Nothing, rzErr)
                            If rc > ErrorCodes.EC_FAILURE Then Return rc

                            ' Existing values are cleared before the result keys are added. For
                            ' example, a condition "ID IsInList (sub-query)" that returns keys A
                            ' and B becomes "ID IsInList [A, B]".
                            .ClearValues()
                            .AddValue(subQueryResults.KeyList)

                        End If

                    End With

                Case TypeOf rzQueryBlock Is Common.QueryLogicBlock
                    With DirectCast(rzQueryBlock, Common.QueryLogicBlock)
                        ' Child blocks are handled in order, and the first failing child stops the
                        ' walk, leaving any later sub-queries unresolved.
                        For Each qb As Common.QueryBlock In .QueryBlocks
                            rc = FindAndResolveSubQueries(qb, rzReadPermittedBucketsAndItemTypes, rzDBAccessor, rzErr)
                            If rc > ErrorCodes.EC_FAILURE Then Return rc
                        Next
                    End With

            End Select

            ' Block types other than conditions and logic blocks pass through unchanged and count
            ' as success.
            Return 0

        Catch ex As Exception

            Return rzErr.AddError(CimeraServerError.CIS001(ex))

        End Try

    End Function

End Class
