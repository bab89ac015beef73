Imports ZalvaRen.Cimera.Common

Partial Public Class CIControl


       '**************************************************************************
       'Name:		CheckNoReadOnlyFieldsSupplied
       'Type:		Public Function
       'Parameters:    ByVal rzEvaluator As ExpressionEvaluator,
       '               ByVal rzFieldIDsToCheck As KeyList, 
       '               ByVal rzChangedFields As FieldDataCollection, 
       '               ByVal rzFieldDefs As FieldDefCollection, 
       '               ByVal rzDisplayItems As FormDisplayItemCollection, 
       '               ByVal rzFieldRules As FieldRuleCollection, 
       '               ByVal rzFormSections As FormSectionCollection, 
       '               ByVal rzFields As FieldDataCollection, 
       '               ByRef rzErr As ErrorInfo
       'Returns:		0 if no error,
       '               an error code otherwise
       'Purpose:		Check to ensure no readonly fields were supplied as changed
       'Calls:		
       'Called by:	ProcessCIStemComponent, ProcessCIToDelete
       'Date:		2008.06.05
       '**************************************************************************
       Public Shared Function CheckNoReadOnlyFieldsSupplied(
           ByVal rzEvaluator As ExpressionEvaluator,
           ByVal rzFieldIDsToCheck As KeyList, ByVal rzChangedFields As FieldDataCollection, ByVal rzFieldDefs As FieldDefCollection, ByVal rzDisplayItems As FormDisplayItemCollection, ByVal rzFieldRules As FieldRuleCollection, ByVal rzFormSections As FormSectionCollection, ByVal rzFields As FieldDataCollection, ByRef rzErr As ErrorInfo) As Integer
       	'Assume Success
       	CheckNoReadOnlyFieldsSupplied = 0
       	
       	'Set up our scope of work
       	Dim rzFieldDef As FieldDef
       	Dim rzSection As FormSection
       	Dim rzFieldRule As FieldRule
       	' Stops at the first read-only field that was supplied, so at most one CIS022 is
       	' added.
       	For Each strFieldId As String In rzFieldIDsToCheck
       	
       		'Get the info needed to check readonly
       		rzFieldDef = rzFieldDefs.Item(strFieldId)
       		rzSection = rzFormSections.GetFormSectionHostingField(rzDisplayItems, rzFieldDef.ID)
       		
       		' A field with no rule of its own still gets a skeleton rule, so IsReadOnly can
       		' still judge it, for example from its section.
       		rzFieldRule = FieldRule.NewSkeleton(rzFieldDef.ID)
       		If rzFieldRules.Exists(rzFieldDef.ID) Then
       			rzFieldRule = rzFieldRules.Item(rzFieldDef.ID)
       		End If
       		
       		If FieldRule.IsReadOnly(rzEvaluator, rzFieldRule, rzFieldDef.ID, rzFieldDefs, rzFields, rzSection) Then
       			' With no change list, a read-only field counts as supplied when it has a
       			' non-empty current value. A field missing from rzFields counts as empty.
       			If rzChangedFields Is Nothing Then
       				'We need to check the existing value
       				Dim strFieldValue As String = ""
       				If rzFields.Exists(rzFieldDef.ID) Then
       					strFieldValue = rzFields.Item(rzFieldDef.ID).Value
       				End If
       				If strFieldValue = "" Then
       					'Ok, empty, no issue
       					Continue For
       				End If
       			
       			Else
       				'We know this is a form CI, so check if the supplied changedFields list includes the field
       				If Not rzChangedFields.Exists(rzFieldDef.ID) Then
       					' With a change list, only read-only fields named in it are rejected.
       					Continue For
       				End If
       			End If
       			
       			' The function returns whatever code AddError gives back.
       			CheckNoReadOnlyFieldsSupplied = rzErr.AddError(CimeraServerError.CIS022(rzFieldDef, rzFieldRule, rzSection, rzDisplayItems.GetFieldLabelText(rzFieldDef.ID)))
       			Exit For
       		End If
       	Next
       End Function
       
       ''' <summary>
       ''' The administrator check runs before any work. Any exception becomes CIS001.
       ''' </summary>
       Public Shared Function UpdateObjectSpecsForItemType(ByVal rzUserCreds As UserCredentials, ByVal rzCache As Cache, ByVal rzDBAccessor As DBAccessor, ByVal rstrItemTypeId As String, ByVal reObjectType As CIObject.CIObjectType, ByVal rzErr As ErrorInfo) As Integer
       	Try
       
			'Only an administrator is permitted to update object specs
			If rzCache.Users.Item(rzUserCreds.UserObjectID).IsAdministrator = False Then
				Return rzErr.AddError(CimeraServerError.CIS238(rzUserCreds.Userid))
			End If

			'Get the item type object
			Dim rzItemType As ItemType = rzCache.CITypes.Item(rstrItemTypeId)

			'update the object spec for the given item type (and its children)
			Return UpdateObjectSpecsForItemType(rzCache, rzDBAccessor, rzItemType, reObjectType, rzErr)

		Catch rzEx As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(rzEx))
		End Try

	End Function

	''' <summary>
	''' Walks the type tree. Document types are leaves whose items are rewritten. Any other type
	''' recurses into every type that lists it among its parents. A type with several parents
	''' can be reached more than once. Only results above 4 stop the walk.
	''' </summary>
	Private Shared Function UpdateObjectSpecsForItemType(rzCache As Cache, rzDBAccessor As DBAccessor, rzItemType As ItemType, ByVal reObjectType As CIObject.CIObjectType, rzErr As ErrorInfo) As Integer

		'Have we reached a "bottom" level?
		If rzCache.CITypes.Item(rzItemType.ObjectID).Category = ItemType.CategoryType.Document Then
			Return UpdateObjectSpecForItemsOfItemType(rzCache, rzDBAccessor, rzCache.CITypes.Item(rzItemType.ObjectID), reObjectType, rzErr)
		Else
			'Need to recurse

			'We can go no deeper, but our children can
			For Each lzChildItemType As ItemType In rzCache.CITypes.RawItemTypes
				If lzChildItemType.GetParentTypeObjectIds().Contains(rzItemType.ObjectID) = True Then

					' A child inherits a kind only when the caller asked for it and the child
					' has no spec format of its own for that kind. If stems and versions are
					' asked for and the child has its own stem format but no version format,
					' only versions are passed down. That also holds for the child's
					' descendants.
					Dim leChildObjectType As CIObject.CIObjectType = 0
					If (reObjectType And CIObject.CIObjectType.CI) = CIObject.CIObjectType.CI AndAlso lzChildItemType.CIObjectSpecFormat = "" Then
						leChildObjectType = CIObject.CIObjectType.CI
					End If

					If (reObjectType And CIObject.CIObjectType.Version) = CIObject.CIObjectType.Version AndAlso lzChildItemType.CIVObjectSpecFormat = "" Then
						leChildObjectType = leChildObjectType Or CIObject.CIObjectType.Version
					End If

					Dim intResult As Integer = UpdateObjectSpecsForItemType(rzCache, rzDBAccessor, lzChildItemType, leChildObjectType, rzErr)

					If intResult > 4 Then
						Return intResult
					End If
				End If
			Next
			' Reached also when no type names this one as a parent.
			Return 0
		End If

	End Function

	Private Shared Function UpdateObjectSpecForItemsOfItemType(rzCache As Cache, rzDBAccessor As DBAccessor, rzItemType As ItemType, ByVal reObjectType As CIObject.CIObjectType, rzErr As ErrorInfo) As Integer

		Try

			' Non-versionable types keep only the stem flag, so no versions are queried.
			If Not rzItemType.IsVersionable Then
				'Make sure not to process versions for this type
				reObjectType = reObjectType And CIObject.CIObjectType.CI
			End If

			' Nothing left to rebuild, so the query is skipped.
			If reObjectType = 0 Then
				Return 0
			End If

			'First, get all of the cis/cisvs of this item type
			Dim rzCondition As QueryBlock = New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.Equals, rzItemType.ObjectID)

			' Complete detail is loaded only for the kinds being rebuilt, so BuildObjectSpec
			' sees their values.
			Dim geCIDetail As ge_CIDetail = ge_CIDetail.None
			Dim geCIVDetail As ge_CIDetail = ge_CIDetail.None
			If (reObjectType And CIObject.CIObjectType.CI) = CIObject.CIObjectType.CI Then
				geCIDetail = ge_CIDetail.Complete
			End If
			If (reObjectType And CIObject.CIObjectType.Version) = CIObject.CIObjectType.Version Then
				geCIVDetail = ge_CIDetail.Complete
			End If

			Dim rzCIQuery As New CIQuery(reObjectType, geCIDetail, geCIVDetail, ge_CIDetail.None, rzCondition, False, False, Nothing, True)

			Dim rzObjects As LiveObjects = Nothing

			Dim intResult As Integer = ZalvaRen.Cimera.Server.CIControl.Query(rzDBAccessor, rzCIQuery, rzObjects, Nothing, Nothing, Nothing, rzErr)

			If intResult > 4 Then
				'Abort
				Return intResult
			Else

				For Each rzObj As CIObject In rzObjects

					'Use the item type method to build the object spec, based on the object values and the item type's object spec format
					Dim strObjectSpec As String = rzItemType.BuildObjectSpec(rzObj)

					' Versions are updated in the CIV table by CIObjID, stems in the CI table
					' by CIID.
					If TypeOf rzObj Is ZalvaRen.Cimera.Common.CIVersion Then
						'It's a version object

						Dim rzSetParms As New DBRequestParmList
						rzSetParms.Add("CIVObjSpec", System.Data.DbType.String, strObjectSpec)
						intResult = rzDBAccessor.ExecuteUPDATE("CIV", rzSetParms, "CIObjID='" & Replace(rzObj.ObjectID, "'", "''") & "'", False, "CIControl::UpdateObjectSpecForItemsOfItemType-1", rzErr)
						' The first failed update stops the loop. Rows already written stay
						' written, since this method opens no transaction.
						If intResult > 4 Then
							Return intResult
						End If

					Else
						'It's a stem object

						Dim rzSetParms As New DBRequestParmList
						rzSetParms.Add("CIObjSpec", System.Data.DbType.String, strObjectSpec)

						intResult = rzDBAccessor.ExecuteUPDATE("CI", rzSetParms, "CIID='" & Replace(rzObj.ObjectID, "'", "''") & "'", False, "CIControl::UpdateObjectSpecForItemsOfItemType-2", rzErr)
						If intResult > 4 Then
							Return intResult
						End If
					End If

				Next
			End If

			Return 0

		Catch rzEx As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(rzEx))
		End Try

	End Function

       '**************************************************************************
       'Name:		DeleteCI
       'Type:		Function
       'Parameters:    ByVal rzUserCreds As UserCredentials,
       '               ByVal rzCache as Cache,
       '               ByVal rzRAM As ResourceAccessManager,
       '               ByVal rzDBAccessor As DBAccessor,
       '               ByVal rzActivity As Activity,
       '               ByVal rzCIToDelete As CIObject,
       '               ByVal rzCIStem As CIStem,
       '               ByVal rzErr As ErrorInfo
       'Returns:		0 if no error,
       '               an error code otherwise
       'Purpose:		Delete a CI and all of its components
       '           and LinkSets
       'Calls:		
       'Called by:	ProcessCI, ProcessCIStem
       'Date:		12/01/2009	Changes to LinkSet handling
       '**************************************************************************
       Public Shared Function DeleteCI(ByVal rzUserCreds As UserCredentials, rzCache As Cache, ByVal rzRAM As ResourceAccessManager, ByVal rzDBAccessor As DBAccessor, ByVal rzActivity As Activity, ByVal rzCIToDelete As CIObject, ByVal rzCIStem As CIStem, ByVal rzErr As ErrorInfo) As Integer

		Try

			' Scope and bucket depend on the object kind. For type "T1": a non-versionable
			' with status "Active" gives "T1.CI.Active", a stem gives "T1.CIS", and a version
			' gives "T1.CIV." plus its status. For a version the bucket comes from rzCIStem,
			' so rzCIStem must be supplied. Any other kind leaves scope and bucket empty.
			Dim rzItemType As ItemType = rzCache.CITypes.Item(rzCIToDelete.CIType)

			'Check the item type's access for the user

			'Get all of the user's groups' AND the user profile's groupIDs for the check
			Dim rzGroupList As New StringCollection
			' The group list includes group fields from the item and its stem as well as the
			' user's groups.
			Dim intResult As Integer = GetAllGroupAndUserFieldsForItem(rzCIToDelete, rzCIStem, rzDBAccessor, rzCache, rzGroupList, rzErr)
			If intResult > 4 Then
				Return intResult
			End If

			Dim strScope As String = ""
			Dim strBucketName As String = ""

			Select Case rzCIToDelete.ObjType

				Case CIObject.CIObjectType.NVCI
					strBucketName = CType(rzCIToDelete, NonVersionableCI).CIBucket

					strScope = rzItemType.ObjectID & ".CI." & CType(rzCIToDelete, NonVersionableCI).CIStatus

				Case CIObject.CIObjectType.CIS
					strScope = rzItemType.ObjectID & ".CIS"

					strBucketName = CType(rzCIToDelete, CIStem).CIBucket

				Case CIObject.CIObjectType.CIV
					'The bucket is known, at the stem level
					strBucketName = rzCIStem.CIBucket

					'Scope will be stem-versionable based
					strScope = rzItemType.ObjectID & ".CIV." & CType(rzCIToDelete, CIVersion).CIStatus

			End Select

			'A PSUser is not permitted to delete items
			Dim rzUser As User = rzCache.Users.Item(rzUserCreds.UserObjectID)
			' Users at the PSUser access level are refused before any access profile is
			' checked.
			If rzUser.AccessLevel = User.eAccessLevel.PSUser Then
				Return rzErr.AddError(CimeraServerError.CIS297(rzUser))
			End If

               Dim rzMatchingProfile As ResourceAccessProfile = Nothing
               Dim strAccessMsg As String = ""

               'Check for item type access
               intResult = rzRAM.CheckAccess(rzUserCreds,
			  rzGroupList, ResourceAccessProfile.ITEMS, strScope, ge_AccessLevel.ReadWriteDelete, ge_AccessLevel.None, rzMatchingProfile, strAccessMsg, rzErr)
               If intResult > 4 Then
                   Return rzErr.AddError(CimeraServerError.CIS025(rzUserCreds.Userid, rzCache.ResolveObjectReferences(rzCIToDelete.ToString), rzCache.ResolveObjectReferences(strAccessMsg), rzMatchingProfile.ToString(rzCache)))
               End If

               'Check for bucket access
               intResult = rzRAM.CheckAccess(rzUserCreds, rzGroupList, ResourceAccessProfile.BUCKETS, strBucketName, ge_AccessLevel.ReadWriteDelete, ge_AccessLevel.None, rzMatchingProfile, strAccessMsg, rzErr)
               If intResult > 4 Then
                   Return rzErr.AddError(CimeraServerError.CIS025(rzUserCreds.Userid, rzCache.ResolveObjectReferences(rzCIToDelete.ToString), rzCache.ResolveObjectReferences(strAccessMsg), rzMatchingProfile.ToString(rzCache)))
               End If

			' Only the first deleted object becomes the activity's primary object. Later calls
			' that share the activity leave it unchanged.
			If rzActivity.PrimaryObjectID = "" Then
				rzActivity.SetPrimaryObject(rzCIToDelete.ObjectID, rzCIToDelete.ToString)
			End If

			' A fresh list per top-level delete. It is passed through every recursive call.
			Dim rzDeletedCiIds = New KeyList()

			intResult = DeleteCIComponent(rzUserCreds, rzCache, rzRAM, rzDBAccessor, rzActivity, rzCIToDelete, rzDeletedCiIds, rzErr)
			If intResult > 4 Then
				Return intResult
			End If

			Return 0

		Catch rzEx As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(rzEx))
		End Try

	End Function

	''' <summary>
	''' Deletes depth first in this order: child items, links, versions, field values, the CI
	''' row, the CIV row. It then records the action and queues the reporting entry.
	''' rzDeletedCiIds is shared by the whole recursion.
	''' </summary>
	Private Shared Function DeleteCIComponent(rzUserCreds As UserCredentials, ByVal rzCache As Cache, ByVal rzRAM As ResourceAccessManager, ByVal rzDBAccessor As DBAccessor, ByVal rzActivity As Activity, ByVal rzCIToDelete As CIObject, ByVal rzDeletedCiIds As KeyList, ByVal rzErr As ErrorInfo) As Integer

		Try

			Dim intResult As Integer

			'Get the CI type
			Dim rzItemType As ItemType = rzCache.CITypes.Item(rzCIToDelete.CIType)

			'Grab the proper field defs and display items
			Dim rzFieldDefs As FieldDefCollection
			Dim rzDisplayItems As FormDisplayItemCollection
			If rzCIToDelete.ObjType = CIObject.CIObjectType.CIV Then
				rzFieldDefs = rzItemType.CIVFields
				rzDisplayItems = rzItemType.CIVDisplayItems
			Else
				rzFieldDefs = rzItemType.CIFields
				rzDisplayItems = rzItemType.CIDisplayItems
			End If

			' Versions have no child items, so only stems and non-versionables look for
			' children.
			If TypeOf rzCIToDelete IsNot CIVersion Then
				'Get all children of rzCIToDelete
				Dim rzChildren As LiveObjects = Nothing
				intResult = FindChildItems(rzCIToDelete.ObjectID, rzCache, rzDBAccessor, rzChildren, rzErr)
				If intResult > 4 Then
					Return intResult
				End If

				'Now, delete each of them
				For Each rzChild As CIObject In rzChildren
					'We're going to recurse here, this guy itself will handle his children
					intResult = DeleteCIComponent(rzUserCreds, rzCache, rzRAM, rzDBAccessor, rzActivity, rzChild, rzDeletedCiIds, rzErr)
					If intResult > 4 Then
						Return intResult
					End If
				Next
			End If

			'Loop through the Linksets
			For Each rzLinkSet As LinkSet In rzCIToDelete.LinkSets

				'Delete the links within this linkset
				For Each rzLinkData As CILinkData In rzLinkSet.CILinks
					'ONLY IF THE PARENT IS NOT BEING DELETED: if the target is a versionable, we can just remove the link - not need to put a MARKED_FOR_DELETION status on it
					If Not rzDeletedCiIds.Contains(rzLinkData.CILink.TargetObjectID) Then
						'Flag it as deleted
						rzLinkSet.CILinks.Delete(rzLinkData.CILink.ObjectID)
					End If

				Next

				'Process the LinkSet changes (thus ensuring removed links are removed)
				intResult = CILinkControl.ProcessLinkSetChanges(rzUserCreds, rzCache, rzRAM, rzDBAccessor, rzActivity, rzCIToDelete, rzLinkSet, rzErr)
				If intResult > 4 Then
					Return intResult
				End If

			Next

			'If this is a CI and it has CIVs, delete the CIVs
			If rzCIToDelete.ObjType = CIObject.CIObjectType.CIS Then
				'Query the versions of this CI
				Dim rzCondition As QueryBlock = New QueryCondition("FLD:A$CIVCIID", QueryCondition.QueryOperator.Equals, rzCIToDelete.ObjectID)
				' SpecOnly is enough to collect version IDs. Each version is then reloaded
				' with CompleteWithLinks so its fields and link sets are present for the
				' recursive delete.
				Dim rzCIQuery As New CIQuery(CIObject.CIObjectType.CIV, ge_CIDetail.None, ge_CIDetail.SpecOnly, ge_CIDetail.None, rzCondition, False, False, Nothing, False)

				Dim rzCIVObjects As LiveObjects = Nothing
				intResult = ZalvaRen.Cimera.Server.CIControl.Query(rzDBAccessor, rzCIQuery, rzCIVObjects, Nothing, Nothing, Nothing, rzErr)
				If intResult > 4 Then
					Return intResult
				End If

				' LiveObjects is indexed from 1 here.
				For i As Integer = 1 To rzCIVObjects.Count
					Dim strCivObjectID As String = rzCIVObjects.GetObjectSpec(i).ObjectID
					Dim rzCiv As CIObject = Nothing

					' Versions are loaded within the user's read-permitted buckets and item
					' types.
					intResult = GetReadOnlyCI(rzUserCreds.ReadPermittedBucketsAndItemTypes, rzDBAccessor, strCivObjectID, ge_CIDetail.CompleteWithLinks, rzCiv, Nothing, False, Nothing, False, Nothing, Nothing, rzErr)
					If intResult > 4 Then
						Return intResult
					End If

					'Recruse to delete this version
					intResult = DeleteCIComponent(rzUserCreds, rzCache, rzRAM, rzDBAccessor, rzActivity, rzCiv, rzDeletedCiIds, rzErr)
					If intResult > 4 Then
						Return intResult
					End If
				Next
			End If

			'Remove the CI's Field values
			intResult = FLRControl.DeleteFieldValues(rzDBAccessor, rzCIToDelete.ObjectID, rzErr)
			If intResult > 4 Then
				Return intResult
			End If

			Dim strSQL As String
			If TypeOf rzCIToDelete IsNot CIVersion Then
				'NOTE: Only non-versions have a record in the CI table
				'Remove the CI itself from the CI table
				strSQL = "DELETE FROM " & rzDBAccessor.GetTableRef("CI") & " WHERE CIID='" & Replace(rzCIToDelete.ObjectID.ToUpper, "'", "''") & "'"
				intResult = rzDBAccessor.ExecuteCommand(strSQL, False, "CIControl::DeleteCIComponent-1", rzErr)
				If intResult > 4 Then
					Return intResult
				End If

			End If

			'Remove from the CIV Table
			strSQL = "DELETE FROM " & rzDBAccessor.GetTableRef("CIV") & " WHERE CIOBJID='" & Replace(rzCIToDelete.ObjectID.ToUpper, "'", "''") & "'"
			intResult = rzDBAccessor.ExecuteCommand(strSQL, False, "CIControl::DeleteCIComponent-2", rzErr)
			If intResult > 4 Then
				Return intResult
			End If

			'Change Activity
			Dim rzFieldActions As New FieldActionsList
			' Field values are taken from the in-memory object after its rows are gone, so the
			' action keeps a record of the deleted values.
			rzFieldActions.Add(rzCache, rzFieldDefs, rzDisplayItems, rzCIToDelete.Fields, FieldActionsList.eActionMode.eDelete)
			Dim rzAction As New Action(rzActivity.ID, New CimeraDateTime(Now).ToString, ZalvaRen.Cimera.Common.Action.ActionType.DeleteCI, rzCIToDelete.ObjectID, rzCIToDelete.ToString, "", "", "", "", rzFieldActions)

			rzActivity.Actions.Add(rzAction)

               If rzDBAccessor.DbInfo.CimeraDb.IsReportingDbEnabled Then
                   intResult = RPQControl.AddQueueEntry(rzDBAccessor, New ReportingQueueEntry(ReportingQueueAction.Delete, rzCIToDelete), rzErr)
                   If intResult > 4 Then
                       Return intResult
                   End If
               End If

			'Flag this guy as already deleted
			rzDeletedCiIds.Add(rzCIToDelete.ObjectID)

			Return 0

		Catch rzEx As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(rzEx))
		End Try

	End Function

	''' <summary>
	''' Opens a reader over stems changed in a time window, ordered by CIUpdated. The lower
	''' bound is inclusive. With rintDelaySecs = 0 there is no upper bound. Otherwise rows newer
	''' than now minus the delay are left out: with a delay of 30 at 12:00:30 the window ends at
	''' 12:00:00 inclusive. On success the caller owns the returned CIReader and must close it.
	''' </summary>
	Public Shared Function GetUpdatedCIsReader(ByVal rzDBAccessor As DBAccessor, ByVal rzLastDateTime As CimeraDateTime, ByVal rintDelaySecs As Integer, ByRef rzUpdatedCIsReader As CIReader, ByVal rzErr As ErrorInfo) As Integer
		Dim rzDataReader As IDataReader = Nothing
		Try

			Dim rzCondition1 As QueryBlock = New QueryCondition("FLD:A$CIUPDATED", QueryCondition.QueryOperator.LaterOrEqualTo, rzLastDateTime.ToString)

			Dim rzCondition As QueryBlock = Nothing
			If rintDelaySecs = 0 Then
				rzCondition = rzCondition1
			Else
				Dim rzCondition2 As QueryBlock = New QueryCondition("FLD:A$CIUPDATED", QueryCondition.QueryOperator.EarlierOrEqualTo, New CimeraDateTime(Now.Subtract(New TimeSpan(0, 0, rintDelaySecs))).ToString)
				rzCondition = New QueryAND(rzCondition2, rzCondition1)
			End If

			Dim rzCIQuery As New CIQuery(CIObject.CIObjectType.CI, ge_CIDetail.Complete, ge_CIDetail.None, ge_CIDetail.None, rzCondition)

			Dim strSQL As String = BuildQuerySql(rzDBAccessor, rzCIQuery, 0, "CIUpdated", Nothing)

			Dim intResult As Integer = rzDBAccessor.ExecuteQuery(strSQL, rzDataReader, False, "CIControl::GetUpdatedCIsReader", rzErr)
			If intResult > 4 Then
				Return intResult
			End If

			' This text is only carried by the CIReader for display. It is not part of the
			' executed query.
			Dim strActualCIQuerySQL As String = strSQL & ControlChars.NewLine & "   From date: " & rzLastDateTime.ToString & ControlChars.NewLine & "     To date: " & If(rintDelaySecs = 0, "(none)", New CimeraDateTime(Now.Subtract(New TimeSpan(0, 0, rintDelaySecs))).ToString)

			rzUpdatedCIsReader = New CIReader(rzCIQuery, rzDataReader, strActualCIQuerySQL)
			' The open reader now belongs to rzUpdatedCIsReader. Clearing the local stops the
			' Finally block from closing it. On any failure before this line, Finally closes
			' it.
			rzDataReader = Nothing

			Return 0

		Catch rzEx As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(rzEx))
		Finally
			If rzDataReader IsNot Nothing Then
				If rzDataReader.IsClosed = False Then
					rzDataReader.Close()
				End If
			End If
		End Try
	End Function

	''' <summary>
	''' Same window and reader-ownership rules as GetUpdatedCIsReader, but for versions, ordered
	''' by CIVersionUpdated.
	''' </summary>
	Public Shared Function GetUpdatedCIVsReader(ByVal rzDBAccessor As DBAccessor, ByVal rzLastDateTime As CimeraDateTime, ByVal rintDelaySecs As Integer, ByRef rzUpdatedCIVsReader As CIReader, ByVal rzErr As ErrorInfo) As Integer
		Dim rzDataReader As IDataReader = Nothing
		Try

			Dim rzCondition1 As QueryBlock = New QueryCondition("FLD:A$CIVERSIONUPDATED", QueryCondition.QueryOperator.LaterOrEqualTo, rzLastDateTime.ToString)

			Dim rzCondition As QueryBlock = Nothing
			If rintDelaySecs = 0 Then
				rzCondition = rzCondition1
			Else
				Dim rzCondition2 As QueryBlock = New QueryCondition("FLD:A$CIVERSIONUPDATED", QueryCondition.QueryOperator.EarlierOrEqualTo, New CimeraDateTime(Now.Subtract(New TimeSpan(0, 0, rintDelaySecs))).ToString)
				rzCondition = New QueryAND(rzCondition2, rzCondition1)
			End If

			Dim rzCIQuery As New CIQuery(CIObject.CIObjectType.CIV, ge_CIDetail.None, ge_CIDetail.Complete, ge_CIDetail.Summary, rzCondition)

			Dim strOrderByVersionUpdateSQL As String = BuildQuerySql(rzDBAccessor, rzCIQuery, 0, "CIVersionUpdated", Nothing)

			Dim intResult As Integer = rzDBAccessor.ExecuteQuery(strOrderByVersionUpdateSQL, rzDataReader, False, "CIControl::GetUpdatedCIVsReader", rzErr)
			If intResult > 4 Then
				Return intResult
			End If

			Dim strActualCIQuerySQL As String = strOrderByVersionUpdateSQL & ControlChars.NewLine & "   From date: " & rzLastDateTime.ToString & ControlChars.NewLine & "     To date: " & If(rintDelaySecs = 0, "(none)", New CimeraDateTime(Now.Subtract(New TimeSpan(0, 0, rintDelaySecs))).ToString)

			rzUpdatedCIVsReader = New CIReader(rzCIQuery, rzDataReader, strActualCIQuerySQL)
			' Hands the open reader to rzUpdatedCIVsReader so Finally leaves it open.
			rzDataReader = Nothing

			Return 0

		Catch rzEx As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(rzEx))
		Finally
			If rzDataReader IsNot Nothing Then
				If rzDataReader.IsClosed = False Then
					rzDataReader.Close()
				End If
			End If
		End Try
	End Function

	''' <summary>
	''' With no delay: every stem changed since rzLastDateTime.
	''' </summary>
	Public Shared Function GetUpdatedCIsReader(ByVal rzDBAccessor As DBAccessor, ByVal rzLastDateTime As CimeraDateTime, ByRef rzUpdatedCIsReader As CIReader, ByVal rzErr As ErrorInfo) As Integer
		Return GetUpdatedCIsReader(rzDBAccessor, rzLastDateTime, 0, rzUpdatedCIsReader, rzErr)
	End Function

	''' <summary>
	''' With no delay: every version changed since rzLastDateTime.
	''' </summary>
	Public Shared Function GetUpdatedCIVsReader(ByVal rzDBAccessor As DBAccessor, ByVal rzLastDateTime As CimeraDateTime, ByRef rzUpdatedCIVsReader As CIReader, ByVal rzErr As ErrorInfo) As Integer
		Return GetUpdatedCIVsReader(rzDBAccessor, rzLastDateTime, 0, rzUpdatedCIVsReader, rzErr)
	End Function

End Class
