' CreateCI checks and stores a new configuration item, which is either a version under an existing
' stem or a stem of its own. The version branch looks up the parent stem, confirms its type and
' that the version name is free, and then needs Administrator access on the item type resource and
' on the stem's bucket. The stem branch checks the bucket, creation rights, UID and uniqueness.
' Both paths then validate the fields with one ExpressionEvaluator, assign a name, object ID and
' timestamps, and insert the rows. Last come the field values, the activity action, the link sets,
' the link counts and the reporting queue entry. Any return code above 4 ends the call at once.
Option Explicit On

Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Utilities
Imports System.Data

Partial Public Class CIControl

    ''' <summary>
    ''' rzNewCI must be a CIVersion or a CIStem, and its Fields are changed in place with the
    ''' generated name, object ID, timestamps and defaults. rzActivity receives the CreateCI action
    ''' and may get its primary object set. Every failure either returns the code from a helper or
    ''' returns what rzErr.AddError gives back. A result of 0 means success.
    ''' </summary>
    Public Shared Function CreateCI(ByVal rzUserCreds As ZalvaRen.Cimera.Common.UserCredentials, ByVal rzCache As ZalvaRen.Cimera.Server.Cache, ByVal rzRAM As ZalvaRen.Cimera.Server.ResourceAccessManager, ByVal rzDBAccessor As ZalvaRen.Cimera.Common.DBAccessor, ByRef rzActivity As ZalvaRen.Cimera.Common.Activity, ByRef rzNewCI As ZalvaRen.Cimera.Common.CIObject, ByVal rzErr As ZalvaRen.Cimera.Common.ErrorInfo) As Integer

        Try

            With rzCache
                Dim rc As Integer
                Dim nextAvailableNumber As Integer
                Dim myParentStem As CIStem
                Dim versionExists As Boolean
                Dim objItemType As ZalvaRen.Cimera.Common.ItemType
                Dim requestingUserIsAdmin As Boolean

                ' The admin flag is read once and later passed to ValidateStatus and
                ' ValidateFieldValue.
                requestingUserIsAdmin = rzCache.Users.Item(rzUserCreds.UserObjectID).IsAdministrator

                ' The type is tested for existence before CITypes.Item is indexed with it, so an
                ' unknown type gives CIS007 and not a lookup failure.
                If Not rzCache.Exists(rzNewCI.CIType) Then
                    Return rzErr.AddError(CimeraServerError.CIS007(rzNewCI.CIType))
                End If

                objItemType = rzCache.CITypes.Item(rzNewCI.CIType)

                ' Read-only users are rejected before any query or write happens.
                If rzCache.Users.Item(rzUserCreds.UserObjectID).AccessLevel = User.eAccessLevel.ReadOnly Then
                    Return rzErr.AddError(CimeraServerError.CIS297(rzCache.Users.Item(rzUserCreds.UserObjectID)))
                End If

                ' myParentStem stays Nothing on the stem path. Only the version path fills it, and
                ' only that path later uses it for the stem object spec.
                myParentStem = Nothing

                Dim targetFDefs As FieldDefCollection
                Dim targetFRules As FieldRuleCollection
                Dim targetFDisplayItems As FormDisplayItemCollection
                Dim targetSections As FormSectionCollection

                'First, Confirm that the Parent Version exists, if this is a CI Version and is not a parent CI.

                If TypeOf rzNewCI Is CIVersion Then
                    Dim rzNewCIv As CIVersion
                    rzNewCIv = DirectCast(rzNewCI, CIVersion)
                    ' A version with no stem reference, whether Nothing or empty, is rejected with
                    ' CIS026.
                    If rzNewCIv.CIStem Is Nothing OrElse rzNewCIv.CIStem = "" Then
                        Return rzErr.AddError(CimeraServerError.CIS026)
                    End If

                    Dim CIStemID As String
                    CIStemID = rzNewCIv.CIStem
                    ' The stem ID format is checked before the database is queried.
                    If Not CIObject.IsStem(CIStemID) Then Return rzErr.AddError(CimeraServerError.CIS015(CIStemID))
                    Dim cis As LiveObjects
                    cis = Nothing
                    ' =================================================
                    ' Build the CI Query- get the LiveObjects
                    ' =================================================
                    Dim stemQuery As CIQuery
                    Dim qc As QueryCondition
                    ' The condition matches on the object ID field, so the query returns at most
                    ' the one stem named by the version.
                    qc = New ZalvaRen.Cimera.Common.QueryCondition("FLD:A$CIOBJID", ZalvaRen.Cimera.Common.QueryCondition.QueryOperator.EqualTo, CIStemID)
                    stemQuery = New ZalvaRen.Cimera.Common.CIQuery(CIObject.CIObjectType.CIStem, ge_CIDetail.AllFields, ge_CIDetail.Fields, ge_CIDetail.Fields, qc, False, False, Nothing, False)
                    ' Query fills cis. A code of 4 or less lets the call go on, and the Exists
                    ' test just below then turns a missing stem into CIS027.
                    rc = Query(rzDBAccessor, stemQuery, cis, Nothing, Nothing, Nothing, rzErr)
                    If rc > 4 Then Return rc
                    If Not cis.Exists(CIStemID) Then Return rzErr.AddError(CimeraServerError.CIS027(CIStemID))
                    myParentStem = cis.GetCIStem(CIStemID)
                    ' A version must have the same item type as its stem. The error message gives
                    ' the stem's type first and then the requested type.
                    If rzNewCIv.CIType <> myParentStem.CIType Then
                        Return rzErr.AddError(CimeraServerError.CIS029(rzCache.ToString(myParentStem.CIType), rzCache.ToString(rzNewCIv.CIType)))
                    End If
                    ' The version name is checked against the versions already under this stem,
                    ' and a duplicate name gives CIS045.
                    rc = DoesVersionExist(rzDBAccessor, myParentStem.ObjectID, rzNewCIv.CIVersionName, versionExists, rzErr)
                    If rc > 4 Then Return rc
                    If versionExists Then Return rzErr.AddError(CimeraServerError.CIS045(rzNewCIv.CIVersionName))

                    ' =================================================
                    ' Verify RAM access rights to the Parent CIStem, if changing relationships from default parent.
                    ' =================================================
                    Dim cisGroups As StringCollection
                    cisGroups = New ZalvaRen.Cimera.Common.StringCollection
                    ' The parent stem's group and user fields are gathered into cisGroups, which
                    ' is the context both access checks below run against.
                    rc = GetAllGroupAndUserFieldsForItem(myParentStem, Nothing, rzDBAccessor, rzCache, cisGroups, rzErr)
                    If rc > 4 Then Return rc

                    Dim fqCIIDRes As String
                    ' The item resource name is the item type's object ID followed by ".CIV". For
                    ' example, type ID T42 gives "T42.CIV".
                    fqCIIDRes = objItemType.ObjectID & ".CIV"
                    Dim raPolicy As ResourceAccessProfile
                    raPolicy = Nothing
                    Dim restrictions As String
                    restrictions = ""
                    ' Administrator level is required. raPolicy and restrictions are output values
                    ' from CheckAccess and feed only the error message.
                    rc = rzRAM.CheckAccess(rzUserCreds, cisGroups, ZalvaRen.Cimera.Common.ResourceAccessProfile.ITEMS, fqCIIDRes, ge_AccessLevel.Administrator, ge_AccessLevel.None, raPolicy, restrictions, rzErr)
                    If rc > 4 Then
                        ' The type reference is wrapped as "^id^ (id)" so that
                        ' ResolveObjectReferences can put a readable name next to the raw ID.
                        Return rzErr.AddError(CimeraServerError.CIS018(rzUserCreds.Userid, rzCache.ResolveObjectReferences("^" & rzNewCI.CIType & "^ (" & rzNewCI.CIType & ")"), rzCache.ResolveObjectReferences(restrictions), raPolicy.ToString(rzCache)))
                    End If
                    ' Version creation needs Administrator on both the item type resource and the
                    ' parent stem's bucket. raPolicy and restrictions are overwritten by this
                    ' second check.
                    rc = rzRAM.CheckAccess(rzUserCreds, cisGroups, ZalvaRen.Cimera.Common.ResourceAccessProfile.BUCKETS, myParentStem.CIBucket, ge_AccessLevel.Administrator, ge_AccessLevel.None, raPolicy, restrictions, rzErr)
                    If rc > 4 Then
                        Return rzErr.AddError(CimeraServerError.CIS013(rzUserCreds.Userid, rzCache.ResolveObjectReferences("^" & myParentStem.CIBucket & "^ (" & myParentStem.CIBucket & ")"), rzCache.ResolveObjectReferences(restrictions), raPolicy.ToString(rzCache)))
                    End If

                Else
                    'for now, since a stem attaches to the Item's default parent, no special tests will be performed.
                    Dim newStem As CIStem
                    ' Anything that is not a CIVersion is cast to CIStem here. Any other type
                    ' throws, and the catch at the end turns that into CIS001.
                    newStem = DirectCast(rzNewCI, CIStem)

                    Dim bucket As String
                    bucket = newStem.CIBucket

                    ' The bucket must exist in the cache and list this item type among its valid
                    ' types. Otherwise the error is CIS006 or CIS011.
                    If Not rzCache.Exists(bucket) Then Return rzErr.AddError(CimeraServerError.CIS006(bucket))
                    Dim allowedToCreateHere As Boolean
                    allowedToCreateHere = rzCache.Buckets(bucket).ValidItemTypes.Contains(rzNewCI.CIType)
                    If Not allowedToCreateHere Then Return rzErr.AddError(CimeraServerError.CIS011(rzCache.ToString(rzNewCI.CIType), rzCache.ToString(bucket)))

                    'first, confirm the logged in user has the appropriate access rights to create the new CI
                    Dim itemResourceNameUsed As String
                    itemResourceNameUsed = ""
                    ' Rights to create this type in this bucket are checked before the stem's
                    ' parent or UID is looked at.
                    rc = CheckCICreationAccess(rzUserCreds, rzCache, rzRAM, bucket, rzNewCI.CIType, newStem.ObjType, itemResourceNameUsed, rzErr)
                    If rc > 4 Then Return rc
                    ' The parent comes from the stem's links and is set before the UID and
                    ' uniqueness checks. Those checks, and the CIParent column inserted later,
                    ' therefore see the derived parent.
                    newStem.SetCIParent(FindParentObjectIdFromLinks(newStem, rzCache))
                    ' The UID's format is validated first, and then its uniqueness is checked in
                    ' the database.
                    rc = CheckValidCIUID(newStem, rzErr)
                    If rc > 4 Then Return rc
                    rc = CheckUniqueCIUID(rzDBAccessor, newStem, rzErr)
                    If rc > 4 Then Return rc
                    'Next, check for uniqueness requirements
                    Select Case objItemType.Uniqueness
                        Case ItemType.UniquenessLevel.UniqueAmongstAll
                            rc = CheckUniqueCISpec(rzDBAccessor, rzCache, newStem, False, False, rzErr)
                            If rc > 4 Then Return rc
                        Case ItemType.UniquenessLevel.UniqueAmongstParentSiblings
                            rc = CheckUniqueCISpec(rzDBAccessor, rzCache, newStem, True, False, rzErr)
                            If rc > 4 Then Return rc
                        Case ItemType.UniquenessLevel.NonUnique
                    End Select
                End If
                'next, validate to check that this has all required fields.


                If rzNewCI.ObjType = CIObject.CIObjectType.CIVersion Then
                    targetFDefs = objItemType.CIVFields
                    targetFRules = objItemType.CIVFieldRules
                    targetFDisplayItems = objItemType.CIVDisplayItems
                    targetSections = objItemType.CIVSections
                Else
                    targetFDefs = objItemType.CIFields
                    targetFRules = objItemType.CIFieldRules
                    targetFDisplayItems = objItemType.CIDisplayItems
                    targetSections = objItemType.CISections
                End If

                'Check status, but ignore if stem.
                If rzNewCI.ObjType <> CIObject.CIObjectType.CIStem Then

                    ' Status is validated as a transition from an empty old status, since the item
                    ' is new. Stems skip this step.
                    rc = ValidateStatus("", rzNewCI.Fields.Item("FLD:O$CISTATUS").Value, objItemType, rzCache, requestingUserIsAdmin, rzErr)

                    If rc > 4 Then Return rc
                End If

                ' =================================================
                ' The Parent for the CIStem may not initially be OK when interactively creating an item, given that the IL must select the parent before fields can be displayed.
                ' Still, if this is the case, I should let the process go forward, mark it, then enforce later in activate step.
                ' Note- When setting the parent, the item type will be checked for presence of a parent, so the validate step can fail if that i not done in Workspace 
                ' =================================================
                ' Use the Expression Evaluator
                ' =================================================
                Dim cvalsNewCI As StringCollection
                cvalsNewCI = New ZalvaRen.Cimera.Common.StringCollection
                ' Add takes the value first and the key second. Expressions can then read $MODE$
                ' as CREATE and $ITEM-TYPE-HAS-PARENT$ as "True" or "False", depending on whether
                ' an owning parent link is defined for the type.
                cvalsNewCI.Add("CREATE", "$MODE$")
                cvalsNewCI.Add(((rzCache.ValidLinks.FindOwningParentValidLinkForItemType(rzNewCI.CIType, rzCache) IsNot Nothing).ToString), "$ITEM-TYPE-HAS-PARENT$")

                ' Using disposes the evaluator on every return inside the block, including all the
                ' early error returns.
                Using ee As New ExpressionEvaluator(rzDBAccessor.DbInfo.CimeraDb.WorkingCalendar, rzCache.Users.Item(rzUserCreds.UserObjectID), cvalsNewCI)

                    'Next, ensure that all required fields have been supplied values (other fiels can be populated at a later date.)
                    rc = CIControl.AreAllMandatoryFieldsSupplied(ee, targetFDefs, targetFDisplayItems, targetFRules, targetSections, rzNewCI.Fields, rzErr)
                    If rc > 4 Then Return rc
                    rc = CIControl.CheckNoReadOnlyFieldsSupplied(ee, targetFDefs.KeyList, Nothing, targetFDefs, targetFDisplayItems, targetFRules, targetSections, rzNewCI.Fields, rzErr)
                    If rc > 4 Then Return rc
                    'Next, check that all required fields have valid data in them. This includes valid values, and NAK checks when enabled.
                    ' I think this should be called, even when there is no rule? I beleive that some rule checks are enabled by default, even when no rules are defined. 
                    ' Also, some rules can come from group membership that are not part of the Item Type.

                    For Each objFieldDef As FieldDef In targetFDefs
                        Dim fieldValue As String
                        fieldValue = ""
                        If rzNewCI.Fields.Exists(objFieldDef.ID) Then
                            fieldValue = rzNewCI.Fields(objFieldDef.ID).Value
                        End If
                        Dim fr As FieldRule
                        fr = Nothing
                        If targetFRules.Exists(objFieldDef.ID) Then
                            fr = targetFRules(objFieldDef.ID)
                        End If

                        'when just blank entry, that is acceptable for mandatory cehck at least, so don't throw the error
                        'don't throw this error when there is a value with a conditional rule, there is a processing order problem
                        If fieldValue <> "" Then
                            rc = ValidateFieldValue(fieldValue, objFieldDef, fr, targetFDefs, rzNewCI.Fields, targetFDisplayItems, objItemType, rzCache, ee, rzUserCreds, requestingUserIsAdmin, rzRAM, rzErr)
                            If rc > 4 Then Return rc
                        End If
                    Next

                    '===============================================

                    '############################################
                    ' also, check that only valid fields are supplied
                    '###########################################
                    For ix As Integer = 1 To rzNewCI.Fields.Count
                        Dim fobj As FieldData
                        fobj = rzNewCI.Fields(ix)
                        If fobj.Value <> "" Then ' do some check here for Nulls if we need to, but skip it if the ci value is blank
                            If Not fobj.FieldObjectID.StartsWith("FLD:") OrElse Not targetFDefs.Exists(fobj.FieldObjectID) Then
                                Return rzErr.AddError(CimeraServerError.CIS024(fobj.FieldObjectID))
                            End If
                        End If
                    Next

                    'next, auto generate the CI Name when that feature is supported

                    If TypeOf rzNewCI IsNot CIVersion Then
                        nextAvailableNumber = 0
                        If objItemType.AutoGeneratedIDPrefix <> "" Then
                            Do
                                ' Each prefix has its own counter, keyed "#NAMEPREFIX_" plus the
                                ' prefix, and every pass of the loop draws the next number.
                                rc = NAKControl.GetNextAvailableNumber("#NAMEPREFIX_" & objItemType.AutoGeneratedIDPrefix, rzDBAccessor, nextAvailableNumber, rzErr)
                                If rc > 4 Then Return rc

                                Dim myPrefix = objItemType.AutoGeneratedIDPrefix
                                Dim numberOfDollarSigns As Integer = 0
                                ' The trailing dollar signs set a zero-padded width. For example,
                                ' prefix "SRV$$$$" with 42 strips to "SRV" with width 4, and
                                ' "0000" & "42" cut to its right 4 characters gives "SRV0042".
                                ' With 12345, five digits exceed the width, so the result is
                                ' "SRV12345". A prefix with no dollar signs, such as "SRV", gives
                                ' "SRV42".
                                While myPrefix.EndsWith("$")
                                    numberOfDollarSigns = numberOfDollarSigns + 1
                                    myPrefix = myPrefix.Substring(0, myPrefix.Length - 1)
                                End While
                                If numberOfDollarSigns = 0 Then
                                    rzNewCI.Fields.Item("FLD:A$CINAME").Value = objItemType.AutoGeneratedIDPrefix & nextAvailableNumber
                                Else
                                    If CStr(nextAvailableNumber).Length > numberOfDollarSigns Then
                                        rzNewCI.Fields.Item("FLD:A$CINAME").Value = myPrefix & nextAvailableNumber
                                    Else
                                        rzNewCI.Fields.Item("FLD:A$CINAME").Value = myPrefix & Right(New String("0"c, numberOfDollarSigns) & nextAvailableNumber, numberOfDollarSigns)
                                    End If
                                End If
                                ' Codes above 4 return at once, so the loop repeats only while the
                                ' check returns exactly 4. Each repeat draws a new number until
                                ' the generated name passes.
                                rc = CheckUniqueCISpec(rzDBAccessor, rzCache, rzNewCI, False, True, rzErr)
                                If rc > 4 Then Return rc
                            Loop While rc >= 4
                            ' CIS035 is recorded with the final generated name, and its return
                            ' value is discarded, so creation goes on.
                            rzErr.AddError(CimeraServerError.CIS035(rzNewCI.Fields.Item("FLD:A$CINAME").Value))
                        End If
                    End If

                    'next, generate a CIOBJID

                    Dim nextCIID As Integer
                    ' Object IDs come from the shared "CIID" counter placed after the item's
                    ' ObjIDKey. For example, key K with number 17 gives K17.
                    rc = NAKControl.GetNextAvailableNumber("CIID", rzDBAccessor, nextCIID, rzErr)
                    If rc > 4 Then Return rc
                    rzNewCI.Fields.Item("FLD:A$CIOBJID").Value = rzNewCI.ObjIDKey & nextCIID
                    Dim nowCD As CimeraDateTime
                    ' This single UTC value is reused for the created and updated fields, the
                    ' history fields, the tick columns and the Action, so all of them agree.
                    nowCD = New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.UTC)
                    'hmm, Understand that created vs update should be different, but while we're only using them as baselines...
                    If rzNewCI.ObjType = ZalvaRen.Cimera.Common.CIObject.CIObjectType.CIVersion Then
                        rzNewCI.Fields.Item("FLD:A$CIVERSIONUPDATED").Value = nowCD.ToString
                        rzNewCI.Fields.Item("FLD:A$CIVERSIONCREATED").Value = nowCD.ToString
                    Else
                        rzNewCI.Fields.Item("FLD:A$CIUPDATED").Value = nowCD.ToString
                        rzNewCI.Fields.Item("FLD:A$CICREATED").Value = nowCD.ToString
                    End If

                    'should the created and last updated fields be set? these really should be set in workspace?
                    'Also, what value should be used for the user who created and last updated

                    'Assign default values to fields providing their conditions are met and they do not already have a value
                    rc = CheckAndApplyConditionalValues(targetFDefs, targetFRules, rzCache, ee, rzNewCI.Fields, targetFDisplayItems, objItemType, rzUserCreds, rzRAM, rzErr)
                    If rc > 4 Then
                        Return rc
                    End If

                    '===============================================
                    rzNewCI.Fields.SetHistoryFieldsTimestampsAndUsers(nowCD, rzCache.Users.Item(rzUserCreds.UserObjectID))

                    If TypeOf rzNewCI Is CIVersion Then
                        Dim rzNewCIv As CIVersion
                        rzNewCIv = DirectCast(rzNewCI, CIVersion)
                        Dim assignee = ""
                        ' The assignee stays blank unless the assignee field is present and the
                        ' property is not Nothing, so ToUpper below always has a string to work
                        ' on.
                        If rzNewCIv.Fields("FLD:O$CIASSIGNEE") IsNot Nothing AndAlso rzNewCIv.CIAssignee IsNot Nothing Then
                            assignee = rzNewCIv.CIAssignee
                        End If
                        Dim versionObjspec As String
                        ' The version spec is built by the item type, while the stem spec is the
                        ' parent stem's ToString text from the earlier query.
                        versionObjspec = objItemType.BuildObjectSpec(rzNewCIv)
                        rzNewCIv.SetVersionObjectSpec(versionObjspec)
                        rzNewCIv.SetStemObjectSpec(myParentStem.ToString)
                        Dim parms As DBRequestParmList
                        parms = New DBRequestParmList
                        ' The individual columns are stored in upper case, but the serialized data
                        ' below is built from the raw values and keeps their original case.
                        parms.Add("CIObjID", DbType.AnsiString, rzNewCIv.ObjectID.ToUpper)
                        parms.Add("CIObjType", DbType.Byte, rzNewCI.ObjType)
                        parms.Add("CIVCIID", DbType.AnsiString, rzNewCIv.CIStem.ToUpper)
                        parms.Add("CIVersionName", DbType.String, rzNewCIv.CIVersionName.ToUpper)
                        parms.Add("CIVersionDescription", DbType.String, rzNewCIv.CIVersionDescription.ToUpper)
                        Dim sd As SerializedData
                        sd = New SerializedData(New String() {rzNewCIv.CIVersionName, rzNewCIv.CIVersionDescription})
                        parms.Add("CIVersionData", DbType.String, sd.ToString)
                        parms.Add("CIVersionUserData", DbType.String, rzNewCIv.Fields.SerializeUserFields)
                        ' Created and updated hold the same tick count, taken from the same
                        ' timestamp.
                        parms.Add("CIVersionUpdated", DbType.Int32, nowCD.ToTicksSince2000)
                        parms.Add("CIVersionCreated", DbType.Int32, nowCD.ToTicksSince2000)
                        parms.Add("CIStatus", DbType.AnsiString, rzNewCIv.CIStatus.ToUpper)
                        parms.Add("CIAssignee", DbType.AnsiString, assignee.ToUpper)
                        parms.Add("CIFile", DbType.AnsiString, rzNewCIv.CIFile.ToUpper)
                        parms.Add("CIVObjSpec", DbType.String, versionObjspec)
                        ' The version goes into the CIV table. Any code above 4 stops the call
                        ' before field values, actions or links are written.
                        rc = rzDBAccessor.ExecuteINSERT("CIV", parms, False, "CIControl::CreateCI", rzErr)
                        If rc > 4 Then
                            Return rc
                        End If
                    Else
                        Dim newStem As CIStem
                        newStem = DirectCast(rzNewCI, CIStem)
                        Dim objspec As String
                        objspec = objItemType.BuildObjectSpec(newStem)
                        newStem.SetObjectSpec(objspec)
                        Dim parms As DBRequestParmList
                        parms = New DBRequestParmList
                        ' The stem row goes into the CI table, with its object ID, UID, parent,
                        ' bucket and type in upper case.
                        parms.Add("CIID", DbType.AnsiString, newStem.ObjectID.ToUpper)
                        parms.Add("CIUID", DbType.String, newStem.CIUID.ToUpper)
                        parms.Add("CIParent", DbType.AnsiString, newStem.CIParent.ToUpper)
                        parms.Add("CIBucket", DbType.AnsiString, newStem.CIBucket.ToUpper)
                        parms.Add("CIName", DbType.String, newStem.CIName.ToUpper)
                        parms.Add("CIDescription", DbType.String, newStem.CIDescription.ToUpper)
                        parms.Add("CISerial", DbType.String, newStem.CISerial.ToUpper)
                        parms.Add("CIVariant", DbType.String, newStem.CIVariant.ToUpper)
                        parms.Add("CIOwner", DbType.AnsiString, newStem.CIOwner.ToUpper)
                        parms.Add("CIType", DbType.AnsiString, newStem.CIType.ToUpper)

                        parms.Add("CIObjSpec", DbType.String, objspec)
                        Dim sd As SerializedData
                        ' The serialized data keeps the original case of name, variant, serial,
                        ' UID and description, whereas the columns above hold them in upper case.
                        sd = New SerializedData(New String() {newStem.CIName, newStem.CIVariant, newStem.CISerial, newStem.CIUID, newStem.CIDescription})
                        parms.Add("CIData", DbType.String, sd.ToString)
                        parms.Add("CIUserData", DbType.String, newStem.Fields.SerializeUserFields)
                        parms.Add("CIUpdated", DbType.Int32, nowCD.ToTicksSince2000)
                        parms.Add("CICreated", DbType.Int32, nowCD.ToTicksSince2000)
                        rc = rzDBAccessor.ExecuteINSERT("CI", parms, False, "CIControl::CreateCI", rzErr)
                        If rc > 4 Then
                            Return rc
                        End If

                        ' Every stem also gets a CIV row whose CIVCIID is its own object ID.
                        ' Status, assignee and file are added only when the stem is a
                        ' NonVersionableCI.
                        parms = New DBRequestParmList
                        parms.Add("CIObjID", DbType.AnsiString, rzNewCI.ObjectID.ToUpper)
                        parms.Add("CIObjType", DbType.Byte, rzNewCI.ObjType)
                        parms.Add("CIVCIID", DbType.AnsiString, rzNewCI.ObjectID.ToUpper)
                        If TypeOf newStem Is NonVersionableCI Then
                            Dim nvci As NonVersionableCI
                            nvci = DirectCast(newStem, NonVersionableCI)
                            Dim assignee = ""
                            If nvci.Fields("FLD:O$CIASSIGNEE") IsNot Nothing Then
                                assignee = nvci.CIAssignee
                            End If
                            parms.Add("CIStatus", DbType.AnsiString, nvci.CIStatus.ToUpper)
                            parms.Add("CIAssignee", DbType.AnsiString, assignee.ToUpper)
                            parms.Add("CIFile", DbType.AnsiString, nvci.CIFile.ToUpper)
                        End If
                        rc = rzDBAccessor.ExecuteINSERT("CIV", parms, False, "CIControl::CreateCI", rzErr)
                        If rc > 4 Then
                            Return rc
                        End If
                    End If

                    ' Field values are written for the target definitions once the item's row or
                    ' rows exist under the new object ID.
                    rc = FLRControl.WriteFieldValues(rzDBAccessor, rzNewCI.ObjectID, targetFDefs, rzNewCI, rzErr)
                    If rc > 4 Then Return rc

                    ' =================================================
                    ' Record Field Actions
                    ' =================================================

                    Dim fa As FieldActionsList
                    fa = New FieldActionsList
                    ' The field actions take a snapshot of the created values in create mode, for
                    ' the action recorded below.
                    fa.Add(rzCache, targetFDefs, targetFDisplayItems, rzNewCI.Fields, FieldActionsList.eActionMode.eCreate)

                    ' The first item created in an activity becomes its primary object, and later
                    ' items leave that choice unchanged.
                    If rzActivity.PrimaryObjectID = "" Then
                        rzActivity.SetPrimaryObject(rzNewCI.ObjectID, rzNewCI.ToString)
                    End If
                    Dim newCIAction As Action
                    ' The action carries the same timestamp as the item and the field actions
                    ' gathered above.
                    newCIAction = New Action(rzActivity.ID, nowCD.ToString, Action.ActionType.CreateCI, rzNewCI.ObjectID, rzNewCI.ToString, "", "", "", "", fa)
                    rzActivity.Actions.Add(newCIAction)

                    'create any linksets specified
                    Dim lsIX As Integer

                    ' Link sets are processed only after the item is stored, so they can refer to
                    ' its new object ID. The first failure ends the call.
                    For lsIX = 1 To rzNewCI.LinkSets.Count
                        Dim ls As LinkSet
                        ls = rzNewCI.LinkSets(lsIX)
                        rc = CILinkControl.ProcessLinkSetChanges(rzUserCreds, rzCache, rzRAM, rzDBAccessor, rzActivity, rzNewCI, ls, rzErr)
                        If rc > 4 Then Return rc
                    Next

                    Dim itemCategoryRequired As ge_BasicObjectType
                    ' Versions are checked against valid links for CIV. Stems and
                    ' other types are checked against CI.
                    itemCategoryRequired = ZalvaRen.Cimera.Common.ge_BasicObjectType.CI
                    ' The category selects which valid links apply, CIV for versions and CI for
                    ' all other types.
                    If rzNewCI.ObjType = CIObject.CIObjectType.CIVersion Then
                        itemCategoryRequired = ZalvaRen.Cimera.Common.ge_BasicObjectType.CIV

                    End If

                    Dim slValidLinkKeys As KeyList = rzCache.ValidLinks.GetAllValidLinksKeysReferencingItemTypes(rzNewCI.CIType, itemCategoryRequired, rzCache, True)

                    ' Source link counts are checked after the link sets are processed, so links
                    ' created just above are included in the counts.
                    rc = CILinkControl.CheckSourceLinkCounts(rzNewCI, slValidLinkKeys, rzCache, rzDBAccessor, rzErr)
                    If rc > 4 Then Return rc

                    'Record Changes to Reporting Database Queue when enabled.
                    If rzDBAccessor.DbInfo.CimeraDb.IsReportingDbEnabled Then
                        ' A reporting queue entry for the new item is added only when the
                        ' reporting database is enabled.
                        rc = RPQControl.AddQueueEntry(rzDBAccessor, New ReportingQueueEntry(ReportingQueueAction.Add, rzNewCI), rzErr)
                        If rc > 4 Then Return rc

                    End If

                    Return 0

                End Using

            End With

        Catch ex As Exception
            ' Any exception, such as a failed cast or a missing cache entry, is reported as CIS001
            ' with the exception attached.
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

End Class
