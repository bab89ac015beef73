Option Strict Off
Option Explicit On

Imports System.Xml
Imports ZalvaRen.Cimera.Common


Partial Public Class CIControl


#Region " ITEM Security Control Methods "

    ''' <summary>
    ''' Returns a ge_ReturnCodes value. Anything above WARNING_OCCURRED is a failure, and a warning
    ''' counts as success. rzMatchingProfile and rstrAccessMsg are written only by the final
    ''' CheckAccess. When read permission is refused they are left as passed in.
    ''' </summary>
    Public Shared Function CheckCIAccess(ByRef rzUserCreds As UserCredentials, _
                                          ByRef rzCache As Cache, _
                                          ByRef rzRAM As ResourceAccessManager, _
                                          ByRef rzDBAccessor As DBAccessor, _
                                          ByVal rstrCIObjID As String, _
                                          ByVal rzCIs As LiveObjects, _
                                          ByVal reRequiredAccess As ge_AccessLevel, _
                                          ByRef rzMatchingProfile As ResourceAccessProfile, _
                                          ByRef rstrAccessMsg As String, _
                                          ByRef rzErr As ErrorInfo _
                                        ) As Integer
        '**********************************************************************************************
        '* Purpose of Sub: Checks whether the current user has access to a CI/CIS/CIV object.
        '*
        '* Arguments
        '*	               rzUserCreds               rz
        '*	               rstrCIObjID               r:Fully qualified objectid of a CI/CIS/CIV object to check access.
        '*                                                Must be in LiveObjects collection.
        '*                  rzCIs                     r
        '*                  reRequiredAccess          r: Required access.
        '*                  rzMatchingProfile         w: Matching profile
        '*                  rstrAccessMsg             w: Access message
        '*                  rzErr                     w: Error object
        '* Returns
        '*	               Zero/Non-zero - Success/Failure with rzErr containing details of error
        '*
        '* Source:
        '*                 CI Conditional SERP
        '*-------------------------------------------------------------------------------------------------
        '* Date Created:  29 November 2011
        '*
        '* Change Log:
        '*	2011.11.29    CI Conditional SERP
        '*                              Created method.
        '*  2012.07.18                  Add Context (User Plan)
        '*                              Changed method calls to CheckAccess()
        '*                              to include the appropriate CONTEXT parameters.
        '**********************************************************************************************

        Try

            Dim lintResult As Integer
            Dim lzCI As CIObject
            Dim lzCIStem As CIStem
            Dim lstrParentBucketId As String = ""                   ' Name of the parent bucket in CI is also the containing bucket of the CIS/CIV
            Dim lstrParentTypeId As String = ""                     ' Name of the type of the CI
            Dim lzCIType As ItemType
            Dim lzCIGroupAndUserFieldValues As StringCollection = New StringCollection() ' All custom GROUP and USER fields extracted for buckets up the hierarchy via CI's parent field.
            Dim lstrCIResourceName As String = ""

            ' The object must already be in rzCIs, and its type must be in the cache.
            lzCI = rzCIs.GetCIObject(rstrCIObjID)                       'Retrieve CI Object from LiveObjects in Cache
            lzCIType = rzCache.CITypes.Item(lzCI.CIType)                'Retrieve CI Type from Cache

            ' For version objects, we need the parent stem since we use the stem bucket as the resource instead where there is no child specific resource definition.
            lzCIStem = Nothing
            Select Case lzCI.ObjType
                Case CIObject.CIObjectType.NonVersionableCI, CIObject.CIObjectType.CIS
                    'For CI/CIS object - obtain all the Custom GROUP and USER type field values across the CI Bucket hierarchy
                    lintResult = GetAllGroupAndUserFieldsForItem(lzCI, Nothing, rzDBAccessor, rzCache, lzCIGroupAndUserFieldValues, rzErr)
                    ' A failure while walking the parent chain ends the check with that code.
                    ' Warnings let it carry on.
                    If lintResult > ge_ReturnCodes.WARNING_OCCURRED Then
                        CheckCIAccess = lintResult
                        Exit Try
                    End If
                    If lzCI.ObjType = CIObject.CIObjectType.NonVersionableCI Then
                        ' CI names include the status and CIS names do not. Type X gives "X.CI.Y"
                        ' for status Y, and "X.CIS" for a stem.
                        lstrCIResourceName = lzCIType.ObjectID & ".CI." & CType(lzCI, NonVersionableCI).CIStatus
                        lstrParentBucketId = CType(lzCI, NonVersionableCI).CIBucket
                        lstrParentTypeId = CType(lzCI, NonVersionableCI).CIType
                    Else
                        lstrCIResourceName = lzCIType.ObjectID & ".CIS"
                        lstrParentBucketId = CType(lzCI, CIStem).CIBucket
                        lstrParentTypeId = CType(lzCI, CIStem).CIType
                    End If
                Case CIObject.CIObjectType.CIV
                    'For CIV, Get CIS Object from CI object in live objects
                    lzCIStem = rzCIs.GetCIStem(CType(lzCI, CIVersion).CIStem)
                    lstrParentBucketId = lzCIStem.CIBucket
                    lstrParentTypeId = lzCIStem.CIType


                    'For CIV object - obtain all the Custom GROUP and USER type field values across the CI Bucket hierarchy. Must be retrieved from the stem.
                    lintResult = GetAllGroupAndUserFieldsForItem(lzCI, lzCIStem, rzDBAccessor, rzCache, lzCIGroupAndUserFieldValues, rzErr)
                    If lintResult > ge_ReturnCodes.WARNING_OCCURRED Then
                        CheckCIAccess = lintResult
                        Exit Try
                    End If
                    ' Version names use the version's own status, e.g. "X.CIV.Y".
                    lstrCIResourceName = lzCIType.ObjectID & ".CIV." & CType(lzCI, CIVersion).CIStatus
            End Select

            ' We check if the user is allowed to READ CIs from the bucket as well.  If they are not, they will for
            ' sure not have access to an CI or CIS that is not either current or latest, respectively.
            If rzUserCreds.ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewBucket(lstrParentBucketId) = False OrElse _
                rzUserCreds.ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewItemType(lstrParentTypeId) = False Then
                Debug.WriteLine("CI dataset explicitly prohibited for read")
                ' A read refusal on either the bucket or the type ends the check without
                ' consulting profiles, whatever access level was requested.
                CheckCIAccess = ge_ReturnCodes.NO_ACCESS_TO_RESOURCE
                Exit Try

            Else
                ' Determine access to item from ItemType and CI Status
                CheckCIAccess = rzRAM.CheckAccess(rzUserCreds, lzCIGroupAndUserFieldValues, ResourceAccessProfile.ITEMS, lstrCIResourceName, reRequiredAccess, Nothing, rzMatchingProfile, rstrAccessMsg, rzErr)

            End If

        Catch lzEx As Exception
            ' Any exception is returned as CIS001 rather than thrown.
            CheckCIAccess = rzErr.AddError(CimeraServerError.CIS001(lzEx))
        End Try
    End Function

#End Region

#Region " CI Update / Create Control Methods "
    ''' <summary>
    ''' Builds the ITEMS resource name and status for an existing object. A CIS has no status, so
    ''' rstrCIStatus stays "" and the name is "X.CIS". For any other object type the name is left
    ''' unchanged.
    ''' </summary>
    Private Shared Sub GetResourceNameITEMFromItem(ByVal rzCI As CIObject, ByVal rzCache As CacheBase, ByRef strITEMResourceName As String, ByRef rstrCIStatus As String)
        'Determine access to item from ItemType and CI Status
        Dim lzCIType As ItemType
        lzCIType = rzCache.CITypes.Item(rzCI.CIType)

        rstrCIStatus = ""

        Select Case rzCI.ObjType
            Case CIObject.CIObjectType.NonVersionableCI
                rstrCIStatus = CType(rzCI, NonVersionableCI).CIStatus
            Case CIObject.CIObjectType.CIV
                rstrCIStatus = CType(rzCI, CIVersion).CIStatus
        End Select

        Select Case rzCI.ObjType
            Case CIObject.CIObjectType.NonVersionableCI, CIObject.CIObjectType.CIS
                If rzCI.ObjType = CIObject.CIObjectType.NonVersionableCI Then
                    strITEMResourceName = lzCIType.ObjectID & ".CI." & rstrCIStatus
                Else
                    strITEMResourceName = lzCIType.ObjectID & ".CIS"
                End If
            Case CIObject.CIObjectType.CIV
                strITEMResourceName = lzCIType.ObjectID & ".CIV." & rstrCIStatus
        End Select
    End Sub

    ''' <summary>
    ''' A CIV takes its bucket from rzCIStem, which must not be Nothing. CI and CIS objects use
    ''' their own bucket.
    ''' </summary>
    Private Shared Sub GetResourceNameBUCKETFromItem(ByVal rzCI As CIObject, ByVal rzCIStem As CIStem, ByRef rstrBucketID As String)
        ' For version objects, we need the parent stem since we use the stem bucket as the resource instead where there is no child specific resource definition.

        Select Case rzCI.ObjType
            Case CIObject.CIObjectType.NonVersionableCI, CIObject.CIObjectType.CIS
                If rzCI.ObjType = CIObject.CIObjectType.NonVersionableCI Then
                    rstrBucketID = CType(rzCI, NonVersionableCI).CIBucket
                Else
                    rstrBucketID = CType(rzCI, CIStem).CIBucket
                End If
            Case CIObject.CIObjectType.CIV
                rstrBucketID = rzCIStem.CIBucket
        End Select

    End Sub

    Private Shared Function CheckCIUpdateAccess(ByRef rzUserCreds As UserCredentials, _
                                                ByRef rzCache As Cache, _
                                                ByRef rzCI As CIObject, _
                                                ByRef rzCIStem As CIStem, _
                                                ByRef rzRAM As ResourceAccessManager, _
                                                ByRef rstrITEMResourceNameUsed As String, _
                                                ByRef rzMatchingProfile As ResourceAccessProfile, _
                                                rzCIGroupUserFields As StringCollection, _
                                                ByRef rzErr As ErrorInfo _
                                                ) As Integer
        '**********************************************************************************************
        '* Purpose of Sub: Checks whether the current user is able to update the supplied CI/CIV object.
        '*	               Also checks whether the user has update access to the bucket that the CI
        '*                 belongs to.
        '*
        '* Arguments
        '*	               rzUserCreds               rz
        '*	               rzCI                      r:CIObject whose update access is being checked.
        '*	               rzCIStem                  r:CI Stem if the CI is in fact a CIV. Set to nothing if a CI object.
        '*                  rzRAM                     r
        '*                  rstrITEMResourceNameUsed  w:The actual ITEM resource that was used in the check. Relevant in case
        '*                                              of field level conditional update where it is used to determine which
        '*                                              fields are not permitted to be updated. In this method it will set the
        '*                                              appropriate resource name runtime.
        '*                  rzMatchingProfile         w: Stores the Resource Access Profile object that was matched.
        '*                                               May be nothing if no specific rule matched and general rules were
        '*                                               required to be used.
        '*                  rzCIGroupUserFields       r:Contains the combined set of custom GROUP and USER type fields for
        '*                                              the buckets hierarchy.
        '*                  rzErr                     w: Error object
        '* Returns
        '*	               Zero/Non-zero - Success/Failure with rzErr containing details of error
        '*
        '* Source:
        '*                 CI Conditional SERP
        '*-------------------------------------------------------------------------------------------------
        '* Date Created:  11 August 2011
        '*
        '* Change Log:
        '*	2011.08.11    Resource-based Update Security
        'Replace a list of bucket user group field ids with a single combined set of custom GROUP
        'and USER fields from ALL buckets in the buckets hierarchy. Do not change any security
        'logic, an item’s security will still be determined by the one parameter bucket.
        '  add CIGroupUserFields parameter to replace rlstrBucketUsers parameter
        '*  2012.07.18                 Add Context (User Plan)
        '*                             Changed method calls to CheckAccess()
        '*                             to include the appropriate CONTEXT parameters.
        '*  2016.11.04  Return new NO_ACCESS_TO_PLAN_RESOURCE error if access to resource defined by User Plan is denied:
        '                              NO_ACCESS_TO_BUCKET,NO_ACCESS_TO_ITEMTYPE,NO_ACCESS_TO_ITEM
        '**********************************************************************************************

        Dim lintResult As Integer
        Dim lstrCIStatus As String = ""
        Dim lstrCIResourceName As String = ""
        Dim lstrBucketId As String = ""
        Dim lstrAccessMsg As String

        rzMatchingProfile = Nothing
        ' Outputs are cleared first, so any early exit leaves the resource name empty. The name is
        ' set only after both checks pass.
        rstrITEMResourceNameUsed = ""

        ' For ITEMS resource, there is only UPDATE access level. 

        ' For BUCKETS resource we have ADD, UPDATE and APPROVE. CI update will require a minimum of UPDATE access.

        ' NB: CI and CIS UPDATE is in CI.xml, not CIS.xml. That is why resource name is CI and not CIS.

        ' Get the resource name to check for

        GetResourceNameBUCKETFromItem(rzCI, rzCIStem, lstrBucketId)
        GetResourceNameITEMFromItem(rzCI, rzCache, lstrCIResourceName, lstrCIStatus)


        ' Limited-access users are refused before any profile is consulted, whatever their
        ' profiles would grant. The user must exist in rzCache.Users.
        If rzCache.Users.Item(rzUserCreds.UserObjectID).AccessLevel = User.eAccessLevel.LIMITED_ACCESS Then
            CheckCIUpdateAccess = rzErr.AddError(CimeraServerError.CIS297(rzCache.Users.Item(rzUserCreds.UserObjectID)))
            Exit Function
        End If

        ' First Test ITEMS - following CI's Type and CI Status
        lstrAccessMsg = ""
        ' The item-type check comes first and uses the status-specific name. For type object id X
        ' and status Y the name is "X.CI.Y". The bucket check runs only if this one passes.
        lintResult = rzRAM.CheckAccess(rzUserCreds, rzCIGroupUserFields, ResourceAccessProfile.ITEMS, lstrCIResourceName, ge_AccessLevel.UPDATE, Nothing, rzMatchingProfile, lstrAccessMsg, rzErr)

        If lintResult > ge_ReturnCodes.WARNING_OCCURRED Then
                CheckCIUpdateAccess = rzErr.AddError(CimeraServerError.CIS014(rzUserCreds.Userid, rzCache.ResolveObjectReferences(lstrAccessMsg), rzMatchingProfile.ToString(rzCache)))
                Exit Function

        End If
        ' Second Test BUCKETS - following parent stem BUCKET.
            lintResult = rzRAM.CheckAccess(rzUserCreds, rzCIGroupUserFields, ResourceAccessProfile.BUCKETS, lstrBucketId, ge_AccessLevel.UPDATE, Nothing, rzMatchingProfile, lstrAccessMsg, rzErr)

            If lintResult > ge_ReturnCodes.WARNING_OCCURRED Then
                CheckCIUpdateAccess = rzErr.AddError(CimeraServerError.CIS014(rzUserCreds.Userid, rzCache.ResolveObjectReferences(lstrAccessMsg), rzMatchingProfile.ToString(rzCache)))

                Exit Function

            End If

        rstrITEMResourceNameUsed = lstrCIResourceName

        CheckCIUpdateAccess = ge_ReturnCodes.NO_ERROR_OCCURRED

    End Function

    Private Shared Function CheckCICreationAccess(ByRef rzUserCreds As UserCredentials, _
                                                    ByRef rzCache As Cache, _
                                                    ByRef rzRAM As ResourceAccessManager, _
                                                    ByVal rstrBucketObjID As String, _
                                                    ByVal rstrTypeObjID As String, _
                                                    ByVal reCIObjType As CIObject.CIObjectType, _
                                                    ByRef rstrITEMResourceNameUsed As String, _
                                                    ByRef rzErr As ErrorInfo _
                                                  ) As Integer
        '**********************************************************************************************
        '* Purpose of Sub: Checks whether the current user has access to create an item of a particular
        '*                 type inside a particular bucket.
        '*
        '* Arguments
        '*	               rzUserCreds               rz
        '*                  rzRAM                     r
        '*                  rstrBucketObjID           r:Fully qualified bucket object id to which the proposed CI belongs.
        '*                  rstrTypeObjID             r:Fully qualified type object id of the proposed CI.
        '*                  reCIObjType               r:The determines whether the proposed object is a CI or a CIS.
        '*                  rstrITEMResourceNameUsed  w:The actual ITEM resource that was used in the check.
        '*                  rzErr                     w: Error object
        '* Returns
        '*	               Zero/Non-zero - Success/Failure with rzErr containing details of error
        '*
        '*-------------------------------------------------------------------------------------------------
        '* Date Created:  11 August 2011
        '*
        '* Change Log:
        '*	2011.08.11    Resource-based Creation Security
        '*                              Created method.
        '*
        '*  2012.07.17   Removed AR's cache field control
        '*                              Removed cache field control object from ResourceAccessManager's calls (e.g. CheckAccess).
        '*  2012.07.18                  Add Context (User Plan)
        '*                              Changed method calls to CheckAccess()
        '*                              to include the appropriate CONTEXT parameters.
        '*  2016.11.04  Return new NO_ACCESS_TO_PLAN_RESOURCE error if access to resource defined by User Plan is denied:
        '                               NO_ACCESS_TO_BUCKET,NO_ACCESS_TO_ITEMTYPE,NO_ACCESS_TO_ITEM
        '**********************************************************************************************

        Dim lintResult As Integer
        Dim lstrCIResourceName As String
        Dim lMatchingProfile As ResourceAccessProfile = Nothing
        Dim lstrAccessMsg As String = ""

        Try

            ' If User Access Level is LIMITED ACCESS - set error so that user cannot make ANY modifications to ITEMs
            If rzCache.Users.Item(rzUserCreds.UserObjectID).AccessLevel = User.eAccessLevel.LIMITED_ACCESS Then
                CheckCICreationAccess = rzErr.AddError(CimeraServerError.CIS297(rzCache.Users.Item(rzUserCreds.UserObjectID)))
                Exit Try
            End If

            ' We will check BUCKETS first then ITEMS.

            ' For BUCKETS resource we have ADD, UPDATE and APPROVE. CI creation will require a minimum of ADD access.

            ' First test BUCKETS, following the proposed bucket
            lintResult = rzRAM.CheckAccess(rzUserCreds, Nothing, ResourceAccessProfile.BUCKETS, rstrBucketObjID, ge_AccessLevel.ADD, Nothing, lMatchingProfile, lstrAccessMsg, rzErr)
            If lintResult > ge_ReturnCodes.WARNING_OCCURRED Then
                CheckCICreationAccess = rzErr.AddError(CimeraServerError.CIS013(rzUserCreds.Userid, rzCache.ResolveObjectReferences("^" & rstrBucketObjID & "^") & "(" & rstrBucketObjID & ")", _
                                                      rzCache.ResolveObjectReferences(lstrAccessMsg), lMatchingProfile.ToString(rzCache)))
                Exit Try
            End If

            ' Second test ITEMS, following the proposed type
            If reCIObjType = CIObject.CIObjectType.NonVersionableCI Then
                ' Creation names carry no status, e.g. "X.CI". Any object type other than CI,
                ' including CIV, is checked as "X.CIS".
                lstrCIResourceName = rstrTypeObjID & ".CI"
            Else
                lstrCIResourceName = rstrTypeObjID & ".CIS"
            End If

            lintResult = rzRAM.CheckAccess(rzUserCreds, Nothing, ResourceAccessProfile.ITEMS, lstrCIResourceName, ge_AccessLevel.ADD, Nothing, lMatchingProfile, lstrAccessMsg, rzErr)
            If lintResult > ge_ReturnCodes.WARNING_OCCURRED Then
                CheckCICreationAccess = rzErr.AddError(CimeraServerError.CIS018(rzUserCreds.Userid, (rzCache.ResolveObjectReferences("^" & rstrTypeObjID & "^ (" & rstrTypeObjID & ")")), _
                                              rzCache.ResolveObjectReferences(lstrAccessMsg), lMatchingProfile.ToString(rzCache)))
                Exit Try
            End If

            ' Set only when both checks pass. On failure the caller's value is left as it was.
            rstrITEMResourceNameUsed = lstrCIResourceName

            CheckCICreationAccess = ge_ReturnCodes.NO_ERROR_OCCURRED

        Catch lzEx As Exception
            CheckCICreationAccess = rzErr.AddError(CimeraServerError.CIS001(lzEx))
        End Try
    End Function

    ' Methods for extracting custom GROUP and USER field values across the bucket hierarchy related to a cache version
    Private Shared Function GetAllGroupAndUserFieldsForItem(ByVal rzCI As CIObject, ByVal rzCIStem As CIStem, ByVal rzDBAccessor As DBAccessor, ByVal rzCache As Cache, ByRef rzExtractedGroupUserFields As StringCollection, ByVal rzErr As ErrorInfo) As Integer
        ' Entry point for the item itself. It is not a recursive call, so the item's own fields
        ' are stored under bare ids.
        Return GetAllGroupAndUserFieldsForItem(rzCI, rzCIStem, rzDBAccessor, rzCache, rzExtractedGroupUserFields, False, rzErr)
    End Function

    ''' <summary>
    ''' Walks from the item up through CIParent links until an item has an empty parent id, running
    ''' one database query per parent. The same collection is filled at every level.
    ''' </summary>
    Private Shared Function GetAllGroupAndUserFieldsForItem(ByVal rzCI As CIObject, ByVal rzCIStem As CIStem, ByVal rzDBAccessor As DBAccessor, ByVal rzCache As Cache, ByRef rzExtractedGroupUserFields As StringCollection, ByVal rblnRecursiveCall As Boolean, ByVal rzErr As ErrorInfo) As Integer

        Dim lintResult As Integer
        Dim lstrParentId As String
        Dim lzParentCI As CIObject
        Dim lzParentCIStem As CIStem
        Dim lstrTypeId As String

        lstrTypeId = ""

        ' Create the collection if required (first call)
        If rzExtractedGroupUserFields Is Nothing Then
            rzExtractedGroupUserFields = New StringCollection
        End If

        'If recursive call (e.g. is for a parent item) then set the lstrTypeId
        If rblnRecursiveCall = True Then lstrTypeId = rzCI.CIType

        Dim lzCIType As ItemType = rzCache.CITypes.Item(rzCI.CIType)

        lstrParentId = ""

        ' Extract the field values from the child item (top of the hierarchy) then traverse to its parent.
        Select Case rzCI.ObjType
            Case CIObject.CIObjectType.NonVersionableCI, CIObject.CIObjectType.CIS
                ' Obtain the GROUPS/USERS field values for the CI object (CI or CIS)
                ExtractGroupUserFields(lzCIType.CIFields, rzCI.Fields, rzExtractedGroupUserFields, lstrTypeId)
                ' The parent id of both CI and CIS objects is read through CIStem.
                lstrParentId = CType(rzCI, CIStem).CIParent
            Case CIObject.CIObjectType.CIV
                'Obtain the GROUPS/USERS fields for both the CIS and current CIV objects
                ExtractGroupUserFields(lzCIType.CIFields, rzCIStem.Fields, rzExtractedGroupUserFields, lstrTypeId)
                ExtractGroupUserFields(lzCIType.CIVFields, rzCI.Fields, rzExtractedGroupUserFields, lstrTypeId)
                ' A version's parent comes from its stem, so rzCIStem must be set when rzCI is a
                ' CIV.
                lstrParentId = rzCIStem.CIParent
        End Select

        If lstrParentId <> "" Then
            ' Reset for each parent, because GetParentItem sets the stem only for CIV parents.
            lzParentCIStem = Nothing
            lzParentCI = Nothing
            'If parent exists locate CI/CIV Parent object in the database
            lintResult = GetParentItem(lstrParentId, lzParentCI, lzParentCIStem, rzCache, rzDBAccessor, rzErr)
            If lintResult > ge_ReturnCodes.WARNING_OCCURRED Then
                GetAllGroupAndUserFieldsForItem = lintResult
                Exit Function
            End If
            'Recursive call after retrieving the parent object from the database
            lintResult = GetAllGroupAndUserFieldsForItem(lzParentCI, lzParentCIStem, rzDBAccessor, rzCache, rzExtractedGroupUserFields, True, rzErr)
            If lintResult > ge_ReturnCodes.WARNING_OCCURRED Then
                GetAllGroupAndUserFieldsForItem = lintResult
                Exit Function
            End If
        End If

        GetAllGroupAndUserFieldsForItem = ge_ReturnCodes.NO_ERROR_OCCURRED

    End Function

    'Looping through the fields and extract the custom GROUP and USER field values into rzExtractedGroupUserFields
    Private Shared Sub ExtractGroupUserFields(ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldValues As FieldDataCollection, ByVal rzExtractedFields As StringCollection, ByVal rstrOptionalTypeIdPrefix As String)
        For Each lzFieldDef As FieldDef In rzFieldDefs
            If lzFieldDef.Type = FieldDef.FieldType.Group OrElse
                lzFieldDef.Type = FieldDef.FieldType.Group_OptUser OrElse
                lzFieldDef.Type = FieldDef.FieldType.User OrElse
                lzFieldDef.Type = FieldDef.FieldType.Group_User Then
                Dim lstrFieldId As String = lzFieldDef.ID
                If rstrOptionalTypeIdPrefix <> "" Then 'prefix the id with type id for item belonging to parent buckets
                    ' Parent fields are keyed by the parent's type id. For example, field OWNER on
                    ' a parent of type T1 is stored as "T1/OWNER". The starting item's own fields
                    ' keep their bare id. Two ancestors of the same type share a prefix, so the
                    ' nearer one's value is kept.
                    lstrFieldId = rstrOptionalTypeIdPrefix & "/" + lstrFieldId
                End If
                ' Keys already present are never overwritten, so the value nearest the starting
                ' item wins. The item's own fields are read first, then each parent in turn up the
                ' chain.
                If (rzExtractedFields.KeyList.Contains(lstrFieldId) = False) Then
                    ' Values are looked up by the unprefixed definition id. The prefix only
                    ' affects the key in the extracted collection.
                    If rzFieldValues.Exists(lzFieldDef.ID) Then ' no point adding if value does not exist
                        Dim lstrFieldValue As String = (rzFieldValues.Item(lzFieldDef.ID)).Value
                        ' Empty values are not stored, so a later field set with the same key can
                        ' still supply one. That later set may be the version after its stem, or a
                        ' higher ancestor of the same type. Add takes the value first and the key
                        ' second.
                        If Not lstrFieldValue = "" Then rzExtractedFields.Add(lstrFieldValue, lstrFieldId)
                    End If
                End If 
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads one parent by object id from the database. The text before the first ':' ("CI", "CIS"
    ''' or "CIV") chooses the object type, and the match is exact and case-sensitive.
    ''' </summary>
    Private Shared Function GetParentItem(ByVal rstrParentId As String, ByRef rzParentItem As CIObject, ByRef rzParentItemStem As CIStem, ByVal rzCache As Cache, ByVal rzDBAccessor As DBAccessor, ByVal rzErr As ErrorInfo) As Integer

        Dim lintResult As Integer
        Dim lzCIQuery As CIQuery = Nothing
        Dim lzResult As LiveObjects
        Dim lzQueryCondition As QueryCondition

        Try

            lzQueryCondition = New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.EQUALS, rstrParentId)

            Select Case rstrParentId.Split(":"c)(0)
                Case "CIS" 
                    lzCIQuery = New CIQuery(CIObject.CIObjectType.CIS, ge_CIDetail.CUSTOM_FIELDS, ge_CIDetail.UNDEFINED, ge_CIDetail.UNDEFINED, lzQueryCondition, False, False, Nothing, False)
                Case "CI"
                     lzCIQuery = New CIQuery(CIObject.CIObjectType.CI, ge_CIDetail.CUSTOM_FIELDS, ge_CIDetail.UNDEFINED, ge_CIDetail.UNDEFINED, lzQueryCondition, False, False, Nothing, False)
                    Case "CIV"
                    ' For a CIV parent, its stem is read from this same result below. For that
                    ' reason the query requests custom fields in the two later detail arguments.
                    lzCIQuery = New CIQuery(CIObject.CIObjectType.CIV, ge_CIDetail.UNDEFINED, ge_CIDetail.CUSTOM_FIELDS, ge_CIDetail.CUSTOM_FIELDS, lzQueryCondition, False, False, Nothing, False)
            End Select

            lzResult = Nothing
            lintResult = Query(rzDBAccessor, lzCIQuery, lzResult, Nothing, Nothing, "", rzErr)

            If lintResult > ge_ReturnCodes.WARNING_OCCURRED Then

                GetParentItem = lintResult
                Exit Function

            Else
                ' A query that succeeds but does not return this id is reported as CIS245, not
                ' treated as having no parent.
                If Not lzResult.Exists(rstrParentId) Then
                    GetParentItem = rzErr.AddError(CimeraServerError.CIS245(rstrParentId, rzDBAccessor.DbInfo))
                    Exit Function
                End If

                rzParentItem = lzResult.GetCIObject(rstrParentId)
                ' Only a CIV parent sets rzParentItemStem.
                If rstrParentId.StartsWith("CIV:") Then
                    rzParentItemStem = lzResult.GetCIStem(CType(rzParentItem, CIVersion).CIStem)
                End If
            End If

            GetParentItem = ge_ReturnCodes.NO_ERROR_OCCURRED

        Catch lzEx As Exception
            GetParentItem = rzErr.AddError(CimeraServerError.CIS001(lzEx))

        End Try
    End Function

    ''' <summary>
    ''' Returns only direct children, i.e. items whose CIPARENT equals the given id. The CI and CIS
    ''' flags are combined so both kinds come back from one query, with custom fields and elements.
    ''' The return code is Query's.
    ''' </summary>
    Public Shared Function FindChildItems(ByVal rstrParentObjId As String, ByVal rzCache As Cache, ByVal rzDBAccessor As DBAccessor, ByRef rzChildItems As LiveObjects, ByVal rzErr As ErrorInfo) As Integer
        ' Load all CIs with fields and their elements from a valid link

        ' As at R5.0, we want to MINIMISE the amount of queries and CACHE objects required.
        ' This makes  database processing and debugging simpler and more efficient.

        ' Get all Child CI's of the parent ID specified.

        Try
            Dim lzQueryCondition As New QueryCondition("FLD:A$CIPARENT", QueryCondition.QueryOperator.EQUALS, rstrParentObjId)
            Dim lzCIQuery As New CIQuery(CIObject.CIObjectType.CI Or CIObject.CIObjectType.CIS, ge_CIDetail.Fields, ge_CIDetail.UNDEFINED, ge_CIDetail.UNDEFINED, lzQueryCondition, False, False, Nothing, False)

            FindChildItems = Query(rzDBAccessor, lzCIQuery, rzChildItems, Nothing, Nothing, "", rzErr)

        Catch lzEx As Exception
            FindChildItems = rzErr.AddError(CimeraServerError.CIS001(lzEx))

        End Try

    End Function

    Public Shared Function SetParentOnChildItems(ByVal rzCache As Cache, ByVal rzDBAccessor As DBAccessor, ByVal rstrValidLinkId As String, ByVal rzErr As ErrorInfo) As Integer
        ' Sets CIPARENT on every CI that is the second object of a forward ('F') link of the given
        ' valid link id, and uses the first object as the parent. The WHERE filters on OLK
        ' columns, so rows without a matching link are dropped and those CIs keep their current
        ' CIPARENT. Single quotes in the link id are doubled to keep the SQL literal intact.
        ' UPDATE ... FROM is SQL Server syntax. If one CI matches several links, SQL Server takes
        ' one of them and does not define which.
        Dim lstrCmdText As String

        ' Populate the parent CI Object ID in the database for the child item. Not stored in the CI class.
        If rzDBAccessor.DbInfo.DBType = DbInfo.DBSystemType.SQLITE Then
            Dim lzRequest As New DBRequest_GENERAL(rzDBAccessor.DbInfo)
            lzRequest.Sql = "UPDATE " & rzDBAccessor.GetTableRef("CI") & " SET CIPARENT=OLK.OLKOBJ1ID FROM " & rzDBAccessor.GetTableRef("OLK") & " OLK WHERE CI.CIID=OLK.OLKOBJ2ID AND OLKVLKID=" & rzDBAccessor.GetParmRef("OLKVLKID") & " AND OLKDIR='F'"
            lzRequest.AddParm("OLKVLKID", DbType.AnsiString, rstrValidLinkId)
            Return rzDBAccessor.ExecuteRequest(lzRequest, False, "CIControl::SetParentItems", rzErr)
        End If

        lstrCmdText = "UPDATE " + rzDBAccessor.GetTableRef("CI") + " " + _
                      "SET CI.CIPARENT=OLK.OLKOBJ1ID " + _
                      " FROM " + rzDBAccessor.GetTableRef("CI") + " " + _
                      "LEFT JOIN " + rzDBAccessor.GetTableRef("OLK") + " " + _
                      "ON CI.CIID=OLK.OLKOBJ2ID " + _
                      "WHERE OLKVLKID='" + Replace(rstrValidLinkId, "'", "''") + "' AND OLKDIR='F'"


        ' Returns ExecuteCommand's code. The text argument is only a label.
        SetParentOnChildItems = rzDBAccessor.ExecuteCommand(lstrCmdText, _
                                                   False, _
                                                   "CIControl::SetParentItems", _
                                                   rzErr)
    End Function
#End Region

End Class
