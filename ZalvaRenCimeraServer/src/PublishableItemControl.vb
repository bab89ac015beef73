' Stores, reads and changes publishable items, which are queries and dashboards kept as XML in the
' PUB table, with rows in the PUG table naming the groups allowed to see each item. The read
' methods each build a WHERE fragment and pass it to the private GetItems, which rebuilds typed
' objects from the stored type code. Create, update and delete check the caller's rights, then
' call Validate and CheckUnique, write through InsertItem and the private DeleteItem, and append
' an audit Action to the supplied Activity. Each function returns an integer code: a code above
' ErrorInfo.MaxTolerance stops the caller and is passed up, and exceptions become CIS001 errors in
' rzErr. An update is done as a delete of the original rows followed by a fresh insert.
Imports ZalvaRen.Cimera.Common

Public Class PublishableItemControl


	''' <summary>
	''' Fetches one item by object id through GetItems, doubling any single quote in the id so it
	''' stays inside the SQL string literal. rzItem is assigned only when the item is found;
	''' otherwise a CIS003 error carrying the id and database info is returned.
	''' </summary>
	Public Shared Function GetItem(ByRef rzDBAccessor As DBAccessor, rstrObjectId As String, ByRef rzItem As PublishableItem, ByRef rzErr As ErrorInfo) As Integer

		Try
			Dim intRC As Integer

			'---------------------------------------------------
			' Return the item
			'---------------------------------------------------
			Dim strItemWhere As String = "PUBID='" & Replace(rstrObjectId, "'", "''") & "'"

			Dim zItemList As PublishableItemCollection = Nothing
			intRC = GetItems(rzDBAccessor, strItemWhere, zItemList, rzErr)
			' On failure GetItems leaves zItemList as Nothing, so the function must return here,
			' before the collection is used.
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			' A row whose type code is neither QRY nor DSH is skipped by GetItems, so such an id
			' also ends in the not-found error.
			If zItemList.Exists(rstrObjectId) Then
				rzItem = zItemList(rstrObjectId)
			Else
				Return rzErr.AddError(CimeraServerError.CIS003(rstrObjectId, rzDBAccessor.DbInfo))
			End If

			'---------------------------------------------------
			' Return success
			'---------------------------------------------------
			Return 0

		Catch ex As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(ex))
		End Try

	End Function


	''' <summary>
	''' Returns the items of the requested types that the user may see. These are items the user
	''' owns, group-owned items with no PUG rows, and items with a PUG row naming one of the user's
	''' groups. For example, a GRP item with PUG rows for groups A and B is returned to a user in B
	''' but not to a user only in C. A GRP item with no PUG rows is returned to everyone, which is
	''' the case Validate allows only for administrators.
	''' </summary>
	Shared Function GetVisibleItems(rzDBAccessor As DBAccessor,
									reTypes As PublishableItemTypeFlags,
									rstrUserObjId As String,
									rzGroups As KeyList,
									ByRef rzItems As PublishableItemCollection,
									rzErr As ErrorInfo) As Integer

		Try
			Dim intRC As Integer

			'------------------------------------------------------------------------
			' First amend the where clause to include checks to handle the following:
			'   1. Items owned by the user
			'	2. Items owned by Groups
			'------------------------------------------------------------------------
			Dim strItemWhere As String
			' The subquery LEFT JOINs PUB to PUG, so an item with no PUG rows still yields one row
			' with a null PUGGroupId. That null test therefore matches only group items with no
			' access rows at all.
			strItemWhere = "PUBType IN (" & PublishableItemControl.GetQueryTypeList(reTypes) & ") " &
						   "AND PUBID IN (" &
						   "SELECT DISTINCT PUBID FROM " & rzDBAccessor.GetTableRef("PUB") &
						   " LEFT JOIN " & rzDBAccessor.GetTableRef("PUG") &
						   " ON PUB.PUBID=PUG.PUGPUBID" &
						   " WHERE PUBOwner='" & Replace(rstrUserObjId, "'", "''") & "'" &
						   " OR (PUBOwner like 'GRP:%' AND PUGGroupId IS NULL)"
			' The group test is added only when the user belongs to a group. The keys are written
			' as a quoted, comma-separated list for the IN clause.
			If rzGroups.Count > 0 Then strItemWhere &= " OR PUGGroupId IN (" & rzGroups.ToString("'", ",") & ")"
			' Closes the "PUBID IN (" subquery. It must come after the optional group clause so
			' that every OR stays inside the subquery and the type filter still applies to all of
			' them.
			strItemWhere &= ")"
			intRC = GetItems(rzDBAccessor, strItemWhere, rzItems, rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			Return 0                ' successful completion

		Catch ex As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(ex))
		End Try

	End Function

	''' <summary>
	''' Filters by type and, only when owner ids are supplied, by owner. An empty owner list returns
	''' every item of the requested types.
	''' </summary>
	Shared Function GetItemsByOwner(rzDBAccessor As DBAccessor,
									reTypes As PublishableItemTypeFlags,
									rzOwnerIds As KeyList,
									ByRef rzItems As PublishableItemCollection,
									rzErr As ErrorInfo) As Integer

		Try
			Dim intRC As Integer

			'------------------------------------------------------------------------
			' First amend the where clause to include checks to handle the following:
			'   1. Items owned by the user
			'	2. Items owned by Groups
			'------------------------------------------------------------------------
			Dim strItemWhere As String
			' The trailing space lets the optional AND clause be appended directly.
			strItemWhere = "PUBType IN (" & PublishableItemControl.GetQueryTypeList(reTypes) & ") "
			If rzOwnerIds.Count > 0 Then strItemWhere &= "AND PUBOwner IN (" & rzOwnerIds.ToString("'", ",") & ")"
			intRC = GetItems(rzDBAccessor, strItemWhere, rzItems, rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			Return 0                ' successful completion

		Catch ex As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(ex))
		End Try

	End Function

	''' <summary>
	''' Finds items of the given types that are either owned by the group or list it in a PUG row.
	''' The group id is quote-escaped at both places where it is inserted.
	''' </summary>
	Shared Function FindItemsReferencingGroup(rzDBAccessor As DBAccessor,
											  reTypes As PublishableItemTypeFlags,
											  rstrGroupObjId As String,
											  ByRef rzItems As PublishableItemCollection,
											  rzErr As ErrorInfo) As Integer

		Try
			Dim intRC As Integer

			'------------------------------------------------------------------------
			' First amend the where clause to include checks to handle the following:
			'   1. Items owned by the group or with the groupId in the permitted list
			'------------------------------------------------------------------------
			Dim strItemWhere As String
			strItemWhere = "PUBType IN (" & PublishableItemControl.GetQueryTypeList(reTypes) & ") " &
				"AND PUBID IN (" &
				"SELECT DISTINCT PUBID FROM " & rzDBAccessor.GetTableRef("PUB") &
				" LEFT JOIN " & rzDBAccessor.GetTableRef("PUG") &
				" ON PUB.PUBID=PUG.PUGPUBID" &
				" WHERE PUBOwner='" & Replace(rstrGroupObjId, "'", "''") & "' OR PUGGroupId='" & Replace(rstrGroupObjId, "'", "''") & "')"
			intRC = GetItems(rzDBAccessor, strItemWhere, rzItems, rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			Return 0                ' successful completion

		Catch ex As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(ex))
		End Try

	End Function

	''' <summary>
	''' Runs the shared SELECT of type code and XML for a WHERE fragment that the caller has already
	''' built and escaped. It then rebuilds each row as a UserQuery (QRY) or a Dashboard (DSH).
	''' </summary>
	Private Shared Function GetItems(rzDBAccessor As DBAccessor, rstrWhereCriteria As String,
									 ByRef rzItems As PublishableItemCollection,
									 rzErr As ErrorInfo) As Integer

		Dim zDR As IDataReader = Nothing
		Try
			Dim intRC As Integer

			'-------------------------
			' Submit the request
			'-------------------------
			Dim strSQL As String = "SELECT PUBType,PUBItemData FROM " & rzDBAccessor.GetTableRef("PUB") & " WHERE " & rstrWhereCriteria
			' The statement is text rather than parameters, so escaping must already have been
			' done in the caller's fragment.
			intRC = rzDBAccessor.ExecuteQuery(strSQL, zDR, False, "PublishableItemControl::GetItems", rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			' A new collection replaces rzItems only after the query succeeds. If no rows match,
			' the caller gets an empty collection rather than Nothing.
			rzItems = New PublishableItemCollection()
			Do While zDR.Read
				Dim strItemType = zDR.GetString(0)
				Select Case strItemType
					Case "QRY"
						rzItems.Add(New UserQuery(New XMLSerializedObject(zDR.GetString(1))))
					Case "DSH"
						rzItems.Add(New Dashboard(New XMLSerializedObject(zDR.GetString(1))))
				End Select
			Loop

			Return 0 ' successful completion

		Catch ex As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(ex))
		Finally
			' This runs after success, after an error return and after an exception, so the reader
			' is never left open.
			If zDR IsNot Nothing AndAlso Not zDR.IsClosed Then zDR.Close()
		End Try

	End Function


	''' <summary>
	''' Creates an item in a fixed order. It validates with no original, checks name uniqueness,
	''' takes the next number for the item's ItemKey, builds the object id, inserts the rows and
	''' records the audit action. For example, an ItemKey of QRY with next number 42 gives the
	''' object id QRY:42.
	''' </summary>
	Shared Function CreateItem(rzUserCreds As UserCredentials,
							   rzCache As Cache,
							   rzRAM As ResourceAccessManager,
							   rzDBAccessor As DBAccessor,
							   rzActivity As Activity,
							   rzNewItem As PublishableItem,
							   rzErr As ErrorInfo) As Integer

		Try
			Dim intRC As Integer

			intRC = Validate(rzNewItem, Nothing, rzUserCreds, rzRAM, rzCache, rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			'-------------------------------
			' Add the new Item to the database
			'-------------------------------
			intRC = CheckUnique(rzDBAccessor, rzNewItem, rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			Dim intNext As Integer
			' The number is requested per ItemKey. The object id must be set before InsertItem,
			' because InsertItem stores it as PUBID.
			intRC = NAKControl.GetNextAvailableNumber(rzNewItem.ItemKey, rzDBAccessor, intNext, rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC
			rzNewItem.SetObjectID(rzNewItem.ItemKey & ":" & intNext)
			intRC = InsertItem(rzDBAccessor, rzNewItem.ObjectID, rzNewItem, rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			Dim zAction As Cimera.Common.Action
			Dim rstrActionPerformed As Action.ActionType
			' The action type is chosen from the runtime type of the item.
			Select Case True
				Case TypeOf rzNewItem Is UserQuery : rstrActionPerformed = Action.ActionType.CREATE_QUERY
				Case TypeOf rzNewItem Is Dashboard : rstrActionPerformed = Action.ActionType.CREATE_DASHBOARD
			End Select
			' The action is stamped with the current time in UTC mode, and its details come from
			' the item's own create-audit text.
			zAction = New Common.Action(rzActivity.ID,
						  New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.UTC).ToString,
						  rstrActionPerformed,
						  rzNewItem.ObjectID, rzNewItem.ToString, "", "", "", "", rzNewItem.GetAuditDetailsForCreate(rzCache))
			rzActivity.Actions.Add(zAction)
			' Of the three write paths, only creation marks the item as the activity's primary
			' object.
			rzActivity.SetPrimaryObject(rzNewItem.ObjectID, rzNewItem.ToString)

			Return 0                ' successful completion

		Catch ex As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(ex))
		End Try

	End Function

	''' <summary>
	''' Writes the PUB row, storing ItemKey as PUBType and the serialized XML as PUBItemData, which
	''' are the two columns GetItems reads back. For a group-owned item it then writes one PUG row
	''' per permitted group. A private item gets no PUG rows, even if PermittedGroups is not empty.
	''' </summary>
	Private Shared Function InsertItem(rzDBAccessor As DBAccessor, rstrQryId As String,
									   rzNewItem As PublishableItem,
									   rzErr As ErrorInfo) As Integer

		'-------------------------------
		' Add the new Item
		'-------------------------------
		Dim intRC As Integer
		Dim zParmList = New DBRequestParmList
		' The PUBID comes from the id argument and not from the item; both callers pass the item's
		' ObjectID.
		zParmList.Add("PUBID", DbType.AnsiString, rstrQryId)
		zParmList.Add("PUBName", DbType.String, rzNewItem.PublishingOptions.Name)
		zParmList.Add("PUBDesc", DbType.String, rzNewItem.PublishingOptions.Description)
		zParmList.Add("PUBCategory", DbType.String, rzNewItem.PublishingOptions.ShortcutCategory)
		zParmList.Add("PUBOwner", DbType.AnsiString, rzNewItem.PublishingOptions.Owner)
		' The whole object is stored as XML, and GetItems rebuilds it from this text through
		' XMLSerializedObject.
		zParmList.Add("PUBItemData", DbType.String, rzNewItem.XMLSerializeObject(New CimeraXMLSerializer).OuterXml)
		zParmList.Add("PUBType", DbType.AnsiString, rzNewItem.ItemKey)
		intRC = rzDBAccessor.ExecuteINSERT("PUB", zParmList, False, "", rzErr)
		If intRC > ErrorInfo.MaxTolerance Then Return intRC

		'-------------------------------
		' If the item is group owned,
		' store the access rules
		'-------------------------------
		If rzNewItem.PublishingOptions.Owner.StartsWith("GRP:") Then
			' These PUG rows are what GetVisibleItems and FindItemsReferencingGroup join on to
			' decide visibility.
			For Each rstrGroupId As String In rzNewItem.PublishingOptions.PermittedGroups
				zParmList = New DBRequestParmList
				zParmList.Add("PUGPUBID", DbType.AnsiString, rstrQryId)
				zParmList.Add("PUGGroupId", DbType.AnsiString, rstrGroupId)
				intRC = rzDBAccessor.ExecuteINSERT("PUG", zParmList, False, "", rzErr)
				If intRC > ErrorInfo.MaxTolerance Then Return intRC
			Next
		End If

		Return 0                ' successful completion

	End Function

	''' <summary>
	''' Updates an item. It returns 0 with no audit action when nothing changed, checks the caller's
	''' rights over the original owner, and validates the new state against the original. It then
	''' deletes the original rows and inserts the updated item. Because Validate separately checks
	''' the new owner, a non-administrator who moves an item between groups needs publisher rights
	''' on both groups.
	''' </summary>
	Shared Function UpdateItem(rzUserCreds As UserCredentials,
							   rzCache As Cache,
							   rzRAM As ResourceAccessManager,
							   rzDBAccessor As DBAccessor,
							   rzActivity As Activity,
							   rzOriginalItem As PublishableItem,
							   rzUpdatedItem As PublishableItem,
							   rzErr As ErrorInfo) As Integer

		Try
			Dim intRC As Integer

			'-------------------------------------------------------------------------
			' If the supplied item is identical to the original, then there is nothing
			' to do - exit now
			'-------------------------------------------------------------------------
			If Not rzUpdatedItem.IsChanged(rzOriginalItem) Then Return 0

			' Administrators skip the ownership checks. Private items may be updated only by their
			' owner, and group items only by a publisher of that group.
			Dim zUser = rzCache.Users(rzUserCreds.UserObjectID)
			If Not zUser.IsAdministrator Then
				If rzOriginalItem.PublishingOptions.IsPrivate Then
					If rzOriginalItem.PublishingOptions.Owner <> zUser.ObjectID Then
						Return rzErr.AddError(CimeraServerError.CIS281("Owner", "Only an administrator can manage private items owned by other users"))
					End If
				ElseIf Not CanPublishToGroup(zUser, rzRAM, rzOriginalItem.PublishingOptions.Owner) Then
					' If the group is no longer in the cache, the message falls back to the raw
					' owner id.
					Dim strGroupName = rzOriginalItem.PublishingOptions.Owner
					If rzCache.Groups.Exists(strGroupName) Then strGroupName = rzCache.Groups(strGroupName).Name
					Return rzErr.AddError(CimeraServerError.CIS281("Owner", "User not authorised to publish to group '" & strGroupName & "'"))
				End If
			End If

			intRC = Validate(rzUpdatedItem, rzOriginalItem, rzUserCreds, rzRAM, rzCache, rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			'-------------------------------
			' Update the Item in the database
			'-------------------------------
			If rzUpdatedItem.PublishingOptions.Name <> rzOriginalItem.PublishingOptions.Name _
				OrElse rzUpdatedItem.PublishingOptions.ShortcutCategory <> rzOriginalItem.PublishingOptions.ShortcutCategory _
				OrElse rzUpdatedItem.PublishingOptions.Owner <> rzOriginalItem.PublishingOptions.Owner Then
				' Uniqueness depends on name and category, plus owner for private items, so it is
				' rechecked only when one of these changes. Edits to the description or content
				' skip the check.
				intRC = CheckUnique(rzDBAccessor, rzUpdatedItem, rzErr)
				If intRC > ErrorInfo.MaxTolerance Then Return intRC
			End If

			' The original's PUB and PUG rows are all removed, so the PUG rows are rebuilt solely
			' from the updated PermittedGroups. Groups dropped in the edit disappear this way.
			intRC = DeleteItem(rzDBAccessor, rzOriginalItem, rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			' The new rows are written under the updated item's ObjectID, while the delete above
			' used the original's ObjectID.
			intRC = InsertItem(rzDBAccessor, rzUpdatedItem.ObjectID, rzUpdatedItem, rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			Dim zAction As Cimera.Common.Action
			Dim rstrActionPerformed As Action.ActionType
			Select Case True
				Case TypeOf rzUpdatedItem Is UserQuery : rstrActionPerformed = Action.ActionType.UPDATE_QUERY
				Case TypeOf rzUpdatedItem Is Dashboard : rstrActionPerformed = Action.ActionType.UPDATE_DASHBOARD
			End Select
			zAction = New Common.Action(rzActivity.ID,
						  New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.UTC).ToString,
						  rstrActionPerformed,
						  rzUpdatedItem.ObjectID, rzUpdatedItem.ToString, "", "", "", "", rzUpdatedItem.GetAuditDetailsForUpdate(rzCache, rzOriginalItem))
			rzActivity.Actions.Add(zAction)

			Return 0                ' successful completion

		Catch ex As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(ex))
		End Try

	End Function

	''' <summary>
	''' Deletes an item. A non-administrator may delete a private item only as its owner (otherwise
	''' CIS224 with the owner's full name) and a group item only as a publisher of that group
	''' (otherwise CIS225 with the group's name). A query that any dashboard still uses cannot be
	''' deleted.
	''' </summary>
	Shared Function DeleteItem(rzUserCreds As UserCredentials,
							   rzCache As Cache,
							   rzRAM As ResourceAccessManager,
							   rzDBAccessor As DBAccessor,
							   rzActivity As Activity,
							   rzItemToDelete As PublishableItem,
							   rzErr As ErrorInfo) As Integer

		Try
			Dim intRC As Integer

			Dim zUser = rzCache.Users(rzUserCreds.UserObjectID)
			If Not zUser.IsAdministrator Then
				If rzItemToDelete.PublishingOptions.IsPrivate Then		' private - can be deleted by Owner only
					If rzItemToDelete.PublishingOptions.Owner <> zUser.ObjectID Then
						' The owner id is looked up in the user cache to put the full name in the
						' message.
						Return rzErr.AddError(CimeraServerError.CIS224(rzCache.Users(rzItemToDelete.PublishingOptions.Owner).FullName))
					End If
				Else													' group - need to be a "publisher" for the group
					If Not CanPublishToGroup(zUser, rzRAM, rzItemToDelete.PublishingOptions.Owner) Then
						Dim rstrGroupName = rzItemToDelete.PublishingOptions.Owner
						If rzCache.Groups.Exists(rstrGroupName) Then rstrGroupName = rzCache.Groups(rstrGroupName).Name
						Return rzErr.AddError(CimeraServerError.CIS225(rstrGroupName))
					End If
				End If
			End If

			'--------------------------------
			' If the item is a query,
			' check whether any dashboards refer to it
			'--------------------------------
			If TypeOf rzItemToDelete Is UserQuery Then

				Dim zDashboards As PublishableItemCollection = Nothing
				' Every dashboard is loaded, whoever owns it, because any reference at all blocks
				' the delete.
				intRC = GetItems(rzDBAccessor, "PUBType = 'DSH'", zDashboards, rzErr)
				If intRC > ErrorInfo.MaxTolerance Then Return intRC
				Dim zDashboardsUsingQuery = New Strings
				For Each zDSH As Dashboard In zDashboards
					For Each zElem As DashboardElement In zDSH.Elements
						' Exit For stops at the first matching element, so each dashboard is
						' listed once. With two dashboards using the query, CIS057 gets two lines
						' joined by CRLF.
						If zElem.QueryObjId = rzItemToDelete.ObjectID Then
							zDashboardsUsingQuery.Add("Dashboard '" & zDSH.PublishingOptions.Name &
													  "' Owner: " & rzCache.ToString(zDSH.PublishingOptions.Owner) &
													  " ObjectId: " & zDSH.ObjectID)
							Exit For
						End If
					Next
				Next
				If zDashboardsUsingQuery.Count > 0 Then
					Return rzErr.AddError(CimeraServerError.CIS057(rzItemToDelete.PublishingOptions.Name, zDashboardsUsingQuery.ToStringCRLF))
				End If

			End If

			'-------------------------------
			' Remove the Item from the database
			'-------------------------------
			intRC = DeleteItem(rzDBAccessor, rzItemToDelete, rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			Dim zAction As Cimera.Common.Action
			Dim rstrActionPerformed As Action.ActionType
			Select Case True
				Case TypeOf rzItemToDelete Is UserQuery : rstrActionPerformed = Action.ActionType.DELETE_QUERY
				Case TypeOf rzItemToDelete Is Dashboard : rstrActionPerformed = Action.ActionType.DELETE_DASHBOARD
			End Select
			zAction = New Common.Action(rzActivity.ID,
						  New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.UTC).ToString,
						  rstrActionPerformed,
						  rzItemToDelete.ObjectID, rzItemToDelete.ToString, "", "", "", "", rzItemToDelete.GetAuditDetailsForDelete(rzCache))
			rzActivity.Actions.Add(zAction)

			Return 0                ' successful completion

		Catch ex As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(ex))
		End Try

	End Function

	''' <summary>
	''' Removes the PUB row and then any PUG rows for the item's ObjectID. Both the public delete
	''' and UpdateItem use it.
	''' </summary>
	Private Shared Function DeleteItem(rzDBAccessor As DBAccessor, rzItemToDelete As PublishableItem, rzErr As ErrorInfo) As Integer
		Dim intRC As Integer

		Dim zDBRequest As DBRequest

		'---------------------------------
		' Delete the Item
		'---------------------------------
		zDBRequest = New DBRequest_DELETE_PublishableItem(rzDBAccessor.DbInfo, rzItemToDelete.ObjectID)
		intRC = rzDBAccessor.ExecuteRequest(zDBRequest, False, "", rzErr)
		If intRC > ErrorInfo.MaxTolerance Then Return intRC

		'---------------------------------
		' Delete any Group access rules
		'---------------------------------
		zDBRequest = New DBRequest_DELETE_PublishableItemGroups(rzDBAccessor.DbInfo, rzItemToDelete.ObjectID)
		intRC = rzDBAccessor.ExecuteRequest(zDBRequest, False, "", rzErr)
		If intRC > ErrorInfo.MaxTolerance Then Return intRC

		Return 0
	End Function
	''' <summary>
	''' Applies the checks in order and returns the first failure. Queries must declare every
	''' symbolic they use, and the name must be 1 to 50 characters, the description at most 255 and
	''' the category at most 50. The owner may not be the System user. A private item must be owned
	''' by the caller unless the caller is an administrator. A group owner must exist and have
	''' workflow enabled, and a non-administrator must publish to it and name at least one permitted
	''' group. Finally, each newly added permitted group is checked.
	''' </summary>
	Private Shared Function Validate(rzNewOrUpdatedItem As PublishableItem,
									  rzOriginalItem As PublishableItem,
									  rzUserCreds As UserCredentials,
									  rzRAM As ResourceAccessManager,
									  rzCache As CacheBase,
									  rzErr As ErrorInfo) As Integer


		'---------------------------------
		' If the item is a query, check that all symbolics used
		' are declared
		'---------------------------------
		If TypeOf rzNewOrUpdatedItem Is UserQuery Then
			Dim zMissing = CType(rzNewOrUpdatedItem, UserQuery).FindMissingSymbolics()
			If zMissing.Count > 0 Then Return rzErr.AddError(CimeraServerError.CIS281("Symbolics", "The following symbolics are referenced but not defined: " & zMissing.ToString))
		End If


		'---------------------------------
		' Check name and description lengths
		'---------------------------------
		If rzNewOrUpdatedItem.PublishingOptions.Name = "" OrElse rzNewOrUpdatedItem.PublishingOptions.Name.Length > 50 Then Return rzErr.AddError(CimeraServerError.CIS281("Name", "Either not supplied or greater than 50 characters"))
		If rzNewOrUpdatedItem.PublishingOptions.Description.Length > 255 Then Return rzErr.AddError(CimeraServerError.CIS281("Description", "Exceeds maximum length of 255 characters"))
		If rzNewOrUpdatedItem.PublishingOptions.ShortcutCategory.Length > 50 Then Return rzErr.AddError(CimeraServerError.CIS281("Category", "Exceeds maximum length of 50 characters"))

		'--------------------------
		' Get Calling User
		'--------------------------
		Dim zCallingUser As User = rzCache.Users(rzUserCreds.UserObjectID)

		'------------------------------------
		' Cannot create or update Item owned by System. It's private - and the account is disabled.
		'------------------------------------
		Dim rstrNewOwner As String = rzNewOrUpdatedItem.PublishingOptions.Owner
		If rstrNewOwner = "USR:$SYSTEM" Then
			Return rzErr.AddError(CimeraServerError.CIS281("Owner", "Cannot create or update publishable items owned by System"))
		End If

		'---------------------------------
		' If the item is private, it must be owned by the calling user
		'   unless they are an administrator
		'---------------------------------
		If rzNewOrUpdatedItem.PublishingOptions.IsPrivate Then
			' When the owner is the caller, no existence check is made.
			If rstrNewOwner <> rzUserCreds.UserObjectID Then
				' Existence is tested before administrator status, so a non-existent owner is
				' reported to any caller.
				If Not rzCache.Users.Exists(rstrNewOwner) Then
					Return rzErr.AddError(CimeraServerError.CIS281("Owner", "User '" & rstrNewOwner & "' does not exist"))
				ElseIf Not zCallingUser.IsAdministrator Then
					Return rzErr.AddError(CimeraServerError.CIS281("Owner", "Only an administrator can manage private items owned by other users"))
				End If
			End If
		Else

			'----------------------------
			' Check that the group owner is a valid Group and a workflow Group
			'----------------------------
			If Not rzCache.Groups.Exists(rstrNewOwner) Then
				Return rzErr.AddError(CimeraServerError.CIS281("Owner", "Group '" & rstrNewOwner & "' does not exist"))
			ElseIf Not rzCache.Groups(rstrNewOwner).IsWorkflow Then
				Return rzErr.AddError(CimeraServerError.CIS281("Owner", "Group '" & rstrNewOwner & "' does not have workflow enabled"))
			End If

			'----------------------------
			' If the Group owner has been validated, check that the
			' calling user is authorised to publish to the Group
			' unless they are an administrator
			'----------------------------
			If Not zCallingUser.IsAdministrator Then
				If Not CanPublishToGroup(zCallingUser, rzRAM, rstrNewOwner) Then
					Return rzErr.AddError(CimeraServerError.CIS281("Owner", "User not authorised to publish to group '" & rzCache.Groups(rstrNewOwner).Name & "'"))
				End If

				' If it is a public item, it must be visible to at least one Group
				If rzNewOrUpdatedItem.PublishingOptions.PermittedGroups.Count = 0 Then
					Return rzErr.AddError(CimeraServerError.CIS281("Permitted Groups", "Only an administrator can make a publishable item visible to all Cimera users"))
				End If
			End If
		End If

		'------------------------------
		' Check each of the permitted Groups
		'------------------------------
		For Each rstrGroupId As String In rzNewOrUpdatedItem.PublishingOptions.PermittedGroups
			' Groups already on the original are not checked again, and on create rzOriginalItem
			' is Nothing, so every group is checked. For example, going from A,B to A,B,C checks
			' only C.
			If rzOriginalItem Is Nothing OrElse Not rzOriginalItem.PublishingOptions.PermittedGroups.Contains(rstrGroupId) Then
				If Not rzCache.Groups.Exists(rstrGroupId) Then
					Return rzErr.AddError(CimeraServerError.CIS281("Permitted Groups", "Group '" & rstrGroupId & "' does not exist"))
				ElseIf Not rzCache.Groups(rstrGroupId).IsWorkflow Then
					Return rzErr.AddError(CimeraServerError.CIS281("Permitted Groups", "Group '" & rstrGroupId & "' does not have workflow enabled"))
				ElseIf Not zCallingUser.IsAdministrator AndAlso Not CanPublishToGroup(zCallingUser, rzRAM, rstrGroupId) Then
					Return rzErr.AddError(CimeraServerError.CIS281("Permitted Groups", "User not authorised to publish to group '" & rzCache.Groups(rstrGroupId).Name & "'"))
				End If
			End If
		Next

		Return 0
	End Function

	''' <summary>
	''' Administrators always pass. Anyone else passes only if a member-role pair on the group has
	''' this user's ObjectID together with the role ROL:$PUBLISHER.
	''' </summary>
	Private Shared Function CanPublishToGroup(rzUser As User, rzRAM As ResourceAccessManager, rstrGroupId As String) As Boolean

		If rzUser.IsAdministrator Then Return True
		For Each zMRP As MemberRolePair In rzRAM.GetMembersWithRoleOnGroup(rstrGroupId)
			If zMRP.MemberID = rzUser.ObjectID AndAlso zMRP.RoleID = "ROL:$PUBLISHER" Then Return True
		Next
		Return False
	End Function
	''' <summary>
	''' Returns CIS210 if the request finds any row. The private check includes the owner, so two
	''' users can each keep a private item with the same name and category. The public check passes
	''' only name and category, so it does not depend on the owner.
	''' </summary>
	Private Shared Function CheckUnique(rzDBAccessor As DBAccessor, rzItem As PublishableItem, rzErr As ErrorInfo) As Integer
		Dim zDR As IDataReader = Nothing
		Try
			Dim intRC As Integer

			Dim zRequest As DBRequest = Nothing
			If rzItem.PublishingOptions.IsPrivate() Then
				zRequest = New DBRequest_CHECK_PRIVATE_PublishableItem_UNIQUE(rzDBAccessor.DbInfo, rzItem.ObjectID, rzItem.PublishingOptions.Owner, rzItem.PublishingOptions.Name, rzItem.PublishingOptions.ShortcutCategory)
			Else
				zRequest = New DBRequest_CHECK_PUBLIC_PublishableItem_UNIQUE(rzDBAccessor.DbInfo, rzItem.ObjectID, rzItem.PublishingOptions.Name, rzItem.PublishingOptions.ShortcutCategory)
			End If
			intRC = rzDBAccessor.ExecuteQueryRequest(zRequest, zDR, False, "", rzErr)
			If intRC > ErrorInfo.MaxTolerance Then Return intRC

			' Only whether a row exists matters here; the row's contents are not read.
			If zDR.Read Then
				Return rzErr.AddError(CimeraServerError.CIS210(rzItem.PublishingOptions.Name, rzItem.PublishingOptions.ShortcutCategory))
			Else
				Return 0
			End If

		Catch ex As Exception
			Return rzErr.AddError(CimeraServerError.CIS001(ex))
		Finally
			' This always runs, so the reader is closed on every exit path.
			If zDR IsNot Nothing AndAlso Not zDR.IsClosed Then zDR.Close()
		End Try
	End Function

	''' <summary>
	''' Turns type flags into the quoted IN list used in SQL. For example, UserQuery Or Dashboard
	''' gives 'QRY','DSH'.
	''' </summary>
	Private Shared Function GetQueryTypeList(rePublishableItemTypeFlags As PublishableItemTypeFlags) As String
		Dim zList = New Strings
		' Each flag is tested by masking, so a combined value adds both codes, in QRY then DSH
		' order.
		If (rePublishableItemTypeFlags And PublishableItemTypeFlags.UserQuery) = PublishableItemTypeFlags.UserQuery Then zList.Add("QRY")
		If (rePublishableItemTypeFlags And PublishableItemTypeFlags.Dashboard) = PublishableItemTypeFlags.Dashboard Then zList.Add("DSH")
		Return zList.ToString("'", ",")
	End Function

End Class
