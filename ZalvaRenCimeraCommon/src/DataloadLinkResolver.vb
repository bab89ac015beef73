''' <summary>
''' Turns the text of a data-load link column into resolved target object IDs, each with optional
''' link field values. ParseAndResolveLinks splits the text into links and passes each target
''' reference to FindLinkedItem and each field list to ResolveLinkFields. FindLinkedItem builds a
''' query from the valid link's allowed target types and any type, stem and version given, and
''' requires exactly one match. Resolved IDs stay in mLinkedItemsLookup for the life of the
''' instance, keyed by valid link, direction and reference, so a reference repeated across rows is
''' queried once. Subclasses supply RunQuery, which performs the search.
''' </summary>
Public MustInherit Class DataloadLinkResolver
    Private mCache As CacheBase
    Private mGroupsAndUsersList As KeyList
    Private mItemType As ItemType
    ''' <summary>
    ''' Holds only successful resolutions; not-found and ambiguous references are queried again each
    ''' time they appear.
    ''' </summary>
    Private mLinkedItemsLookup As New DataloadLinkedItemsLookup

    Protected Sub New(rCache As CacheBase, rGroupsAndUsersList As KeyList, rItemType As ItemType)
        mCache = rCache
        mGroupsAndUsersList = rGroupsAndUsersList
        mItemType = rItemType
    End Sub

    ''' <summary>
    ''' Expects rLinkRefs like 'SERVER\WEB01-2|Role=Primary||DB01': links separated by '||', each a
    ''' target reference optionally followed by '|' and field=value pairs. When rIgnoreMissingTarget
    ''' is True, links whose target is not found are dropped instead of failing the load.
    ''' </summary>
    Public Function ParseAndResolveLinks(rValidLinkKey As String, rLinkRefs As String, rIgnoreMissingTarget As Boolean) As DataloadRowValueLinks
        '      split links - each link separated by ||
        '     For Each link
        '	    parse link name and fields '|' If exists
        '	    resolve link target
        '	    resolve fields
        '	    add link and fields to link collection
        Dim zzValidLinkAndDirection = mCache.ValidLinks.GetValidLinkFromKey(rValidLinkKey)

        Dim zRowValueLinks As New DataloadRowValueLinks
        ' Empty text yields an empty collection, which for a synchronised link column removes all
        ' its existing links when the row is loaded.
        If rLinkRefs = "" Then
            Return zRowValueLinks
        End If

        Dim zLinks() As String = Split(rLinkRefs, "||")
        For Each zLink In zLinks

            ' The limit of 2 splits at the first '|' only, so all field pairs stay together in
            ' zLinkParts(1).
            Dim zLinkParts() As String = Split(zLink, "|", 2)
            ' Upper-casing makes 'web01' and 'WEB01' share one cache entry in FindLinkedItem.
            Dim zstrTargetRef = zLinkParts(0).Trim.ToUpper
            '      resolve link target
            Dim zstrTargetId As String
            Try
                zstrTargetId = FindLinkedItem(zzValidLinkAndDirection, zstrTargetRef)
            Catch ex As DataloadItemNotFoundException
                ' Only DataloadItemNotFoundException is caught, so a reference matching several
                ' items still fails even when missing targets are ignored.
                If rIgnoreMissingTarget Then
                    Continue For
                Else
                    Throw ex
                End If
            End Try

            ' Field definitions come from the link object of the valid link, so field names are
            ' looked up on the link type, not on the target item type.
            If zLinkParts.Length = 1 Then ' no fields
                zRowValueLinks.Links.Add(New DataloadRowValueLink(zstrTargetId))
            Else
                '      resolve fields
                zRowValueLinks.Links.Add(New DataloadRowValueLink(zstrTargetId,
                     ResolveLinkFields(mCache.Links(zzValidLinkAndDirection.ValidLink.LinkObjectID), zLinkParts(1))))
            End If

        Next

        Return zRowValueLinks

    End Function

    Private Function ResolveLinkFields(rLink As Link, rLinkFields As String) As List(Of DataloadRowValueField)
        ' Pairs are split on the first '=' only, so 'Role=Primary|Note=a=b' gives Role='Primary'
        ' and Note='a=b'; a pair without '=' rejects the whole link.
        Dim zFields As String() = rLinkFields.Split("|"c)
        Dim zzvals As New List(Of DataloadRowValueField)
        For Each zField In zFields
            Dim zFieldParts() As String = Split(zField, "=", 2)
            If zFieldParts.Length <> 2 Then
                Throw New DataloadInvalidDataException(String.Format("Invalid field data format '{0}'. Expected format: field=data", zField))
            End If
            '      resolve field name / id
            Dim zstrfldNameOrId = zFieldParts(0)
            '      resolve values and format for db
            Dim zstrvalue = zFieldParts(1)
            ' The field constructor resolves the name against the link's fields and converts the
            ' value, throwing for an unknown field or an invalid value.
            zzvals.Add(New DataloadRowValueField(zstrfldNameOrId, zstrvalue, mCache, mGroupsAndUsersList, rLink))
        Next
        Return zzvals
    End Function

    Private Function FindLinkedItem(rValidLinkAndDir As ValidLinkAndDirection, rName As String) As String
        ' The cache key combines valid link and direction, so the same reference is resolved
        ' separately for each link and direction.
        Dim zstrVLKey = New ValidLinkKey(rValidLinkAndDir.ValidLink.ObjectID, rValidLinkAndDir.Direction).ToString

        '      check link item table to see if item already found
        If mLinkedItemsLookup.Exists(zstrVLKey, rName) Then
            Return mLinkedItemsLookup.GetLinkedItem(zstrVLKey, rName)
        End If

        '      parse name
        '          parse if path supplied
        Dim zstrTargetTypeName = ""
        Dim zstrTargetItemNameOrId As String

        ' An optional 'Type\Name' prefix narrows the search to one item type; the type name is
        ' then replaced by that type's ObjectID for comparison below.
        If rName.Contains("\") Then
            Dim zzNameParts = Split(rName, "\", 2)
            zstrTargetTypeName = zzNameParts(0).Trim
            zstrTargetItemNameOrId = zzNameParts(1).Trim
        Else
            zstrTargetItemNameOrId = rName.Trim
        End If
        If zstrTargetTypeName <> "" Then
            '          resolve type name
            Dim zzTargetItemType = mCache.CITypes.BuiltItemTypes.FindByNameOrId(zstrTargetTypeName)
            If zzTargetItemType Is Nothing Then
                Throw New DataloadInvalidDataException("Invalid Item Type specified")
            End If
            zstrTargetTypeName = zzTargetItemType.ObjectID
        End If

        '          parse and resolve version if supplied
        Dim zstrTargetStemName As String
        Dim zstrTargetVersionName As String

        zstrTargetStemName = ""
        zstrTargetVersionName = ""
        ' A '-' splits stem from version at its first occurrence: 'WEB01-2' gives stem 'WEB01' and
        ' version '2', while 'WEB01-' leaves both empty and is treated as unversioned.
        If zstrTargetItemNameOrId.Contains("-") Then
            Dim zzNameParts = Split(zstrTargetItemNameOrId, "-", 2)
            zstrTargetStemName = zzNameParts(0).Trim
            zstrTargetVersionName = zzNameParts(1).Trim

            If zstrTargetVersionName = "" Then
                zstrTargetStemName = ""
            End If
        End If

        '      setup query
        Dim zzQB As QueryLogicBlock
        ' This valid link targets items of the loaded item's own type, so a type prefix, if given,
        ' must be that type, and the query is restricted to it.
        If rValidLinkAndDir.ValidLink.ObjectID = "VLK:$HISTORY" Then
            '       handle link to PCI special case
            If zstrTargetTypeName <> "" AndAlso zstrTargetTypeName <> mItemType.ObjectID Then
                Throw New DataloadInvalidDataException("Invalid Item Type specified")
            End If

            ' Without a '-' the whole reference is used as the version name with an empty stem:
            ' '3' queries stem '' and version '3'.
            Dim zstrVerSpec = zstrTargetItemNameOrId
            If zstrTargetVersionName <> "" Then
                zstrVerSpec = zstrTargetVersionName
            End If
            zzQB = New QueryAND(
                    New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.eEQ, mItemType.ObjectID),
                    New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.eEQ, zstrTargetStemName),
                    New QueryCondition("FLD:A$CIVERSIONNAME", QueryCondition.QueryOperator.eEQ, zstrVerSpec))
        Else
            Dim zvalidTypeCriteria As ValidLinkTypes = Nothing
            ' Forward links take their allowed target types from Part2, reverse links from Part1.
            If rValidLinkAndDir.Direction = ValidLinkAndDirection.ValidLinkDirection.eForward Then
                zvalidTypeCriteria = rValidLinkAndDir.ValidLink.Part2.ValidLinkTypes
            Else
                zvalidTypeCriteria = rValidLinkAndDir.ValidLink.Part1.ValidLinkTypes
            End If

            ' Each allowed type criterion matching the prefix adds one AND block, and each block
            ' limits the item type to that criterion's type and its descendants.
            zzQB = New QueryOR
            For Each ztypeCriteria As ValidTypeCriteria In zvalidTypeCriteria
                If zstrTargetTypeName = "" OrElse ztypeCriteria.CITypeID = zstrTargetTypeName Then
                    If ztypeCriteria.CIObjType = CIObject.CIObjectType.CIVersion Then
                        '           handle the special case for versions (version spec)
                        If CIObject.IsVersion(zstrTargetItemNameOrId) Then
                            zzQB.QueryBlocks.Add(
                                     New QueryAND(
                                        New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.eEQ, zstrTargetItemNameOrId),
                                        New QueryCondition("O$CITYPE", QueryCondition.QueryOperator.eIN,
                                            mCache.CITypes.GetDescendents(ztypeCriteria.CITypeID))))


                        Else
                            '           handle the special case for versions (stem spec)
                            If zstrTargetVersionName <> "" Then
                                zzQB.QueryBlocks.Add(
                                     New QueryAND(
                                        New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.eEQ, zstrTargetStemName),
                                        New QueryCondition("FLD:A$CIVERSIONNAME", QueryCondition.QueryOperator.eEQ, zstrTargetVersionName),
                                        New QueryCondition("O$CITYPE", QueryCondition.QueryOperator.eIN,
                                            mCache.CITypes.GetDescendents(ztypeCriteria.CITypeID))))

                            End If
                        End If
                    Else
                        ' For non-version types the reference is matched by object ID when
                        ' CIObject.IsCI accepts it, else by name.
                        zzQB.QueryBlocks.Add(
                            New QueryAND(
                                New QueryCondition((If(CIObject.IsCI(zstrTargetItemNameOrId), "FLD:A$CIOBJID", "FLD:A$CINAME")), QueryCondition.QueryOperator.eEQ, zstrTargetItemNameOrId),
                                New QueryCondition("O$CITYPE", QueryCondition.QueryOperator.eIN,
                                            mCache.CITypes.GetDescendents(ztypeCriteria.CITypeID))))
                    End If
                End If
            Next
        End If

        ' No block means the type prefix, or a bare name against version-only criteria, ruled out
        ' every allowed type.
        If zzQB.QueryBlocks.Count = 0 Then
            Throw New DataloadInvalidDataException("Specified Item Type Is Not valid for this type of link")
        End If
        Dim zzCIQ As New CIQuery(CIObject.CIObjectType.NonVersionableCI Or CIObject.CIObjectType.VersionableCIStem Or CIObject.CIObjectType.CIVersion,
                                 ge_CIDetail.eObjectSpec, ge_CIDetail.eObjectSpec, ge_CIDetail.eNone, zzQB, False, False, Nothing, False)
        '      run query
        Dim zzErr As New ErrorInfo
        Dim zzLO As New LiveObjects
        ' Return codes above 4 are treated as failure and reported with the text gathered in
        ' zzErr.
        If Me.RunQuery(zzCIQ, zzLO, zzErr) > 4 Then
            Throw New DataloadProcessingException(String.Format("Error searching for linkable items:{0}{1}", vbCrLf, zzErr.ToString(True, False)))
        End If
        '      if search not return 1 result, throw error
        Select Case zzLO.Count
            Case 0
                Throw New DataloadItemNotFoundException("No linkable item found '" & rName & "'")
            Case Is > 1
                Throw New DataloadInvalidDataException("Multiple linkable items found for '" & rName & "'")
        End Select

        '      store in lookup
        mLinkedItemsLookup.AddLinkedItem(zstrVLKey, rName, zzLO(1).ObjectID)

        Return zzLO(1).ObjectID
    End Function

    ''' <summary>
    ''' Runs the search against the subclass's data source, filling rResults and rErr, and returns a
    ''' status code that FindLinkedItem checks against 4.
    ''' </summary>
    Public MustOverride Function RunQuery(rQuery As CIQuery, ByRef rResults As LiveObjects, ByRef rErr As ErrorInfo) As Integer

End Class
