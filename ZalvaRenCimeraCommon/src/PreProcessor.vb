' Rewrites the square-bracket references inside rule expressions and object-spec templates.
' ReferenceResolver converts between a user-readable form, where fields, statuses, buckets, types,
' groups and users appear by name, and a system-readable form that carries ids. At run time the
' same bracketed tokens are replaced with quoted values for evaluation, raw values, or display
' text. Each shared function builds a short-lived resolver holding only the collections its path
' reads, then passes the whole string to Regex.Replace with a per-match evaluator that picks a
' case from a Select Case True chain. SerializableFileInfo is separate: it pairs a relative file
' path with a last-update time and round-trips them through a SerializedObject.
Imports System.Text.RegularExpressions

Public Class ReferenceResolver
    Inherits Object

    ''' <summary>
    ''' Id of the field a rule belongs to. [THIS] and [ISCHANGED] resolve against it, and an empty
    ''' value means the rule has no current field.
    ''' </summary>
    Private mFieldId As String
    ''' <summary>
    ''' Supplies names and display text for statuses, buckets, types, groups, users and links. Only
    ''' the conversion and display paths read it.
    ''' </summary>
    Private mCache As CacheBase
    ''' <summary>
    ''' Field definitions keyed by id. When this is Nothing, field references are not resolved in
    ''' the evaluation and display paths.
    ''' </summary>
    Private mFieldDefs As FieldDefCollection
    ''' <summary>
    ''' Optional per-form formatting. When a field has an item here, its value is formatted through
    ''' that item instead of being returned raw.
    ''' </summary>
    Private mDisplayItems As FormDisplayItemCollection
    ''' <summary>
    ''' Current values keyed by field id. The constructor makes this non-Nothing, so lookups call
    ''' Exists without a null check.
    ''' </summary>
    Private mFieldValues As FieldDataCollection
    Private mWorkingCalendar As WorkingCalendar
    ''' <summary>
    ''' Built from the working calendar in the constructor and used for every date or date-time
    ''' symbolic.
    ''' </summary>
    Private mDateTimeResolver As DateTimeReferenceResolver
    ''' <summary>
    ''' Gates [ISCHANGED] and the O:/N: prefixes. When False, those references raise exceptions
    ''' instead of resolving.
    ''' </summary>
    Private mAllowChangedFields As Boolean
    ''' <summary>
    ''' Read only by the USER, USERID, USERNAME and USEREMAIL cases of the evaluation and raw-value
    ''' paths.
    ''' </summary>
    Private mUser As User
    ''' <summary>
    ''' Upper-cased bracketed keywords, brackets included, that ConvertToSystemReadable passes
    ''' through untouched. The constructor makes this non-Nothing.
    ''' </summary>
    Private mKeywordsToIgnore As KeyList

    '==========================================================================================
    '================================= Shared Functions =======================================
    '==========================================================================================

    Public Shared Function ConvertToUserReadable(ByVal rExpression As String,
                                                 ByVal rFieldDefs As FieldDefCollection,
                                                 ByVal rCache As CacheBase) As String
        'dummy reference resolver will just be used to call the instance method ConvertToUserReadable
        Dim lReferenceResolver As _
        New ReferenceResolver(rFieldDefs, rCache, "", Nothing, Nothing, Nothing, Nothing, False, Nothing)
        ' The throwaway resolver carries only field definitions and the cache, which is all the
        ' id-to-name path reads.
        Return lReferenceResolver.ConvertToUserReadable(rExpression)
    End Function

    Public Shared Function ConvertToSystemReadable(ByVal rExpression As String,
                                                   ByVal rFieldDefs As FieldDefCollection,
                                                   ByVal rFieldId As String,
                                                   ByVal rAllowChangedFields As Boolean,
                                                   ByVal rKeywordsToIgnore As KeyList, _
                                                   ByVal rCache As CacheBase) As String
        ' A fresh calendar is created because date symbolics are test-resolved during conversion,
        ' so malformed ones are rejected early.
        Dim lWorkingCalendar As WorkingCalendar = New WorkingCalendar()
        Dim lReferenceResolver As _
        New ReferenceResolver(rFieldDefs, rCache, rFieldId, Nothing, Nothing, lWorkingCalendar, Nothing, rAllowChangedFields, rKeywordsToIgnore)
        ' Raises InvalidReferenceException on the first name it cannot map, so a partly converted
        ' string is never returned.
        Return lReferenceResolver.ConvertToSystemReadable(rExpression)
    End Function

    ' used for un-encrypted rules
    Public Shared Function ResolveForEvaluation(ByVal rExpression As String,
                                                ByVal rFieldDefs As FieldDefCollection,
                                                ByVal rFieldId As String,
                                                ByVal rAllowChangedFields As Boolean,
                                                ByVal rWorkingCalendar As WorkingCalendar,
                                                ByVal rUser As User,
                                                ByVal rFieldValues As FieldDataCollection) As String
        ' A missing value set becomes empty, so every field reference takes the no-stored-value
        ' branch instead of failing on Nothing.
        If rFieldValues Is Nothing Then rFieldValues = New FieldDataCollection()
        Dim lReferenceResolver As _
        New ReferenceResolver(rFieldDefs, Nothing, rFieldId, Nothing, rFieldValues, rWorkingCalendar, rUser, rAllowChangedFields, Nothing)
        ' No cache is passed here. Evaluation reads only field definitions, field values, the user
        ' and the calendar.
        Return lReferenceResolver.ResolveRefsForEvaluation(rExpression)
    End Function

    ' used for un-encrypted rules
    Public Shared Function ResolveRawValues(ByVal rExpression As String,
                                            ByVal rFieldDefs As FieldDefCollection,
                                            ByVal rFieldId As String,
                                            ByVal rAllowChangedFields As Boolean,
                                            ByVal rWorkingCalendar As WorkingCalendar,
                                            ByVal rUser As User,
                                            ByVal rFieldValues As FieldDataCollection) As String
        If rFieldValues Is Nothing Then rFieldValues = New FieldDataCollection()
        Dim lReferenceResolver As _
        New ReferenceResolver(rFieldDefs, Nothing, rFieldId, Nothing, rFieldValues, rWorkingCalendar, rUser, rAllowChangedFields, Nothing)
        ' Takes the same inputs as ResolveForEvaluation, but the substitutions are unquoted raw
        ' values.
        Return lReferenceResolver.ResolveRefsRawValues(rExpression)
    End Function

    Public Shared Function ResolveFieldsForDisplay( _
    ByVal rExpression As String, _
    ByVal rFieldId As String, _
    ByVal rFieldDefs As FieldDefCollection, _
          ByVal rDisplayItems As FormDisplayItemCollection, _
          ByVal rAllowChangedFields As Boolean, _
    ByVal rFieldValues As FieldDataCollection, _
    ByVal rCache As CacheBase) As String

        ' Display resolution needs the cache for lookup-type fields and the display items for
        ' formatting. No calendar or user is passed, so only FLD: references (optionally with O:
        ' or N:) and [THIS] are replaced.
        If rFieldValues Is Nothing Then rFieldValues = New FieldDataCollection()
        Dim lReferenceResolver As _
        New ReferenceResolver(rFieldDefs, rCache, rFieldId, rDisplayItems, rFieldValues, Nothing, Nothing, rAllowChangedFields, Nothing)
        Return lReferenceResolver.ResolveFieldRefs(rExpression)
    End Function

    Public Shared Function ResolveObjectSpecForStoring( _
    ByVal rObjectSpecTemplate As String, _
    ByVal rFieldDefs As FieldDefCollection, _
    ByVal rFieldValues As FieldDataCollection, _
    ByVal rDisplayItems As FormDisplayItemCollection) As String

        ' Storing an object spec reads only field definitions, values and display items. The field
        ' id is empty because a template has no current field.
        Dim lReferenceResolver As _
        New ReferenceResolver(rFieldDefs, Nothing, "", rDisplayItems, rFieldValues, Nothing, Nothing, False, Nothing)
        Return lReferenceResolver.ResolveObjectSpecFieldRefs(rObjectSpecTemplate)
    End Function

    Public Shared Function ResolveObjectSpecForDisplay(ByVal rObjectSpec As String, ByVal rCache As CacheBase) As String
        ' Field definitions are Nothing here, because turning cached object references into
        ' display text needs only the cache.
        Dim lReferenceResolver As _
            New ReferenceResolver(Nothing, rCache, "", Nothing, Nothing, Nothing, Nothing, False, Nothing)
        Return lReferenceResolver.ConvertObjectSpecForDisplay(rObjectSpec)
    End Function

    '==========================================================================================
    '================================= instance methods =======================================
    '==========================================================================================

    Public Sub New(ByVal rFieldDefs As FieldDefCollection,
                   Optional ByVal rCache As CacheBase = Nothing,
                   Optional ByVal rFieldId As String = "",
                   Optional ByVal rDisplayItems As FormDisplayItemCollection = Nothing,
                   Optional ByVal rFieldValues As FieldDataCollection = Nothing,
                   Optional ByVal rWorkingCalendar As WorkingCalendar = Nothing,
                   Optional ByVal rUser As User = Nothing,
                   Optional ByVal rAllowChangedFields As Boolean = False,
                   Optional ByVal rKeywordsToIgnore As KeyList = Nothing)
        MyBase.New()

        mFieldDefs = rFieldDefs
        mCache = rCache
        mFieldId = rFieldId
        mDisplayItems = rDisplayItems
        mFieldValues = rFieldValues
        ' Nulls are replaced with empty collections so every later Exists or Contains call can run
        ' unguarded.
        If mFieldValues Is Nothing Then mFieldValues = New FieldDataCollection()
        mKeywordsToIgnore = rKeywordsToIgnore
        If mKeywordsToIgnore Is Nothing Then mKeywordsToIgnore = New KeyList()
        mWorkingCalendar = rWorkingCalendar
        mUser = rUser
        ' The date-time resolver is built once from whatever calendar was supplied, which may be
        ' Nothing.
        mDateTimeResolver = New DateTimeReferenceResolver(mWorkingCalendar)
        mAllowChangedFields = rAllowChangedFields
    End Sub

    Public Property FieldId() As String
        Get
            Return mFieldId
        End Get
        Set(ByVal rstrFieldId As String)
            ' Changing the id lets one instance resolve expressions for another field. It changes
            ' what [THIS] and [ISCHANGED] refer to.
            mFieldId = rstrFieldId
        End Set
    End Property

    '==========================================================================================
    '============================== Resolve references for evaluation =========================
    '==========================================================================================

    Private Function ResolveRefsForEvaluation(ByVal rstrExpression As String) As String
        ' Matches any bracketed token that contains no nested brackets. In "[FLD:A] > [DATE]" the
        ' evaluator runs once per token, left to right, and the text outside brackets is copied
        ' unchanged.
        Const LOOKING_FOR_ANY_REFERENCE As String = "\[[^\[\]]+\]"

        Return Regex.Replace(rstrExpression, LOOKING_FOR_ANY_REFERENCE, AddressOf ResolveRefForEvaluation)
    End Function

    Private Function ResolveRefForEvaluation(ByVal match As Match) As String
        'match.value will be [] delimited as follows:
        '[ISCHANGED]
        '[ME] = this entry

        '[DATETIME] 
        '[DATE]
        '[CREATEDDATETIME]
        '[CREATEDDATE]
        '[the start that of the hour following the current time] pseudo field='$SYS$STARTNEXTHOUR' (pattern: [STARTNEXT<time unit>]
        '[the start of the <time unit> containing the current time] pseudo field='$SYS$START<time unit>' (pattern: [START<time unit>]
        'Time units: MINUTE, HOUR, DAY, WORKDAY, WEEK, WORKWEEK(Mon-Fri), MONTH, QUARTER, YEAR, FISCALYEAR, DAYOFYEAR
        '[specified relative to the start of the <time unit> containing the current time] pseudo field=
        '     '$SYS+Relative$'+[START<time unit>]+<the number of time units>  (pattern: [<+ or -><number>+-START<time unit>])

        '[specified relative to a running time unit] pseudo field=
        '     '$SYS+Relative$'+[NOW]+<the number of time units>  (pattern: [<+ or -><number>+-NOW<time unit>]

        '[FIELDNAME] or [FLD:<field-id>] or [O:FLD:<field-id>] or [N:FLD:<field-id>]
        'Note: 'O:FLD' and 'N:FLD' are no longer used.

        '[USER] = pseudo field = current user id
        '[USERID] = pseudo field = current user sign-on
        '[USERNAME] = pseudo field = current user name
        '[USEREMAIL] = pseudo field = current user email

        Dim lstrKeyToResolve As String = match.Value.Trim(New Char() {"["c, "]"c, " "c}).ToUpper 'trim the square braces and spaces and convert to upper case for comparisons

        ' Select Case True takes the first case that holds, so order settles conflicts: keyword
        ' tests run before the date checks, and the date checks before field references. A key
        ' that no case claims is left in the expression exactly as written.
        Select Case True
            Case lstrKeyToResolve = "ISCHANGED"
                If Not mAllowChangedFields Then
                    Throw New InvalidFieldReferenceException("The symbolic 'ISCHANGED' is not available in this rule")
                End If
                ' A field with no stored value counts as unchanged and yields the quoted literal
                ' 'FALSE'. Otherwise the stored value supplies the changed flag's text.
                If Not mFieldValues.Exists(mFieldId) Then
                    Return "'FALSE'"
                Else
                    Return mFieldValues.Item(mFieldId).IsChangedStringQuotes
                End If
            Case lstrKeyToResolve = "ME"
                Throw New InvalidFieldReferenceException("The symbolic 'ME', used to represent the current field, has been replaced with 'THIS'. Please amend the rule")
            ' Guarded on a non-empty field id. With no current field, [THIS] moves on to the later
            ' cases.
            Case lstrKeyToResolve = "THIS" AndAlso mFieldId <> ""
                If mFieldValues.Exists(mFieldId) Then
                    Return mFieldValues.Item(mFieldId).ValueFormattedForExpressions
                Else
                    ' A field absent from the value set is formatted as an empty value for its id,
                    ' so the expression still has an operand there.
                    Return FieldData.ValueFormattedforExpressions("", mFieldId)
                End If
            Case lstrKeyToResolve = "USER"
                ' User details are wrapped in single quotes for the expression. These cases need a
                ' user to have been supplied.
                Return String.Format("'{0}'", mUser.ObjectID)
            Case lstrKeyToResolve = "USERID"
                Return String.Format("'{0}'", mUser.Userid)
            Case lstrKeyToResolve = "USERNAME"
                Return String.Format("'{0}'", mUser.FullName)
            Case lstrKeyToResolve = "USEREMAIL"
                Return String.Format("'{0}'", mUser.EmailAddress)
            Case DateTimeReferenceResolver.IsADateTimeSymbolicReference(lstrKeyToResolve)
                Dim lzDateTime As System.DateTime = mDateTimeResolver.ResolveSpecialDateTimeField(lstrKeyToResolve)
                ' Date-time symbolics are shifted to UTC and written as yyyy-MM-dd HH:mm:ss. This
                ' fixed-width layout orders correctly when compared as text.
                lzDateTime = lzDateTime.ToUniversalTime()
                Return "'" & lzDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "'"
            Case DateTimeReferenceResolver.IsADateSymbolicReference(lstrKeyToResolve)
                ' Date-only symbolics skip the UTC shift, so a midnight boundary stays on its own
                ' day. Because the date-time test runs first, a key that both tests accept gets
                ' the UTC form.
                Dim lzDateTime As System.DateTime = mDateTimeResolver.ResolveSpecialDateTimeField(lstrKeyToResolve) 'assume dates don't need to be converted to UTC
                'test for '$RUNTIME$' at the back end for both date and date time values
                Return "'" & lzDateTime.ToString("yyyy-MM-dd HH:mm:ss") & "'"
            ' Only ids with an FLD: prefix, optionally behind O: or N:, reach this case, and only
            ' when definitions were supplied. Without definitions, field ids stay in the
            ' expression unresolved.
            Case mFieldDefs IsNot Nothing AndAlso (lstrKeyToResolve.StartsWith("FLD:") OrElse lstrKeyToResolve.StartsWith("O:FLD:") OrElse
                                            lstrKeyToResolve.StartsWith("N:FLD:"))
                Dim lValueRequired As FieldData.ValueRequired = FieldData.ValueRequired.Default
                ' The O: or N: prefix picks which stored value to use and is then stripped. For
                ' example, "O:FLD:ABC" becomes "FLD:ABC" with Original selected, so the remaining
                ' id matches the definition keys.
                If lstrKeyToResolve.StartsWith("O:") Then
                    If Not mAllowChangedFields Then
                        Throw New InvalidFieldReferenceException("Use of 'O:' to denote old or existing field value is not available in this rule")
                    End If
                    lValueRequired = FieldData.ValueRequired.Original
                    lstrKeyToResolve = lstrKeyToResolve.Substring(2)
                ElseIf lstrKeyToResolve.StartsWith("N:") Then
                    If Not mAllowChangedFields Then
                        Throw New InvalidFieldReferenceException("Use of 'N:' to denote new field value is not available in this rule")
                    End If
                    lValueRequired = FieldData.ValueRequired.New
                    lstrKeyToResolve = lstrKeyToResolve.Substring(2)
                End If
                ' The check uses the upper-cased key, so definitions are looked up by upper-case
                ' id. An unknown id raises, quoting the reference as it appeared.
                If Not mFieldDefs.Exists(lstrKeyToResolve) Then
                    Throw New InvalidFieldReferenceException(String.Format("Field '{0}' does not exist", match.Value))
                End If
                ' A defined field with no stored value formats as empty instead of failing.
                If mFieldValues.Exists(lstrKeyToResolve) Then
                    Return mFieldValues.Item(lstrKeyToResolve).ValueFormattedForExpressions(lValueRequired)
                Else
                    Return FieldData.ValueFormattedforExpressions("", lstrKeyToResolve)
                End If
            Case Else
                Return match.Value 'if we get this far, then no changes
        End Select
    End Function

    '==========================================================================================
    '========================= Resolve references to raw values ===============================
    '==========================================================================================
    ' returns the raw value (no processing via formatter. Primarily used for security rules)
    Private Function ResolveRefsRawValues(ByVal rstrExpression As String) As String
        ' Uses the same token pattern as the evaluation path; only the per-match replacement
        ' differs.
        Const LOOKING_FOR_ANY_REFERENCE As String = "\[[^\[\]]+\]"

        Return Regex.Replace(rstrExpression, LOOKING_FOR_ANY_REFERENCE, AddressOf ResolveRefRawValue)
    End Function

    Private Function ResolveRefRawValue(ByVal match As Match) As String
        'match.value will be [] delimited as follows:
        '[ISCHANGED]
        '[ME] = this entry

        '[DATETIME] 
        '[DATE]
        '[CREATEDDATETIME]
        '[CREATEDDATE]
        '[the start that of the hour following the current time] pseudo field='$SYS$STARTNEXTHOUR' (pattern: [STARTNEXT<time unit>]
        '[the start of the <time unit> containing the current time] pseudo field='$SYS$START<time unit>' (pattern: [START<time unit>]
        'Time units: MINUTE, HOUR, DAY, WORKDAY, WEEK, WORKWEEK(Mon-Fri), MONTH, QUARTER, YEAR, FISCALYEAR, DAYOFYEAR
        '[specified relative to the start of the <time unit> containing the current time] pseudo field=
        '     '$SYS+Relative$'+[START<time unit>]+<the number of time units>  (pattern: [<+ or -><number>+-START<time unit>])

        '[specified relative to a running time unit] pseudo field=
        '     '$SYS+Relative$'+[NOW]+<the number of time units>  (pattern: [<+ or -><number>+-NOW<time unit>]

        '[FIELDNAME] or [FLD:<field-id>] or [O:FLD:<field-id>] or [N:FLD:<field-id>]
        'Note: 'O:FLD' and 'N:FLD' are no longer used.

        '[USER] = pseudo field = current user id
        '[USERID] = pseudo field = current user sign-on
        '[USERNAME] = pseudo field = current user name
        '[USEREMAIL] = pseudo field = current user email

        Dim lstrKeyToResolve As String = match.Value.Trim(New Char() {"["c, "]"c, " "c}).ToUpper 'trim the square braces and spaces and convert to upper case for comparisons

        Select Case True
            Case lstrKeyToResolve = "ISCHANGED"
                If Not mAllowChangedFields Then
                    Throw New InvalidFieldReferenceException("The symbolic 'ISCHANGED' is not available in this rule")
                End If
                ' Raw results carry no quotes. An absent field gives FALSE; otherwise the result
                ' is the changed flag's ToString form.
                If Not mFieldValues.Exists(mFieldId) Then
                    Return "FALSE"
                Else
                    Return mFieldValues.Item(mFieldId).IsChanged.ToString
                End If
            Case lstrKeyToResolve = "ME"
                Throw New InvalidFieldReferenceException("The symbolic 'ME', used to represent the current field, has been replaced with 'THIS'. Please amend the rule")
            Case lstrKeyToResolve = "THIS" AndAlso mFieldId <> ""
                If mFieldValues.Exists(mFieldId) Then
                    ' [THIS] yields the stored value without formatting, or an empty string when
                    ' the field has no value.
                    Return mFieldValues.Item(mFieldId).Value
                Else
                    Return ""
                End If
            Case lstrKeyToResolve = "USER"
                ' User details are returned bare, without the quoting the evaluation path adds.
                Return mUser.ObjectID
            Case lstrKeyToResolve = "USERID"
                Return mUser.Userid
            Case lstrKeyToResolve = "USERNAME"
                Return mUser.FullName
            Case lstrKeyToResolve = "USEREMAIL"
                Return mUser.EmailAddress
            Case DateTimeReferenceResolver.IsADateTimeSymbolicReference(lstrKeyToResolve)
                Dim lzDateTime As System.DateTime = mDateTimeResolver.ResolveSpecialDateTimeField(lstrKeyToResolve)
                ' Same UTC conversion and layout as the evaluation path, without the surrounding
                ' quotes.
                lzDateTime = lzDateTime.ToUniversalTime()
                Return lzDateTime.ToString("yyyy-MM-dd HH:mm:ss")
            Case DateTimeReferenceResolver.IsADateSymbolicReference(lstrKeyToResolve)
                Dim lzDateTime As System.DateTime = mDateTimeResolver.ResolveSpecialDateTimeField(lstrKeyToResolve) 'assume dates don't need to be converted to UTC
                'test for '$RUNTIME$' at the back end for both date and date time values
                Return lzDateTime.ToString("yyyy-MM-dd HH:mm:ss")
            ' Mirrors the evaluation field branch. The differences are the unquoted empty result
            ' for a missing value and the use of GetValue instead of expression formatting.
            Case mFieldDefs IsNot Nothing AndAlso (lstrKeyToResolve.StartsWith("FLD:") OrElse lstrKeyToResolve.StartsWith("O:FLD:") OrElse
                                            lstrKeyToResolve.StartsWith("N:FLD:"))
                Dim lValueRequired As FieldData.ValueRequired = FieldData.ValueRequired.Default
                If lstrKeyToResolve.StartsWith("O:") Then
                    If Not mAllowChangedFields Then
                        Throw New InvalidFieldReferenceException("Use of 'O:' to denote old or existing field value is not available in this rule")
                    End If
                    lValueRequired = FieldData.ValueRequired.Original
                    lstrKeyToResolve = lstrKeyToResolve.Substring(2)
                ElseIf lstrKeyToResolve.StartsWith("N:") Then
                    If Not mAllowChangedFields Then
                        Throw New InvalidFieldReferenceException("Use of 'N:' to denote new field value is not available in this rule")
                    End If
                    lValueRequired = FieldData.ValueRequired.New
                    lstrKeyToResolve = lstrKeyToResolve.Substring(2)
                End If
                If Not mFieldDefs.Exists(lstrKeyToResolve) Then
                    Throw New InvalidFieldReferenceException(String.Format("Field '{0}' does not exist", match.Value))
                End If
                If Not mFieldValues.Exists(lstrKeyToResolve) Then
                    Return "" 'an empty item e.g. the user's first name is empty
                Else
                    ' GetValue receives Default, Original or New, as chosen by the prefix handling
                    ' above.
                    Return mFieldValues.Item(lstrKeyToResolve).GetValue(lValueRequired)
                End If
            Case Else
                Return match.Value 'if we get this far, then no changes
        End Select
    End Function

    '==========================================================================================
    '============================== Resolve references for display ============================
    '==========================================================================================

    Private Function ResolveFieldRefs(ByVal rstrExpression As String) As String
        Const LOOKING_FOR_FIELD_REF As String = "\[[^\[\]]+\]"

        ' Any bracketed token goes to ResolveFieldRef. Tokens that are not field references come
        ' back unchanged.
        Return Regex.Replace(rstrExpression, LOOKING_FOR_FIELD_REF, AddressOf ResolveFieldRef)
    End Function

    Private Function ResolveFieldRef(ByVal match As Match) As String
        ' The trimmed text keeps its original case, but only the upper-cased copy is used for
        ' prefix tests and lookups.
        Dim lstrKeyToResolve As String = match.Value.Trim(New Char() {"["c, "]"c, " "c})
        Dim lstrKeyToResolveIgnoringCase As String = lstrKeyToResolve.ToUpper()
        ' [THIS] becomes the current field id, so it resolves like an explicit FLD: reference.
        ' With an empty id, the empty key matches no prefix and the token is returned as written.
        If lstrKeyToResolveIgnoringCase = "THIS" Then lstrKeyToResolveIgnoringCase = mFieldId
        ' Without field definitions, nothing is resolved and every token comes back unchanged.
        If mFieldDefs IsNot Nothing Then
            If lstrKeyToResolveIgnoringCase.StartsWith("FLD:") OrElse lstrKeyToResolveIgnoringCase.StartsWith("O:FLD:") OrElse lstrKeyToResolveIgnoringCase.StartsWith("N:FLD:") Then
                Dim lstrValue As String = ""
                ' O: reads the original value. N: reads the current value only when the field is
                ' flagged as changed, and is empty otherwise. An unprefixed id reads the current
                ' value, and a missing value leaves the result empty.
                If lstrKeyToResolveIgnoringCase.StartsWith("O:") Then
                    If Not mAllowChangedFields Then
                        Throw New InvalidFieldReferenceException("Use of 'O:' to denote old or existing field value is not available in this rule")
                    End If
                    lstrKeyToResolveIgnoringCase = lstrKeyToResolveIgnoringCase.Substring(2)
                    If mFieldValues.Exists(lstrKeyToResolveIgnoringCase) Then
                        lstrValue = mFieldValues(lstrKeyToResolveIgnoringCase).OriginalValue
                    End If
                ElseIf lstrKeyToResolveIgnoringCase.StartsWith("N:") Then
                    If Not mAllowChangedFields Then
                        Throw New InvalidFieldReferenceException("Use of 'N:' to denote new field value is not available in this rule")
                    End If
                    lstrKeyToResolveIgnoringCase = lstrKeyToResolveIgnoringCase.Substring(2)
                    If mFieldValues.Exists(lstrKeyToResolveIgnoringCase) AndAlso mFieldValues(lstrKeyToResolveIgnoringCase).IsChanged Then
                        lstrValue = mFieldValues(lstrKeyToResolveIgnoringCase).Value
                    End If
                ElseIf mFieldValues.Exists(lstrKeyToResolveIgnoringCase) Then
                    lstrValue = mFieldValues(lstrKeyToResolveIgnoringCase).Value
                End If
                ' An id without a definition is not replaced; the token reaches the final return
                ' unchanged.
                If mFieldDefs.Exists(lstrKeyToResolveIgnoringCase) Then
                    Dim lFieldDef As FieldDef = mFieldDefs(lstrKeyToResolveIgnoringCase)
                    Select Case lFieldDef.Type
                        ' These types store a cache object id, so the cache's ToString turns the
                        ' stored id into its name.
                        Case FieldDef.FieldType.CIBucket, FieldDef.FieldType.Group, FieldDef.FieldType.CIStatus, FieldDef.FieldType.User,
                             FieldDef.FieldType.CIType, FieldDef.FieldType.ParentChild, FieldDef.FieldType.ParentChildX 'Status field as cache object - only applies to a lookup field which is specific to CMS
                            Return mCache.ToString(lstrValue)
                        Case Else
                            ' Note = lFieldDefs shouldnt ever be nothing unless we are converting a rule from a specific FORM
                            If mDisplayItems Is Nothing OrElse Not mDisplayItems.Exists(lstrKeyToResolveIgnoringCase) Then
                                Return lstrValue
                            Else
                                'Default value shouldn't ever be used for Update. It is only for create which has no fields. If replaced in create the rule
                                'will always be false on displayed form (unless default is also true).
                                Return mDisplayItems(lstrKeyToResolveIgnoringCase).GetFormattedString(lFieldDef.Type, lstrValue, "", Nothing, 100, True)
                            End If
                    End Select
                End If
            End If
        End If
        ' Reached for non-field tokens, unknown ids, or when definitions are absent.
        Return match.Value 'if we get this far, then no changes
    End Function

    Public Function ResolveDateTimeSymbolics(ByVal rstrExpression As String) As String
        ' Delegates whole-string date symbolic replacement to the date-time resolver, which uses
        ' the calendar given at construction.
        Return mDateTimeResolver.ResolveDateTimeSymbolics(rstrExpression)
    End Function

    '==========================================================================================
    '============================== Resolve references for ObjectSpecs ========================
    '==========================================================================================

    Public Function ResolveObjectSpecFieldRefs(ByVal rstrFormatString As String) As String
        ' The pattern has two alternatives: a plain [FLD:id], or one wrapped in carets. Scanning
        ' left to right, a caret-wrapped token is matched whole by the second alternative, because
        ' the first cannot start at a caret. IgnoreCase lets lower-case prefixes match too.
        Const LOOKING_FOR_FIELD_REF As String = "(\[FLD:[A-Z0-9$@_#-]+\])|(\^\[FLD:[A-Z0-9$@_#-]+\]\^)"

        Return Regex.Replace(rstrFormatString, LOOKING_FOR_FIELD_REF, AddressOf ResolveObjectSpecFieldRef,
                             RegexOptions.IgnoreCase)
    End Function

    '[FLD:<id>] replaced with field value using raw value
    '^[FLD:<id>]^ replaced with cache inclusion brackets, field value
    Private Function ResolveObjectSpecFieldRef(ByVal match As Match) As String
        ' Trimming brackets, carets and spaces reduces both forms to the bare id, so "^[FLD:ABC]^"
        ' becomes "FLD:ABC". The key is not upper-cased, so lookups use it as written, and whether
        ' carets were present is not used afterwards.
        Dim lstrKeyToResolve As String = match.Value.Trim(New Char() {"["c, "]"c, "^"c, " "c})

        ' The value check comes before the definition check, so a reference with no stored value
        ' becomes empty without raising, even for an undefined id.
        If Not mFieldValues.Exists(lstrKeyToResolve) Then
            Return "" 'an empty item e.g. user's first name is empty
        End If
        If Not mFieldDefs.Exists(lstrKeyToResolve) Then
            Throw New InvalidFieldReferenceException(String.Format("Field '{0}' does not exist", match.Value))
        End If
        Dim lFieldDef As FieldDef = mFieldDefs(lstrKeyToResolve)
        ' The output form depends on the format reported for the field's id, not on whether the
        ' template used carets.
        Select Case FieldDef.GetFieldFormat(lFieldDef.ID)
            Case FieldDef.FieldFormat.CimeraObject
                ' Object-valued fields are wrapped in carets. This marks a cached object reference
                ' of the kind ConvertObjectSpecForDisplay matches and replaces.
                Return "^" & mFieldValues(lstrKeyToResolve).Value & "^"
            Case Else
                ' Note = mDisplayItems may be empty if we are converting a rule from a specific FORM
                If mDisplayItems IsNot Nothing AndAlso mDisplayItems.Exists(lstrKeyToResolve) Then
                    ' Other formats go through the form's display item when the id has one;
                    ' otherwise the stored value is used as is.
                    Return mDisplayItems.Item(lstrKeyToResolve).GetFormattedString(lFieldDef.Type, mFieldValues.Item(lstrKeyToResolve).Value, "", Nothing, 100, True)
                Else
                    Return mFieldValues.Item(lstrKeyToResolve).Value
                End If
        End Select
    End Function

    '==========================================================================================
    '======================== Convert ObjectSpec to user readable equivalent ==================
    '==========================================================================================

    Private Function ConvertObjectSpecForDisplay(ByVal rStringToConvert As String) As String
        ' Discard any reference to status exists in a ObjectSpec / Actions list (possibly from an object spec which was copied from another
        rStringToConvert = rStringToConvert.Replace("(^STA:$EXISTS^)", "")

        ' Matches caret-wrapped cache references with a three-letter kind and an id, optionally
        ' followed by >FLD:id naming a field on that object, as in "^TYP:ABC>FLD:XYZ^". IgnoreCase
        ' admits lower-case input, and the evaluator upper-cases it before lookup.
        Const LOOKING_FOR_CACHED_OBJECT_REF As String = "\^(STA|BKT|TYP|GRP|USR|LNK):[A-Z0-9$@_#-:]+(>FLD:[A-Z0-9$@_#-]+)?\^"

        Return Regex.Replace(rStringToConvert, LOOKING_FOR_CACHED_OBJECT_REF, AddressOf CacheObjectLookupAndReplace, RegexOptions.IgnoreCase)
    End Function

    Private Function CacheObjectLookupAndReplace(ByVal match As Match) As String
        ' Carets and spaces are trimmed and the text upper-cased. It is then split on '>' into the
        ' object id and the optional field id.
        Dim lstrObjectSpec As String = match.Value.ToUpper.Trim(New Char() {"^"c, " "c})
        Dim lstrArguments() As String = lstrObjectSpec.Split(CChar(">"))
        Try
            'Try each of the possible permutations for finding the cache object
            'to describe order of input parameters, Eg.  TYP:<typeid>>FLD:<fieldid> 
            '1 input parameter   -  Eg.  [STA:<statusid>]
            '2 input parameters  -  Eg.  [TYP:<typeid>>FLD:<fieldid>]
            Select Case lstrArguments.Length
                ' A lone object id is replaced with the cache's text for it.
                Case 1
                    Return mCache.ToString(lstrObjectSpec)
                Case 2
                    ' Prefixes are four characters including the colon, which the pattern
                    ' guarantees. Kinds other than TYP: and LNK: that have a field part are
                    ' returned unchanged.
                    Select Case lstrArguments(0).Substring(0, 4)
                        Case "TYP:"
                            ' For a type, the field's label is sought first in one display-item
                            ' set and then in the other. If neither has it, the original token is
                            ' returned.
                            Dim lItemType As ItemType = mCache.CITypes.Item(lstrArguments(0))
                            If lItemType.CIDisplayItems.Exists(lstrArguments(1)) Then _
                                Return lItemType.CIDisplayItems.Item(lstrArguments(1)).LabelText

                            If lItemType.CIVDisplayItems.Exists(lstrArguments(1)) Then _
                                Return lItemType.CIVDisplayItems.Item(lstrArguments(1)).LabelText

                        Case "LNK:"
                            Dim lLink As Link = Me.mCache.Links.Item(lstrArguments(0))
                            If lLink.DisplayItems.Exists(lstrArguments(1)) Then _
                                Return lLink.DisplayItems.Item(lstrArguments(1)).LabelText

                            ' When the link does not have the field, the lookup falls back to the
                            ' display items of the root link, LNK:$ROOT.
                            If mCache.Links.Item("LNK:$ROOT").DisplayItems.Exists(lstrArguments(1)) Then _
                                Return mCache.Links.Item("LNK:$ROOT").DisplayItems.Item(lstrArguments(1)).LabelText

                    End Select
            End Select
        Catch ex As KeyNotFoundException
            'need to display this problem to the user somehow
        End Try
        ' Reached when nothing matched or a lookup raised KeyNotFoundException; the token is left
        ' intact.
        Return match.Value 'return original if not found
    End Function

    '==========================================================================================
    '============================== Convert system readable to an Expression =================
    '==========================================================================================

    Public Function ConvertToSystemReadable(ByVal rStringToConvert As String) As String
        ' Case-insensitive pattern for a bracketed reference: an optional prefix ending in a
        ' colon, then a body that may hold letters, digits, spaces, slashes, plus, minus and
        ' colons. This covers names such as "[Status:In Progress]" and "[group:G/user:U]".
        Const LOOKING_FOR_REFERENCE = "\[(([A-Z0-9$@_#-]*:)|())[A-Z0-9$@_#: \/+-]+\]"

        Return Regex.Replace(rStringToConvert, LOOKING_FOR_REFERENCE, AddressOf RefLookupAndReplaceWithId, RegexOptions.IgnoreCase)
    End Function

    Private Function RefLookupAndReplaceWithId(ByVal match As Match) As String
        'match.value will be [] delimited as follows:
        Dim lstrKeyToResolve As String = match.Value.Trim(New Char() {"["c, "]"c, " "c})
        ' Prefix and keyword tests use the upper-cased copy, while names passed to the cache keep
        ' the text as typed.
        Dim lstrTestUppercase As String = lstrKeyToResolve.ToUpper

        'cache references
        Select Case True
            ' Cases are tried in order, so the prefixed cache kinds take precedence: "[User:x]"
            ' hits USER:, while a bare "[User]" is the keyword and never a field name. Each cache
            ' kind maps a name to its object id in single quotes. For example, "[Status:Open]"
            ' drops the seven-character prefix, finds Open, and returns its id quoted; an unknown
            ' name raises.
            Case lstrTestUppercase.StartsWith("STATUS:")
                Dim lStatus As Status = mCache.Statuses.FindByName(lstrKeyToResolve.Substring(7))
                If lStatus Is Nothing Then Throw New InvalidReferenceException("Status '" & lstrKeyToResolve.Substring(7) & "' does not exist")
                Return "'" & lStatus.ObjectID & "'"
            Case lstrTestUppercase.StartsWith("BUCKET:")
                Dim lBucket As Bucket = mCache.Buckets.FindByName(lstrKeyToResolve.Substring(7))
                If lBucket Is Nothing Then Throw New InvalidReferenceException("Bucket '" & lstrKeyToResolve.Substring(7) & "' does not exist")
                Return "'" & lBucket.ObjectID & "'"
            Case lstrTestUppercase.StartsWith("TYPE:")
                Dim lItemType As ItemType = mCache.CITypes.RawItemTypes.FindByName(lstrKeyToResolve.Substring(5))
                If lItemType Is Nothing Then Throw New InvalidReferenceException("Type '" & lstrKeyToResolve.Substring(5) & "' does not exist")
                Return "'" & lItemType.ObjectID & "'"
            Case lstrTestUppercase.StartsWith("GROUP:")
                ' A group may carry a user after a slash. "[group:G/user:U]" splits into "group:G"
                ' and "user:U"; dropping six and five prefix characters gives G and U, and the
                ' result is 'groupId/userId'. An empty part after the slash, as in "[group:G/]",
                ' gives 'groupId/'.
                If lstrTestUppercase.Contains("/") Then
                    Dim lstrGrpUserArray() As String = lstrKeyToResolve.Split(CChar("/"))
                    Dim lGroup As Group = mCache.Groups.FindByName(lstrGrpUserArray(0).Substring(6))
                    If lGroup Is Nothing Then _
                        Throw New InvalidReferenceException("Group '" & lstrGrpUserArray(0).Substring(6) & "' does not exist")

                    If lstrGrpUserArray(1).Trim = "" Then
                        Return String.Format("'{0}/'", lGroup.ObjectID)
                    Else

                        Dim lUser As User = mCache.Users.FindByNameOrUserid(lstrGrpUserArray(1).Substring(5))
                        If lUser Is Nothing Then _
                            Throw New InvalidReferenceException("User '" & lstrGrpUserArray(1).Substring(5) & "' does not exist")

                        Return String.Format("'{0}/{1}'", lGroup.ObjectID, lUser.ObjectID)
                    End If
                Else
                    Dim lGroup As Group = mCache.Groups.FindByName(lstrKeyToResolve.Substring(6))
                    If lGroup Is Nothing Then Throw New InvalidReferenceException("Group '" & lstrKeyToResolve.Substring(6) & "' does not exist")
                    Return "'" & lGroup.ObjectID & "'"
                End If
            Case lstrTestUppercase.StartsWith("USER:")
                Dim lUser As User = mCache.Users.FindByNameOrUserid(lstrKeyToResolve.Substring(5))
                If lUser Is Nothing Then Throw New InvalidReferenceException("User '" & lstrKeyToResolve.Substring(5) & "' does not exist")
                Return "'" & lUser.ObjectID & "'"
            ' Date symbolics are resolved only to validate them, and any failure is rethrown as an
            ' invalid reference carrying its message. The upper-cased token is kept so the value
            ' is computed at evaluation time.
            Case DateTimeReferenceResolver.IsADateOrDateTimeSymbolicReference(lstrTestUppercase)
                Try
                    mDateTimeResolver.ResolveSpecialDateTimeField(lstrKeyToResolve)
                Catch ex As Exception
                    Throw New InvalidReferenceException("Invalid date time reference '" & lstrKeyToResolve & "'. " & ex.Message)
                End Try
                Return "[" & lstrTestUppercase & "]"
            ' [THIS] is accepted only when a current field id is set.
            Case lstrTestUppercase = "THIS"
                If mFieldId = "" Then Throw New InvalidReferenceException("[THIS] is not applicable for this rule")
                Return "[THIS]"
            ' User keywords are normalised to upper case and left for evaluation to resolve.
            Case lstrTestUppercase = "USER"
                Return "[USER]"
            Case lstrTestUppercase = "USERID"
                Return "[USERID]"
            Case lstrTestUppercase = "USERNAME"
                Return "[USERNAME]"
            Case lstrTestUppercase = "USEREMAIL"
                Return "[USEREMAIL]"
            Case lstrTestUppercase = "ISCHANGED"
                If Not mAllowChangedFields Then Throw New InvalidReferenceException("[ISCHANGED] is not applicable for this rule")
                Return "[ISCHANGED]"
            ' O: and N: references need changed-field support. The name after the prefix is
            ' replaced by the field id, so "[N:Cost]" becomes "[N:" plus Cost's id plus "]".
            Case lstrTestUppercase.StartsWith("N:")
                If Not mAllowChangedFields Then Throw New InvalidReferenceException("Error processing '" & match.Value & "'. New field values may not be referenced in this rule")
                Return "[N:" & FindFieldIdByName(lstrKeyToResolve.Substring(2)) & "]"
            Case lstrTestUppercase.StartsWith("O:")
                If Not mAllowChangedFields Then Throw New InvalidReferenceException("Error processing '" & match.Value & "'. Original field values may not be referenced in this rule")
                Return "[O:" & FindFieldIdByName(lstrKeyToResolve.Substring(2)) & "]"
            ' Mode and parent keywords become literal quoted comparisons. ConvertToUserReadable
            ' turns these exact strings back into the keywords.
            Case lstrTestUppercase = "ISMODECREATE"
                Return "'$MODE$'='CREATE'"
            Case lstrTestUppercase = "ISMODEUPDATE"
                Return "'$MODE$'='UPDATE'"
            Case lstrTestUppercase = "ITEMTYPEHASPARENT"
                Return "'$ITEM-TYPE-HAS-PARENT$'='TRUE'"
            ' Keyword-list entries include brackets, so the upper-cased token is rebuilt with them
            ' before the test.
            Case mKeywordsToIgnore.Contains("[" & lstrTestUppercase & "]")  ' = symbolic reference to a dialog field
                Return "[" & lstrTestUppercase & "]" ' if field required, pass through parser unchanged
            Case Else
                ' Anything else is taken as a bare field name and replaced with its id in
                ' brackets, raising if no field has that name.
                Return "[" & FindFieldIdByName(lstrKeyToResolve) & "]"
        End Select
    End Function

    Private Function FindFieldIdByName(ByVal rFieldName As String) As String
        ' Raises instead of returning when definitions are absent or the name is unknown, so
        ' conversion stops at the first bad reference.
        If mFieldDefs Is Nothing Then
            Throw New InvalidReferenceException("There are no fields available to be referenced")
        End If
        Dim lFieldDef As FieldDef = mFieldDefs.FindByName(rFieldName)
        If lFieldDef Is Nothing Then Throw New InvalidReferenceException("Field '" & rFieldName & "' does not exist")
        Return lFieldDef.ID
    End Function

    '==========================================================================================
    '============================== Convert to user readable ==================================
    '==========================================================================================

    Public Function ConvertToUserReadable(ByVal rStringToConvert As String) As String
        ' An expression that is only TRUE or FALSE, quoted or not and in any case, is normalised
        ' to True or False without further parsing.
        Select Case rStringToConvert.ToUpper
            Case "'TRUE'", "TRUE"
                Return "True"
            Case "'FALSE'", "FALSE"
                Return "False"
            Case Else
                ' The mode and parent literals produced by ConvertToSystemReadable are turned back
                ' into keywords before ids are replaced.
                rStringToConvert = rStringToConvert.Replace("'$MODE$'='CREATE'", "[ISMODECREATE]")
                rStringToConvert = rStringToConvert.Replace("'$MODE$'='UPDATE'", "[ISMODEUPDATE]")
                rStringToConvert = rStringToConvert.Replace("'$ITEM-TYPE-HAS-PARENT$'='TRUE'", "[ITEMTYPEHASPARENT]")

                ' The pattern has three alternatives: a quoted id of one of five cache kinds, a
                ' quoted group id with an optional user after a slash, and a bracketed field id
                ' with optional N: or O:. A combined 'GRP:A/USR:B' is matched whole by the second
                ' alternative, because the first cannot cross the slash.
                Const LOOKING_FOR_ANY_REFERENCE = "('(STA|BKT|TYP|GRP|USR):[A-Z0-9$@_#-]+')|'GRP:[A-Z0-9$@_#-]+\/(USR:[A-Z0-9$@_#-]+)?'|(\[((N:)|(O:)|())FLD:[A-Z0-9$@_#-]+\])"

                Return Regex.Replace(rStringToConvert, LOOKING_FOR_ANY_REFERENCE, AddressOf IdLookupAndReplace, RegexOptions.IgnoreCase)
        End Select
    End Function

    Private Function IdLookupAndReplace(ByVal match As Match) As String
        'find: 
        ' QUOTED:       STA:<object-id>
        '               BKT:<object-id>
        '               TYP:<object-id>
        '               GRP:<object-id>
        '               USR:<object-id>
        ' UNQUOTED:     FLD:<object-id>

        'replace the same but prefixed with a symbolic name:
        'status:<object-name>, bucket:<object-name>, type:<object-name>, group:<object-name>, user:<object-name>, 
        '[<object-name>] for a field ref
        'Note for each 'XXX' replacement [XXX:XXX-name] value, this function is 'abusing' the single [] property
        'in the regex as the return value is not enclosed in [] (so now returned as is)
        Dim lstrKeyToResolve As String = match.Value.ToUpper.Trim(New Char() {"["c, "]"c, "'"c, " "c})  'keep N: and O: prefixes to field references

        ' The key is trimmed of brackets and quotes and upper-cased, keeping any N: or O: prefix.
        ' Each kind returns a lower-case prefix and the display name in brackets, the form
        ' ConvertToSystemReadable reads back. For example, 'GRP:A/' becomes "[group:<name>/]",
        ' which converts back to A's id followed by a slash.
        Select Case True
            Case lstrKeyToResolve.StartsWith("STA:")
                Return "[status:" & GetResolvedCacheObjectName(lstrKeyToResolve) & "]"
            Case lstrKeyToResolve.StartsWith("BKT:")
                Return "[bucket:" & GetResolvedCacheObjectName(lstrKeyToResolve) & "]"
            Case lstrKeyToResolve.StartsWith("TYP:")
                Return "[type:" & GetResolvedCacheObjectName(lstrKeyToResolve) & "]"
            Case lstrKeyToResolve.StartsWith("GRP:")
                If lstrKeyToResolve.Contains("/") Then
                    Dim lstrGrpUserArray() As String = lstrKeyToResolve.Split(CChar("/"))

                    Dim lstrGroup As String = "group:" & GetResolvedCacheObjectName(lstrGrpUserArray(0))

                    Dim lstrUser As String = ""
                    If lstrGrpUserArray(1).Trim <> "" Then lstrUser = "user:" & GetResolvedCacheObjectName(lstrGrpUserArray(1))

                    Return String.Format("[{0}/{1}]", lstrGroup, lstrUser)
                Else
                    Return "[group:" & GetResolvedCacheObjectName(lstrKeyToResolve) & "]"
                End If
            Case lstrKeyToResolve.StartsWith("USR:")
                Return "[user:" & GetResolvedCacheObjectName(lstrKeyToResolve) & "]"
            ' O:FLD: and N:FLD: are tested before plain FLD:. The two-character prefix is removed
            ' for the name lookup and then put back on the result.
            Case lstrKeyToResolve.StartsWith("O:FLD:")
                Return "[O:" & GetResolvedFieldName(lstrKeyToResolve.Substring(2)) & "]"
            Case lstrKeyToResolve.StartsWith("N:FLD:")
                Return "[N:" & GetResolvedFieldName(lstrKeyToResolve.Substring(2)) & "]"
            Case lstrKeyToResolve.StartsWith("FLD:")
                Return "[" & GetResolvedFieldName(lstrKeyToResolve) & "]"
            Case Else
                ' The pattern yields only the shapes handled above; this raises if the two ever
                ' diverge.
                Throw New ArgumentException("Invalid match value: " & match.Value, "match")
        End Select
    End Function

    Private Function GetResolvedCacheObjectName(ByVal rCacheObjectId As String) As String
        ' The cache returning its input unchanged is taken to mean the id is unknown. The id is
        ' then kept with a NOT FOUND marker, so the text stays readable instead of the conversion
        ' failing.
        Dim lstrObjectName As String = mCache.ToString(rCacheObjectId)
        If lstrObjectName = rCacheObjectId Then
            Return rCacheObjectId & " *NOT FOUND*"
        Else
            Return lstrObjectName
        End If
    End Function

    Private Function GetResolvedFieldName(ByVal rFieldId As String) As String
        ' Unknown field ids are kept with the same marker instead of raising.
        If Not mFieldDefs.Exists(rFieldId) Then
            Return rFieldId & " *NOT FOUND*"
        Else
            Return mFieldDefs.Item(rFieldId).Name
        End If
    End Function

    '==========================================================================================
    '================================= Exception classes for Reference Resolvers ==============
    '==========================================================================================

    Public Class InvalidReferenceException
        Inherits Exception
        ''' <summary>
        ''' Raised by the name-to-id conversion, with a message naming the reference that failed.
        ''' </summary>
        Sub New(ByVal rMsg As String)
            MyBase.New(rMsg)
        End Sub
    End Class

End Class

''' <summary>
''' Holds a relative file path and its last-update time, and round-trips both through a
''' SerializedObject.
''' </summary>
Public Class SerializableFileInfo
    Inherits Object
    Implements ICimeraSerializable

    Private mstrRelativeFilePath As String
    Private mzLastUpdate As CimeraDateTime

    '==========================================================================================
    '=========================================== Construction ==================================
    '==========================================================================================

    Public Sub New(ByVal rstrRelativeFilePath As String, _
                   ByVal rzLastUpdate As CimeraDateTime)
        MyBase.New()

        mstrRelativeFilePath = rstrRelativeFilePath
        mzLastUpdate = rzLastUpdate
    End Sub

    '==========================================================================================
    '=========================================== Deserialization ==============================
    '==========================================================================================

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New()

        ' Values are read by position: index 0 is the path and index 1 is the update time as text.
        ' This matches the order SerializeObject writes, so the two must change together.
        mstrRelativeFilePath = rzSO.GetString(0)
        ' The time is rebuilt from the same string form that SerializeObject produces with
        ' ToString.
        mzLastUpdate = New CimeraDateTime(rzSO.GetString(1))
    End Sub

    '==========================================================================================
    '=========================================== Serialization ================================
    '==========================================================================================

    Public Function SerializeObject() As ZalvaRen.Cimera.Common.SerializedObject Implements ICimeraSerializable.SerializeObject
        ' The type name labels the serialized record. The order of the values array is the
        ' contract with the deserializing constructor.
        Return New SerializedObject(Me.GetType.Name, Nothing, _
                                    New Object() {mstrRelativeFilePath, _
                                                  mzLastUpdate.ToString()})
    End Function

    '==========================================================================================
    '============================================= Properties =================================
    '==========================================================================================

    Public ReadOnly Property RelativeFilePath() As String
        Get
            Return mstrRelativeFilePath
        End Get
    End Property

    Public ReadOnly Property LastUpdate() As CimeraDateTime
        Get
            Return mzLastUpdate
        End Get
    End Property

End Class
