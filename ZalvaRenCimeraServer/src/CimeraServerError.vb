Imports ZalvaRen.Cimera.Common

''' <summary>
''' The class inherits CimeraError but declares no fields or instance members of its own. Each
''' factory is Shared, so callers use the class name and need no instance. Each returns the base
''' CimeraError type rather than this subclass.
''' </summary>
Public Class CimeraServerError
  Inherits CimeraError

  ''' <summary>
  ''' Reports an exception that reached the top level. The message stays generic and the full text
  ''' from ToString goes into the detail. That text includes the stack trace and any inner
  ''' exceptions. The level is 20, paired with the C suffix. rzEx must not be Nothing, because
  ''' ToString is called on it.
  ''' </summary>
  Public Shared Function CIS001(ByVal rzEx As System.Exception) As CimeraError
    Return New CimeraError("CIS001C", "Unhandled exception occurred", "Exception: " & rzEx.ToString, 20, 0)
  End Function

  ''' <summary>
  ''' Works like CIS001 and carries the same level 20. The different code and message mark an
  ''' exception that escaped a scheduled job rather than ordinary request handling, so the two cases
  ''' can be told apart in logs.
  ''' </summary>
  Public Shared Function CIS002(ByVal rzEx As System.Exception) As CimeraError
    Return New CimeraError("CIS002C", "Unhandled exception occurred in scheduled job", _
      "Exception: " & rzEx.ToString, 20, 0)
  End Function

  ''' <summary>
  ''' Names both the missing object and the database it was looked up in, taking the name from
  ''' rzDBInfo.Name. The detail text is empty. CIS245 is the variant whose wording also allows for a
  ''' security profile hiding the object.
  ''' </summary>
  Public Shared Function CIS003(ByVal rstrObjID As String, _
    ByVal rzDBInfo As DbInfo) As CimeraError
    Return New CimeraError("CIS003E", "Requested object '" & rstrObjID & "' not found in database '" & rzDBInfo.Name & "'", _
      "", 8, 0)
  End Function

  ''' <summary>
  ''' Only the field id is echoed back, and no detail is added. Level 8 with the E suffix is the
  ''' ordinary rejected-request level used throughout this class.
  ''' </summary>
  Public Shared Function CIS004(ByVal rstrFieldObjID As String) As CimeraError
    Return New CimeraError("CIS004E", "Invalid field id '" & rstrFieldObjID & "' specified", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' An informational entry at level 1. The caller supplies the message itself. The detail records
  ''' the field's title, its id and the override value in that order; the value is placed there
  ''' exactly as supplied. In String.Format, {0} is the title and {1} the id, which is the reverse
  ''' of the parameter order.
  ''' </summary>
  Public Shared Function CIS005(ByVal rstrFieldObjID As String, ByVal rstrFieldTitle As String, _
    ByVal rstrOverrideValue As String, ByVal rstrMessage As String) As CimeraError
    Return New CimeraError("CIS005I", _
      rstrMessage, _
      String.Format("Field: {0} ({1}), Unformatted override value: {2}", rstrFieldTitle, rstrFieldObjID, rstrOverrideValue), 1, 0)
  End Function

  ''' <summary>
  ''' Rejects a bucket reference that could not be resolved. The id sits inside parentheses, not
  ''' quotes, which differs from neighbours such as CIS003.
  ''' </summary>
  Public Shared Function CIS006(ByVal rstrBucketObjID As String) As CimeraError
    Return New CimeraError("CIS006E", "Invalid Bucket (" & rstrBucketObjID & ") specified", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' Works like CIS006, but for an unknown item type id. CIS158 is the separate, more severe
  ''' S-level variant used when the bad type comes from an external data source.
  ''' </summary>
  Public Shared Function CIS007(ByVal rstrTypeObjID As String) As CimeraError
    Return New CimeraError("CIS007E", "Invalid Item Type (" & rstrTypeObjID & ") specified", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' Both arguments are plain strings, so the caller decides whether names or ids appear in the
  ''' text. No detail is attached.
  ''' </summary>
  Public Shared Function CIS011(ByVal rstrType As String, _
    ByVal rstrBucket As String) As CimeraError
    Return New CimeraError("CIS011E", "Items of type '" & rstrType & "' cannot be stored in bucket '" & rstrBucket & "'", _
      "", 8, 0)
  End Function

  ''' <summary>
  ''' An access denial for moving an item into another bucket. The message states that 'Create'
  ''' access in the target bucket is needed. The detail stacks four CRLF-separated lines, and
  ''' rstrAccessMsg is placed on its own line after the "Access details:" header so it can span
  ''' several lines.
  ''' </summary>
  Public Shared Function CIS012(ByVal rstrUserId As String, _
    ByVal rstrBucket As String, _
    ByVal rstrAccessMsg As String, _
    ByVal rstrProfile As String) As CimeraError
    Return New CimeraError("CIS012E", _
    "You do not have access to move the item to this Bucket. 'Create' access is required in the Bucket", _
    "User: " & rstrUserId & vbCrLf & _
    "New Bucket: " & rstrBucket & vbCrLf & _
    "Access details:" & vbCrLf & rstrAccessMsg & vbCrLf & _
    "Profile: " & rstrProfile, _
      8, 0)
  End Function

  ''' <summary>
  ''' Shares the detail layout of CIS012 but applies when creating an item rather than moving one.
  ''' The bucket label here is "Bucket", not "New Bucket".
  ''' </summary>
  Public Shared Function CIS013(ByVal rstrUserID As String, _
    ByVal rstrBucketName As String, _
    ByVal rstrAccessMsg As String, _
    ByVal rstrProfile As String) As CimeraError
    Return New CimeraError("CIS013E", "You do not have access to create Items in this Bucket", _
      "User: " & rstrUserID & vbCrLf & _
      "Bucket: " & rstrBucketName & vbCrLf & _
      "Access details:" & vbCrLf & rstrAccessMsg & vbCrLf & _
      "Profile: " & rstrProfile, 8, 0)
  End Function

  ''' <summary>
  ''' The update-denial variant. Unlike CIS012 and CIS013 it names only the user, not the item or
  ''' bucket. If the caller wants the item identified, it must fold it into rstrAccessMsg.
  ''' </summary>
  Public Shared Function CIS014(ByVal rstrUserObjID As String, _
    ByVal rstrAccessMsg As String, _
    ByVal rstrProfile As String) As CimeraError
    Return New CimeraError("CIS014E", "You do not have access to update this Item", _
      "User: " & rstrUserObjID & vbCrLf & _
      "Access details:" & vbCrLf & rstrAccessMsg & vbCrLf & _
      "Profile: " & rstrProfile, 8, 0)
  End Function

  ''' <summary>
  ''' Raised when the parent given for an item is not an item stem. The text names only the id that
  ''' was given; it does not say what the parent actually was.
  ''' </summary>
  Public Shared Function CIS015(ByVal rstrParentCIObjID As String) As CimeraError
    Return New CimeraError("CIS015E", "Invalid Item parent '" & rstrParentCIObjID & "' specified. Expected an Item Stem", _
      "", 8, 0)
  End Function

  ''' <summary>
  ''' A level-1 success notice with no detail. It pairs with CIS017, CIS119 and CIS122, which report
  ''' the other outcomes of the same start-up.
  ''' </summary>
  Public Shared Function CIS016() As CimeraError
    Return New CimeraError("CIS016I", "Update Server started successfully", _
                           "", 1, 0)
  End Function

  ''' <summary>
  ''' The start-up failure counterpart of CIS016, at the highest level used here (20, C). Nothing
  ''' explains the cause, so earlier entries must carry it.
  ''' </summary>
  Public Shared Function CIS017() As CimeraError
    Return New CimeraError("CIS017C", "Update Server failed to start", _
                           "", 20, 0)
  End Function

  ''' <summary>
  ''' Denies creation of items of a given type, as opposed to creation in a bucket (CIS013). The
  ''' detail adds a "Type:" line. Its "Access details: " header has a trailing space before the
  ''' CRLF, unlike CIS013.
  ''' </summary>
  Public Shared Function CIS018(ByVal rstrUserID As String, _
    ByVal rstrItemType As String, ByVal rstrAccessMsg As String, _
    ByVal rstrProfile As String) As CimeraError
    Return New CimeraError("CIS018E", _
                           "You do not have access to create items of this type", _
                           "User: " & rstrUserID & vbCrLf & _
                           "Type: " & rstrItemType & vbCrLf & _
                           "Access details: " & vbCrLf & _
                           rstrAccessMsg & vbCrLf & _
                           "Profile: " & rstrProfile, 8, 0)
  End Function

  ''' <summary>
  ''' A generic failure with no arguments. It is presumably reported alongside a more specific
  ''' error, because it carries no detail at all.
  ''' </summary>
  Public Shared Function CIS019() As CimeraError
    Return New CimeraError("CIS019E", "Item creation failed", _
        "", 8, 0)
  End Function

  ''' <summary>
  ''' The user sees the friendly name, while the detail lists the field id and name and both
  ''' mandatory expressions, one from the field rule and one from the form section. All three
  ''' objects are dereferenced, so none may be Nothing. The detail ends with a trailing CRLF.
  ''' </summary>
  Public Shared Function CIS020(ByVal rzFieldDef As FieldDef, ByVal rzFieldRule As FieldRule, ByVal rzFormSection As FormSection, ByVal rstrUserFriendlyName As String) As CimeraError
    Return New CimeraError("CIS020E", "Mandatory field '" & rstrUserFriendlyName & "' was not supplied", "Field ID: " & rzFieldDef.ID & vbCrLf _
      & "Field Name: " & rzFieldDef.Name & vbCrLf _
      & "Field Rule Mandatory Expression: " & rzFieldRule.MandatoryExpression & vbCrLf _
      & "Form Section Mandatory Expression: " & rzFormSection.MandatoryExpression & vbCrLf, 8, 0)
  End Function

  ''' <summary>
  ''' The count is joined straight into the message; for example, a link named Hosts with 3 existing
  ''' links gives "...'Hosts' as it is in use by 3 link(s)". The object id goes into the detail.
  ''' </summary>
  Public Shared Function CIS021(ByVal rzValidLink As ValidLink, ByVal rintExistingLinkCount As Integer) As CimeraError
    Return New CimeraError("CIS021E", "Cannot delete valid link '" & rzValidLink.Name & "' as it is in use by " & rintExistingLinkCount & " link(s)", "ValidLink Id: " & rzValidLink.ObjectID, 8, 0)
  End Function

  ''' <summary>
  ''' Mirrors CIS020 but reads the ReadOnlyExpression members instead of MandatoryExpression. It is
  ''' used when a value was supplied for a field that rules mark read-only, and it has the same rule
  ''' that none of the three objects may be Nothing.
  ''' </summary>
  Public Shared Function CIS022(ByVal rzFieldDef As FieldDef, ByVal rzFieldRule As FieldRule, ByVal rzFormSection As FormSection, ByVal rstrUserFriendlyName As String) As CimeraError
    Return New CimeraError("CIS022E", "The field '" & rstrUserFriendlyName & "' has been given a value but it is protected by a Field Rule (i.e. it is Read Only) so a value should not have been supplied.", "Field ID: " & rzFieldDef.ID & vbCrLf _
      & "Field Name: " & rzFieldDef.Name & vbCrLf _
      & "Field Rule Read Only Expression: " & rzFieldRule.ReadOnlyExpression & vbCrLf _
      & "Form Section Read Only Expression: " & rzFormSection.ReadOnlyExpression & vbCrLf, 8, 0)
  End Function

  ''' <summary>
  ''' The detail is built only when the field definition carries an id; otherwise it stays empty, so
  ''' a field without an id produces a message with no detail text. Unlike CIS020, only the id and
  ''' name are listed, in "key=value" form rather than "key: value".
  ''' </summary>
  Public Shared Function CIS023(ByVal rzFieldDef As FieldDef, ByVal rstrUserFriendlyName As String, ByVal rstrValidationMsg As String) As CimeraError
    Dim lstrDetails As String = ""
    ' Name is read only inside this branch, so a definition without an id never has its Name
    ' touched here.
    If rzFieldDef.ID <> "" Then
      lstrDetails = "Field ID=" & rzFieldDef.ID & vbCrLf & _
                    "Field Name=" & rzFieldDef.Name
    End If
    Return New CimeraError("CIS023E", "Field '" & rstrUserFriendlyName & "' failed validation - " & rstrValidationMsg, _
                           lstrDetails, 8, 0)
  End Function

  ''' <summary>
  ''' Signals a field that was supplied but is not part of the target object's shape. It differs
  ''' from CIS004, which reports an id that is not valid at all.
  ''' </summary>
  Public Shared Function CIS024(ByVal rstrFieldObjID As String) As CimeraError
    Return New CimeraError("CIS024E", "Field '" & rstrFieldObjID & "' was supplied but not expected for this object", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' The delete-denial variant. It adds an "Item to delete" line taken from rstrObjectSpec and
  ''' labels the profile line "Profile Restricting Access", unlike the other access errors.
  ''' </summary>
  Public Shared Function CIS025(ByVal rstrUserObjID As String, _
    ByVal rstrObjectSpec As String, _
    ByVal rstrAccessMsg As String, _
    ByVal rstrProfile As String) As CimeraError
    Return New CimeraError("CIS025E", "You do not have access to delete this Item", _
      "User: " & rstrUserObjID & vbCrLf & _
      "Item to delete: " & rstrObjectSpec & vbCrLf & _
      "Access details: " & vbCrLf & _
      rstrAccessMsg & vbCrLf & _
      "Profile Restricting Access: " & rstrProfile, 8, 0)
  End Function

  ''' <summary>
  ''' Used when no parent id was given at all. CIS027 covers a parent id that was given but does not
  ''' resolve.
  ''' </summary>
  Public Shared Function CIS026() As CimeraError
    Return New CimeraError("CIS026E", "No parent Item was supplied", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' Takes the parent id as a string and places it in quotes in the message. No detail is attached.
  ''' </summary>
  Public Shared Function CIS027(ByVal rstrParentCIObjID As String) As CimeraError
    Return New CimeraError("CIS027E", "Parent Item '" & rstrParentCIObjID & "' was not found", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' A link-creation denial. The target appears twice: once in the message and again on the "Target
  ''' Item:" line of the detail, which also lists source, valid link, access details and profile in
  ''' that order.
  ''' </summary>
  Public Shared Function CIS028(ByVal rstrUserID As String, _
    ByVal rstrSource As String, ByVal rstrTarget As String, _
    ByVal rstrValidLink As String, ByVal rstrAccessMsg As String, _
    ByVal rstrProfile As String) As CimeraError
    Return New CimeraError("CIS028E", _
                           "You do not have access to create a link to: '" & rstrTarget & "'", _
    "User: " & rstrUserID & vbCrLf & _
    "Source Item: " & rstrSource & vbCrLf & _
    "Target Item: " & rstrTarget & vbCrLf & _
    "Valid Link: " & rstrValidLink & vbCrLf & _
                           "Access details:" & vbCrLf & _
                           rstrAccessMsg & vbCrLf & _
                           "Profile: " & rstrProfile, _
    8, 0)
  End Function

  ''' <summary>
  ''' Reports a version whose declared type disagrees with the type of its parent item. The
  ''' version's type appears first in the text and the parent's in parentheses, which is the reverse
  ''' of the parameter order.
  ''' </summary>
  Public Shared Function CIS029(ByVal rstrParentType As String, _
    ByVal rstrVersionType As String) As CimeraError
    Return New CimeraError("CIS029E", "Version has a type of '" & rstrVersionType & "' specified but this does not match the type of the parent Item (" & rstrParentType & ")", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' A level-4 warning. Start-up went ahead even though some databases failed, so this sits between
  ''' CIS031 (clean start) and CIS032 (failed start).
  ''' </summary>
  Public Shared Function CIS030() As CimeraError
    Return New CimeraError("CIS030W", "Reporting Server started successfully but there were problems with one or more databases", _
                           "", 4, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice for a clean start. Compare CIS030 for a start with database problems.
  ''' </summary>
  Public Shared Function CIS031() As CimeraError
    Return New CimeraError("CIS031I", "Reporting Server started successfully", _
                           "", 1, 0)
  End Function

  ''' <summary>
  ''' The failed-start counterpart for the reporting side, at level 20.
  ''' </summary>
  Public Shared Function CIS032() As CimeraError
    Return New CimeraError("CIS032C", "Reporting Server failed to start", _
                           "", 20, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice for shutdown, passed as a single line because it has no arguments.
  ''' </summary>
  Public Shared Function CIS033() As CimeraError
    Return New CimeraError("CIS033I", "Reporting Server terminated", "", 1, 0)
  End Function

  ''' <summary>
  ''' Turns each ItemTypeKey into a readable name and, in parallel, into its ToString form, giving
  ''' two lists of the same length and order. The message lists the names and the detail lists the
  ''' key strings. For example, one key for a type named Router with IsVersion set yields "Router
  ''' Version" in the message list. Each key's ItemTypeId is looked up in rzCache.CITypes, so every
  ''' id in the list must be present there.
  ''' </summary>
  Public Shared Function CIS034(ByVal rzCache As CacheBase, ByVal rzValidLink As ValidLink, ByVal rzExistingLinkedTypes As List(Of ItemTypeKey)) As CimeraError
    Dim lstrExistingLinkedTypes As New Strings
    Dim lstrExistingLinkedTypesIds As New Strings
    For Each lzItemTypeKey As ItemTypeKey In rzExistingLinkedTypes
      Dim lstrName As String = rzCache.CITypes(lzItemTypeKey.ItemTypeId).Name
      ' Version keys share the same type id as their item type, so the " Version" suffix is the
      ' only thing that tells the two apart in the readable list.
      If lzItemTypeKey.IsVersion Then
        lstrName &= " Version"
      End If
      lstrExistingLinkedTypes.Add(lstrName)
      lstrExistingLinkedTypesIds.Add(lzItemTypeKey.ToString)
    Next
    ' Both Strings collections are turned into text by their own ToString, so the separator
    ' between entries is set by that type, not here.
    Return New CimeraError("CIS034E", _
      "Cannot update valid link '" & rzValidLink.Name & "' as there are existing links to items of the following types: " & lstrExistingLinkedTypes.ToString, _
      "Valid Link Id: " & rzValidLink.ObjectID & ", Item Type Keys: " & lstrExistingLinkedTypesIds.ToString, 8, 0)
  End Function

  ''' <summary>
  ''' An informational note at level 1 that an id was generated rather than supplied. The id is
  ''' placed with String.Format.
  ''' </summary>
  Public Shared Function CIS035(ByVal rstrId As String) As CimeraError
    Return New CimeraError("CIS035I", String.Format("Id '{0}' automatically assigned", rstrId), "", 1, 0)
  End Function

  ''' <summary>
  ''' Both statuses are dereferenced for Name and ObjectID, so neither may be Nothing. The detail
  ''' shows both ends of the missing transition. For example, from Draft (S1) to Live (S3) gives
  ''' "...from status 'Draft' (S1) to status 'Live' (S3)".
  ''' </summary>
  Public Shared Function CIS039(ByVal rzFromStatus As Status, ByVal rzToStatus As Status) As CimeraError
    Return New CimeraError("CIS039E", "Invalid new status '" & rzToStatus.Name & "'  specified", _
        "There is no transition specified from status '" & rzFromStatus.Name & "' (" & rzFromStatus.ObjectID & ") to status '" & rzToStatus.Name & "' (" & rzToStatus.ObjectID & ")", 8, 0)
  End Function

  ''' <summary>
  ''' Only the userid is echoed. No detail or lookup context is attached.
  ''' </summary>
  Public Shared Function CIS040(ByVal rstrUserID As String) As CimeraError
    Return New CimeraError("CIS040E", "Invalid userid '" & rstrUserID & "' specified", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' rdteUpdated is joined to the text with &amp;, so its format follows the default Date-to-String
  ''' conversion of the current culture rather than a fixed pattern.
  ''' </summary>
  Public Shared Function CIS042(ByVal rdteUpdated As Date) As CimeraError
    Return New CimeraError("CIS042E", "Item has been updated (at " & rdteUpdated & ") since the user started making changes", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' The message names the field by its name. The detail repeats the name and adds the id and label
  ''' text, each on its own CRLF-separated line.
  ''' </summary>
  Public Shared Function CIS043(ByVal rstrFieldObjID As String, ByVal rstrFieldName As String, ByVal rstrFieldLabelText As String) As CimeraError
    Return New CimeraError("CIS043E", "Field '" & rstrFieldName & "' is protected by a security rule. The user does not have the required authority to update it.", _
      "Field ID: " & rstrFieldObjID & vbCrLf & "Field Label: " & rstrFieldLabelText & vbCrLf & "Field Name: " & rstrFieldName, 8, 0)
  End Function

  ''' <summary>
  ''' Rejects a duplicate version name. Only the name is shown, without the item that owns the
  ''' existing version.
  ''' </summary>
  Public Shared Function CIS045(ByVal rstrVersionName As String) As CimeraError
    Return New CimeraError("CIS045E", "A version with the name '" & rstrVersionName & "' already exists", _
      "", 8, 0)
  End Function

  ''' <summary>
  ''' Rejects a duplicate UID. Compare CIS168, which rejects UIDs with reserved prefixes.
  ''' </summary>
  Public Shared Function CIS046(ByVal rstrUID As String) As CimeraError
    Return New CimeraError("CIS046E", "An Item with the UID '" & rstrUID & "' already exists", _
      "", 8, 0)
  End Function

  ''' <summary>
  ''' The message is assembled in pieces so that optional parts appear only when present. For
  ''' example, type Server, name Alpha, no variant, serial 9, id X7 and rblnWithinOwningParent False
  ''' give "An item already exists of type 'Server' with name 'Alpha' (Item ID=X7, Serial '9')".
  ''' With the flag True, " within its owning parent" is placed before the parenthesis.
  ''' </summary>
  Public Shared Function CIS047(ByVal rstrTypeName As String, ByVal rstrCIName As String, ByVal rstrVariant As String, ByVal rstrSerial As String, ByVal rstrCIID As String, ByVal rblnWithinOwningParent As Boolean) As CimeraError
    Dim lstrMessage As String = String.Format("An item already exists of type '{0}' with name '{1}'", rstrTypeName, rstrCIName)
    If rblnWithinOwningParent Then
      lstrMessage &= " within its owning parent"
    End If
    ' Opens the parenthesis that is closed at the end of the method, so every branch in between
    ' adds text inside the brackets.
    lstrMessage &= String.Format(" (Item ID={0}", rstrCIID)
    ' An empty variant or serial is left out entirely, not shown as ''. That keeps the bracket to
    ' just the id when neither is set.
    If rstrVariant <> "" Then
      lstrMessage &= String.Format(", Variant '{0}'", rstrVariant)
    End If
    If rstrSerial <> "" Then
      lstrMessage &= String.Format(", Serial '{0}'", rstrSerial)
    End If
    lstrMessage &= ")"
    ' The detail is a fixed hint rather than data, and the code carries the E suffix with level 8.
    ' CIS231 builds the same message shape at level 4.
    Return New CimeraError("CIS047E", lstrMessage, "Try changing the Item's Name", 8, 0)
  End Function

  ''' <summary>
  ''' All four values go into the message and none into the detail. rstrDir is inserted as given, so
  ''' its wording is up to the caller.
  ''' </summary>
  Public Shared Function CIS050(ByVal rstrCIObjID As String, _
    ByVal rstrStatus As String, _
    ByVal rstrValidLink As String, _
    ByVal rstrDir As String) As CimeraError
    Return New CimeraError("CIS050E", "Source Item '" & rstrCIObjID & _
      "' has invalid status '" & rstrStatus & _
      "' for valid link '" & rstrValidLink & "' direction '" & rstrDir & "'", _
      "", 8, 0)
  End Function

  ''' <summary>
  ''' The message takes the source and target object ids from rzCILink itself, while the two spec
  ''' strings given by the caller go into the detail. rzCILink must therefore not be Nothing.
  ''' </summary>
  Public Shared Function CIS052(ByVal rzCILink As CILink, ByVal rstrSourceCISpec As String, ByVal rstrTargetCISpec As String) As CimeraError
    Return New CimeraError("CIS052E", "Duplicate link. Item '" & rzCILink.SourceObjectID & _
                           "' is already linked to Item '" & rzCILink.TargetObjectID & "'", _
                           "Source Item: " & rstrSourceCISpec & vbCrLf & "Target Item: " & rstrTargetCISpec, _
                           8, 0)
  End Function

  ''' <summary>
  ''' A generic update failure with no arguments; like CIS019 and CIS054 it carries no detail.
  ''' </summary>
  Public Shared Function CIS053() As CimeraError
    Return New CimeraError("CIS053E", "Item update failed", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' A generic delete failure with no arguments and no detail.
  ''' </summary>
  Public Shared Function CIS054() As CimeraError
    Return New CimeraError("CIS054E", "Item deletion failed", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' A generic query failure. CIS074 is the transaction-log equivalent and CIS283 the
  ''' exception-carrying one.
  ''' </summary>
  Public Shared Function CIS056() As CimeraError
    Return New CimeraError("CIS056E", "Item query failed", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' The dashboards arrive as a single string already formatted by the caller and are placed in the
  ''' detail unchanged.
  ''' </summary>
  Public Shared Function CIS057(ByVal rstrQueryName As String, ByVal rstrReferencingDashboards As String) As CimeraError
    Return New CimeraError("CIS057E", "Cannot delete user query '" & rstrQueryName & "' as it is referenced by one or more dashboards", _
                           "Dashboards: " & rstrReferencingDashboards, 8, 0)
  End Function

  ''' <summary>
  ''' A plain failure with no context or detail.
  ''' </summary>
  Public Shared Function CIS058() As CimeraError
    Return New CimeraError("CIS058E", "Failed to get Item Link Types", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' One of four sibling factories: CIS060 and CIS061 check the target end, CIS071 and CIS072 the
  ''' source end. Here the target spec is quoted, whereas the minimum variants leave it unquoted.
  ''' rintMax is joined as a number; for example, 2 gives "...Maximum number of links allowed is 2".
  ''' The detail comes from ToString_NameAndObjectID on the valid link.
  ''' </summary>
  Public Shared Function CIS060(ByVal rzValidLink As ValidLink, ByVal rintMax As Integer, ByVal rstrTargetCISpec As String, ByVal rstrValidLinkDisplayText As String) As CimeraError
    Return New CimeraError("CIS060E", "This action violates the maximum links allowed for target item '" & rstrTargetCISpec & "' (" & rstrValidLinkDisplayText & ") . Maximum number of links allowed is " & rintMax, "ValidLink: " & rzValidLink.ToString_NameAndObjectID(), 8, 0)
  End Function

  ''' <summary>
  ''' The minimum counterpart of CIS060. The target spec is not wrapped in quotes here, and the
  ''' count in rintMin is joined straight into the message.
  ''' </summary>
  Public Shared Function CIS061(ByVal rzValidLink As ValidLink, ByVal rintMin As Integer, ByVal rstrTargetCISpec As String, ByVal rstrValidLinkDisplayText As String) As CimeraError
    Return New CimeraError("CIS061E", "This action violates the minimum links allowed for target item " & rstrTargetCISpec & " (" & rstrValidLinkDisplayText & ") . Minimum number of links allowed is " & rintMin, "ValidLink: " & rzValidLink.ToString_NameAndObjectID(), 8, 0)
  End Function

  ''' <summary>
  ''' A bare failure with no arguments and no detail.
  ''' </summary>
  Public Shared Function CIS062() As CimeraError
    Return New CimeraError("CIS062E", "Failed to get Item", "", 8, 0)
  End Function

  ''' <summary>
  ''' The database id and its current status go in the message, and the lock details go in the
  ''' detail. rzLockType is an enum, so its ToString gives the member name rather than a number.
  ''' </summary>
  Public Shared Function CIS063(ByVal rstrDBID As String, ByVal rstrCurrentStatus As String, ByVal rstrResourceName As String, ByVal rzLockType As SharedResourceRequest.ResourceAccess) As CimeraError
    Return New CimeraError("CIS063E", _
      "Cimera database" & " " & rstrDBID & " is not available. Current status is '" & rstrCurrentStatus & "'", _
      "Unable to get a lock on: " & rstrResourceName & vbCrLf & "Lock Type: " & rzLockType.ToString, 8, 0)
  End Function

  ''' <summary>
  ''' Names only the type, for a failure to obtain a new item of that type. No exception or detail
  ''' is attached.
  ''' </summary>
  Public Shared Function CIS064(ByVal rstrTypeName As String) As CimeraError
    Return New CimeraError("CIS064E", "Failed to get a new Item of type '" & rstrTypeName & "'", "", 8, 0)
  End Function

  ''' <summary>
  ''' Level 12 with the S suffix. A missing status record is treated as more serious than an
  ''' ordinary rejected request.
  ''' </summary>
  Public Shared Function CIS065(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS065S", "System Status record not found in database '" & rstrDBID & "'", "", 12, 0)
  End Function

  ''' <summary>
  ''' A denial for updating the details of an existing link. The detail puts five labelled lines in
  ''' front of the access text, with the profile last, the same order used by CIS067.
  ''' </summary>
  Public Shared Function CIS066(ByVal rstrUserId As String, _
    ByVal rstrSource As String, ByVal rstrTargetCIObjID As String, _
    ByVal rstrValidLink As String, ByVal rstrAccessMsg As String, _
    ByVal rstrProfile As String) As CimeraError
    Return New CimeraError("CIS066E", _
                      "User does not have sufficient access to update the link information for the link to this Item", _
                      "User: " & rstrUserId & vbCrLf & "Source Item: " & rstrSource & vbCrLf & "Target Item: " & rstrTargetCIObjID & vbCrLf & _
                      "Valid Link: " & rstrValidLink & vbCrLf & "Access details: " & vbCrLf & _
                      rstrAccessMsg & vbCrLf & "Profile: " & rstrProfile, 8, 0)
  End Function

  ''' <summary>
  ''' Same detail layout as CIS066. The message, however, names the valid link and refers to
  ''' deleting an item that has such a link.
  ''' </summary>
  Public Shared Function CIS067(ByVal rstrUserId As String, _
    ByVal rstrSource As String, ByVal rstrTargetCIObjID As String, _
    ByVal rstrValidLink As String, ByVal rstrAccessMsg As String, _
    ByVal rstrProfile As String) As CimeraError
    Return New CimeraError("CIS067E", _
                           "User does not have access to delete the Item with link '" & rstrValidLink & "'", _
                             "User: " & rstrUserId & vbCrLf & "Source Item: " & rstrSource & vbCrLf & "Target Item: " & rstrTargetCIObjID & vbCrLf & _
                      "Valid Link: " & rstrValidLink & vbCrLf & "Access details: " & vbCrLf & _
                      rstrAccessMsg & vbCrLf & "Profile: " & rstrProfile, 8, 0)
  End Function

  ''' <summary>
  ''' Level 12. The session id is echoed in the detail so that the rejected value can be matched in
  ''' logs.
  ''' </summary>
  Public Shared Function CIS068(ByVal rstrSessionID As String) As CimeraError
    Return New CimeraError("CIS068S", "Invalid session ID received. You may need to log on again to get a valid session key", _
      "Session ID: " & rstrSessionID, 12, 0)
  End Function

  ''' <summary>
  ''' Shares the detail format and level of CIS068. The message names the security token as the
  ''' rejected value rather than the session id.
  ''' </summary>
  Public Shared Function CIS069(ByVal rstrSessionID As String) As CimeraError
    Return New CimeraError("CIS069S", "Invalid security token received. You may need to log on again to get a valid session key", _
                           "Session ID: " & rstrSessionID, 12, 0)
  End Function

  ''' <summary>
  ''' The reporting counterpart of CIS065, at the same level 12.
  ''' </summary>
  Public Shared Function CIS070(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS070S", "Reporting Status record not found in database '" & rstrDBID & "'", "", 12, 0)
  End Function

  ''' <summary>
  ''' The source-end maximum check, parallel to CIS060: the source spec is quoted and rintMax is
  ''' appended to the message.
  ''' </summary>
  Public Shared Function CIS071(ByVal rzValidLink As ValidLink, ByVal rintMax As Integer, ByVal rstrSourceCISpec As String, ByVal rstrValidLinkDisplayText As String) As CimeraError
    Return New CimeraError("CIS071E", "This action violates the maximum links allowed for source item '" & rstrSourceCISpec & "' (" & rstrValidLinkDisplayText & ") . Maximum number of links allowed is " & rintMax, "ValidLink: " & rzValidLink.ToString_NameAndObjectID(), 8, 0)
  End Function

  ''' <summary>
  ''' The source-end minimum check. The spec is left unquoted, as in CIS061, and rintMin is appended
  ''' to the message.
  ''' </summary>
  Public Shared Function CIS072(ByVal rzValidLink As ValidLink, ByVal rintMin As Integer, ByVal rstrSourceCISpec As String, ByVal rstrValidLinkDisplayText As String) As CimeraError
    Return New CimeraError("CIS072E", "This action violates the minimum links allowed for source item " & rstrSourceCISpec & " (" & rstrValidLinkDisplayText & ") . Minimum number of links allowed is " & rintMin, "ValidLink: " & rzValidLink.ToString_NameAndObjectID(), 8, 0)
  End Function

  ''' <summary>
  ''' The detail opens with an item line only when an item object id was given. For example, id O5
  ''' and path lib\m1 give "Item Object ID: O5", CRLF, "Full path: lib\m1", while an empty id leaves
  ''' just "Full path: lib\m1".
  ''' </summary>
  Public Shared Function CIS073(ByVal rstrILMID As String, ByVal rstrFullPath As String, ByVal rstrItemObjectID As String) As CimeraError
    Dim lstrItemDetails As String = ""
    If rstrItemObjectID <> "" Then
      lstrItemDetails = "Item Object ID: " & rstrItemObjectID & vbCrLf
    End If
    ' The full path always appears in the detail, whatever happened to the optional item line.
    Return New CimeraError("CIS073E", "Item Library member '" & rstrILMID & "' does not exist", _
                           lstrItemDetails & "Full path: " & rstrFullPath, 8, 0)
  End Function

  ''' <summary>
  ''' A bare failure for transaction-log queries, with no detail.
  ''' </summary>
  Public Shared Function CIS074() As CimeraError
    Return New CimeraError("CIS074E", "Transaction Log query failed", "", 8, 0)
  End Function

  ''' <summary>
  ''' Raised when a reason is needed and none was given. CIS076 covers a reason that was given only
  ''' in part.
  ''' </summary>
  Public Shared Function CIS075() As CimeraError
    Return New CimeraError("CIS075E", "Reason required but not supplied", "", 8, 0)
  End Function

  ''' <summary>
  ''' The detail is the rule's own ToString, so what it shows depends entirely on ReasonRule.
  ''' </summary>
  Public Shared Function CIS076(ByVal rzReasonRule As ReasonRule) As CimeraError
    Return New CimeraError("CIS076E", "Reason was not fully supplied", rzReasonRule.ToString(), 8, 0)
  End Function

  ''' <summary>
  ''' The item is identified by ToObjectSpec().ToString(), whereas CIS078 and CIS123 use the item's
  ''' plain ToString.
  ''' </summary>
  Public Shared Function CIS077(ByVal rzCI As CIObject) As CimeraError
    Return New CimeraError("CIS077E", "Supplied Item '" & rzCI.ToObjectSpec.ToString() & "' is not a valid reason for this request", "", 8, 0)
  End Function

  ''' <summary>
  ''' The reason item appears twice, once in the message and once on the "Item:" line of the detail,
  ''' both through rzCI.ToString.
  ''' </summary>
  Public Shared Function CIS078(ByVal rzCI As CIObject, ByVal rstrUserObjID As String, ByVal rstrAccessMsg As String, ByVal rstrProfile As String) As CimeraError
    Return New CimeraError("CIS078E", "Insufficient access ('USE' authority required) to the reason Item '" & rzCI.ToString & "'", _
      "User: " & rstrUserObjID & vbCrLf & _
      "Item: " & rzCI.ToString & vbCrLf & _
      "Access details:" & vbCrLf & rstrAccessMsg & vbCrLf & _
      "Profile: " & rstrProfile, 8, 0)
  End Function

  ''' <summary>
  ''' Uses the same optional item-line logic as CIS073. Here the message is built with String.Format
  ''' and the level is 12 (S), because the failure is running out of memory rather than a missing
  ''' member.
  ''' </summary>
  Public Shared Function CIS079(ByVal rstrILMID As String, ByVal rstrFullPath As String, ByVal rstrItemObjectID As String) As CimeraError
    Dim lstrItemDetails As String = ""
    If rstrItemObjectID <> "" Then
      lstrItemDetails = "Item Object ID: " & rstrItemObjectID & vbCrLf
    End If
    Return New CimeraError("CIS079S", String.Format("Ran out of memory whilst processing text for Item Library member '{0}'", rstrILMID), _
                           lstrItemDetails & "Full path: " & rstrFullPath, 12, 0)
  End Function

  ''' <summary>
  ''' Like CIS062 but for links. There are no arguments and no detail.
  ''' </summary>
  Public Shared Function CIS080() As CimeraError
    Return New CimeraError("CIS080E", "Failed to get Item Link", "", 8, 0)
  End Function

  ''' <summary>
  ''' Carries the exception's full ToString in the detail, at level 8 rather than the 20 used for
  ''' top-level exceptions.
  ''' </summary>
  Public Shared Function CIS081(ByVal rzEx As System.Exception) As CimeraError
    Return New CimeraError("CIS081E", "An exception was thrown during data decryption", _
        "Exception details: " & rzEx.ToString(), 8, 0)
  End Function

  ''' <summary>
  ''' The userid of the other user goes in the detail, not the message. The caller's own identity is
  ''' not included.
  ''' </summary>
  Public Shared Function CIS082(ByVal rstrUserid As String) As CimeraError
    Return New CimeraError("CIS082E", "Only an administrator may change another user's password", "Other user's userid: " & rstrUserid, 8, 0)
  End Function

  ''' <summary>
  ''' An object id, not a userid, identifies the account that could not be found.
  ''' </summary>
  Public Shared Function CIS083(ByVal rstrUserObjID As String) As CimeraError
    Return New CimeraError("CIS083E", "Attempt to set password failed. User not found", "User Object ID: " & rstrUserObjID, 8, 0)
  End Function

  ''' <summary>
  ''' Neither password is echoed. There are no arguments and no detail.
  ''' </summary>
  Public Shared Function CIS084() As CimeraError
    Return New CimeraError("CIS084E", "Invalid old password supplied. Password not changed", "", 8, 0)
  End Function

  ''' <summary>
  ''' No argument is passed, so neither password value appears in the text.
  ''' </summary>
  Public Shared Function CIS085() As CimeraError
    Return New CimeraError("CIS085E", "New password is the same as the old password. Password not changed", "", 8, 0)
  End Function

  ''' <summary>
  ''' A level-1 success notice that closes the password-change flow begun by the errors CIS082 to
  ''' CIS085.
  ''' </summary>
  Public Shared Function CIS087() As CimeraError
    Return New CimeraError("CIS087I", "New password set successfully", "", 1, 0)
  End Function

  ''' <summary>
  ''' The userid is joined into the message without quotes. No detail is attached.
  ''' </summary>
  Public Shared Function CIS091(ByVal rstrUserID As String) As CimeraError
    Return New CimeraError("CIS091E", "User " & rstrUserID & " is not an administrator and therefore cannot perform administrative functions", "", 8, 0)
  End Function

  ''' <summary>
  ''' Names only the database id that did not exist on this server.
  ''' </summary>
  Public Shared Function CIS092(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS092E", "Database " & rstrDBID & " does not exist on this server", "", 8, 0)
  End Function

  ''' <summary>
  ''' Level 12. Committing before starting is a breach of call order. CIS095 and CIS097 cover the
  ''' other wrong orders of start, commit and cancel.
  ''' </summary>
  Public Shared Function CIS094() As CimeraError
    Return New CimeraError("CIS094S", "Tried to commit the Data Manager but it had not been started", "", 12, 0)
  End Function

  ''' <summary>
  ''' The cancel counterpart of CIS094, with the same level and the same empty detail.
  ''' </summary>
  Public Shared Function CIS095() As CimeraError
    Return New CimeraError("CIS095S", "Tried to cancel the Data Manager but it had not been started", "", 12, 0)
  End Function

  ''' <summary>
  ''' Level 8, not 12. A changed cache at commit time is treated as an ordinary conflict rather than
  ''' a misuse of the start-and-commit order.
  ''' </summary>
  Public Shared Function CIS096() As CimeraError
    Return New CimeraError("CIS096E", "Unable to commit cache changes as cache has been updated since transaction started", "", 8, 0)
  End Function

  ''' <summary>
  ''' Level 12. A second start call without a commit or cancel in between is refused.
  ''' </summary>
  Public Shared Function CIS097() As CimeraError
    Return New CimeraError("CIS097S", "Attempted to start the Data Manager but it had already been started", "", 12, 0)
  End Function

  ''' <summary>
  ''' Level 4. An update with nothing changed is ignored and reported as a warning rather than an
  ''' error.
  ''' </summary>
  Public Shared Function CIS099() As CimeraError
    Return New CimeraError("CIS099W", "Update request ignored as there were no changes", "", 4, 0)
  End Function

  ''' <summary>
  ''' Reports an update that would overwrite a change someone else made after this user began. The
  ''' object id goes into the detail.
  ''' </summary>
  Public Shared Function CIS100(ByVal rstrObjID As String) As CimeraError
    Return New CimeraError("CIS100E", "Update request ignored as it would regress another user's change i.e. since starting the update someone else has performed an update", _
      "Object ID: " & rstrObjID, 8, 0)
  End Function

  ''' <summary>
  ''' Level 4. Starting an already running manager only warns, unlike CIS110, where pausing a
  ''' manager that is not started is level 12.
  ''' </summary>
  Public Shared Function CIS108(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS108W", "Could not start Database Manager for database '" & rstrDBID & "' as it is already started", "", 4, 0)
  End Function

  ''' <summary>
  ''' The stop counterpart of CIS108, also a warning.
  ''' </summary>
  Public Shared Function CIS109(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS109W", "Could not stop Database Manager for database '" & rstrDBID & "' as it is already stopped", "", 4, 0)
  End Function

  ''' <summary>
  ''' Level 12. Pausing requires that the manager is started.
  ''' </summary>
  Public Shared Function CIS110(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS110S", "Could not pause Database Manager for database '" & rstrDBID & "' as it is not started", "", 12, 0)
  End Function

  ''' <summary>
  ''' Level 12. Used where a manager that should be running is not.
  ''' </summary>
  Public Shared Function CIS111(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS111S", "Database Manager for database '" & rstrDBID & "' was not started", "", 12, 0)
  End Function

  ''' <summary>
  ''' A level-1 success notice for starting a database manager.
  ''' </summary>
  Public Shared Function CIS112(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS112I", "Database Manager for database '" & rstrDBID & "' started successfully", "", 1, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice for stopping a database manager.
  ''' </summary>
  Public Shared Function CIS113(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS113I", "Database Manager for database '" & rstrDBID & "' stopped successfully", "", 1, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice for pausing a database manager.
  ''' </summary>
  Public Shared Function CIS114(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS114I", "Database Manager for database '" & rstrDBID & "' paused successfully", "", 1, 0)
  End Function

  ''' <summary>
  ''' The exception from the failed lookup is carried in the detail. The level is 12 (S).
  ''' </summary>
  Public Shared Function CIS115(ByVal rstrServer As String, ByVal ex As Exception) As CimeraError
    Return New CimeraError("CIS115S", "Server '" & rstrServer & "' was not found", "Exception: " & ex.ToString, 12, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice for shutdown, paired with CIS016 at start-up.
  ''' </summary>
  Public Shared Function CIS119() As CimeraError
    Return New CimeraError("CIS119I", "Update Server terminated", "", 1, 0)
  End Function

  ''' <summary>
  ''' rstrServerDesc is joined after "with the", so the caller should pass a noun phrase such as
  ''' "Update Server". Level 20.
  ''' </summary>
  Public Shared Function CIS120(ByVal rstrServerDesc As String, ByVal ex As Exception) As CimeraError
    Return New CimeraError("CIS120C", "An exception occurred whilst communicating with the " & rstrServerDesc & ". The server may have become unavailable", _
      "Exception: " & ex.ToString, 20, 0)
  End Function

  ''' <summary>
  ''' The warning-level start-up outcome for the update side. It sits between CIS016 and CIS017.
  ''' </summary>
  Public Shared Function CIS122() As CimeraError
    Return New CimeraError("CIS122W", "Update Server started successfully but there were problems with one or more databases", "", 4, 0)
  End Function

  ''' <summary>
  ''' Status name and id go in the detail as "Name (Id)". The item is identified through its
  ''' ToString.
  ''' </summary>
  Public Shared Function CIS123(ByVal rzCI As CIObject, ByVal rstrStatus As String, ByVal rstrStatusObjID As String) As CimeraError
    Return New CimeraError("CIS123E", "Supplied Item '" & rzCI.ToString() & "' is not in a valid status to be used as a reason for this request", "Status: " & rstrStatus & " (" & rstrStatusObjID & ")", 8, 0)
  End Function

  ''' <summary>
  ''' The cache type and object name are joined into the message with no quotes around the type. The
  ''' failure here is level 8, whereas CIS099 reports the item case of "no changes" at level 4.
  ''' </summary>
  Public Shared Function CIS129(ByVal rstrCacheType As String, ByVal rstrCacheObjectName As String) As CimeraError
    Return New CimeraError("CIS129E", "Cache object update on the " & rstrCacheType & " '" & rstrCacheObjectName & "' could not be performed as there were no changes to apply", "", 8, 0)
  End Function

  ''' <summary>
  ''' Works like CIS042, but names the link object id in the detail. The date format again follows
  ''' the current culture's conversion.
  ''' </summary>
  Public Shared Function CIS131(ByVal rstrCILinkObjID As String, ByVal rdteUpdated As Date) As CimeraError
    Return New CimeraError("CIS131E", "One of the Item Links on this Item has been updated (at " & rdteUpdated & ") since the user started making changes", "Link Object ID: " & rstrCILinkObjID, 8, 0)
  End Function

  ''' <summary>
  ''' The userid is placed in the message without quotes, and there is no detail.
  ''' </summary>
  Public Shared Function CIS132(ByVal rstrUserID As String) As CimeraError
    Return New CimeraError("CIS132E", "You cannot delete the user " & rstrUserID & " as he/she is currently using Cimera", "", 8, 0)
  End Function

  ''' <summary>
  ''' A level-4 warning with no arguments. It asks the caller to confirm before a parallel root
  ''' version is created.
  ''' </summary>
  Public Shared Function CIS133() As CimeraError
    Return New CimeraError("CIS133W", "A root version already exists with version number 1. Continuing will create a parallel root version", "", 4, 0)
  End Function

  ''' <summary>
  ''' Level 4. A forced logout is recorded as a warning rather than an error.
  ''' </summary>
  Public Shared Function CIS134(ByVal rstrUserID As String) As CimeraError
    Return New CimeraError("CIS134W", "User " & rstrUserID & " was forcibly logged out of Cimera", "", 4, 0)
  End Function

  ''' <summary>
  ''' Raised when the user is already in the state the request asks for. CIS137 is the opposite
  ''' case.
  ''' </summary>
  Public Shared Function CIS136(ByVal rstrUserID As String) As CimeraError
    Return New CimeraError("CIS136E", "User " & rstrUserID & " is already disabled", "", 8, 0)
  End Function

  ''' <summary>
  ''' The enable counterpart of CIS136.
  ''' </summary>
  Public Shared Function CIS137(ByVal rstrUserID As String) As CimeraError
    Return New CimeraError("CIS137E", "User " & rstrUserID & " is already enabled", "", 8, 0)
  End Function

  ''' <summary>
  ''' Refuses logon for a disabled account. Only the userid appears in the text.
  ''' </summary>
  Public Shared Function CIS139(ByVal rstrUserID As String) As CimeraError
    Return New CimeraError("CIS139E", "User " & rstrUserID & " is currently disabled and may not log on", "", 8, 0)
  End Function

  ''' <summary>
  ''' Disabling is refused while items are assigned to or owned by the user. No count of those items
  ''' is given.
  ''' </summary>
  Public Shared Function CIS140(ByVal rstrUserID As String) As CimeraError
    Return New CimeraError("CIS140E", "User " & rstrUserID & " cannot be disabled as items are assigned to or owned by the user", "", 8, 0)
  End Function

  ''' <summary>
  ''' Works like CIS140, but for removing the user from one group, which is named in the message.
  ''' </summary>
  Public Shared Function CIS141(ByVal rstrUserID As String, ByVal rstrGroup As String) As CimeraError
    Return New CimeraError("CIS141E", "User " & rstrUserID & " cannot be removed from group " & rstrGroup & " as items are assigned to or owned by the user in the context of this group", "", 8, 0)
  End Function

  ''' <summary>
  ''' rstrObjectType is appended after "Failed to create ", so the caller should pass the kind of
  ''' object as readable text.
  ''' </summary>
  Public Shared Function CIS142(ByVal rstrObjectType As String) As CimeraError
    Return New CimeraError("CIS142E", "Failed to create " & rstrObjectType, "", 8, 0)
  End Function

  ''' <summary>
  ''' The update counterpart of CIS142, with the object type appended the same way.
  ''' </summary>
  Public Shared Function CIS143(ByVal rstrObjectType As String) As CimeraError
    Return New CimeraError("CIS143E", "Failed to update " & rstrObjectType, "", 8, 0)
  End Function

  ''' <summary>
  ''' Takes no argument, unlike CIS142 and CIS143, so it does not name the object.
  ''' </summary>
  Public Shared Function CIS144() As CimeraError
    Return New CimeraError("CIS144E", "Delete failed", "", 8, 0)
  End Function

  ''' <summary>
  ''' The detail carries a sample SQL line showing how a source column can be aliased to the
  ''' required column name, and explains that the value is matched against item UIDs to tell new
  ''' items from updates.
  ''' </summary>
  Public Shared Function CIS146() As CimeraError
    Return New CimeraError("CIS146E", "External Data Source does not contain a 'FLD:A$CIUID' column.", "SQL such as " & vbCrLf & "SELECT myColumn as [FLD:A$CIUID] from mySource" & vbCrLf & "This is required as the Cimera Item's CIUID is matched with this value to determine if this is a new Item being added or an existing Item being updated.", 8, 0)
  End Function

  ''' <summary>
  ''' Built like CIS146, but for the bucket column. The last two detail sentences are joined with no
  ''' space between them.
  ''' </summary>
  Public Shared Function CIS147() As CimeraError
    Return New CimeraError("CIS147E", "External Data Source does not contain a 'FLD:A$CIBUCKET' column", "SQL such as " & vbCrLf & "SELECT myColumn as [FLD:A$CIBUCKET] from mySource" & vbCrLf & "This is required as when Cimera Items are created they must be allocated a Bucket." & _
                           "The value of myColumn can be the Name of the Bucket (e.g. 'Marketing Department'), or its ID (e.g. 'BKT:123').", 8, 0)
  End Function

  ''' <summary>
  ''' The column name and error text are placed with String.Format, in the message itself. The
  ''' detail stays empty.
  ''' </summary>
  Public Shared Function CIS148(ByVal rColumnName As String, ByVal rError As String) As CimeraError
    Return New CimeraError("CIS148E", String.Format("External Data Source. Error processing column '{0}': {1}", rColumnName, rError), _
        "", 8, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice naming the created item's object id. It pairs with CIS150 for updates.
  ''' </summary>
  Public Shared Function CIS149(ByVal rstrCIObjID As String) As CimeraError
    Return New CimeraError("CIS149I", "Item '" & rstrCIObjID & "' successfully created", _
                           "", 1, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice for an updated item.
  ''' </summary>
  Public Shared Function CIS150(ByVal rstrCIObjID As String) As CimeraError
    Return New CimeraError("CIS150I", "Item '" & rstrCIObjID & "' successfully updated", _
                           "", 1, 0)
  End Function

  ''' <summary>
  ''' A level-1 progress entry written before an external record is added.
  ''' </summary>
  Public Shared Function CIS151(ByVal rstrUIDID As String) As CimeraError
    Return New CimeraError("CIS151I", "Adding external item with External Source ID (Field [FLD:A$CIUID]) '" & rstrUIDID & "'", _
                           "", 1, 0)
  End Function

  ''' <summary>
  ''' rstrExtID appears in both the message and the detail. The detail adds the matched item's
  ''' object id.
  ''' </summary>
  Public Shared Function CIS152(ByVal rstrExtID As String, ByVal rstrObjectID As String) As CimeraError
    Return New CimeraError("CIS152I", "Updating external item '" & rstrExtID & "'", _
                           "UID (matching External Source [FLD:A$CIUID] field with Cimera Item UID): '" & rstrExtID & "'" & vbCrLf & _
                           "Cimera Item ID: " & rstrObjectID, 1, 0)
  End Function

  ''' <summary>
  ''' The detail includes the source's connection string and SQL, so anyone who can read these
  ''' messages will see both values.
  ''' </summary>
  Public Shared Function CIS153(ByVal rzExtDataSrc As ExternalDataSource) As CimeraError
    Return New CimeraError("CIS153I", "Starting reconciliation of external data source '" & rzExtDataSrc.Name & "' (" & rzExtDataSrc.ObjectID & ")", _
                           "Connection string: " & rzExtDataSrc.ConnectionString & vbCrLf & "SQL: " & rzExtDataSrc.SQL, 1, 0)
  End Function

  ''' <summary>
  ''' The tolerated-error count appears in the message even when it is zero, for example
  ''' "...completed successfully. (0 errors were tolerated)".
  ''' </summary>
  Public Shared Function CIS154(ByVal rzExtDataSrc As ExternalDataSource, ByVal rintToleratedErrors As Integer) As CimeraError
    Return New CimeraError("CIS154I", "Reconciliation of external data source '" & rzExtDataSrc.Name & "' (" & rzExtDataSrc.ObjectID & ") completed successfully. (" & rintToleratedErrors.ToString & " errors were tolerated)", _
    "", 1, 0)
  End Function

  ''' <summary>
  ''' Both statuses are dereferenced for Name and ObjectID, so neither may be Nothing. The requested
  ''' status is listed first in the detail, ahead of the initial one.
  ''' </summary>
  Public Shared Function CIS155(ByVal rzInitialStatus As Status, ByVal rzRequestedStatus As Status) As CimeraError
    Return New CimeraError("CIS155E", "Can not create an Item with a status that is not the initial lifecycle state. Only an administrator can do this", _
    "Requested status: " & rzRequestedStatus.Name & " (" & rzRequestedStatus.ObjectID & "), Initial lifecycle status: " & rzInitialStatus.Name & " (" & rzInitialStatus.ObjectID & ")", 8, 0)
  End Function

  ''' <summary>
  ''' The record count is joined as a number, for example 120 gives "Read 120 records from external
  ''' data source".
  ''' </summary>
  Public Shared Function CIS157(ByVal rintRecsRead As Integer) As CimeraError
    Return New CimeraError("CIS157I", "Read " & rintRecsRead & " records from external data source", _
                           "", 1, 0)
  End Function


  ''' <summary>
  ''' Level 12, while CIS007 is level 8 for the same wording outside the external-source path.
  ''' </summary>
  Public Shared Function CIS158(ByVal rstrTypeObjID As String) As CimeraError
    Return New CimeraError("CIS158S", "Invalid Item Type (" & rstrTypeObjID & ") specified in external data source", _
                           "", 12, 0)
  End Function


  ''' <summary>
  ''' Level 8. The duplicate record is skipped, and the key appears in the message.
  ''' </summary>
  Public Shared Function CIS159(ByVal rstrExtRecID As String) As CimeraError
    Return New CimeraError("CIS159E", "Duplicate external record. Key: '" & rstrExtRecID & "'. Record ignored", _
      "There is more than one record in the external data source with the same key value (field name FLD:A$CIUID)", 8, 0)
  End Function

  ''' <summary>
  ''' The detail shows the data source type as its enum name, then the connection string, then the
  ''' exception's type name followed by its full ToString.
  ''' </summary>
  Public Shared Function CIS160(ByVal rzDataSourceType As ExternalDataSource.DataSourceType, ByVal rstrConnString As String, ByVal rzEx As Exception) As CimeraError
    Return New CimeraError("CIS160E", "Error connecting to external data source", _
      "DB Type: " & rzDataSourceType.ToString() & ", Connection String: " & rstrConnString & vbCrLf & rzEx.GetType.Name & ": " & rzEx.ToString(), 8, 0)
  End Function

  ''' <summary>
  ''' The success counterpart of CIS160. It uses the same first detail line without the exception
  ''' part.
  ''' </summary>
  Public Shared Function CIS161(ByVal rzDataSourceType As ExternalDataSource.DataSourceType, ByVal rstrConnString As String) As CimeraError
    Return New CimeraError("CIS161I", "Successfully connected to external data source", _
      "DB Type: " & rzDataSourceType.ToString() & ", Connection String: " & rstrConnString, 1, 0)
  End Function

  ''' <summary>
  ''' Level 12. The unknown request type is echoed in quotes.
  ''' </summary>
  Public Shared Function CIS162(ByVal rstrInvalidServerRequestType As String) As CimeraError
    Return New CimeraError("CIS162S", "Invalid Server Request type '" & rstrInvalidServerRequestType & "' could not be processed", "", 12, 0)
  End Function

  ''' <summary>
  ''' Rejects a duplicate source name, which is quoted in the message.
  ''' </summary>
  Public Shared Function CIS163(ByVal rstrName As String) As CimeraError
    Return New CimeraError("CIS163E", "An External Data Source name '" & rstrName & "' already exists", "", 8, 0)
  End Function

  ''' <summary>
  ''' The concurrency conflict for external source edits. It has no arguments; compare CIS216 for
  ''' jobs.
  ''' </summary>
  Public Shared Function CIS164() As CimeraError
    Return New CimeraError("CIS164E", "External Data Source has been updated since the user started making changes", "", 8, 0)
  End Function

  ''' <summary>
  ''' The file name goes in the message and the full path in the detail.
  ''' </summary>
  Public Shared Function CIS165(ByVal rstrLogFilePath As String, ByVal rstrLogFileName As String) As CimeraError
    Return New CimeraError("CIS165E", "Log file '" & rstrLogFileName & "' not found", "Full server path: " & rstrLogFilePath, 8, 0)
  End Function

  ''' <summary>
  ''' The count is placed first in the message, for example 730 gives "730 records returned.
  ''' Truncated to first 500". The 500 is fixed text and does not come from any argument.
  ''' </summary>
  Public Shared Function CIS166(ByVal rintRecsCount As Integer) As CimeraError
    Return New CimeraError("CIS166W", rintRecsCount & " records returned. Truncated to first 500", "", 4, 0)
  End Function

  ''' <summary>
  ''' Level 8. The detail explains that an empty key leaves no way to match the record to an item.
  ''' </summary>
  Public Shared Function CIS167() As CimeraError
    Return New CimeraError("CIS167E", "External record with empty key (field FLD:A$CIUID) found. Record ignored", _
      "The external data source field 'FLD:A$CIUID' is used to match external records with existing Cimera Items (UID field) to determine if the external record is an addition or an update. The value must not be blank.", 8, 0)
  End Function

  ''' <summary>
  ''' The UID is echoed in quotes, followed by the reserved prefixes listed in the message.
  ''' </summary>
  Public Shared Function CIS168(ByVal rstrUID As String) As CimeraError
    Return New CimeraError("CIS168E", "Item UID set to '" & rstrUID & "'.  A UID may not start with 'CI:', 'CIS:' or 'CIV:'.", "", 8, 0)
  End Function

  ''' <summary>
  ''' The row number, column and message are placed by String.Format, for example row 4, column
  ''' Name, text "too long" gives "Data error: Row 4 Column 'Name' - too long".
  ''' </summary>
  Public Shared Function CIS169(ByVal rRowId As Integer, ByVal rColName As String, ByVal rErrorMsg As String) As CimeraError
    Return New CimeraError("CIS169E", String.Format("Data error: Row {0} Column '{1}' - {2}", rRowId, rColName, rErrorMsg), _
        "", 8, 0)
  End Function

  ''' <summary>
  ''' The item type name goes in the message and the exception's ToString in the detail.
  ''' </summary>
  Public Shared Function CIS170(ByVal rstrItem As String, ByVal rzEx As Exception) As CimeraError
    Return New CimeraError("CIS170E", "Integrity Error with Item Type '" & rstrItem & "'", "Exception: " & rzEx.ToString, 8, 0)
  End Function

  ''' <summary>
  ''' rstrStatuses is placed as its own line between the user and the access details, so the caller
  ''' formats both states in that one string.
  ''' </summary>
  Public Shared Function CIS171(ByVal rstrUserId As String, _
    ByVal rstrAccessMsg As String, _
    ByVal rstrStatuses As String, _
    ByVal rstrProfile As String) As CimeraError
    Return New CimeraError("CIS171E", _
    "You do not have access to promote this Item between these two states", _
    "User: " & rstrUserId & vbCrLf & rstrStatuses & vbCrLf & "Access details: " & vbCrLf & _
    rstrAccessMsg & vbCrLf & _
    "Profile: " & rstrProfile, _
      8, 0)
  End Function

  ''' <summary>
  ''' The profile name is shown first and the class second in the message, the reverse of the
  ''' parameter order.
  ''' </summary>
  Public Shared Function CIS172(ByVal rstrClassName As String, ByVal rstrProfileName As String) As CimeraError
    Return New CimeraError("CIS172E", "Profile '" & rstrProfileName & "' in class '" & rstrClassName & "' aleady exists", "", 8, 0)
  End Function

  ''' <summary>
  ''' The detail uses only ex.Message, not the full ToString, so no stack trace is included.
  ''' </summary>
  Public Shared Function CIS173(ByVal ex As FileInUseException) As CimeraError
    Return New CimeraError("CIS173E", "Could not open Messaging log - file is already in use", ex.Message, 8, 0)
  End Function

  ''' <summary>
  ''' The scheduler-log counterpart of CIS173, also limited to ex.Message.
  ''' </summary>
  Public Shared Function CIS174(ByVal ex As FileInUseException) As CimeraError
    Return New CimeraError("CIS174E", "Could not open Scheduler log - file is already in use", ex.Message, 8, 0)
  End Function

  ''' <summary>
  ''' Level 4. It points back to earlier entries for the cause, which it does not carry itself.
  ''' </summary>
  Public Shared Function CIS175() As CimeraError
    Return New CimeraError("CIS175W", "Scheduler was not started. See previous error messages", "", 4, 0)
  End Function

  ''' <summary>
  ''' The database's level is in the message and the system level in the detail, both as strings.
  ''' </summary>
  Public Shared Function CIS176(ByVal rstrDBID As String, ByVal rstrDBSchemaLevel As String, ByVal rstrSystemSchemaLevel As String) As CimeraError
    Return New CimeraError("CIS176E", "Database '" & rstrDBID & "' is at an incorrect schema level (" & rstrDBSchemaLevel & ")", "System DB Schema Level=" & rstrSystemSchemaLevel, 8, 0)
  End Function

  ''' <summary>
  ''' Identical layout to CIS176, but for a reporting database.
  ''' </summary>
  Public Shared Function CIS177(ByVal rstrDBID As String, ByVal rstrDBSchemaLevel As String, ByVal rstrSystemSchemaLevel As String) As CimeraError
    Return New CimeraError("CIS177E", "Reporting Database '" & rstrDBID & "' is at an incorrect schema level (" & rstrDBSchemaLevel & ")", "System DB Schema Level=" & rstrSystemSchemaLevel, 8, 0)
  End Function

  ''' <summary>
  ''' Level 8. It refuses to run jobs while the scheduler is not running.
  ''' </summary>
  Public Shared Function CIS178() As CimeraError
    Return New CimeraError("CIS178E", "Scheduler is not running. Jobs cannot be run", "", 8, 0)
  End Function

  ''' <summary>
  ''' The detail lists the type as "Name (Id)", then the exception, and ends with a trailing CRLF.
  ''' rzType must not be Nothing.
  ''' </summary>
  Public Shared Function CIS179(ByVal rzEx As Exception, ByVal rzType As ItemType) As CimeraError
    Return New CimeraError("CIS179E", "Error setting default values for a new Version", _
                           "Type: " & rzType.Name & " (" & rzType.ObjectID & ")" & vbCrLf & _
                           "Exception: " & rzEx.ToString & vbCrLf, 8, 0)
  End Function

  ''' <summary>
  ''' Matches CIS179 line for line, but for a new item rather than a new version.
  ''' </summary>
  Public Shared Function CIS180(ByVal rzEx As Exception, ByVal rzType As ItemType) As CimeraError
    Return New CimeraError("CIS180E", "Error setting default values for a new Item", _
                           "Type: " & rzType.Name & " (" & rzType.ObjectID & ")" & vbCrLf & _
                           "Exception: " & rzEx.ToString & vbCrLf, 8, 0)
  End Function

  ''' <summary>
  ''' The job name and object id come from rJob and are placed with String.Format. The duplicate
  ''' request is ignored rather than queued.
  ''' </summary>
  Public Shared Function CIS181(ByVal rJob As ScheduledJob) As CimeraError
    Return New CimeraError("CIS181E", String.Format("Job {0} ({1}) is already running or queued to run. Ignored", rJob.Name, rJob.ObjectID), _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' The message is repeated as the first detail line, ahead of the exception text.
  ''' </summary>
  Public Shared Function CIS182(ByVal rzEx As Exception) As CimeraError
    Return New CimeraError("CIS182E", "Error creating Item", _
                           "Error creating Item" & vbCrLf & _
                           "Exception: " & rzEx.ToString & vbCrLf, 8, 0)
  End Function

  ''' <summary>
  ''' The item id appears only in the detail, not in the short message.
  ''' </summary>
  Public Shared Function CIS183(ByVal rstrItemObjId As String, ByVal rzEx As Exception) As CimeraError
    Return New CimeraError("CIS183E", "Error getting Item", _
                           "Error getting Item '" & rstrItemObjId & "'" & vbCrLf & _
                           "Exception: " & rzEx.ToString & vbCrLf, 8, 0)
  End Function

  ''' <summary>
  ''' Same layout as CIS182, with the exception's ToString in the detail.
  ''' </summary>
  Public Shared Function CIS184(ByVal rzEx As Exception) As CimeraError
    Return New CimeraError("CIS184E", "Error creating Version", _
                           "Error creating Item" & vbCrLf & _
                           "Exception: " & rzEx.ToString & vbCrLf, 8, 0)
  End Function

  ''' <summary>
  ''' The only factory whose code letter and level are not fixed. Both come from rintRC: the number
  ''' is passed through as the level, and CimeraError.GetErrorLetterCode supplies the suffix.
  ''' rstrMessage is trimmed, so it must not be Nothing.
  ''' </summary>
  Public Shared Function CIS185(ByVal rstrExit As String, ByVal rintRC As Integer, ByVal rstrMessage As String, ByVal rstrDiagnostics As String) As CimeraError
    ' A message that is empty or whitespace only is replaced with a fixed default. The check uses
    ' Trim, but a message that is kept is kept untrimmed.
    If rstrMessage.Trim = "" Then
      rstrMessage = "Non-zero return code returned by exit"
    End If
    ' The code is "CIS185" followed by the letter chosen for rintRC, so the letter always tracks
    ' the level passed through beside it.
    Return New CimeraError("CIS185" & CimeraError.GetErrorLetterCode(rintRC), rstrMessage, _
                           "From Exit: " & rstrExit & vbCrLf & _
                           "Exit Diagnostics: " & rstrDiagnostics, rintRC, 0)
  End Function

  ''' <summary>
  ''' The schema level read from the empty database is placed in the detail.
  ''' </summary>
  Public Shared Function CIS186(ByVal rstrDBID As String, ByVal rstrDBSchemaLevel As String) As CimeraError
    Return New CimeraError("CIS186E", "Database '" & rstrDBID & "' is empty", "DB Schema Level=" & rstrDBSchemaLevel, 8, 0)
  End Function

  ''' <summary>
  ''' Names only the database id, with no detail.
  ''' </summary>
  Public Shared Function CIS187(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS187E", "Database '" & rstrDBID & "' is corrupted", "", 8, 0)
  End Function

  ''' <summary>
  ''' The database id is listed first in the detail, then the exception's Message.
  ''' </summary>
  Public Shared Function CIS188(ByVal ex As FileInUseException, ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS188E", "Could not open Reporting log. File is already in use", "Database ID: " & rstrDBID & vbCrLf & ex.Message, 8, 0)
  End Function

  ''' <summary>
  ''' The same layout as CIS188, but for the indexing log.
  ''' </summary>
  Public Shared Function CIS189(ByVal ex As FileInUseException, ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS189E", "Could not open Indexing log. File is already in use", "Database ID: " & rstrDBID & vbCrLf & ex.Message, 8, 0)
  End Function

  ''' <summary>
  ''' The warning-level start-up outcome for the indexing side.
  ''' </summary>
  Public Shared Function CIS190() As CimeraError
    Return New CimeraError("CIS190W", "Indexing Server started successfully but there were problems with one or more databases", "", 4, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice for a clean start.
  ''' </summary>
  Public Shared Function CIS191() As CimeraError
    Return New CimeraError("CIS191I", "Indexing Server started successfully", "", 1, 0)
  End Function

  ''' <summary>
  ''' The level-20 failed start, with no cause attached.
  ''' </summary>
  Public Shared Function CIS192() As CimeraError
    Return New CimeraError("CIS192C", "Indexing Server failed to start", "", 20, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice for shutdown.
  ''' </summary>
  Public Shared Function CIS193() As CimeraError
    Return New CimeraError("CIS193I", "Indexing Server terminated", "", 1, 0)
  End Function

  ''' <summary>
  ''' The job name and object id are placed with String.Format. This is the level-1 companion of
  ''' CIS181.
  ''' </summary>
  Public Shared Function CIS194(ByVal rJob As ScheduledJob) As CimeraError
    Return New CimeraError("CIS194I", _
      String.Format("Job {0} ({1}) queued", rJob.Name, rJob.ObjectID), _
      "", 1, 0)
  End Function

  ''' <summary>
  ''' rErrorData is passed straight through as the detail, unchanged.
  ''' </summary>
  Public Shared Function CIS195(ByVal rErrorData As String) As CimeraError
    Return New CimeraError("CIS195S", "Reconciler internal processing error", _
      rErrorData, 12, 0)
  End Function

  ''' <summary>
  ''' The path parameter is named for the indexer log, and the detail refers the reader to the index
  ''' log file on the reporting server.
  ''' </summary>
  Public Shared Function CIS196(ByVal rstrDBID As String, ByVal rstrIndexerLogFilePath As String) As CimeraError
    Return New CimeraError("CIS196S", "Reporting Manager for database '" & rstrDBID & "' was not started", "See Index log file for details (on the Cimera Reporting Server)" & vbCrLf & rstrIndexerLogFilePath, 12, 0)
  End Function

  ''' <summary>
  ''' The indexing counterpart of CIS196, with the log path on its own line in the detail.
  ''' </summary>
  Public Shared Function CIS197(ByVal rstrDBID As String, ByVal rstrIndexerLogFilePath As String) As CimeraError
    Return New CimeraError("CIS197S", "Indexing Manager for database '" & rstrDBID & "' was not started", "See Index log file for details (on the Cimera Index Server)" & vbCrLf & rstrIndexerLogFilePath, 12, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice for starting the indexing manager.
  ''' </summary>
  Public Shared Function CIS198(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS198I", "Indexing Manager for database '" & rstrDBID & "' started successfully", "", 1, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice for stopping the indexing manager.
  ''' </summary>
  Public Shared Function CIS199(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS199I", "Indexing Manager for database '" & rstrDBID & "' stopped successfully", "", 1, 0)
  End Function

  ''' <summary>
  ''' The reporting-side stop notice, at level 1.
  ''' </summary>
  Public Shared Function CIS200(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS200I", "Reporting Manager for database '" & rstrDBID & "' stopped successfully", "", 1, 0)
  End Function

  ''' <summary>
  ''' The reporting-side start notice, at level 1.
  ''' </summary>
  Public Shared Function CIS201(ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS201I", "Reporting Manager for database '" & rstrDBID & "' started successfully", "", 1, 0)
  End Function

  ''' <summary>
  ''' Accepts only IO.IOException. Level 20.
  ''' </summary>
  Public Shared Function CIS202(ByVal rzEx As IO.IOException) As CimeraError
    Return New CimeraError("CIS202C", "Unable to open the Indexing files", "Exception: " & rzEx.ToString, 20, 0)
  End Function

  ''' <summary>
  ''' Rejects an empty index query before any parsing is tried.
  ''' </summary>
  Public Shared Function CIS203() As CimeraError
    Return New CimeraError("CIS203E", "Index Query string is empty", "", 8, 0)
  End Function

  ''' <summary>
  ''' The parser's own reason text is joined after the colon.
  ''' </summary>
  Public Shared Function CIS204(ByVal rstrReasonText As String) As CimeraError
    Return New CimeraError("CIS204E", "Index query could not be parsed: " & rstrReasonText, "", 8, 0)
  End Function

  ''' <summary>
  ''' Level 8. It reports that indexing was cut short by a stop request.
  ''' </summary>
  Public Shared Function CIS205() As CimeraError
    Return New CimeraError("CIS205E", "A request has been made to stop the Indexing Manager. Item indexing has been terminated.", "", 8, 0)
  End Function

  ''' <summary>
  ''' The exception Message is added to the short message, and the full ToString is added to the
  ''' detail after fixed text.
  ''' </summary>
  Public Shared Function CIS206(ByVal rzEx As Exception) As CimeraError
    Return New CimeraError("CIS206E", "System exception occurred whilst parsing query. This is most likely due to illegal formatting of the query string: " & rzEx.Message, _
      ". Apologies for this awful about-as-useful-as-Microsoft message!" & vbCrLf & _
      "Exception: " & rzEx.ToString, 8, 0)
  End Function

  ''' <summary>
  ''' Level 12, above the level 8 of CIS206. The full exception goes in the detail.
  ''' </summary>
  Public Shared Function CIS207(ByVal rzEx As Exception) As CimeraError
    Return New CimeraError("CIS207S", "Unhandled exception occurred whilst performing query. This may be due to the format of your query string. Try simplifying your query", _
                           "Exception: " & rzEx.ToString, 12, 0)
  End Function

  ''' <summary>
  ''' No count is given. It asks for narrower criteria.
  ''' </summary>
  Public Shared Function CIS208() As CimeraError
    Return New CimeraError("CIS208E", "Wildcard or range query has resulted in an excessive number of matches. Please narrow your criteria", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' Accepts an IO.IOException and carries it in the detail.
  ''' </summary>
  Public Shared Function CIS209(ByVal rzEx As IO.IOException) As CimeraError
    Return New CimeraError("CIS209S", "Unable to store text of file attachment. An I/O Exception occured", _
                           "Exception: " & rzEx.ToString, 12, 0)
  End Function

  ''' <summary>
  ''' The name and category are both quoted. The name's opening quote is joined on as a separate
  ''' string.
  ''' </summary>
  Public Shared Function CIS210(ByVal rstrName As String, ByVal rstrCategory As String) As CimeraError
    Return New CimeraError("CIS210E", "A published item with name " & "'" & rstrName & "' for shortcut category '" & rstrCategory & "' already exists", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' Rejects an object id that is already in use, naming it in quotes.
  ''' </summary>
  Public Shared Function CIS212(ByVal rstrObjectID As String) As CimeraError
    Return New CimeraError("CIS212E", "The specified Object Id '" & rstrObjectID & "' is already in-use. Specify a unique Object Id.", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' The count is converted with ToString, for example 12 gives "...as there are 12 items that are
  ''' owned by/assigned to it."
  ''' </summary>
  Public Shared Function CIS213(ByVal rstrGroupName As String, ByVal rintItemCount As Integer) As CimeraError
    Return New CimeraError("CIS213E", "Unable to either delete or disable workflow for Group '" & rstrGroupName & "' as there are " & rintItemCount.ToString & " items that are owned by/assigned to it.", _
                           "Run a query to find all Items owned by this Group or assigned to this Group & update them to use another Group.", 8, 0)
  End Function

  ''' <summary>
  ''' The object type, name and id are all strings supplied by the caller. The id goes to the
  ''' detail.
  ''' </summary>
  Public Shared Function CIS214(ByVal rstrCacheObjectType As String, ByVal rstrCacheObjectName As String, ByVal rstrCacheObjectId As String) As CimeraError
    Return New CimeraError("CIS214E", "Delete of " & rstrCacheObjectType & " '" & rstrCacheObjectName & "' failed. Not authorised to delete system objects.", _
                           "Id: " & rstrCacheObjectId, 8, 0)
  End Function

  ''' <summary>
  ''' Rejects a duplicate job name.
  ''' </summary>
  Public Shared Function CIS215(ByVal rstrName As String) As CimeraError
    Return New CimeraError("CIS215E", "A Job with name '" & rstrName & "' already exists", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' Takes no arguments; the job conflict counterpart of CIS164.
  ''' </summary>
  Public Shared Function CIS216() As CimeraError
    Return New CimeraError("CIS216E", "Job has been updated since the user started making changes", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' Level 20. The URI is echoed in quotes, and the text reports the index server stopping.
  ''' </summary>
  Public Shared Function CIS217(ByVal rstrUri As String) As CimeraError
    Return New CimeraError("CIS217C", "Unable to connect to Update Server at '" & rstrUri & "'. Index Server terminating", _
                           "", 20, 0)
  End Function

  ''' <summary>
  ''' Both item types are dereferenced for Name. The parent's name comes first and the inheriting
  ''' child's second.
  ''' </summary>
  Public Shared Function CIS218(ByVal rzParentType As ItemType, ByVal rzChildType As ItemType) As CimeraError
    Return New CimeraError("CIS218W", "Changing the Item Type '" & rzParentType.Name & "' caused one or more validation warning(s) in Item Type '" & rzChildType.Name & "' which inherits from it.", _
                           "", 4, 0)
  End Function

  ''' <summary>
  ''' The level-8 counterpart of CIS218, for errors rather than warnings.
  ''' </summary>
  Public Shared Function CIS219(ByVal rzParentType As ItemType, ByVal rzChildType As ItemType) As CimeraError
    Return New CimeraError("CIS219E", "Changing the Item Type '" & rzParentType.Name & "' caused one or more validation error(s) in Item Type '" & rzChildType.Name & "' which inherits from it.", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' Follows the layout of CIS214, but for update.
  ''' </summary>
  Public Shared Function CIS220(ByVal rstrCacheObjectType As String, ByVal rstrCacheObjectName As String, ByVal rstrCacheObjectId As String) As CimeraError
    Return New CimeraError("CIS220E", "Update of " & rstrCacheObjectType & " '" & rstrCacheObjectName & "' failed. Not authorised to update system objects.", _
                           "Id: " & rstrCacheObjectId, 8, 0)
  End Function

  ''' <summary>
  ''' The read counterpart of CIS209, also level 12.
  ''' </summary>
  Public Shared Function CIS221(ByVal rzEx As IO.IOException) As CimeraError
    Return New CimeraError("CIS221S", "Unable to read file attachment stored text. An I/O Exception occured", _
                           "Exception: " & rzEx.ToString, 12, 0)
  End Function

  ''' <summary>
  ''' The reason text is appended to the message. CIS204 is used for parse failures.
  ''' </summary>
  Public Shared Function CIS222(ByVal rstrReasonText As String) As CimeraError
    Return New CimeraError("CIS222E", "Invalid query format: " & rstrReasonText, "", 8, 0)
  End Function

  ''' <summary>
  ''' The reporting-side counterpart of CIS217, also level 20.
  ''' </summary>
  Public Shared Function CIS223(ByVal rstrUri As String) As CimeraError
    Return New CimeraError("CIS223C", "Unable to connect to Update Server at '" & rstrUri & "'. Reporting Server terminating", _
                           "", 20, 0)
  End Function

  ''' <summary>
  ''' The owner goes in the detail. The message says that only an administrator may act on another
  ''' user's private items.
  ''' </summary>
  Public Shared Function CIS224(ByVal rstrOwner As String) As CimeraError
    Return New CimeraError("CIS224E", "Only an administrator can manage private user queries/dashboards owned by another user", _
      "Query Owner: " & rstrOwner, 8, 0)
  End Function

  ''' <summary>
  ''' Names the owning group. No detail is attached.
  ''' </summary>
  Public Shared Function CIS225(ByVal rstrGroupName As String) As CimeraError
    Return New CimeraError("CIS225E", "You do not have access to manage user queries/dashboards owned by group '" & rstrGroupName & "'", _
                           "", 8, 0)
  End Function

  ''' <summary>
  ''' The message shows only the file name without its extension, for example data\doc42.txt gives
  ''' 'doc42', while the detail keeps the full path.
  ''' </summary>
  Public Shared Function CIS226(ByVal rstrFilepath As String) As CimeraError
    Return New CimeraError("CIS226E", "Could not find index text file '" & IO.Path.GetFileNameWithoutExtension(rstrFilepath) & "'", _
                           "Full path: " & rstrFilepath, 8, 0)
  End Function

  ''' <summary>
  ''' The user, group and role are dereferenced, so none may be Nothing. The count is shown twice in
  ''' the detail and once in the message. The specs are listed in the detail as indented lines.
  ''' </summary>
  Public Shared Function CIS227(ByVal rzUser As User, ByVal rzGroup As Group, ByVal rzRole As Role, ByVal rstrObjectSpecs As Strings, ByVal rintItemCount As Integer) As CimeraError
    Dim lstrSpecDetails As String = ""
    ' Each spec becomes a tab, the spec and a CRLF. For example, {"A1","B2"} gives tab A1 CRLF tab
    ' B2 CRLF, and an empty collection leaves the list empty.
    For Each lstrSpec As String In rstrObjectSpecs
      lstrSpecDetails &= vbTab & lstrSpec & vbCrLf
    Next
    Return New CimeraError("CIS227E", "Unable to delete Role '" & rzRole.Name & "' as there are " & rintItemCount.ToString & " items" & _
                           " that are assigned to '" & rzGroup.Name & "/" & _
                           rzUser.ToString & "' exclusively using that Role.", _
                           " User '" & rzUser.ToString & "' has a Role of '" & rzRole.Name & "' on Group '" & rzGroup.Name & "'." & vbCrLf & _
                           "There are " & rintItemCount & " item(s) assigned to '" & rzGroup.Name & "/" & _
                           rzUser.ToString & "'" & vbCrLf & vbCrLf & _
                           "Affected Items include: " & vbCrLf & _
                           lstrSpecDetails & vbCrLf & _
                           "The Role cannot be deleted until the " & rintItemCount & " Item(s) that use it are reassigned." & vbCrLf, _
                           8, 0)
  End Function

  ''' <summary>
  ''' The count comes from rzPublishableItems.Count and the listed keys from KeyList.ToString, so
  ''' the two texts describe the same collection.
  ''' </summary>
  Public Shared Function CIS229(ByVal rstrGroupName As String, ByVal rzPublishableItems As PublishableItemCollection) As CimeraError
    Return New CimeraError("CIS229E", "Unable to either delete or disable workflow for Group '" & rstrGroupName & "' as there are " & rzPublishableItems.Count & " Publishable Items that are owned by or refer to it.", _
                           "Publishable Items: " & rzPublishableItems.KeyList.ToString, 8, 0)
  End Function

  ''' <summary>
  ''' The object spec and object type of the item being copied are included through ToObjectSpec and
  ''' ObjType. rzCIObject must not be Nothing.
  ''' </summary>
  Public Shared Function CIS230(ByVal rzCIObject As CIObject) As CimeraError
    Return New CimeraError("CIS230E", "Error creating a new Item by copying an existing item", _
                           "Error creating a new Item by copying an existing item" & vbCrLf & _
                           "The Item being copied Object ID: " & rzCIObject.ObjectID & vbCrLf & _
                           "Object Spec: '" & rzCIObject.ToObjectSpec.ToString & "" & vbCrLf & _
                           "Is not a Stem or a Non Versionable Item. Its Object Type is :'" & rzCIObject.ObjType.ToString & "'.", 8, 0)
  End Function

  ''' <summary>
  ''' Uses the same steps as CIS047, so the bracketed id, variant and serial parts behave the same
  ''' way. Only the wording, the W suffix and level 4 differ.
  ''' </summary>
  Public Shared Function CIS231(ByVal rstrTypeName As String, ByVal rstrCIName As String, ByVal rstrVariant As String, ByVal rstrSerial As String, ByVal rstrCIID As String, ByVal rblnWithinOwningParent As Boolean) As CimeraError
    Dim lstrMessage As String = String.Format("Auto Generate Prefix failed to create an item of type '{0}' with name '{1}' because an Item of this Type already exists with this name", rstrTypeName, rstrCIName)
    ' Appended only when the clash is scoped to the owning parent, before the bracket opens.
    If rblnWithinOwningParent Then
      lstrMessage &= " within its owning parent"
    End If
    lstrMessage &= String.Format(" (Item ID={0}", rstrCIID)
    ' As in CIS047, an empty variant or serial is left out entirely.
    If rstrVariant <> "" Then
      lstrMessage &= String.Format(", Variant '{0}'", rstrVariant)
    End If
    If rstrSerial <> "" Then
      lstrMessage &= String.Format(", Serial '{0}'", rstrSerial)
    End If
    lstrMessage &= ")"
    Return New CimeraError("CIS231W", lstrMessage, "Try changing the Item's Name", 4, 0)
  End Function

  ''' <summary>
  ''' Level 8. The completed-with-errors outcome, to set against CIS154's success notice.
  ''' </summary>
  Public Shared Function CIS232(ByVal rzExtDataSrc As ExternalDataSource) As CimeraError
    Return New CimeraError("CIS232E", "Reconciliation of external data source '" & rzExtDataSrc.Name & "' (" & rzExtDataSrc.ObjectID & ") completed with errors.", _
    "", 8, 0)
  End Function

  ''' <summary>
  ''' The count comes from rstrToleratedItems.Count. The list in the detail comes from its
  ''' ToStringCRLFTAB, after a CRLF.
  ''' </summary>
  Public Shared Function CIS233(ByVal rstrToleratedItems As Strings) As CimeraError
    Return New CimeraError("CIS233I", "There were " & rstrToleratedItems.Count.ToString & " create/update errors that were tolerated because of the specified toleration level", _
                           "Items with create/update errors that were tolerated (i.e. the individual Item was rolled back but the overall process was not aborted): " & vbCrLf & rstrToleratedItems.ToStringCRLFTAB, _
                           1, 0)
  End Function

  ''' <summary>
  ''' Level 1. It reports how many records were skipped for a blank UID.
  ''' </summary>
  Public Shared Function CIS234(ByVal rintBlankUID As Integer) As CimeraError
    Return New CimeraError("CIS234I", "There were " & rintBlankUID.ToString & " records that had a blank UID - these were ignored.", _
                           "", 1, 0)
  End Function

  ''' <summary>
  ''' Level 1. It reports how many records had a duplicate UID.
  ''' </summary>
  Public Shared Function CIS235(ByVal rintDuplicateUID As Integer) As CimeraError
    Return New CimeraError("CIS235I", "There were " & rintDuplicateUID.ToString & " records that had a duplicate UID.", _
                           "", 1, 0)
  End Function

  ''' <summary>
  ''' The cache object supplies both its CacheType and its ObjectID to the message, and the allowed
  ''' prefix appears in the detail with the permitted character list.
  ''' </summary>
  Public Shared Function CIS236(ByVal rzCacheObject As CacheObject, ByVal rstrAllowedPrefix As String) As CimeraError
    Return New CimeraError("CIS236E", "Cannot create " & rzCacheObject.CacheType & ". ObjectId '" & rzCacheObject.ObjectID & "' has invalid format or contains invalid chatacters", _
                           "ObjectId must start with '" & rstrAllowedPrefix & "' and may only contain characters from the list: ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789$@_#-", _
                           8, 0)
  End Function

  ''' <summary>
  ''' A level-1 summary. The detail gives the rule that a matching UID with no changed fields needs
  ''' no update.
  ''' </summary>
  Public Shared Function CIS237(ByVal rintNoUpdateReqd As Integer) As CimeraError
    Return New CimeraError("CIS237I", "There were " & rintNoUpdateReqd.ToString & " records that matched", "No Update is required when the UID matches (i.e. the same item) and all other fields are unchanged", 1, 0)
  End Function

  ''' <summary>
  ''' The userid goes only in the detail. The message says only an administrator may update object
  ''' specs.
  ''' </summary>
  Public Shared Function CIS238(ByVal rstrUserID As String) As CimeraError
    Return New CimeraError("CIS238E", "Only an administrator can update Object Specs", _
                           "User " & rstrUserID & " is not an administrator and therefore cannot update an Item's Object Specs", 8, 0)
  End Function

  ''' <summary>
  ''' The create counterpart of CIS214 and CIS220.
  ''' </summary>
  Public Shared Function CIS239(ByVal rstrCacheObjectType As String, ByVal rstrCacheObjectName As String, ByVal rstrCacheObjectId As String) As CimeraError
    Return New CimeraError("CIS239E", "Create of " & rstrCacheObjectType & " '" & rstrCacheObjectName & "' failed. Not authorised to create system objects", _
                           "Id: " & rstrCacheObjectId, 8, 0)
  End Function

  ''' <summary>
  ''' A bare failure with no arguments.
  ''' </summary>
  Public Shared Function CIS240() As CimeraError
    Return New CimeraError("CIS240E", "Failed to refresh Object Specs", "", 8, 0)
  End Function

  ''' <summary>
  ''' The manager's status is shown in the detail through ToString.
  ''' </summary>
  Public Shared Function CIS241(ByVal rzServiceStatus As CimeraServiceStatus) As CimeraError
    Return New CimeraError("CIS241E", "Unable to send an email as the Messaging Manager is not running", _
                           "The Messaging Manager has either not been configured or has stopped. Please notify your Cimera Administrator." & vbCrLf & _
                           "Status of Messaging Manager : " & rzServiceStatus.ToString, _
                           8, 0)
  End Function

  ''' <summary>
  ''' A level-1 summary of records updated, with the update rule in the detail.
  ''' </summary>
  Public Shared Function CIS243(ByVal rintUpdated As Integer) As CimeraError
    Return New CimeraError("CIS243I", "There were " & rintUpdated.ToString & " records updated", "An Update is required when the UID matches (i.e. the same item) and at least one field has changed", 1, 0)
  End Function

  ''' <summary>
  ''' A level-1 summary of records created. The note in the detail explains when a new item is made.
  ''' </summary>
  Public Shared Function CIS244(ByVal rintCreated As Integer) As CimeraError
    Return New CimeraError("CIS244I", "There were " & rintCreated.ToString & " records created", "Note: a new Item is created when the UID of the external data source does not match the UID of any existing Item.", 1, 0)
  End Function

  ''' <summary>
  ''' Differs from CIS003 only in wording: the message allows that a security profile may hide the
  ''' object rather than it being missing.
  ''' </summary>
  Public Shared Function CIS245(ByVal rstrObjID As String, ByVal rzDbInfo As DbInfo) As CimeraError
    Return New CimeraError("CIS245E", "Requested object '" & rstrObjID & "' either not found in database '" & rzDbInfo.Name & "' or a security profile prohibits you from performing this action on it", _
      "", 8, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice with no arguments, stating that changes will be backed out.
  ''' </summary>
  Public Shared Function CIS248() As CimeraError
    Return New CimeraError("CIS248I", "Any changes made will be backed out.", "", 1, 0)
  End Function

  ''' <summary>
  ''' Rejects a link from an item to itself, quoting the item once.
  ''' </summary>
  Public Shared Function CIS257(ByVal rstrItem As String) As CimeraError
    Return New CimeraError("CIS257E", "'" & rstrItem & "' cannot have a relationship with itself", "", 8, 0)
  End Function

  ''' <summary>
  ''' The item type and valid link names are strings. The detail states both possible causes.
  ''' </summary>
  Public Shared Function CIS258(ByVal rstrItemType As String, ByVal rstrValidLink As String) As CimeraError
    Return New CimeraError("CIS258E", "Invalid InterType Item Type '" & rstrItemType & "'", "It is not valid to create an InterType relationship with an Item of Type '" & rstrItemType & "' using the InterType Valid Link '" & rstrValidLink & "', or the source and target Items are not of the same Item Type.", 8, 0)
  End Function

  ''' <summary>
  ''' Names the item type that is not valid as a source for the valid link, with both quoted.
  ''' </summary>
  Public Shared Function CIS259(ByVal rstrItemType As String, ByVal rstrValidLink As String) As CimeraError
    Return New CimeraError("CIS259E", "Invalid Source Item Type '" & rstrItemType & "'", "An Item of Type '" & rstrItemType & "' is not a valid source item (i.e. 'Part 1', the 'from' end when viewed in the 'forward' direction) for the Valid Link '" & rstrValidLink & "'.", 8, 0)
  End Function

  ''' <summary>
  ''' The detail stacks the key name, next number, progress text and exception, each separated by a
  ''' CRLF.
  ''' </summary>
  Public Shared Function CIS261(ByVal rEx As Exception, ByVal rstrNAKKeyName As String, ByVal rintNextAvailableNumber As Integer, ByVal rstrProgress As String) As CimeraError
    Return New CimeraError("CIS261E", "Error getting the next available key.", "There was an error getting the next available key from the NAK table" & vbCrLf & "NAK Key: " & rstrNAKKeyName & vbCrLf & "NAK Next Available Number: " & rintNextAvailableNumber.ToString & vbCrLf & "Progress: " & rstrProgress & vbCrLf & "Exception:" & vbCrLf & rEx.ToString & vbCrLf, 8, 0)
  End Function

  ''' <summary>
  ''' Level 20. The SQL that was run is included in the detail.
  ''' </summary>
  Public Shared Function CIS263(ByVal rzEx As Exception, ByVal rstrDBID As String, ByVal rstrSQL As String) As CimeraError
    Return New CimeraError("CIS263C", "Exception occurred getting Items and Links from ACT",
     "Database ID: " & rstrDBID & vbCrLf & "SQL:" & vbCrLf & rstrSQL & vbCrLf &
                           "Exception: " & rzEx.ToString, 20, 0)
  End Function

  ''' <summary>
  ''' Level 20. The detail holds the database id and the exception.
  ''' </summary>
  Public Shared Function CIS264(ByVal rzEx As Exception, ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS264C", "Unrecoverable Exception in IndexingManager:Run. The Index Manager will now stop",
     "Database ID: " & rstrDBID & vbCrLf &
      "Exception: " & rzEx.ToString, 20, 0)

  End Function

  ''' <summary>
  ''' The detail includes the connection string as well as the SQL and the exception.
  ''' </summary>
  Public Shared Function CIS265(ByVal rstrSql As String, ByVal rstrConnString As String, ByVal rzEx As Exception) As CimeraError
    Return New CimeraError("CIS265S", "Database call failed querying External Data Source", "Connection String: " & rstrConnString & vbCrLf & "Sql: '" & rstrSql & "'" & vbCrLf &
      "Exception: " & rzEx.ToString, 12, 0)
  End Function

  ''' <summary>
  ''' Takes no exception, so the detail holds only the database id and the quoted SQL.
  ''' </summary>
  Public Shared Function CIS266(ByVal rstrDBID As String, ByVal rstrSQL As String) As CimeraError
    Return New CimeraError("CIS266E", "Exception occurred getting deleted Items and Links.",
     "Database ID: " & rstrDBID & vbCrLf & "SQL: '" & rstrSQL & "'", 8, 0)
  End Function

  ''' <summary>
  ''' The reporting-side counterpart of CIS264, also level 20.
  ''' </summary>
  Public Shared Function CIS267(ByVal rzEx As Exception, ByVal rstrDBID As String) As CimeraError
    Return New CimeraError("CIS267C", "Unrecoverable Exception in ReportingManager:Run. The Reporting Manager will now stop",
     "Database ID: " & rstrDBID & vbCrLf &
      "Exception: " & rzEx.ToString, 20, 0)
  End Function

  ''' <summary>
  ''' The status string is quoted in the message.
  ''' </summary>
  Public Shared Function CIS268(ByVal rstrDBID As String, ByVal rstrCurrentStatus As String) As CimeraError
    Return New CimeraError("CIS268E", "Unable to use Cimera database " & rstrDBID & ", as it is not started. Current status is '" & rstrCurrentStatus & "'",
    "", 8, 0)
  End Function

  ''' <summary>
  ''' The key name is appended to the message, with no detail.
  ''' </summary>
  Public Shared Function CIS269(ByVal rstrNAKKeyName As String) As CimeraError
    Return New CimeraError("CIS269E", "Unable to get the next available key from NAK. Key Name: " & rstrNAKKeyName,
  "", 8, 0)
  End Function

  ''' <summary>
  ''' The directory goes in the detail, followed by a hint about the server utilities.
  ''' </summary>
  Public Shared Function CIS270(ByVal rstrPlugInDir As String) As CimeraError
    Return New CimeraError("CIS270E", "The plug-in directory specified in the DB Info does not exist",
  "Plug-in Directory does not exist: " & rstrPlugInDir & vbCrLf & "Use the Server Utilities to update the Cimera Database to specify a valid path", 8, 0)
  End Function

  ''' <summary>
  ''' Level 4, because a retry follows. The failure count and error details are passed in by the
  ''' caller.
  ''' </summary>
  Public Shared Function CIS271(ByVal rstrNAKKeyName As String, ByVal rintNextAvailableNumber As Integer, ByVal rintTimesFailed As Integer, ByVal rstrDetailsOfError As String) As CimeraError
    Return New CimeraError("CIS271W", "Error getting next key from NAK - trying again.",
  "NAK Key: " & rstrNAKKeyName & vbCrLf & "NAK Next Available Number: " & rintNextAvailableNumber.ToString & vbCrLf & "Times failed: " & rintTimesFailed.ToString & vbCrLf & vbCrLf & "Details of Error: " & vbCrLf & vbCrLf & rstrDetailsOfError & vbCrLf, 4, 0)
  End Function

  ''' <summary>
  ''' The wait seconds are placed in the closing detail line, for example 30 gives "Wait 30 seconds
  ''' and try again" between the underscore runs.
  ''' </summary>
  Public Shared Function CIS272(ByVal rstrDBID As String, ByVal rintTimesFailed As Integer, ByVal rintWaitSeconds As Integer, ByVal rstrDetailsOfError As String) As CimeraError
    Return New CimeraError("CIS272W", "Exception occurred updating the Index - trying again.",
  "Times failed: " & rintTimesFailed.ToString & vbCrLf & "Database ID: " & rstrDBID & vbCrLf & "Details of Error: " & vbCrLf & vbCrLf & rstrDetailsOfError & vbCrLf & "___________________Wait " & rintWaitSeconds & " seconds and try again____________________", 4, 0)
  End Function

  ''' <summary>
  ''' Raised when the indexing manager's status is anything other than 'Stopped'. The status is
  ''' shown in the detail.
  ''' </summary>
  Public Shared Function CIS274(ByVal rstrDBID As String, ByVal rstrCurrentStatus As String) As CimeraError
    Return New CimeraError("CIS274E", "Indexing Manager for database '" & rstrDBID & "' cannot be started as its current status is not 'Stopped'",
     "Current status of Indexing Manager: '" & rstrCurrentStatus & "'", 8, 0)
  End Function

  ''' <summary>
  ''' The reporting-side counterpart of CIS274.
  ''' </summary>
  Public Shared Function CIS275(ByVal rstrDBID As String, ByVal rstrCurrentStatus As String) As CimeraError
    Return New CimeraError("CIS275E", "Reporting Manager for database '" & rstrDBID & "' cannot be started as its current status is not 'Stopped'",
     "Current status of Reporting Manager: '" & rstrCurrentStatus & "'", 8, 0)
  End Function

  ''' <summary>
  ''' The valid link name appears before the two items, which is the reverse of the parameter order.
  ''' </summary>
  Public Shared Function CIS276(ByVal rstrSourceItem As String, ByVal rstrTargetItem As String, ByVal rstrValidLinkName As String) As CimeraError
    Return New CimeraError("CIS276E", "Unable to create a '" & rstrValidLinkName & "' relationship between '" & rstrSourceItem & "' and '" & rstrTargetItem & "'", "", 8, 0)
  End Function

  ''' <summary>
  ''' A bare failure with no arguments.
  ''' </summary>
  Public Shared Function CIS279() As CimeraError
    Return New CimeraError("CIS279E", "Schema load failed", "", 8, 0)
  End Function

  ''' <summary>
  ''' The userid is trimmed before it is shown, so rstrUserid must not be Nothing.
  ''' </summary>
  Public Shared Function CIS280(ByVal rstrUserid As String) As CimeraError
    Return New CimeraError("CIS280E", "Unable to authenticate Windows userid '" & rstrUserid.Trim & "'. Userid or password is invalid", "", 8, 0)
  End Function

  ''' <summary>
  ''' Takes a plain field name, unlike CIS023, which needs a FieldDef.
  ''' </summary>
  Public Shared Function CIS281(ByVal rstrFieldName As String, ByVal rstrValidationMsg As String) As CimeraError
    Return New CimeraError("CIS281E", "Field '" & rstrFieldName & "' failed validation: " & rstrValidationMsg, "", 8, 0)
  End Function

  ''' <summary>
  ''' Level 20. The exception and the SQL that was run are both in the detail.
  ''' </summary>
  Public Shared Function CIS282(ByVal rzEx As Exception, ByVal rstrSQL As String) As CimeraError
    Return New CimeraError("CIS282C", "Unhandled exception populating CILinkSets", "Exception: " & rzEx.ToString & vbCrLf & "Executed SQL:" & vbCrLf & rstrSQL, 20, 0)
  End Function

  ''' <summary>
  ''' Same layout as CIS282, with a blank line between the exception and the SQL.
  ''' </summary>
  Public Shared Function CIS283(ByVal rzEx As Exception, ByVal rstrSQL As String) As CimeraError
    Return New CimeraError("CIS283C", "Unhandled exception executing a Query", "Exception: " & rzEx.ToString & vbCrLf & vbCrLf & "SQL:" & vbCrLf & rstrSQL, 20, 0)
  End Function

  ''' <summary>
  ''' The count is converted with ToString and placed in the message.
  ''' </summary>
  Public Shared Function CIS284(ByVal rstrGroupName As String, ByVal rintItemCount As Integer) As CimeraError
    Return New CimeraError("CIS284E", "Unable to delete Group '" & rstrGroupName & "' as there are " & rintItemCount.ToString & " items with user defined fields that reference it.", _
                           "Either disable the Group or run a query to find all items that reference it & update them to use another Group.", 8, 0)
  End Function

  ''' <summary>
  ''' A fixed-text restriction with no arguments.
  ''' </summary>
  Public Shared Function CIS285() As CimeraError
    Return New CimeraError("CIS285E", "Can only export a schema or create a Table list from an OLEDB connected database", "", 8, 0)
  End Function

  ''' <summary>
  ''' The message carries the field type, column and table, placed in that order.
  ''' </summary>
  Public Shared Function CIS286(ByVal rstrFieldType As String, ByVal rstrTableName As String, ByVal rstrColName As String) As CimeraError
    Return New CimeraError("CIS286E", ("Error creating from Database. Unhandled field type '" & rstrFieldType & "' in column '" & rstrColName & "' in table '" & rstrTableName & "'"), "", 8, 0)
  End Function

  ''' <summary>
  ''' Level 12. The retry limit passed in is shown in parentheses.
  ''' </summary>
  Public Shared Function CIS287(ByVal rintMaxRetryCount As Integer) As CimeraError
    Return New CimeraError("CIS287S", ("Cimera Database or Reporting Database busy/locked/offline. Maximum number of retries (" & rintMaxRetryCount & ") exceeded. Reporting Manager will now terminate."), "", 12, 0)
  End Function

  ''' <summary>
  ''' Level 4. For example, 2 and 5 give "(retry number 2 of 5)". CIS287 follows once the limit is
  ''' passed.
  ''' </summary>
  Public Shared Function CIS288(ByVal rintConsecutiveDbFailures As Integer, ByVal rintMaxRetryCount As Integer) As CimeraError
    Return New CimeraError("CIS288W", ("Cimera Database or Reporting Database busy/locked/offline. Reporting Manager will retry (retry number " & rintConsecutiveDbFailures & " of " & rintMaxRetryCount & ")."), "", 4, 0)
  End Function

  ''' <summary>
  ''' Level 12, a final notice with no arguments.
  ''' </summary>
  Public Shared Function CIS289() As CimeraError
    Return New CimeraError("CIS289S", "Reporting Manager cannot continue and will terminate", "", 12, 0)
  End Function

  ''' <summary>
  ''' The version-creation counterpart of CIS018, with an "Item Type:" line in the detail.
  ''' </summary>
  Public Shared Function CIS290(ByVal rstrUserId As String, _
    ByVal rstrItemType As String, ByVal rstrAccessMsg As String, _
    ByVal rstrProfile As String) As CimeraError
    Return New CimeraError("CIS290E", _
                           "You do not have access to create Versions of this Item Type", _
                           "User: " & rstrUserId & vbCrLf & _
                           "Item Type: " & rstrItemType & vbCrLf & _
                           "Access details: " & vbCrLf & _
                           rstrAccessMsg & vbCrLf & _
                           "Profile: " & rstrProfile, 8, 0)
  End Function

  ''' <summary>
  ''' The valid link and source are both named in the message and again in the detail.
  ''' </summary>
  Public Shared Function CIS291(ByVal rstrUserId As String, _
    ByVal rstrSource As String, ByVal rstrValidLink As String, _
    ByVal rstrAccessMsg As String, _
    ByVal rstrProfile As String) As CimeraError

    Return New CimeraError("CIS291E", _
    "You do not have access to create, update or delete links of type '" & rstrValidLink & "' with the Source Item: '" & rstrSource & "'", _
    "User: " & rstrUserId & vbCrLf & "Source Item: " & rstrSource & vbCrLf & _
    "Valid Link: " & rstrValidLink & vbCrLf & _
    "Access details:" & vbCrLf & rstrAccessMsg & vbCrLf & _
    "Profile: " & rstrProfile, _
      8, 0)
  End Function

  ''' <summary>
  ''' Level 1, the recovery counterpart of CIS288.
  ''' </summary>
  Public Shared Function CIS292() As CimeraError
    Return New CimeraError("CIS292I", "Reporting Manager has reestablished communication with database server", "", 1, 0)
  End Function

  ''' <summary>
  ''' String.Format places the field name at {1} and the host at {2}, so arguments are passed in a
  ''' different order from the parameter list. Swapping them changes the wording.
  ''' </summary>
  Public Shared Function CIS293(ByVal rstrGroupName As String, ByVal rstrHostTypeOrLink As String, ByVal rstrFieldName As String) As CimeraError
    Return New CimeraError("CIS293E", String.Format("Unable to delete group '{0}' as it is used as a default value for field '{1}' defined on {2}", rstrGroupName, rstrFieldName, rstrHostTypeOrLink), "", 8, 0)
  End Function

  ''' <summary>
  ''' The requested access is joined after "access to ", so the caller should pass a verb such as
  ''' "create".
  ''' </summary>
  Public Shared Function CIS294(ByVal rstrUserId As String, ByVal rstrValidLink As String, ByVal rstrRequestedAccess As String, _
    ByVal rstrAccessMsg As String, _
    ByVal rstrProfile As String) As CimeraError

    Return New CimeraError("CIS294E", _
      "You do not have sufficient access to " & rstrRequestedAccess & " links with valid link '" & rstrValidLink & "'", _
      "User:   " & rstrUserId & vbCrLf & _
      "Access Requested:   " & rstrRequestedAccess & vbCrLf & _
      "Valid Link:   " & rstrValidLink & vbCrLf & _
      "Access details:" & vbCrLf & rstrAccessMsg & vbCrLf & _
      "Profile: " & rstrProfile, _
        8, 0)
  End Function

  ''' <summary>
  ''' Adds an "Access Granted" line next to the one for requested access. Labels are padded with
  ''' three spaces.
  ''' </summary>
  Public Shared Function CIS295(ByVal rstrUserId As String, ByVal rstrValidLinkID As String, ByVal rstrRequestedAccess As String, _
    ByVal rstrGrantedAccess As String, _
    ByVal rstrAccessMsg As String, _
    ByVal rstrProfile As String) As CimeraError

    Return New CimeraError("CIS295E", _
      "Unable to check the Security Access user has on a Valid Link", _
      "User:   " & rstrUserId & vbCrLf & _
      "Access Requested:   " & rstrRequestedAccess & vbCrLf & _
      "Access Granted:   " & rstrGrantedAccess & vbCrLf & _
      "Valid Link ID:   " & rstrValidLinkID & vbCrLf & _
      "Access details:" & vbCrLf & rstrAccessMsg & vbCrLf & _
      "Profile: " & rstrProfile, _
        8, 0)
  End Function

  ''' <summary>
  ''' rzUser is dereferenced for Userid and DisplayName, so it must not be Nothing.
  ''' </summary>
  Public Shared Function CIS296(ByVal rzUser As User) As CimeraError
    Return New CimeraError("CIS296E", "User '" & rzUser.Userid & "' (" & rzUser.DisplayName & ") is not authorised to logon to Cimera", "", 8, 0)
  End Function

  ''' <summary>
  ''' Same shape as CIS296, but for a user who is read-only.
  ''' </summary>
  Public Shared Function CIS297(ByVal rzUser As User) As CimeraError
    Return New CimeraError("CIS297E", "User '" & rzUser.Userid & "' (" & rzUser.DisplayName & ") is defined as a 'Read Only' user. Action not permitted", "", 8, 0)
  End Function

  ''' <summary>
  ''' The profile id is quoted in the detail, next to the rule about system profiles.
  ''' </summary>
  Public Shared Function CIS298(ByVal rstrProfileID As String) As CimeraError
    Return New CimeraError("CIS298E", "Profile Delete failed. Unable to delete system profiles.", _
       "The profile to be deleted '" & rstrProfileID & "' has character 5 = '$'. This is a System Object and cannot be deleted", _
                           8, 0)
  End Function

  ''' <summary>
  ''' Carries the full exception text in the detail.
  ''' </summary>
  Public Shared Function CIS302(ByVal rzEx As Exception) As CimeraError
    Return New CimeraError("CIS302E", "Exception getting a list of all tables in the database", "Exception: " & rzEx.ToString, 8, 0)
  End Function

  ''' <summary>
  ''' Level 4. The limit passed in is shown as the count returned.
  ''' </summary>
  Public Shared Function CIS303(ByVal rintMaxRowCount As Integer) As CimeraError
    Return New CimeraError("CIS303W", "Query has resulted in more than the maximum permitted number of items. Only the first " & rintMaxRowCount & " have been returned", "", 4, 0)
  End Function

  ''' <summary>
  ''' The enum status is shown through ToString.
  ''' </summary>
  Public Shared Function CIS304(ByVal reStatus As CimeraServiceStatus) As CimeraError
    Return New CimeraError("CIS304E", "Could not stop Scheduler as it is not started (status is '" & reStatus.ToString & "')", "", 8, 0)

  End Function

  ''' <summary>
  ''' The start counterpart of CIS304.
  ''' </summary>
  Public Shared Function CIS305(ByVal reStatus As CimeraServiceStatus) As CimeraError
    Return New CimeraError("CIS305E", "Could not start Scheduler as it is not stopped (status is '" & reStatus.ToString & "')", "", 8, 0)

  End Function

  ''' <summary>
  ''' Level 12. The current status is shown for diagnosis.
  ''' </summary>
  Public Shared Function CIS306(ByVal reStatus As CimeraServiceStatus) As CimeraError
    Return New CimeraError("CIS306S", "Scheduler did not start within reasonable time. Logs may contain further detail (status is '" & reStatus.ToString & "')", "", 12, 0)

  End Function

  ''' <summary>
  ''' A level-1 notice that the scheduler started.
  ''' </summary>
  Public Shared Function CIS307() As CimeraError
    Return New CimeraError("CIS307I", "Scheduler started successfully", "", 1, 0)
  End Function

  ''' <summary>
  ''' A level-1 notice that the scheduler stopped.
  ''' </summary>
  Public Shared Function CIS308() As CimeraError
    Return New CimeraError("CIS308I", "Scheduler stopped successfully", "", 1, 0)
  End Function

  ''' <summary>
  ''' The stop counterpart of CIS306, also level 12.
  ''' </summary>
  Public Shared Function CIS309(ByVal reStatus As CimeraServiceStatus) As CimeraError
    Return New CimeraError("CIS309S", "Scheduler did not stop within reasonable time. Logs may contain further detail (status is '" & reStatus.ToString & "')", "", 12, 0)
  End Function

  ''' <summary>
  ''' An administrator-only rule with no arguments.
  ''' </summary>
  Public Shared Function CIS310() As CimeraError
    Return New CimeraError("CIS310E", "Only an administrator may control the scheduler", "", 8, 0)
  End Function

  ''' <summary>
  ''' Accepts only ConditionalValueEvaluationException and carries it in the detail.
  ''' </summary>
  Public Shared Function CIS311(ByVal rzEx As ConditionalValueEvaluationException) As CimeraError
    Return New CimeraError("CIS311E", "Conditional Value processing failed, contact your Cimera administrator", "Exception: " & rzEx.ToString, 8, 0)
  End Function

  ''' <summary>
  ''' The field id and generated value are joined on one line in the detail.
  ''' </summary>
  Public Shared Function CIS312(ByVal rstrFieldID As String, ByVal rstrInvalidValue As String) As CimeraError
    Return New CimeraError("CIS312E", "Conditional Value processing failed due to an invalid value being generated, contact your Cimera administrator", "Field: " & rstrFieldID & " Value: " & rstrInvalidValue, 8, 0)
  End Function

  ''' <summary>
  ''' All three identities are placed on one comma-separated detail line.
  ''' </summary>
  Public Shared Function CIS313(ByVal rstrSessionID As String, ByVal rstrSessionUser As String, ByVal rstrWindowsUser As String) As CimeraError
    Return New CimeraError("CIS313E", "Invalid Windows credentials received. You should log out and back into Cimera again", _
      "Session ID: " & rstrSessionID & ", Session User: " & rstrSessionUser & ", Windows User: " & rstrWindowsUser, 8, 0)
  End Function

  ''' <summary>
  ''' Level 8. The full exception goes in the detail.
  ''' </summary>
  Public Shared Function CIS314(ByVal ex As System.Exception) As CimeraError
    Return New CimeraError("CIS314E", "Your Windows credentials have been rejected. Perhaps your Windows userid has been locked or your password has expired/changed? You should log out and back into Cimera again", _
                           "Exception: " & ex.ToString, 8, 0)
  End Function

  ''' <summary>
  ''' Level 12. The message warns that the outcome is unknown.
  ''' </summary>
  Public Shared Function CIS315(ByVal ex As System.Exception) As CimeraError
    Return New CimeraError("CIS315S", "A timeout occurred whilst waiting for a response from the Update Server. Your last action may have been successful but do not assume so.", _
                           "Exception: " & ex.ToString, 12, 0)
  End Function

  ''' <summary>
  ''' A fixed message with no arguments, raised for a query made only of unindexed words.
  ''' </summary>
  Public Shared Function CIS319() As CimeraError
    Return New CimeraError("CIS319E", "It appears your query only contains 'stop words' (such as the,in,of,a) which are not indexed. Please use more meaningful words", "", 8, 0)
  End Function

  ''' <summary>
  ''' The caller's title is added to the message. The diagnostics text and the exception follow in
  ''' the detail at level 8, so this is a lower level than CIS001.
  ''' </summary>
  Public Shared Function CIS999(ByVal rzEx As System.Exception, ByVal rstrDiagnosticTitle As String, ByVal rstrDiagnostics As String) As CimeraError
    Return New CimeraError("CIS999E", "Unhandled exception occurred: " & rstrDiagnosticTitle, _
                           "Diagnostic Information:" & vbCrLf & rstrDiagnostics & vbCrLf & _
                           "Exception: " & rzEx.ToString, 8, 0)
  End Function
End Class
