Option Strict On
Imports System.Text.RegularExpressions

''' <summary>
''' Equality is field by field through the typed Equals, so two separately built rules with the same
''' texts and collections compare equal.
''' </summary>
Public Class FieldRule
    Implements ICimeraSerializable, ICimeraSerializableXML, IEquatable(Of FieldRule)

    ''' <summary>
    ''' The parameter and XML constructors uppercase the ID; the binary constructor takes it as
    ''' stored, and the merge constructor takes the child's ID unchanged.
    ''' </summary>
    Public FieldID As String
    ''' <summary>
    ''' Besides a literal value it may hold '#I', which the merge constructor replaces with the
    ''' parent's default, or '[COPY]' in any case, which ValidateDefaultValue accepts for every
    ''' field type.
    ''' </summary>
    Public DefaultValue As String
    ''' <summary>
    ''' Raw text that may carry override markers; evaluation code reads it through the
    ''' ReadOnlyExpression property, which turns a bare TRUE or FALSE into the quoted form.
    ''' </summary>
    Public ReadOnlyExpressionString As String
    Public MandatoryExpressionString As String
    ''' <summary>
    ''' During a merge the child's set is used only when its Count is above zero;
    ''' ThresholdsUserReadable enumerates it as strings.
    ''' </summary>
    Public Thresholds As FieldThresholds
    ''' <summary>
    ''' Follows the same rule as Thresholds in a merge: a non-empty child set replaces the parent's
    ''' set as a whole.
    ''' </summary>
    Public ConditionalValues As ConditionalValues
    ''' <summary>
    ''' A child value of '#I' means the merge takes the parent's formula; ValidateCalculationFormula
    ''' accepts '#I' as it stands.
    ''' </summary>
    Public CalculationFormula As String
    ''' <summary>
    ''' Either 'REGEX:' followed by a pattern that is matched against the raw value, or an
    ''' expression evaluated to a Boolean in which [THIS] refers to the field; the message text
    ''' shows [THIS] as 'Value'.
    ''' </summary>
    Public SimpleValidation As String
    ''' <summary>
    ''' Optional custom text that may contain [LINE] and [RULE] markers, which
    ''' SimpleValidationMessage expands.
    ''' </summary>
    Public SimpleValidationMessageString As String
    ''' <summary>
    ''' Unlike the simple validation, this is resolved with the full field definitions and all
    ''' current field values when it is checked at run time.
    ''' </summary>
    Public CrossFieldValidation As String
    Public CrossFieldValidationMessageString As String
    Public Comments As String

    Public Sub New(ByVal rstrFieldID As String, _
                   ByVal rstrDefaultValue As String, _
                   ByVal rstrReadOnlyExpression As String, _
                   ByVal rstrMandatoryExpression As String, _
                   ByVal rstrSimpleValidation As String, _
                   ByVal rstrSimpleValidationMessage As String, _
                   ByVal rstrCrossFieldValidation As String, _
                   ByVal rstrCrossFieldValidationMessage As String, _
                   ByVal rstrCalculationFormula As String, _
                   ByVal rstrComments As String)
        ' ToUpper on a Nothing ID raises NullReferenceException; every other text keeps its case
        ' as given.
        FieldID = rstrFieldID.ToUpper
        DefaultValue = rstrDefaultValue
        ReadOnlyExpressionString = rstrReadOnlyExpression
        MandatoryExpressionString = rstrMandatoryExpression
        SimpleValidation = rstrSimpleValidation
        SimpleValidationMessageString = rstrSimpleValidationMessage
        CrossFieldValidation = rstrCrossFieldValidation
        CrossFieldValidationMessageString = rstrCrossFieldValidationMessage
        CalculationFormula = rstrCalculationFormula
        Comments = rstrComments
        ' Both collections are created new, so rules built by this constructor can have Count and
        ' Equals called on them at once.
        Thresholds = New FieldThresholds
        ConditionalValues = New ConditionalValues
    End Sub

    'Constructor combines current rzFieldRule with rzParentFieldRule.  The idea is that any and all data
    'present in the parent is accomplished, modified by the data present in the child
    Public Sub New(ByVal rzParentFieldRule As FieldRule, ByVal rzChildFieldRule As FieldRule)
        ' With no parent the child is flattened into a standalone rule: override markers are
        ' stripped and a '#I' default becomes empty because there is nothing to inherit. The
        ' messages are read through the SimpleValidationMessage and CrossFieldValidationMessage
        ' properties, so the copy stores the expanded text (default wording, [LINE] as CRLF,
        ' [RULE] filled in) rather than the raw string.
        If rzParentFieldRule Is Nothing Then
            'No parent - we are just copying child to parent
            FieldID = rzChildFieldRule.FieldID
            DefaultValue = rzChildFieldRule.DefaultValue
            If DefaultValue = "#I" Then DefaultValue = ""
            ' The parent-override marker is removed in any case and the rest is trimmed, so
            ' '[OVERRIDES_PARENTFIELDRULE] X' becomes 'X'; a host-section marker stays in place.
            ReadOnlyExpressionString = rzChildFieldRule.ReadOnlyExpressionString.Replace("[OVERRIDES_PARENTFIELDRULE]", "", StringComparison.OrdinalIgnoreCase).Trim
            MandatoryExpressionString = rzChildFieldRule.MandatoryExpressionString.Replace("[OVERRIDES_PARENTFIELDRULE]", "", StringComparison.OrdinalIgnoreCase).Trim
            SimpleValidation = rzChildFieldRule.SimpleValidation
            SimpleValidationMessageString = rzChildFieldRule.SimpleValidationMessage
            CrossFieldValidation = rzChildFieldRule.CrossFieldValidation
            CrossFieldValidationMessageString = rzChildFieldRule.CrossFieldValidationMessage
            Comments = rzChildFieldRule.Comments
            Thresholds = rzChildFieldRule.Thresholds
            ConditionalValues = rzChildFieldRule.ConditionalValues
            ' The formula is copied verbatim, so a '#I' formula stays '#I' in this branch.
            CalculationFormula = rzChildFieldRule.CalculationFormula
        Else
            'Combine parent and child
            FieldID = rzChildFieldRule.FieldID
            ' Only '#I' in the child inherits. A parent default of '5' with a child of '#I' gives
            ' '5', while any other child value, empty included, replaces the parent's.
            If rzChildFieldRule.DefaultValue = "#I" Then
                DefaultValue = rzParentFieldRule.DefaultValue
            Else
                DefaultValue = rzChildFieldRule.DefaultValue
            End If
            ' The formula follows the same rule as the default, so an empty child formula clears
            ' the parent's formula rather than inheriting it.
            If rzChildFieldRule.CalculationFormula = "#I" Then
                CalculationFormula = rzParentFieldRule.CalculationFormula
            Else
                CalculationFormula = rzChildFieldRule.CalculationFormula
            End If

            ' If the child's read-only text contains the parent-override marker anywhere, in any
            ' case, that text with the marker removed and trimmed becomes the whole expression and
            ' the parent's is dropped.
            If rzChildFieldRule.ReadOnlyExpression.IndexOf("[OVERRIDES_PARENTFIELDRULE]", StringComparison.OrdinalIgnoreCase) > -1 Then
                'We use the child expression as completely overriding the parent the parent
                ReadOnlyExpressionString = rzChildFieldRule.ReadOnlyExpression.Replace("[OVERRIDES_PARENTFIELDRULE]", "", StringComparison.OrdinalIgnoreCase).Trim
            Else

                ' Otherwise parent and child are combined. The host-section marker is stripped
                ' from both sides and remembered, and if either side had it, the result is
                ' prefixed with it again so that IsReadOnly later ignores the host form section's
                ' own expression.
                Dim blnOverrideHostFormSection As Boolean = False
                Dim strChildRO As String = rzChildFieldRule.ReadOnlyExpression.Trim
                ' Detection uses String.Contains, which matches only the marker's exact case,
                ' while the removal that follows ignores case.
                If strChildRO.Contains("[OVERRIDES_HOSTFORMSECTION]") Then 'The child expression begins with [OVERRIDES_HOSTFORMSECTION], only complete overrides are allowed on fieldrules in listview host form section
                    strChildRO = strChildRO.Replace("[OVERRIDES_HOSTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase).Trim
                    blnOverrideHostFormSection = True
                End If

                Dim strParentRO As String = rzParentFieldRule.ReadOnlyExpression.Trim
                If strParentRO.Contains("[OVERRIDES_HOSTFORMSECTION]") Then 'The parent expression begins with [OVERRIDES_HOSTFORMSECTION], only complete overrides are allowed on fieldrules in listview host form section
                    strParentRO = strParentRO.Replace("[OVERRIDES_HOSTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase).Trim
                    blnOverrideHostFormSection = True
                End If

                ' If one side is empty, the other side is used alone; if both are present, they
                ' form an OR call. For example, parent 'P' and child 'C' give ' OR (P , C)', and a
                ' host marker on either side gives '[OVERRIDES_HOSTFORMSECTION]  OR (P , C)'.
                If strParentRO = "" Then
                    ReadOnlyExpressionString = strChildRO
                Else
                    If strChildRO = "" Then
                        ReadOnlyExpressionString = strParentRO
                    Else
                        ReadOnlyExpressionString = " OR (" & strParentRO & " , " & strChildRO & ")"
                    End If
                End If

                If blnOverrideHostFormSection Then
                    ReadOnlyExpressionString = "[OVERRIDES_HOSTFORMSECTION] " & ReadOnlyExpressionString
                End If
            End If

            ' The mandatory merge mirrors the read-only merge above, with the same markers, the
            ' same empty-side rules and the same ' OR (parent , child)' form.
            If rzChildFieldRule.MandatoryExpression.IndexOf("[OVERRIDES_PARENTFIELDRULE]", StringComparison.OrdinalIgnoreCase) > -1 Then
                'We use the child expression as completely overriding the parent the parent
                MandatoryExpressionString = rzChildFieldRule.MandatoryExpression.Replace("[OVERRIDES_PARENTFIELDRULE]", "", StringComparison.OrdinalIgnoreCase)
            Else

                Dim blnOverrideHostFormSection As Boolean = False
                Dim strChildM As String = rzChildFieldRule.MandatoryExpression.Trim
                If strChildM.Contains("[OVERRIDES_HOSTFORMSECTION]") Then 'The child expression begins with [OVERRIDES_HOSTFORMSECTION], only complete overrides are allowed on fieldrules in listview host form section
                    strChildM = strChildM.Replace("[OVERRIDES_HOSTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase).Trim
                    blnOverrideHostFormSection = True
                End If

                Dim strParentM As String = rzParentFieldRule.MandatoryExpression.Trim
                If strParentM.Contains("[OVERRIDES_HOSTFORMSECTION]") Then 'The parent expression begins with [OVERRIDES_HOSTFORMSECTION], only complete overrides are allowed on fieldrules in listview host form section
                    strParentM = strParentM.Replace("[OVERRIDES_HOSTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase).Trim
                    blnOverrideHostFormSection = True
                End If

                If strParentM = "" Then
                    MandatoryExpressionString = strChildM
                Else
                    If strChildM = "" Then
                        MandatoryExpressionString = strParentM
                    Else
                        MandatoryExpressionString = " OR (" & strParentM & " , " & strChildM & ")"
                    End If
                End If

                If blnOverrideHostFormSection Then
                    MandatoryExpressionString = "[OVERRIDES_HOSTFORMSECTION] " & MandatoryExpressionString
                End If
            End If

            'Fill-in with parent if child has nothing
            If rzChildFieldRule.Thresholds.Count = 0 Then
                Thresholds = rzParentFieldRule.Thresholds
            Else
                ' A non-empty child set replaces the parent's entirely; the two sets are not
                ' merged item by item.
                Thresholds = rzChildFieldRule.Thresholds
            End If

            'Fill-in with parent if child has nothing
            If rzChildFieldRule.ConditionalValues.Count = 0 Then
                ConditionalValues = rzParentFieldRule.ConditionalValues
            Else
                ConditionalValues = rzChildFieldRule.ConditionalValues
            End If

            ' Validations accumulate instead of overriding. Parent 'P' and child 'C' give ' and (P
            ' , C)', so a value must satisfy both, and because VB string '=' treats Nothing as
            ' equal to "", a Nothing expression counts as absent.
            If rzParentFieldRule.SimpleValidation = "" Then
                SimpleValidation = rzChildFieldRule.SimpleValidation
            Else
                If rzChildFieldRule.SimpleValidation = "" Then
                    SimpleValidation = rzParentFieldRule.SimpleValidation
                Else
                    SimpleValidation = " and (" & rzParentFieldRule.SimpleValidation & " , " & rzChildFieldRule.SimpleValidation & ")"
                End If
            End If

            ' Messages are read through the expanding properties, so a parent that has a rule but
            ' no custom text still contributes the default 'only valid if' wording. Two messages
            ' are joined with '[LINE]    and also [LINE]', and the merged rule's message property
            ' later expands that into line breaks.
            If rzParentFieldRule.SimpleValidationMessage = "" Then
                SimpleValidationMessageString = rzChildFieldRule.SimpleValidationMessage
            Else
                If rzChildFieldRule.SimpleValidationMessage = "" Then
                    SimpleValidationMessageString = rzParentFieldRule.SimpleValidationMessage
                Else
                    SimpleValidationMessageString = rzParentFieldRule.SimpleValidationMessage & "[LINE]    and also [LINE]" & rzChildFieldRule.SimpleValidationMessage
                End If
            End If

            ' Cross-field validation and its message combine exactly like the simple validation
            ' and its message above.
            If rzParentFieldRule.CrossFieldValidation = "" Then
                CrossFieldValidation = rzChildFieldRule.CrossFieldValidation
            Else
                If rzChildFieldRule.CrossFieldValidation = "" Then
                    CrossFieldValidation = rzParentFieldRule.CrossFieldValidation
                Else
                    CrossFieldValidation = " and (" & rzParentFieldRule.CrossFieldValidation & " , " & rzChildFieldRule.CrossFieldValidation & ")"
                End If
            End If

            If rzParentFieldRule.CrossFieldValidationMessage = "" Then
                CrossFieldValidationMessageString = rzChildFieldRule.CrossFieldValidationMessage
            Else
                If rzChildFieldRule.CrossFieldValidationMessage = "" Then
                    CrossFieldValidationMessageString = rzParentFieldRule.CrossFieldValidationMessage
                Else
                    CrossFieldValidationMessageString = rzParentFieldRule.CrossFieldValidationMessage & "[LINE]    and also [LINE]" & rzChildFieldRule.CrossFieldValidationMessage
                End If
            End If

            'Some comments can come from the ProductFieldRule, MenuCommandRule, or ListviewRenderingRule
            Comments = rzParentFieldRule.Comments
            ' Comments are concatenated parent first, with a CRLF between them only when both are
            ' non-empty; the empty If branch leaves the parent's comments as they are.
            If rzChildFieldRule.Comments = "" Then
            Else
                If Comments <> "" Then
                    Comments &= vbCrLf
                End If
                Comments &= rzChildFieldRule.Comments
            End If

        End If
    End Sub

    ''' <summary>
    ''' When this blank rule is merged as a child, it clears the parent's default and formula,
    ''' because empty is not '#I', and every other empty part falls back to the parent.
    ''' </summary>
    Public Shared Function NewSkeleton(ByVal rstrFieldID As String) As FieldRule
        Return New FieldRule(rstrFieldID, "", "", "", "", "", "", "", "", "")
    End Function

    ''' <summary>
    ''' This child template leaves a parent unchanged when merged: '#I' keeps the parent's default
    ''' and formula, and the empty expressions, validations and comments fall back to the parent's.
    ''' </summary>
    Public Shared Function NewOverrideSkeleton(ByVal rstrFieldID As String) As FieldRule
        Return New FieldRule(rstrFieldID, "#I", "", "", "", "", "", "", "#I", "")
    End Function

    ''' <summary>
    ''' Copies by a round trip through SerializeObject and the SerializedObject constructor, so only
    ''' the fields that are serialized reach the clone.
    ''' </summary>
    Public Function Clone() As FieldRule
        Return New FieldRule(SerializeObject)
    End Function

    'NOTE:  Any change to the serialization RobjSO must be reflected in FieldRuleCollection's version as well.
    Public Sub New(ByVal rzSO As SerializedObject)
        ' Indexes are positional and must match the argument order in SerializeObject: 0 ID, 1
        ' default, 2 read-only, 3 mandatory, 4 thresholds, 5 to 8 the validations and their
        ' messages, 9 comments, 10 formula, 11 conditional values. The ID is not uppercased here.
        FieldID = rzSO.GetString(0)
        DefaultValue = rzSO.GetString(1)
        ReadOnlyExpressionString = rzSO.GetString(2)
        MandatoryExpressionString = rzSO.GetString(3)
        Thresholds = New FieldThresholds(rzSO.GetSO(4))
        SimpleValidation = rzSO.GetString(5)
        SimpleValidationMessageString = rzSO.GetString(6)
        CrossFieldValidation = rzSO.GetString(7)
        CrossFieldValidationMessageString = rzSO.GetString(8)
        Comments = rzSO.GetString(9)
        CalculationFormula = rzSO.GetString(10)
        ' A null entry at index 11 yields a newly constructed ConditionalValues rather than a
        ' failure.
        If rzSO.IsNull(11) Then
            ConditionalValues = New ConditionalValues
        Else
            ConditionalValues = New ConditionalValues(rzSO.GetSO(11))
        End If
    End Sub

    ''' <summary>
    ''' Elements are read by name, so the order XMLSerializeObject writes them in does not matter
    ''' here. Elements read with a "" fallback may be absent, the ID is uppercased as in the
    ''' parameter constructor, and a missing ConditionalValues element gives a newly constructed
    ''' set.
    ''' </summary>
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        FieldID = rzXMLSerializedObject.GetValue("FieldID").ToUpper
        DefaultValue = rzXMLSerializedObject.GetValue("DefaultValue")
        ReadOnlyExpressionString = rzXMLSerializedObject.GetValue("ReadOnlyExpression")
        MandatoryExpressionString = rzXMLSerializedObject.GetValue("MandatoryExpression")
        Thresholds = New FieldThresholds(rzXMLSerializedObject.GetSerializedObject("Thresholds"))
        SimpleValidation = rzXMLSerializedObject.GetValue("SimpleValidation")
        SimpleValidationMessageString = rzXMLSerializedObject.GetValue("SimpleValidationMessage", "")
        CrossFieldValidation = rzXMLSerializedObject.GetValue("CrossFieldValidation")
        CrossFieldValidationMessageString = rzXMLSerializedObject.GetValue("CrossFieldValidationMessage", "")
        CalculationFormula = rzXMLSerializedObject.GetValue("CalculationFormula", "")
        Comments = rzXMLSerializedObject.GetValue("Comments", "")
        If rzXMLSerializedObject.Exists("ConditionalValues") Then
            ConditionalValues = New ConditionalValues(rzXMLSerializedObject.GetSerializedObject("ConditionalValues"))
        Else
            ConditionalValues = New ConditionalValues
        End If
    End Sub

    ''' <summary>
    ''' The argument order after the type name and Nothing defines the indexes that the
    ''' SerializedObject constructor reads, so a change here needs the matching change there.
    ''' </summary>
    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(Me.GetType().Name, Nothing, FieldID, DefaultValue, ReadOnlyExpressionString, MandatoryExpressionString, Thresholds, SimpleValidation, SimpleValidationMessageString, CrossFieldValidation, CrossFieldValidationMessageString, Comments, CalculationFormula, ConditionalValues)
    End Function

    ''' <summary>
    ''' Writes one named child node per field; ConditionalValues comes right after Thresholds here,
    ''' unlike the binary order, which does not matter because the XML constructor reads by name.
    ''' </summary>
    Public Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
        Return rzXMLSerializer.CreateObjectNode(Me.GetType().Name, Nothing, _
                                                rzXMLSerializer.CreateNode("FieldID", FieldID), _
                                                rzXMLSerializer.CreateNode("DefaultValue", DefaultValue), _
                                                rzXMLSerializer.CreateNode("ReadOnlyExpression", ReadOnlyExpressionString), _
                                                rzXMLSerializer.CreateNode("MandatoryExpression", MandatoryExpressionString), _
                                                rzXMLSerializer.CreateNode("Thresholds", Thresholds), _
                                                rzXMLSerializer.CreateNode("ConditionalValues", ConditionalValues), _
                                                rzXMLSerializer.CreateNode("SimpleValidation", SimpleValidation), _
                                                rzXMLSerializer.CreateNode("SimpleValidationMessage", SimpleValidationMessageString), _
                                                rzXMLSerializer.CreateNode("CrossFieldValidation", CrossFieldValidation), _
                                                rzXMLSerializer.CreateNode("CrossFieldValidationMessage", CrossFieldValidationMessageString), _
                                                rzXMLSerializer.CreateNode("CalculationFormula", CalculationFormula), _
                                                rzXMLSerializer.CreateNode("Comments", Comments))
    End Function

    Public Function GetXMLFormattedString() As String
        Return CimeraXMLSerializer.GetXMLFormattedString(Me)
    End Function

    Public Const MAX_DEFAULTVALUE_LENGTH As Integer = 255 'constraint in field_repository table

    ''' <summary>
    ''' Checks one rule against cached metadata and records problems in rzCacheMsgs instead of
    ''' throwing, so every check runs and each failure adds its own error. A rule whose FieldID has
    ''' no FieldDef gets only a warning and no further checks, because the other checks all need the
    ''' definition. The evaluator uses the working calendar and the user cached under 'USR:$ADMIN',
    ''' and the Using block disposes it.
    ''' </summary>
    Public Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzFieldRules As FieldRuleCollection, ByVal rzFieldDefs As FieldDefCollection, ByVal rstrHostObjectID As String, ByVal rzCacheMsgs As CacheValidationMessages)
        If rzFieldDefs.Exists(FieldID) = False Then
            rzCacheMsgs.AddWarning("Field Rule does not have an associated Field Definition. Field ID=" & FieldID)
            Exit Sub
        End If

        Dim zFieldDef As FieldDef = rzFieldDefs(FieldID)

        Dim strMsg As String = ValidateDefaultValue(DefaultValue, rzCache, zFieldDef)
        If strMsg <> "" Then
            rzCacheMsgs.AddError("Field rule for " & zFieldDef.Name & " (" & zFieldDef.ID & ") has an invalid Default Value of '" & DefaultValue & "'. " & strMsg)
        End If

        ' Pairs CREATE with $MODE$ and True with $ITEM-TYPE-HAS-PARENT$, so expressions that use
        ' those variables have values during test evaluation.
        Dim zExtraVariables As New StringCollection
        zExtraVariables.Add("CREATE", "$MODE$")
        zExtraVariables.Add("True", "$ITEM-TYPE-HAS-PARENT$")

        Using zEvaluator As New ExpressionEvaluator(rzCache.CimeraDb.WorkingCalendar, rzCache.Users("USR:$ADMIN"), zExtraVariables)

            strMsg = ValidateSimpleValidation(SimpleValidation, zFieldDef.ID, zEvaluator)
            If strMsg <> "" Then
                rzCacheMsgs.AddError("Field rule For " & zFieldDef.Name & " (" & zFieldDef.ID & ") has an invalid Simple Validation Of '" & SimpleValidation & "'. " & strMsg)
            End If

            strMsg = ValidateCrossFieldValidation(CrossFieldValidation, zFieldDef.ID, zEvaluator, rzFieldDefs)
            If strMsg <> "" Then
                rzCacheMsgs.AddError("Field rule for " & zFieldDef.Name & " (" & zFieldDef.ID & ") has an invalid Cross Field Validation of '" & CrossFieldValidation & "'. " & strMsg)
            End If

            ' The read-only and mandatory checks pass the normalized properties, so a bare TRUE or
            ' FALSE is validated in its quoted form; the called functions strip the override
            ' markers before resolving.
            strMsg = ValidateReadOnlyExpression(ReadOnlyExpression, zFieldDef.ID, zEvaluator, rzFieldDefs)
            If strMsg <> "" Then
                rzCacheMsgs.AddError("Field rule for " & zFieldDef.Name & " (" & zFieldDef.ID & ") has an invalid Read Only Expression of '" & ReadOnlyExpression & "'. " & strMsg)
            End If

            strMsg = ValidateMandatoryExpression(MandatoryExpression, zFieldDef.ID, zEvaluator, rzFieldDefs)
            If strMsg <> "" Then
                rzCacheMsgs.AddError("Field rule for " & zFieldDef.Name & " (" & zFieldDef.ID & ") has an invalid Mandatory Expression of '" & MandatoryExpression & "'. " & strMsg)
            End If

            strMsg = Thresholds.ValidateThresholds(zFieldDef, zEvaluator, rzFieldDefs)
            If strMsg <> "" Then
                rzCacheMsgs.AddError("Field rule for " & zFieldDef.Name & " (" & zFieldDef.ID & ") has invalid Thresholds of:" & vbCrLf & Thresholds.ToStringCRLF & vbCrLf & strMsg)
            End If

            ' A fresh FieldDataCollection is passed, so conditional values are validated without
            ' any field data.
            strMsg = Me.ConditionalValues.ValidateConditionalValues(Me.FieldID, zFieldDef, rzCache, zEvaluator, rzFieldDefs, New FieldDataCollection)
            If strMsg <> "" Then
                rzCacheMsgs.AddError("Field rule for " & zFieldDef.Name & " (" & zFieldDef.ID & ") has invalid Conditional Values of:" & vbCrLf & Me.ConditionalValues.ToStringCRLF & vbCrLf & strMsg)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns "" when the default is acceptable, otherwise a reason that CacheValidation appends
    ''' to its error. '#I', empty and '[COPY]' in any case pass before the length and type checks,
    ''' so an Attachments field accepts '[COPY]' but rejects anything else.
    ''' </summary>
    Public Shared Function ValidateDefaultValue(ByVal rstrDefaultValue As String, _
                                                ByVal rzCache As CacheBase, _
                                                ByVal rzFieldDef As FieldDef) As String

        If rstrDefaultValue = "#I" Then Return "" 'Indicates a child fieldrule which inherits default value from parent fieldrule, so OK
        If rstrDefaultValue = "" Then Return "" 'OK, no default value just means no default value
        If rstrDefaultValue.ToUpper = "[COPY]" Then Return "" 'OK, special default value that inherits from parent
        ' A 256-character default fails here for every field type, before any per-type check runs.
        If rstrDefaultValue.Length > MAX_DEFAULTVALUE_LENGTH Then Return "Maximum length is " & MAX_DEFAULTVALUE_LENGTH & " characters" 'avoids DB constraint violation
        Select Case rzFieldDef.Type

            Case FieldDef.FieldType.Alphanumeric, FieldDef.FieldType.Text, FieldDef.FieldType.History, FieldDef.FieldType.SelectionListUnrestricted
                ' Text-like types check length only. With a TextLength of 10, an 11-character
                ' default fails and 'abc' passes; a TextLength of zero, or a type where length is
                ' not relevant, skips the check.
                If rzFieldDef.IsTextLengthRelevant Then
                    If rzFieldDef.TextLength > 0 Then 'Does not apply to field types such as CI Object which have a repository TextLength value of 0, so ignored
                        If rstrDefaultValue.Length > rzFieldDef.TextLength Then
                            Return "Default value exceeds maximum length of field"
                        Else
                            Return ""
                        End If
                    End If
                End If
                Return ""

            Case FieldDef.FieldType.Attachments
                Return "Only allowable default value for an attachments field is the special symbol [COPY]"

            ' Long.Parse reads decimal digits, so '42' passes if it is inside the field's integer
            ' range, while '4.2' or '0x2A' fails to parse and returns the message below.
            Case FieldDef.FieldType.Integer, FieldDef.FieldType.Hexadecimal, FieldDef.FieldType.Binary
                Dim lngValue As Long = 0
                Try
                    lngValue = Long.Parse(rstrDefaultValue)
                Catch ex As Exception
                    Return "Default value is not a valid integer number"
                End Try
                If lngValue < rzFieldDef.GetRangeLowInteger Then Return "Default value is less than the minimum value for this field"
                If lngValue > rzFieldDef.GetRangeHighInteger Then Return "Default value is greater than the maximum value for this field"

            Case FieldDef.FieldType.CIObject, FieldDef.FieldType.CIType, FieldDef.FieldType.CIBucket, FieldDef.FieldType.CIStatus
                Return "Default value is not applicable for this type of field"

            ' Double.Parse uses the current culture, then the value is checked against the field's
            ' float bounds.
            Case FieldDef.FieldType.Float
                Dim dblValue As Double = 0
                Try
                    dblValue = Double.Parse(rstrDefaultValue)
                Catch ex As Exception
                    Return "Default value is not a valid floating point number"
                End Try
                If dblValue < rzFieldDef.GetRangeLowFloat Then Return "Default value is less than the minimum value for this field"
                If dblValue > rzFieldDef.GetRangeHighFloat Then Return "Default value is greater than the maximum value for this field"

            ' Text that starts with '[' is treated as a symbolic: it is resolved with a new
            ' WorkingCalendar, surrounding single quotes are trimmed and CDate parses the rest;
            ' other text goes to the CimeraTime constructor. Any exception on either path is
            ' reported as an invalid time.
            Case FieldDef.FieldType.Time
                Dim zTime As CimeraTime = New CimeraTime
                Try
                    If rstrDefaultValue.StartsWith("[") Then
                        Dim zReferenceResolver As New DateTimeReferenceResolver(New WorkingCalendar)
                        zTime = New CimeraTime(CDate(zReferenceResolver.ResolveDateTimeSymbolics(rstrDefaultValue).Trim("'"c)))
                    Else
                        zTime = New CimeraTime(rstrDefaultValue)
                    End If
                Catch ex As Exception
                    Return "Default value is not a valid time"
                End Try
                If zTime < rzFieldDef.GetRangeLowTime Then Return "Default value is less than the minimum value for this field"
                If rzFieldDef.GetRangeHighTime.ToSeconds <> 0 Then
                    'High range of 00:00:00 (corresponding to 00:00 or 00:00:00 in UI) does not require enforcement
                    If zTime > rzFieldDef.GetRangeHighTime Then Return "Default value is greater than the maximum value for this field"
                End If

            ' Dates use the same symbolic handling as times. The range check compares the ToString
            ' forms, so correct ordering depends on that text sorting the same way as the dates.
            Case FieldDef.FieldType.Date
                Dim zDate As CimeraDate = New CimeraDate
                Try
                    If rstrDefaultValue.StartsWith("[") Then
                        Dim zReferenceResolver As New DateTimeReferenceResolver(New WorkingCalendar)
                        zDate = New CimeraDate(CDate(zReferenceResolver.ResolveDateTimeSymbolics(rstrDefaultValue).Trim("'"c)))
                    Else
                        zDate = New CimeraDate(rstrDefaultValue)
                    End If
                Catch ex As Exception
                    Return "Default value is not a valid date"
                End Try
                'Compare as strings because CimeraDate comparisons involve refresh, which needs the eworking calendar
                If zDate.ToString < rzFieldDef.GetRangeLowDate.ToString Then Return "Default value is less than the minimum value for this field"
                If zDate.ToString > rzFieldDef.GetRangeHighDate.ToString Then Return "Default value is greater than the maximum value for this field"

            ' DateTime defaults take the same symbolic path in UTC mode and are bounded by the
            ' field's date range, again compared as text.
            Case FieldDef.FieldType.DateTime
                Dim zDateTime As CimeraDateTime
                Try
                    If rstrDefaultValue.StartsWith("[") Then
                        Dim zReferenceResolver As New DateTimeReferenceResolver(New WorkingCalendar)
                        zDateTime = New CimeraDateTime(CDate(zReferenceResolver.ResolveDateTimeSymbolics(rstrDefaultValue).Trim("'"c)), CimeraDateTime.TimeZoneMode.eUTC)
                    Else
                        zDateTime = New CimeraDateTime(rstrDefaultValue)
                    End If
                Catch ex As Exception
                    Return "Default value is not a valid datetime"
                End Try

                'Compare as strings because CimeraDateTime comparisons involve refresh, which needs the working calendar
                If zDateTime.ToString < rzFieldDef.GetRangeLowDate.ToString Then Return "Default value is less than the minimum value for this field"
                If zDateTime.ToString > rzFieldDef.GetRangeHighDate.ToString Then Return "Default value is greater than the maximum value for this field"

            ' '[HOMEGROUP]' in any case passes without a lookup; any other value must name a group
            ' present in the cache.
            Case FieldDef.FieldType.Group
                If rstrDefaultValue.Equals("[HOMEGROUP]", StringComparison.OrdinalIgnoreCase) = False Then
                    If rzCache.Groups.Exists(rstrDefaultValue) = False Then Return "Default value is not a valid group"
                End If
            Case FieldDef.FieldType.User
                If rstrDefaultValue.Equals("[ME]", StringComparison.OrdinalIgnoreCase) = False Then
                    If rzCache.Users.Exists(rstrDefaultValue) = False Then Return "Default value is not a valid user"
                End If

            ' Apart from '[ME]' and '[HOMEGROUP]', a value must have exactly one slash. 'G/U'
            ' checks G as a group and U as a user; for Group_OptUser, 'G/' skips the user check
            ' because the part after the slash is empty, and 'G/U/V' fails for having three parts.
            Case FieldDef.FieldType.Group_User, FieldDef.FieldType.Group_OptUser
                Select Case rstrDefaultValue.ToUpper
                    Case "[ME]", "[HOMEGROUP]"
                        'OK
                    Case Else
                        Dim strParts() As String = rstrDefaultValue.Split("/"c)
                        If strParts.Length <> 2 Then Return "Default value is not valid for group/user field"
                        If rzCache.Groups.Exists(strParts(0)) = False Then Return "Default value does not contain a valid group"
                        If rzFieldDef.Type = FieldDef.FieldType.Group_User OrElse strParts(1) <> "" Then
                            If rzCache.Users.Exists(strParts(1)) = False Then Return "Default value does not contain a valid user"
                        End If
                End Select

            ' The default is accepted when CBool converts it without an exception; the converted
            ' value is not used afterwards.
            Case FieldDef.FieldType.YesNo
                Dim truefalse As Boolean = False
                Try
                    truefalse = CBool(rstrDefaultValue)
                Catch ex As Exception
                    Return "Default value is not valid for a Yes / No field (must be True or False)"
                End Try

            ' The default is uppercased before the lookup, so it is matched against the KeyList
            ' built from GetRangeSelectionList in uppercase form.
            Case FieldDef.FieldType.SelectionListRestricted
                Dim zKeyList As New KeyList(rzFieldDef.GetRangeSelectionList)
                If zKeyList.Contains(rstrDefaultValue.ToUpper) = False Then
                    Return "Default value does not exist in the selection list for this field"
                End If

        End Select

        Return "" 'OK
    End Function

    ''' <summary>
    ''' Design-time check only: it shows that a pattern compiles or that an expression resolves and
    ''' evaluates to a Boolean, returning the exception message instead of throwing; no real field
    ''' value is tested.
    ''' </summary>
    Public Shared Function ValidateSimpleValidation(ByVal rstrSimpleValidation As String, _
                                                    ByVal rstrFieldId As String, _
                                                    ByVal rzEvaluator As ExpressionEvaluator) As String

        If rstrSimpleValidation.Trim <> "" Then
            ' The prefix is matched in any case and removed by length, so 'regex:^[0-9]+$' yields
            ' the pattern '^[0-9]+$'. Matching a dummy string forces Regex to parse the pattern
            ' and throw on bad syntax.
            If rstrSimpleValidation.ToUpper.StartsWith("REGEX:") Then
                'We have a regular expression - just try to parse it

                Dim strRegEx As String = rstrSimpleValidation.Substring("REGEX:".Length)
                Try
                    Regex.IsMatch("testtext", strRegEx)
                Catch ex As Exception
                    Return "Error parsing regular expression '" & strRegEx & "'. Exception: " & ex.Message
                End Try

            Else
                Dim strDataForEvaluation As String = ""
                Try
                    ' Resolution gets no field definitions and False, the same arguments
                    ' ValidateInIsolation passes at run time apart from the field values.
                    strDataForEvaluation = ReferenceResolver.ResolveForEvaluation(rstrSimpleValidation, Nothing, rstrFieldId, False, rzEvaluator.WorkingCalendar, rzEvaluator.User, Nothing)
                Catch ex As Exception
                    Return ex.Message
                End Try
                Try
                    rzEvaluator.EvaluateToBoolean(strDataForEvaluation)
                Catch ex As Exception
                    Return ex.Message
                End Try
            End If
        End If
        Return "" 'OK
    End Function

    Public Shared Function ValidateCrossFieldValidation(ByVal rstrCrossFieldValidation As String, _
                                                        ByVal rstrFieldId As String, _
                                                        ByVal rzEvaluator As ExpressionEvaluator, _
                                                        ByVal rzFieldDefs As FieldDefCollection) As String

        ' Resolved with field definitions and True, the same way ValidateCrossField resolves the
        ' rule at run time, but with no field values.
        If rstrCrossFieldValidation.Trim = "" Then Return "" 'OK
        Dim strDataForEvaluation As String = ""
        Try
            strDataForEvaluation = ReferenceResolver.ResolveForEvaluation(rstrCrossFieldValidation, _
                                                                          rzFieldDefs, _
                                                                          rstrFieldId, _
                                                                          True, _
                                                                          rzEvaluator.WorkingCalendar, _
                                                                          rzEvaluator.User, _
                                                                          Nothing)
        Catch ex As Exception
            Return ex.Message
        End Try


        Try
            rzEvaluator.EvaluateToBoolean(strDataForEvaluation)
        Catch ex As Exception
            Return ex.Message
        End Try

        Return "" 'OK
    End Function

    Public Shared Function ValidateReadOnlyExpression(ByVal rstrReadOnlyExpression As String, _
                                                      ByVal rstrFieldId As String, _
                                                      ByVal rzEvaluator As ExpressionEvaluator, _
                                                      ByVal rzFieldDefs As FieldDefCollection) As String
        ' Strips both override markers, in any case, before delegating, because they are merge
        ' instructions rather than expression syntax.
        Return ValidateReadOnlyExpressionNoSymbolics(rstrReadOnlyExpression.Replace("[OVERRIDES_PARENTFIELDRULE]", "", StringComparison.OrdinalIgnoreCase).Replace("[OVERRIDES_HOSTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase), rstrFieldId, rzEvaluator, rzFieldDefs)
    End Function

    ''' <summary>
    ''' Shared body once the markers are gone: empty text passes, and an exception from resolution
    ''' or evaluation is returned as its message.
    ''' </summary>
    Friend Shared Function ValidateReadOnlyExpressionNoSymbolics(ByVal rstrReadOnlyExpression As String, _
                                                      ByVal rstrFieldId As String, _
                                                      ByVal rzEvaluator As ExpressionEvaluator, _
                                                      ByVal rzFieldDefs As FieldDefCollection) As String

        If rstrReadOnlyExpression.Trim = "" Then Return "" 'OK
        Dim strDataForEvaluation As String = ""
        Try
            strDataForEvaluation = ReferenceResolver.ResolveForEvaluation(rstrReadOnlyExpression, _
                                                                          rzFieldDefs, _
                                                                          rstrFieldId, _
                                                                          True, _
                                                                          rzEvaluator.WorkingCalendar, _
                                                                          rzEvaluator.User, _
                                                                          Nothing)
        Catch ex As Exception
            Return ex.Message
        End Try
        Try
            rzEvaluator.EvaluateToBoolean(strDataForEvaluation)
        Catch ex As Exception
            Return ex.Message
        End Try

        Return "" 'OK
    End Function

    Public Shared Function ValidateMandatoryExpression(ByVal rstrMandatoryExpression As String, _
                                                       ByVal rstrFieldId As String, _
                                                       ByVal rzEvaluator As ExpressionEvaluator, _
                                                       ByVal rzFieldDefs As FieldDefCollection) As String

        ' Removes the same two override markers as the read-only version before delegating.
        Return ValidateMandatoryExpressionNoSymbolics(rstrMandatoryExpression.Replace("[OVERRIDES_PARENTFIELDRULE]", "").Replace("[OVERRIDES_HOSTFORMSECTION]", ""), rstrFieldId, rzEvaluator, rzFieldDefs)

    End Function

    ''' <summary>
    ''' Mirrors ValidateReadOnlyExpressionNoSymbolics for mandatory expressions: empty text passes
    ''' and exception messages are returned.
    ''' </summary>
    Public Shared Function ValidateMandatoryExpressionNoSymbolics(ByVal rstrMandatoryExpression As String, _
                                                       ByVal rstrFieldId As String, _
                                                       ByVal rzEvaluator As ExpressionEvaluator, _
                                                       ByVal rzFieldDefs As FieldDefCollection) As String

        If rstrMandatoryExpression.Trim = "" Then Return "" 'OK
        Dim strDataForEvaluation As String = ""
        Try
            strDataForEvaluation = ReferenceResolver.ResolveForEvaluation(rstrMandatoryExpression, _
                                                                          rzFieldDefs, _
                                                                          rstrFieldId, _
                                                                          True, _
                                                                          rzEvaluator.WorkingCalendar, _
                                                                          rzEvaluator.User, _
                                                                          Nothing)
        Catch ex As Exception
            Return ex.Message
        End Try
        Try
            rzEvaluator.EvaluateToBoolean(strDataForEvaluation)
        Catch ex As Exception
            Return ex.Message
        End Try

        Return "" 'OK
    End Function

    ''' <summary>
    ''' Checks that the formula resolves and evaluates with the same type conversion
    ''' CalculateFieldValue applies for this field's type. The resolver gets "" as the field ID, as
    ''' in CalculateFieldValue, and a FieldDef missing from rzFieldDefs surfaces as the lookup's
    ''' exception message because the lookup sits inside the Try.
    ''' </summary>
    Public Shared Function ValidateCalculationFormula(ByVal rstrFormula As String, _
                                                      ByVal rstrFieldId As String, _
                                                      ByVal rzEvaluator As ExpressionEvaluator, _
                                                      ByVal rzFieldDefs As FieldDefCollection, _
                                                      ByVal rzCache As CacheBase) As String

        If rstrFormula.Trim = "" Then Return "" 'No formula is fine
        If rstrFormula.Trim = "#I" Then Return "" 'Inherits from elsewhere - up to the evaluator elsewhere
        Dim strDataForEvaluation As String
        Try
            strDataForEvaluation = ReferenceResolver.ResolveForEvaluation(rstrFormula, _
                                                                          rzFieldDefs, _
                                                                          "", _
                                                                          True, _
                                                                          rzEvaluator.WorkingCalendar, _
                                                                          rzEvaluator.User, _
                                                                          Nothing)
        Catch ex As Exception
            Return ex.Message
        End Try
        Dim strFieldValue As String
        Try
            Select Case rzFieldDefs(rstrFieldId).Type

                Case FieldDef.FieldType.Alphanumeric, FieldDef.FieldType.SelectionListRestricted, FieldDef.FieldType.CIObject, _
                        FieldDef.FieldType.Text, FieldDef.FieldType.Group, FieldDef.FieldType.User, FieldDef.FieldType.Group_User, FieldDef.FieldType.Group_OptUser, _
                        FieldDef.FieldType.SelectionListUnrestricted, _
                        FieldDef.FieldType.CIBucket, FieldDef.FieldType.CIStatus
                    strFieldValue = rzEvaluator.EvaluateToString(strDataForEvaluation)

                Case FieldDef.FieldType.Date
                    ' For date, datetime and time fields, a formula that resolves to exactly "''"
                    ' (an empty quoted string) is accepted without evaluation.
                    If strDataForEvaluation <> "''" Then
                        strFieldValue = New CimeraDate(rzEvaluator.EvaluateToDateTime(strDataForEvaluation)).ToString
                    End If

                Case FieldDef.FieldType.DateTime
                    If strDataForEvaluation <> "''" Then
                        strFieldValue = New CimeraDateTime(rzEvaluator.EvaluateToDateTime(strDataForEvaluation), CimeraDateTime.TimeZoneMode.eUTC).ToString(CimeraDateTime.TimeZoneMode.eUTC)
                    End If

                Case FieldDef.FieldType.Time
                    If strDataForEvaluation <> "''" Then
                        strFieldValue = New CimeraTime(rzEvaluator.EvaluateToDateTime(strDataForEvaluation)).ToString
                    End If


                Case FieldDef.FieldType.Integer, FieldDef.FieldType.Hexadecimal, FieldDef.FieldType.Binary
                    strFieldValue = rzEvaluator.EvaluateToInteger(strDataForEvaluation).ToString

                Case FieldDef.FieldType.Float
                    strFieldValue = rzEvaluator.EvaluateToFloat(strDataForEvaluation).ToString

                Case FieldDef.FieldType.YesNo
                    strFieldValue = rzEvaluator.EvaluateToBoolean(strDataForEvaluation).ToString

                ' Types outside the calculable set, such as Attachments or History, get this
                ' message; the accepted set matches IsCalculatableField.
                Case Else
                    Return "This type of field does not support a calculation formula"
            End Select
        Catch ex As Exception
            Return ex.Message
        End Try

        Return "" 'No validation errors
    End Function

    ''' <summary>
    ''' Normalizes only an expression that is exactly TRUE or FALSE (quoted or not, any case,
    ''' surrounding spaces ignored) to the quoted uppercase form. ' true ' becomes "'TRUE'", while
    ''' 'TRUE AND X' is returned untouched, and the shortcuts in IsMandatory, IsReadOnly and
    ''' IsReadOnlyUnconditionally rely on this quoted form.
    ''' </summary>
    Public Shared Function ConvertExpressionToInfragisticsTolerantString(ByVal rstrExpression As String) As String

        'Created to address the root problem of controls showing as editable for an instant when first loaded before expression evaluation on form data change kicks in.
        'The Infragistics UI framework does not support bare TRUE / FALSE expression values, and recalcs parent flex fields when values change due to page load.
        'Editing a control or flex area causes a ChangeRecord to be created for that control and a recalc triggered - enforcing the mandatory field prompt or read only logic.

        Select Case rstrExpression.Trim.ToUpper
            Case "'FALSE'", "FALSE"
                Return "'FALSE'"
            Case "'TRUE'", "TRUE"
                Return "'TRUE'"
            Case Else
                Return rstrExpression
        End Select
    End Function

    ''' <summary>
    ''' IsReadOnly, IsReadOnlyUnconditionally and CacheValidation read the expression through this
    ''' property, so a stored bare TRUE or FALSE behaves like its quoted form.
    ''' </summary>
    Public ReadOnly Property ReadOnlyExpression() As String
        Get
            Return ConvertExpressionToInfragisticsTolerantString(ReadOnlyExpressionString)
        End Get
    End Property

    ''' <summary>
    ''' Declared Default, so rule(itemType, cache) returns this value; it renders the raw string,
    ''' markers included, through the item type's user-friendly resolver.
    ''' </summary>
    Default Public ReadOnly Property ReadOnlyExpressionUserReadable(ByVal rzItemType As ItemType, ByVal rzCache As CacheBase) As String
        Get
            Return rzItemType.ResolveFieldsGetUserFriendlyText(ReadOnlyExpressionString, rzCache)
        End Get
    End Property

    Public ReadOnly Property MandatoryExpression() As String
        Get
            Return ConvertExpressionToInfragisticsTolerantString(MandatoryExpressionString)
        End Get
    End Property

    Public ReadOnly Property MandatoryExpressionUserReadable(ByVal rzItemType As ItemType, ByVal rzCache As CacheBase) As String
        Get
            Return rzItemType.ResolveFieldsGetUserFriendlyText(MandatoryExpressionString, rzCache)
        End Get
    End Property

    ''' <summary>
    ''' Each threshold expression is converted separately, in the collection's enumeration order.
    ''' </summary>
    Public ReadOnly Property ThresholdsUserReadable(ByVal rzItemType As ItemType, ByVal rzCache As CacheBase) As Strings
        Get
            Dim zResult As New Strings
            For Each strThresholdExpression As String In Thresholds
                zResult.Add(rzItemType.ResolveFieldsGetUserFriendlyText(strThresholdExpression, rzCache))
            Next
            Return zResult
        End Get
    End Property

    Public ReadOnly Property ConditionalValuesUserReadable(ByVal rzItemType As ItemType, ByVal rzCache As CacheBase) As Strings
        Get
            Dim zResult As New Strings
            For Each strConditionalValueExpression As String In ConditionalValues
                zResult.Add(rzItemType.ResolveFieldsGetUserFriendlyText(strConditionalValueExpression, rzCache))
            Next
            Return zResult
        End Get
    End Property


    ''' <summary>
    ''' Builds the text shown on failure. With no custom text but a rule present, it uses default
    ''' wording; then [LINE] becomes CRLF and [RULE] becomes the rule with [THIS] shown as 'Value'.
    ''' An empty message with the rule '[THIS] &gt; 0' gives 'The content of this field is only
    ''' valid if:', CRLF, 'Value &gt; 0', and with neither message nor rule the result is empty.
    ''' </summary>
    Public ReadOnly Property SimpleValidationMessage() As String
        Get
            Dim strMsg As String = SimpleValidationMessageString
            If strMsg = "" Then
                If SimpleValidation <> "" Then
                    strMsg = "The content of this field is only valid if:[LINE][RULE]"
                End If
            End If
            strMsg = strMsg.Replace("[LINE]", vbCrLf, StringComparison.OrdinalIgnoreCase)
            strMsg = strMsg.Replace("[RULE]", SimpleValidation.Replace("[THIS]", "Value", StringComparison.OrdinalIgnoreCase), StringComparison.OrdinalIgnoreCase)
            Return strMsg
        End Get
    End Property


    Public ReadOnly Property CrossFieldValidationUserReadable(ByVal rzItemType As ItemType, ByVal rzCache As CacheBase) As String
        Get
            Return rzItemType.ResolveFieldsGetUserFriendlyText(CrossFieldValidation, rzCache)
        End Get
    End Property

    ''' <summary>
    ''' Uses the same expansion as SimpleValidationMessage, with the cross-field rule in place of
    ''' the simple one.
    ''' </summary>
    Public ReadOnly Property CrossFieldValidationMessage() As String
        Get
            Dim strMsg As String = CrossFieldValidationMessageString
            If strMsg = "" Then
                If CrossFieldValidation <> "" Then
                    strMsg = "The content of this field is only valid if:[LINE][RULE]"
                End If
            End If
            strMsg = strMsg.Replace("[LINE]", vbCrLf, StringComparison.OrdinalIgnoreCase)
            strMsg = strMsg.Replace("[RULE]", CrossFieldValidation.Replace("[THIS]", "Value", StringComparison.OrdinalIgnoreCase), StringComparison.OrdinalIgnoreCase)
            Return strMsg
        End Get
    End Property

    ''' <summary>
    ''' Without an item type the expanded message is returned as it is; otherwise the field
    ''' references in it are turned into user-friendly text.
    ''' </summary>
    Public ReadOnly Property CrossFieldValidationMessageUserReadable(ByVal rzItemType As ItemType, ByVal rzCache As CacheBase) As String
        Get
            If rzItemType Is Nothing Then
                Return CrossFieldValidationMessage
            Else
                Return rzItemType.ResolveFieldsGetUserFriendlyText(CrossFieldValidationMessage, rzCache)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Combines the rule's mandatory expression with the host form section's, unless the rule
    ''' carries the host-section marker, in which case the section is ignored and only the marker is
    ''' stripped. Section 'S' and rule 'R' give ' OR (S , R) '. Empty, "'FALSE'" or "'TRUE'" after
    ''' trimming is answered without the evaluator; anything else is resolved against the current
    ''' field values and evaluated, and any failure is rethrown as
    ''' FieldRuleMandatoryEvaluationException with the full exception text.
    ''' </summary>
    Public Shared Function IsMandatory(ByVal rzEvaluator As ExpressionEvaluator, _
                          ByVal rzFieldRule As FieldRule, _
                          ByVal rstrFieldID As String, _
                          ByVal rzFieldDefs As FieldDefCollection, _
                          ByVal rzFieldValues As FieldDataCollection, _
                          ByVal rzHostFormSection As FormSection) As Boolean

        Try
            'Combine expressions
            Dim zString As String = ""
            If rzFieldRule.MandatoryExpression.IndexOf("[OVERRIDES_HOSTFORMSECTION]", StringComparison.OrdinalIgnoreCase) > -1 Then 'Add parent child
                zString = rzFieldRule.MandatoryExpression.Replace("[OVERRIDES_HOSTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase)
            Else
                If rzHostFormSection.MandatoryExpression = "" Then
                    zString = rzFieldRule.MandatoryExpression
                Else
                    If rzFieldRule.MandatoryExpression = "" Then
                        zString = rzHostFormSection.MandatoryExpression
                    Else
                        zString = " OR (" & rzHostFormSection.MandatoryExpression & " , " & rzFieldRule.MandatoryExpression & ") "
                    End If
                End If
            End If

            Select Case zString.Trim.ToUpper
                Case "", "'FALSE'"
                    Return False
                Case "'TRUE'"
                    Return True
            End Select

            Return rzEvaluator.EvaluateToBoolean(ReferenceResolver.ResolveForEvaluation(zString, rzFieldDefs, rstrFieldID, True, rzEvaluator.WorkingCalendar, rzEvaluator.User, rzFieldValues))
        Catch ex As Exception
            Throw New FieldRuleMandatoryEvaluationException(rzFieldRule, rzHostFormSection, "", ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Applies the same combination and shortcuts as IsMandatory to the read-only expressions;
    ''' failures become FieldRuleReadOnlyException.
    ''' </summary>
    Public Shared Function IsReadOnly(ByVal rzEvaluator As ExpressionEvaluator, _
                          ByVal rzFieldRule As FieldRule, _
                          ByVal rstrFieldID As String, _
                          ByVal rzFieldDefs As FieldDefCollection, _
                          ByVal rzFieldValues As FieldDataCollection, _
                          ByVal rzHostFormSection As FormSection) As Boolean

        ' Declared outside the Try so the Finally block can see whether the status value was
        ' swapped. The flag stays False on the early returns, so nothing is restored then.
        Dim strStatusOriginalValue = ""
        Dim blnStatusSwapped As Boolean = False
        Try

            'Combine expressions
            Dim zString As String = ""
            If rzFieldRule.ReadOnlyExpression.IndexOf("[OVERRIDES_HOSTFORMSECTION]", StringComparison.OrdinalIgnoreCase) > -1 Then 'Add parent child
                zString = rzFieldRule.ReadOnlyExpression.Replace("[OVERRIDES_HOSTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase)
            Else
                If rzHostFormSection.ReadOnlyExpression = "" Then
                    zString = rzFieldRule.ReadOnlyExpression
                Else
                    If rzFieldRule.ReadOnlyExpression = "" Then
                        zString = rzHostFormSection.ReadOnlyExpression
                    Else
                        zString = " OR (" & rzHostFormSection.ReadOnlyExpression & " , " & rzFieldRule.ReadOnlyExpression & ") "
                    End If
                End If
            End If

            Select Case zString.Trim.ToUpper
                Case "", "'FALSE'"
                    Return False
                Case "'TRUE'"
                    Return True
            End Select

            'Blank out the current status value in the FieldDataCollection so that skipIfDbNullOrEmptyRulesOptimization is bypassed.  This allows  
            'readonly/invisible code to run for the statuses that are about to be disallowed by the workflow if the fieldvalue code is enabled to block and undo 
            'If the statusOriginalValue is set. the UI code should set the value back to this
            If rzFieldValues.Exists("FLD:O$CISTATUS") Then
                ' When the status field has changed and had a non-empty original, its Value is set
                ' back to OriginalValue for the evaluation, so the expression sees the status the
                ' item had before the pending change; an original 'Open' with a new 'Closed' is
                ' evaluated as 'Open'.
                If rzFieldValues("FLD:O$CISTATUS").IsChanged Then
                    If rzFieldValues("FLD:O$CISTATUS").OriginalValue <> "" Then
                        strStatusOriginalValue = rzFieldValues("FLD:O$CISTATUS").Value
                        blnStatusSwapped = True
                        rzFieldValues("FLD:O$CISTATUS").Value = rzFieldValues("FLD:O$CISTATUS").OriginalValue
                    End If
                End If
            End If

            Return rzEvaluator.EvaluateToBoolean(ReferenceResolver.ResolveForEvaluation(zString, rzFieldDefs, rstrFieldID, True, rzEvaluator.WorkingCalendar, rzEvaluator.User, rzFieldValues))
        Catch ex As Exception
            Throw New FieldRuleReadOnlyException(rzFieldRule, rzHostFormSection, "", ex.ToString)
        Finally
            ' Runs after the Return value has been computed and also when the exception is
            ' rethrown, so the changed status value is put back in both cases.
            If blnStatusSwapped Then rzFieldValues("FLD:O$CISTATUS").Value = strStatusOriginalValue
        End Try
    End Function

    ''' <summary>
    ''' Compares the normalized expression exactly, so only a rule whose whole read-only text is
    ''' TRUE or 'TRUE' qualifies; a marker prefix fails the match, and the host section is not
    ''' consulted.
    ''' </summary>
    Public Function IsReadOnlyUnconditionally() As Boolean
        'Simply checks if read only ALWAYS (that's what the 'TRUE' expression signifies
        Select Case ReadOnlyExpression
            Case "'TRUE'"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Checks one value against SimpleValidation alone; an empty rule or an empty value passes. A
    ''' 'REGEX:' rule is matched against the raw value; otherwise the expression is resolved and
    ''' evaluated. Success returns "", failure returns the expanded SimpleValidationMessage, and
    ''' evaluation problems are thrown as FieldRuleSimpleValidationEvaluationException.
    ''' </summary>
    Public Function ValidateInIsolation(ByVal rzEvaluator As ExpressionEvaluator, _
                                        ByVal rzFieldData As FieldData) As String

        Try 'Because we throw FieldRuleSimpleValidationEvaluationException errors

            If SimpleValidation = "" Then
                Return "" 'OK
            End If

            If rzFieldData.Value = "" Then 'Not providing a value for an mandatory not set field is handled by Mandatory Field code
                Return "" 'OK
            End If

            If SimpleValidation.ToUpper.StartsWith("REGEX:") Then
                'We have a regular expression
                Dim strRegEx As String = SimpleValidation.Substring("REGEX:".Length)
                Dim blnPasses As Boolean
                Try
                    ' IsMatch finds a match anywhere in the value, so a pattern needs ^ and $ to
                    ' constrain the whole value; '[0-9]+' accepts 'a1b'.
                    blnPasses = System.Text.RegularExpressions.Regex.IsMatch(rzFieldData.Value, strRegEx)
                Catch ex As Exception
                    Throw New FieldRuleSimpleValidationEvaluationException(Me, "Error parsing regular expression '" & strRegEx & "'", "Exception: " & ex.Message)
                End Try
                If blnPasses Then
                    Return "" 'OK
                Else
                    Return (SimpleValidationMessage)
                End If
            End If


            Dim zFieldValues As New FieldDataCollection
            zFieldValues.Add(rzFieldData)
            ' Only rzFieldData is supplied as field data, with no field definitions, so the
            ' resolver works from this field's value alone.
            Dim strDataForEvaluation As String = ReferenceResolver.ResolveForEvaluation(Me.SimpleValidation, Nothing, Me.FieldID, False, rzEvaluator.WorkingCalendar, rzEvaluator.User, zFieldValues)
            ' A '[' anywhere after resolution, together with a ']' past the first character, is
            ' taken as an unresolved symbolic and thrown as an error instead of being evaluated.
            If strDataForEvaluation.IndexOf("[") >= 0 AndAlso strDataForEvaluation.IndexOf("]") > 0 Then
                Throw New FieldRuleSimpleValidationEvaluationException(Me, "There is an illegal Simple Validation Symbolic defined. Valid Symbolics for the SimpleValidation are [THIS], [ISCHANGED], [NOW..] and [TODAY..]", "")
            End If
            Dim blnPass As Boolean = rzEvaluator.EvaluateToBoolean(strDataForEvaluation)
            If blnPass Then
                Return "" 'OK
            End If
            Return (SimpleValidationMessage)

        Catch ex As FieldRuleSimpleValidationEvaluationException
            Throw
        Catch ex As Exception
            Throw New FieldRuleSimpleValidationEvaluationException(Me, "", ex.ToString)
        End Try

    End Function


    ''' <summary>
    ''' Resolves the cross-field rule against the full field definitions and current values, then
    ''' evaluates it: False returns the user-readable failure message and True returns "". An
    ''' exception from resolution or evaluation is rethrown with the resolved text, which is still
    ''' empty if resolution itself failed.
    ''' </summary>
    Public Function ValidateCrossField(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldValues As FieldDataCollection, ByVal rzItemType As ItemType, ByVal rzCache As CacheBase) As String

        If Me.CrossFieldValidation = "" Then Return "" 'Tests pass

        Dim strCrossFieldExpression As String = ""
        Try
            strCrossFieldExpression = ReferenceResolver.ResolveForEvaluation(Me.CrossFieldValidation, rzFieldDefs, Me.FieldID, True, rzEvaluator.WorkingCalendar, rzEvaluator.User, rzFieldValues)
            If rzEvaluator.EvaluateToBoolean(strCrossFieldExpression) Then
                Return ""
            Else
                Return Me.CrossFieldValidationMessageUserReadable(rzItemType, rzCache)
            End If
        Catch ex As Exception
            Throw New FieldRuleCrossFieldValidationEvaluationException(Me, "Resolved Expression: " & strCrossFieldExpression, ex.ToString & vbCrLf)
        End Try

    End Function

    ''' <summary>
    ''' The accepted set is the same list of types that CalculateFieldValue and
    ''' ValidateCalculationFormula convert; types such as Attachments and History return False.
    ''' </summary>
    Public Shared Function IsCalculatableField(ByVal rFieldType As FieldDef.FieldType) As Boolean
        Select Case rFieldType
            Case FieldDef.FieldType.Alphanumeric, FieldDef.FieldType.Integer, FieldDef.FieldType.Float, FieldDef.FieldType.Hexadecimal, FieldDef.FieldType.Binary, FieldDef.FieldType.Date, FieldDef.FieldType.Time, FieldDef.FieldType.DateTime, _
                    FieldDef.FieldType.SelectionListRestricted, FieldDef.FieldType.CIObject, FieldDef.FieldType.YesNo, FieldDef.FieldType.Text, FieldDef.FieldType.Group, FieldDef.FieldType.User, FieldDef.FieldType.Group_User, FieldDef.FieldType.Group_OptUser, _
                    FieldDef.FieldType.SelectionListUnrestricted, FieldDef.FieldType.CIBucket, FieldDef.FieldType.CIStatus
                Return True
            Case Else
                Return False
        End Select
    End Function

    'Calculate and validate a field value 
    'NOTE: When the given field cannot be calculated or the calculated value is invalid then we return a string of "" to indicate that. 
    'NOTE:  If a calculation formula does not exist for the field then a "" result indicates a failure to validate
    Public Function CalculateFieldValue(ByVal rzFieldDef As FieldDef, _
                                        ByVal rzEvaluator As ExpressionEvaluator, _
                                        ByVal rzFieldDefs As FieldDefCollection, _
                                        ByVal rzFieldValues As FieldDataCollection, _
                                        ByVal rzCache As CacheBase) As String
        'CAREFUL:  We want to act as if the formula being evaluated belongs to the fieldbeing set, so if it references itself with a generic reference then it is relative to the field being set
        Dim strValue As String = ""
        Try
            ' Each case converts the evaluator's result into that type's stored text: a Float
            ' result of 2.5 becomes '2.5' in the current culture, and a YesNo result becomes
            ' 'True' or 'False'.
            Dim zString As String = ReferenceResolver.ResolveForEvaluation(Me.CalculationFormula, rzFieldDefs, "", True, rzEvaluator.WorkingCalendar, rzEvaluator.User, rzFieldValues)

            ' A type outside this Select leaves strValue empty, and the method then returns ""
            ' whatever ValidateFieldValue reports, because both of its branches return "" in that
            ' case.
            Select Case rzFieldDef.Type

                Case FieldDef.FieldType.Alphanumeric, FieldDef.FieldType.SelectionListRestricted, FieldDef.FieldType.CIObject, _
                        FieldDef.FieldType.Text, FieldDef.FieldType.Group, FieldDef.FieldType.User, FieldDef.FieldType.Group_User, FieldDef.FieldType.Group_OptUser, _
                        FieldDef.FieldType.SelectionListUnrestricted, _
                        FieldDef.FieldType.CIBucket, FieldDef.FieldType.CIStatus
                    strValue = rzEvaluator.EvaluateToString(zString)

                Case FieldDef.FieldType.Date
                    strValue = New CimeraDate(rzEvaluator.EvaluateToDateTime(zString)).ToString

                Case FieldDef.FieldType.DateTime
                    strValue = New CimeraDateTime(rzEvaluator.EvaluateToDateTime(zString), CimeraDateTime.TimeZoneMode.eUTC).ToString(CimeraDateTime.TimeZoneMode.eUTC)

                Case FieldDef.FieldType.Time
                    strValue = New CimeraTime(rzEvaluator.EvaluateToDateTime(zString)).ToString

                Case FieldDef.FieldType.Integer, FieldDef.FieldType.Hexadecimal, FieldDef.FieldType.Binary
                    strValue = rzEvaluator.EvaluateToInteger(zString).ToString

                Case FieldDef.FieldType.Float
                    strValue = rzEvaluator.EvaluateToFloat(zString).ToString

                Case FieldDef.FieldType.YesNo
                    strValue = rzEvaluator.EvaluateToBoolean(zString).ToString

            End Select
        Catch ex As Exception
            Return ""
        End Try

        ' The computed text must also pass the field definition's own ValidateFieldValue to be
        ' returned; otherwise the result is "".
        If rzFieldDef.ValidateFieldValue(strValue, rzCache) = "" Then
            Return strValue
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Anything that is not a FieldRule, Nothing included, is unequal; FieldRule values go to the
    ''' typed overload.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Not (TypeOf obj Is FieldRule) Then Return False
        Return Equals(DirectCast(obj, FieldRule))
    End Function

    ''' <summary>
    ''' Compares every serialized field. The strings use VB's '&lt;&gt;', under which Nothing and ""
    ''' count as equal, and the two collections are compared through their own Equals with True as
    ''' the second argument.
    ''' </summary>
    Public Overloads Function Equals(other As FieldRule) As Boolean Implements IEquatable(Of FieldRule).Equals
        If other Is Nothing Then Return False
        If Me.FieldID <> other.FieldID Then Return False
        If Me.DefaultValue <> other.DefaultValue Then Return False
        If Me.ReadOnlyExpressionString <> other.ReadOnlyExpressionString Then Return False
        If Me.MandatoryExpressionString <> other.MandatoryExpressionString Then Return False
        If Me.Thresholds.Equals(other.Thresholds, True) = False Then Return False
        If Me.SimpleValidation <> other.SimpleValidation Then Return False
        If Me.SimpleValidationMessageString <> other.SimpleValidationMessageString Then Return False
        If Me.CrossFieldValidation <> other.CrossFieldValidation Then Return False
        If Me.CrossFieldValidationMessageString <> other.CrossFieldValidationMessageString Then Return False
        If Me.Comments <> other.Comments Then Return False
        If Me.CalculationFormula <> other.CalculationFormula Then Return False
        If Me.ConditionalValues.Equals(other.ConditionalValues, True) = False Then Return False
        Return True
    End Function

End Class
