' Models one form section: its identity, display flags, position preferences, three condition
' expressions (read-only, mandatory, hide), thresholds and comments. Sections are layered: a
' parent is copied and then MergeChild applies an override. In the override, "#I" strings and
' Inherit enum values keep the parent's value, and expressions are replaced or OR-combined
' depending on the [OVERRIDES_PARENTFORMSECTION] marker. A section round-trips through a
' positional SerializedObject (also used by Clone) and through named XML tags. CacheValidation
' checks a finished section with the shared validators, and IsHideFromForm evaluates the hide
' expression at run time.
Imports System.Linq

Public Class FormSection : Implements ICimeraSerializable, ICimeraSerializableXML, IEquatable(Of FormSection), INegotiatePosition
  ''' <summary>
  ''' Upper-cased by the main and XML constructors but taken as stored by the SerializedObject
  ''' constructor.
  ''' </summary>
  Public ID As String
  Public Name As String
  Public Description As String
  Public ShowExpanded As FormDisplayItem.InheritableBoolean
  Public PreferredPosition As PreferredPositionEnum
  Public PositionNegotiation As PositionNegotiationEnum
  ''' <summary>
  ''' The three expression fields hold raw text; the matching read-only properties return the
  ''' converted form from FieldRule.ConvertExpressionToInfragisticsTolerantString.
  ''' </summary>
  Public ReadOnlyExpressionString As String
  Public MandatoryExpressionString As String
  Public HideFromLists As FormDisplayItem.InheritableBoolean
  Public HideFromDisplayItemExpressionString As String
  Public Comments As String
  Public Thresholds As FieldThresholds
  ''' <summary>
  ''' In this class it appears only in the ValidateId message; the check itself is left to
  ''' CimeraObject.IsValidCimeraObjectId.
  ''' </summary>
  Public Const MAX_OBJECTID_LENGTH As Integer = 50
  Public Const MAX_NAME_LENGTH As Integer = 50
  Public Const MAX_DESC_LENGTH As Integer = 250

  ''' <summary>
  ''' The section ID is upper-cased here, and Thresholds always starts as an empty collection
  ''' because there is no parameter for it.
  ''' </summary>
  Public Sub New(
                 ByVal rstrSectionID As String,
                 ByVal rstrName As String,
                 ByVal rstrDescription As String,
                 ByVal reShowExpanded As FormDisplayItem.InheritableBoolean,
                 ByVal rePreferredPosition As PreferredPositionEnum,
                 ByVal rePositionNegotiation As PositionNegotiationEnum,
                 ByVal rstrReadOnlyExpression As String,
                 ByVal rstrMandatoryExpression As String,
                 ByVal reHideFromLists As FormDisplayItem.InheritableBoolean,
                 ByVal rstrHideFromDisplayItemExpression As String,
                 ByVal rstrComments As String
                )
    Me.ID = rstrSectionID.ToUpper
    Me.Name = rstrName
    Me.Description = rstrDescription
    Me.ShowExpanded = reShowExpanded
    Me.PreferredPosition = rePreferredPosition
    Me.PositionNegotiation = rePositionNegotiation
    Me.ReadOnlyExpressionString = rstrReadOnlyExpression
    Me.MandatoryExpressionString = rstrMandatoryExpression
    Me.HideFromLists = reHideFromLists
    Me.HideFromDisplayItemExpressionString = rstrHideFromDisplayItemExpression
    Me.Comments = rstrComments
    Thresholds = New FieldThresholds
  End Sub

  ''' <summary>
  ''' Defaults: empty description and expressions, expanded, middle position, negotiated after, and
  ''' not hidden from lists.
  ''' </summary>
  Public Sub New(ByVal rstrSectionID As String, ByVal rstrName As String)
    Me.New(rstrSectionID, rstrName, "", FormDisplayItem.InheritableBoolean.Yes, PreferredPositionEnum.Middle, PositionNegotiationEnum.After, "", "", FormDisplayItem.InheritableBoolean.No, "", "")
  End Sub
  ''' <summary>
  ''' Create a new form section by merging an override section with a parent section.   
  ''' 
  ''' The resulting object has the ID of the parent.
  ''' </summary>
  Public Sub New(ByVal rzParentSection As FormSection, ByVal rzChildSection As FormSection)
    Me.New(rzParentSection.SerializeObject)
    MergeChild(rzChildSection)
  End Sub

  Public Sub MergeChild(ByVal rzChildSection As FormSection)

    ' Any child value other than "#I", including an empty string, replaces the parent's name; the
    ' same rule applies to Description.
    If rzChildSection.Name <> "#I" Then
      Name = rzChildSection.Name
    End If
    If rzChildSection.Description <> "#I" Then
      Description = rzChildSection.Description
    End If
    ' Enum fields follow the same rule: only the Inherit value leaves the parent's setting in
    ' place.
    If rzChildSection.ShowExpanded <> FormDisplayItem.InheritableBoolean.Inherit Then
      ShowExpanded = rzChildSection.ShowExpanded
    End If
    If rzChildSection.PositionNegotiation <> PositionNegotiationEnum.Inherit Then
      Me.PositionNegotiation = rzChildSection.PositionNegotiation
    End If
    If rzChildSection.PreferredPosition <> PreferredPositionEnum.Inherit Then
      Me.PreferredPosition = rzChildSection.PreferredPosition
    End If

    ' If the child has the marker (any case), it replaces the parent with the marker stripped;
    ' otherwise an empty side yields the other side, and two non-empty expressions combine.
    ' Example: parent "A" and child "B" give " OR (A , B)". The strings come from the converted
    ' properties, so the stored result is in converted form.
    If rzChildSection.ReadOnlyExpression.IndexOf("[OVERRIDES_PARENTFORMSECTION]", StringComparison.OrdinalIgnoreCase) > -1 Then
      Me.ReadOnlyExpressionString = rzChildSection.ReadOnlyExpression.Replace("[OVERRIDES_PARENTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase)
    ElseIf ReadOnlyExpression = "" Then
      Me.ReadOnlyExpressionString = rzChildSection.ReadOnlyExpression
    ElseIf rzChildSection.ReadOnlyExpression = "" Then
      Me.ReadOnlyExpressionString = Me.ReadOnlyExpression
    Else
      Me.ReadOnlyExpressionString = " OR (" & ReadOnlyExpression & " , " & rzChildSection.ReadOnlyExpression & ")"
    End If

    If rzChildSection.MandatoryExpression.IndexOf("[OVERRIDES_PARENTFORMSECTION]", StringComparison.OrdinalIgnoreCase) > -1 Then
      Me.MandatoryExpressionString = rzChildSection.MandatoryExpression.Replace("[OVERRIDES_PARENTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase)
    ElseIf MandatoryExpression = "" Then
      Me.MandatoryExpressionString = rzChildSection.MandatoryExpression
    ElseIf rzChildSection.MandatoryExpression = "" Then
      Me.MandatoryExpressionString = Me.MandatoryExpression
    Else
      Me.MandatoryExpressionString = " OR (" & MandatoryExpression & " , " & rzChildSection.MandatoryExpression & ")"
    End If

    ' A non-empty child list replaces the parent's thresholds as a whole, and the child's
    ' FieldThresholds instance is then shared by both sections.
    If rzChildSection.Thresholds.Count > 0 Then
      Me.Thresholds = rzChildSection.Thresholds
    End If

    If rzChildSection.HideFromLists <> FormDisplayItem.InheritableBoolean.Inherit Then
      HideFromLists = rzChildSection.HideFromLists
    End If

    ' The hide expression uses the same replace-or-combine choice as the read-only and mandatory
    ' expressions.
    If rzChildSection.HideFromDisplayItemExpression.IndexOf("[OVERRIDES_PARENTFORMSECTION]") > -1 Then
      Me.HideFromDisplayItemExpressionString = rzChildSection.HideFromDisplayItemExpression.Replace("[OVERRIDES_PARENTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase)
    ElseIf HideFromDisplayItemExpression = "" Then
      Me.HideFromDisplayItemExpressionString = rzChildSection.HideFromDisplayItemExpression
    ElseIf rzChildSection.HideFromDisplayItemExpression = "" Then
      Me.HideFromDisplayItemExpressionString = Me.HideFromDisplayItemExpression
    Else
      HideFromDisplayItemExpressionString = " OR (" & HideFromDisplayItemExpression & " , " & rzChildSection.HideFromDisplayItemExpression & ")"
    End If
    ' Comments accumulate, with the parent's text first and the child's on a new line.
    If rzChildSection.Comments <> "" Then
      If Me.Comments <> "" Then
        Me.Comments &= ControlChars.NewLine
      End If
      Me.Comments &= rzChildSection.Comments
    End If
  End Sub

  ''' <summary>
  ''' Same defaults as the two-argument constructor, but with an empty name.
  ''' </summary>
  Public Shared Function NewSkeleton(ByVal rSectionId As String) As FormSection
    Return New FormSection(rSectionId, "", "", FormDisplayItem.InheritableBoolean.Yes, PreferredPositionEnum.Middle, PositionNegotiationEnum.After, "", "", FormDisplayItem.InheritableBoolean.No, "", "")
  End Function

  ''' <summary>
  ''' Every inheritable value is set to its inherit marker and every expression is empty, so merging
  ''' an unedited override leaves the parent's values in place.
  ''' </summary>
  Public Shared Function NewOverrideSkeleton(ByVal rSectionId As String) As FormSection
    Return New FormSection(rSectionId, "#I", "#I", FormDisplayItem.InheritableBoolean.Inherit, PreferredPositionEnum.Inherit, PositionNegotiationEnum.Inherit, "", "", FormDisplayItem.InheritableBoolean.Inherit, "", "")
  End Function

  ''' <summary>
  ''' Copies by writing to and reading back from a SerializedObject, so it relies on that round trip
  ''' covering every field.
  ''' </summary>
  Public Function Clone() As FormSection
    Return New FormSection(Me.SerializeObject())
  End Function

  ''' <summary>
  ''' The stripped expressions come from the converted properties, so the copy stores them in
  ''' converted form.
  ''' </summary>
  Public Function CloneRemovingParentOverrides() As FormSection
    Dim rzSection = Me.Clone()
    rzSection.ReadOnlyExpressionString = rzSection.ReadOnlyExpression.Replace("[OVERRIDES_PARENTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase)
    rzSection.MandatoryExpressionString = rzSection.MandatoryExpression.Replace("[OVERRIDES_PARENTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase)
    rzSection.HideFromDisplayItemExpressionString = rzSection.HideFromDisplayItemExpression.Replace("[OVERRIDES_PARENTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase)
    Return rzSection
  End Function

  ''' <summary>
  ''' Reads by position; enums come back from their integer text, and the nested thresholds object
  ''' sits at index 8.
  ''' </summary>
  Public Sub New(ByVal rzSO As SerializedObject)
    Me.ID = rzSO.GetString(0)
    Me.Name = rzSO.GetString(1)
    Me.Description = rzSO.GetString(2)
    Me.ShowExpanded = CInt(rzSO.GetString(3))
    Me.PreferredPosition = CInt(rzSO.GetString(4))
    Me.PositionNegotiation = CInt(rzSO.GetString(5))
    Me.ReadOnlyExpressionString = rzSO.GetString(6)
    Me.MandatoryExpressionString = rzSO.GetString(7)
    Me.Thresholds = New FieldThresholds(rzSO.GetSO(8))
    Me.HideFromLists = CInt(rzSO.GetString(9))
    Me.HideFromDisplayItemExpressionString = rzSO.GetString(10)
    Me.Comments = rzSO.GetString(11)
  End Sub

  ''' <summary>
  ''' Tag names match XMLSerializeObject. Missing read-only, mandatory and comment tags become
  ''' empty, missing thresholds become an empty set, and a missing ShowExpanded tag means Yes.
  ''' </summary>
  Public Sub New(rzXMLSerializedObject As XMLSerializedObject)
    ID = rzXMLSerializedObject.GetValue("SectionID").ToUpper
    Name = rzXMLSerializedObject.GetValue("Name")
    Description = rzXMLSerializedObject.GetValue("Description")
    PreferredPosition = CInt(rzXMLSerializedObject.GetValue("PreferredPosition"))
    PositionNegotiation = CInt(rzXMLSerializedObject.GetValue("PositionNegotiation"))
    ReadOnlyExpressionString = rzXMLSerializedObject.GetValue("ReadOnlyExpression", "")
    MandatoryExpressionString = rzXMLSerializedObject.GetValue("MandatoryExpression", "")
    If rzXMLSerializedObject.Exists("Thresholds") Then
      Thresholds = New FieldThresholds(rzXMLSerializedObject.GetSerializedObject("Thresholds"))
    Else
      Thresholds = New FieldThresholds()
    End If
    If rzXMLSerializedObject.Exists("ShowExpanded") Then
      ' The "2" fallback only matters if the tag exists but GetValue finds no value.
      ShowExpanded = CInt(rzXMLSerializedObject.GetValue("ShowExpanded","2"))
    Else
      ShowExpanded = FormDisplayItem.InheritableBoolean.Yes
    End If
    HideFromLists = CInt(rzXMLSerializedObject.GetValue("HideFromLists", "2"))
    If rzXMLSerializedObject.Exists("HideFromDisplayItemExpression") Then
      HideFromDisplayItemExpressionString = rzXMLSerializedObject.GetValue("HideFromDisplayItemExpression")
    Else
      ' Upgrade HideFromDisplayItem boolean flag to HideFromDisplayItemExpression
      Dim flag as Integer = CInt(rzXMLSerializedObject.GetValue("HideFromDisplayItem", "2"))
      HideFromDisplayItemExpressionString = ""
      ' Only 1 becomes "TRUE"; the default 2 or any other value leaves the expression empty, which
      ' IsHideFromForm treats as not hidden.
      If flag = 1 Then
        HideFromDisplayItemExpressionString = "TRUE"
      End If
    End If
    Comments = rzXMLSerializedObject.GetValue("Comments", "")
  End Sub

  ''' <summary>
  ''' The array order defines the indices read by the SerializedObject constructor: thresholds at 8,
  ''' HideFromLists at 9, then the hide expression and comments.
  ''' </summary>
  Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
    Return New SerializedObject(Me.GetType().Name, Nothing, New Object() {Me.ID, Me.Name, Me.Description, Me.ShowExpanded, Me.PreferredPosition, Me.PositionNegotiation, Me.ReadOnlyExpressionString, Me.MandatoryExpressionString, Me.Thresholds, Me.HideFromLists,
                                                                          Me.HideFromDisplayItemExpressionString, Me.Comments})
  End Function

  ''' <summary>
  ''' Writes the raw expression strings, not the converted properties, so XML keeps the stored text.
  ''' </summary>
  Public Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
    Return rzXMLSerializer.CreateObjectNode(Me.GetType().Name, Nothing, New Xml.XmlNode() {rzXMLSerializer.CreateNode("SectionID", Me.ID),
                                                                                           rzXMLSerializer.CreateNode("Name", Me.Name),
                                                                                           rzXMLSerializer.CreateNode("Description", Me.Description),
                                                                                           rzXMLSerializer.CreateNode("ShowExpanded", CStr(Me.ShowExpanded)),
                                                                                           rzXMLSerializer.CreateNode("PreferredPosition", CStr(Me.PreferredPosition)),
                                                                                           rzXMLSerializer.CreateNode("PositionNegotiation", CStr(Me.PositionNegotiation)),
                                                                                           rzXMLSerializer.CreateNode("ReadOnlyExpression", ReadOnlyExpressionString),
                                                                                           rzXMLSerializer.CreateNode("MandatoryExpression", MandatoryExpressionString),
                                                                                           rzXMLSerializer.CreateNode("Thresholds", CType(Thresholds, ICimeraSerializableXML)),
                                                                                           rzXMLSerializer.CreateNode("HideFromLists", CStr(Me.HideFromLists)),
                                                                                           rzXMLSerializer.CreateNode("HideFromDisplayItemExpression", Me.HideFromDisplayItemExpressionString),
                                                                                           rzXMLSerializer.CreateNode("Comments", Me.Comments)
                                                                                          })
  End Function
  Public Function GetXMLFormattedString() As String
    Return CimeraXMLSerializer.GetXMLFormattedString(Me)
  End Function

  ''' <summary>
  ''' Each problem is added to rzCacheMsgs instead of stopping the check, so one call reports every
  ''' failure. An empty ID skips the ID check, and a leftover "#I" or Inherit is an error because a
  ''' standalone section has no parent.
  ''' </summary>
  Public Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzFormSections As FormSectionCollection, ByVal rzFieldDefs As FieldDefCollection, ByVal rzCacheMsgs As CacheValidationMessages)
    Dim s As String = ""
    If ID <> "" Then
      s = FormSection.ValidateId(Me.ID)
      If s <> "" Then rzCacheMsgs.AddError(s)
    End If
    If Name = "#I" Then
      rzCacheMsgs.AddError("Section '" & ID & "' name is set to be 'Inherited' but there is nothing to inherit from.")
    Else
      s = FormSection.ValidateName(Me.Name, Me.ID, rzFormSections)
      If s <> "" Then rzCacheMsgs.AddError(s)
    End If
    If Description = "#I" Then
      rzCacheMsgs.AddError("Section '" & Name & "' (" & ID & ") description is set to be 'Inherited' but there is nothing to inherit from.")
    Else
      s = FormSection.ValidateDescription(Me.Description)
      If s <> "" Then rzCacheMsgs.AddError("Section '" & Name & "' (" & ID & "): " & s)
    End If

    If PreferredPosition = PreferredPositionEnum.Inherit Then
      rzCacheMsgs.AddError("Section '" & Name & "' (" & ID & ") Preferred Position set to be 'Inherited' but there is nothing to inherit from.")
    End If
    If PositionNegotiation = PositionNegotiationEnum.Inherit Then
      rzCacheMsgs.AddError("Section '" & Name & "' (" & ID & ") Position Negotiation set to be 'Inherited' but there is nothing to inherit from.")
    End If


    ' Supplies the symbolic values $MODE$ and $ITEM-TYPE-HAS-PARENT$ (with CREATE and TRUE) so
    ' that expressions using them can be evaluated while validating.
    Dim lzSymbolicValues As StringCollection = New StringCollection()
    lzSymbolicValues.Add("CREATE", "$MODE$")
    lzSymbolicValues.Add("TRUE", "$ITEM-TYPE-HAS-PARENT$")

    ' The evaluator uses the working calendar and the "USR:$ADMIN" user from the cache, and is
    ' disposed when the block ends.
    Using lzEvaluator As ExpressionEvaluator = New ExpressionEvaluator(rzCache.CimeraDb.WorkingCalendar, rzCache.Users("USR:$ADMIN"), lzSymbolicValues)
      ' The mandatory and read-only expressions go to FieldRule's validators, while the hide
      ' expression goes through this class's wrapper, which strips the marker first.
      s = FieldRule.ValidateMandatoryExpression(Me.MandatoryExpression, Me.ID, lzEvaluator, rzFieldDefs)
      If s <> "" Then rzCacheMsgs.AddError("Section '" & Name & "' (" & ID & "): " & s)

      s = FieldRule.ValidateReadOnlyExpression(Me.ReadOnlyExpression, Me.ID, lzEvaluator, rzFieldDefs)
      If s <> "" Then rzCacheMsgs.AddError("Section '" & Name & "' (" & ID & "): " & s)

      s = FormSection.ValidateHideFromDisplayItemExpression(Me.HideFromDisplayItemExpression, Me.ID, lzEvaluator, rzFieldDefs)
      If s <> "" Then rzCacheMsgs.AddError("Section '" & Name & "' (" & ID & "): " & s)

      s =Thresholds.ValidateThresholds(Nothing, lzEvaluator, rzFieldDefs)
      If s <> "" Then rzCacheMsgs.AddError("Section '" & Name & "' (" & ID & "): " & s)
    End Using
  End Sub

  ''' <summary>
  ''' Returns an empty string when valid, otherwise the message for the first failed check; the TAB:
  ''' prefix test ignores case.
  ''' </summary>
  Public Shared Function ValidateId(ByVal rstrId As String) As String
    If Not rstrId.ToUpper.StartsWith("TAB:") Then
      Return "Section ID '" & rstrId & "' does not begin with TAB:"
    End If

    If Not CimeraObject.IsValidCimeraObjectId(rstrId) Then
      Return "Section Id '" & rstrId & "' is invalid format or exceeds " & FormSection.MAX_OBJECTID_LENGTH & " characters"
    End If

    Return ""
  End Function


  ''' <summary>
  ''' Checks run in order and stop at the first failure: empty, longer than 50 characters, then a
  ''' name already used by another section.
  ''' </summary>
  Public Shared Function ValidateName(ByVal rstrName As String, rstrId As string, ByVal rzformSections As FormSectionCollection) As String
    If rstrName = "" Then
      Return "Name must be specified"
    End If

    If rstrName.Length > FormSection.MAX_NAME_LENGTH Then
      Return "Name '" & rstrName & "' is longer than " & FormSection.MAX_NAME_LENGTH & " characters"
    End If

    If Not IsNameUnique(rstrId, rstrName, rzformSections) Then
      Return "Name must be unique. There is another Section with the name '" & rstrName & "'"
    End If

    Return ""
  End Function

    ''' <summary>
    ''' Only length is checked, so an empty description passes; 251 characters fails.
    ''' </summary>
    Public Shared Function ValidateDescription(ByVal rstrDesc As String) As String
    If rstrDesc.Length > FormSection.MAX_DESC_LENGTH Then
      Return "Description is longer than " & FormSection.MAX_DESC_LENGTH & " characters"
    End If
    Return ""
  End Function

  ''' <summary>
  ''' Validates with the no-symbolics FieldRule variant.
  ''' </summary>
  Public Shared Function ValidateReadOnlyExpression(ByVal rstrReadOnlyExpression As String, ByVal rstrFieldId As String, ByVal rzEvaluator As ExpressionEvaluator, rzFieldDefs As FieldDefCollection) As String
    ' Remove reference to parent section which we decided to leave at the UI level.
    Return FieldRule.ValidateReadOnlyExpressionNoSymbolics(rstrReadOnlyExpression.Replace("[OVERRIDES_PARENTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase), rstrFieldId, rzEvaluator, rzFieldDefs)
  End Function

  Public Shared Function ValidateMandatoryExpression(ByVal rstrMandatoryExpression As String, ByVal rstrFieldId As String, ByVal rzEvaluator As ExpressionEvaluator, rzFieldDefs As FieldDefCollection) As String
    ' Remove reference to parent section which we decided to leave at the UI level.
    Return FieldRule.ValidateMandatoryExpressionNoSymbolics(rstrMandatoryExpression.Replace("[OVERRIDES_PARENTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase), rstrFieldId, rzEvaluator, rzFieldDefs)
  End Function


  Public Shared Function ValidateHideFromDisplayItemExpression(ByVal rstrHideExpression As String, ByVal rstrFieldId As String, ByVal rzEvaluator As ExpressionEvaluator, rzFieldDefs As FieldDefCollection) As String
    ' Remove reference to parent section which we decided to leave at the UI level.
    Return FormDisplayItem.ValidateHideFromDisplayItemExpressionNoSymbolics(rstrHideExpression.Replace("[OVERRIDES_PARENTFORMSECTION]", "", StringComparison.OrdinalIgnoreCase), rstrFieldId, rzEvaluator, rzFieldDefs)
  End Function

  ''' <summary>
  ''' Names are compared case-insensitively, and the section with the same ID is skipped so a
  ''' section never clashes with itself. Example: "Details" against "DETAILS" under a different ID
  ''' returns False.
  ''' </summary>
  Public Shared Function IsNameUnique(ByVal rstrId As String, ByVal rstrName As String, ByVal rzFormSections As FormSectionCollection) As Boolean
    For Each rzFS As FormSection In rzFormSections
      If rzFS.ID <> rstrId AndAlso rzFS.Name.ToUpper = rstrName.ToUpper Then Return False
    Next
    Return True
  End Function

' Expose this enum to use in interfaces

  Public Function GetPreferredPosition() As PreferredPositionEnum Implements INegotiatePosition.GetPreferredPosition
    Return PreferredPosition
  End Function

  Public Function GetPositionNegotiation() As PositionNegotiationEnum Implements INegotiatePosition.GetPositionNegotiation
    Return PositionNegotiation
  End Function

' Return expressions converting symbol names to a string 

  Public ReadOnly Property ReadOnlyExpression() As String
    Get
      Return FieldRule.ConvertExpressionToInfragisticsTolerantString(ReadOnlyExpressionString)
    End Get
  End Property

  ''' <summary>
  ''' Default indexed property; it resolves the raw stored string, not the converted form, into
  ''' user-facing text.
  ''' </summary>
  Default Public ReadOnly Property ReadOnlyExpressionUserReadable(ByVal rzItemType As ItemType, ByVal rzCache As CacheBase) As String
    Get
    Return rzItemType.ResolveFieldsGetUserFriendlyText(ReadOnlyExpressionString, rzCache)
  End Get
  End Property

  Public ReadOnly Property MandatoryExpression() As String
    Get
      Return FieldRule.ConvertExpressionToInfragisticsTolerantString(MandatoryExpressionString)
    End Get
  End Property

  Public ReadOnly Property MandatoryExpressionUserReadable(ByVal rzItemType As ItemType, ByVal rzCache As CacheBase) As String
    Get
      Return rzItemType.ResolveFieldsGetUserFriendlyText(Me.MandatoryExpressionString, rzCache)
    End Get
  End Property

  Public ReadOnly Property HideFromDisplayItemExpressionUserReadable(ByVal rzItemType As ItemType, ByVal rzCache As CacheBase) As String
    Get
      Return rzItemType.ResolveFieldsGetUserFriendlyText(Me.HideFromDisplayItemExpressionString, rzCache)
    End Get
  End Property

  Public ReadOnly Property HideFromDisplayItemExpression() As String
    Get
      Return FieldRule.ConvertExpressionToInfragisticsTolerantString(HideFromDisplayItemExpressionString)
    End Get
  End Property

  ''' <summary>
  ''' Gives one readable entry per threshold expression, in the same order.
  ''' </summary>
  Public ReadOnly Property ThresholdsUserReadable(ByVal rzItemType As ItemType, ByVal rzCache As CacheBase) As Strings
    Get
      Dim s As new Strings
      For Each expr as String In Thresholds
        s.Add(rzItemType.ResolveFieldsGetUserFriendlyText(expr, rzCache))
      Next
      Return s
    End Get
  End Property

  ''' <summary>
  ''' Empty or 'FALSE' and 'TRUE' (quoted, compared after upper-casing the converted expression) are
  ''' answered without evaluation; anything else has field references resolved against rzFieldValues
  ''' and is then evaluated.
  ''' </summary>
  Public Function IsHideFromForm(rzEvaluator As ExpressionEvaluator, rzFieldDefs As FieldDefCollection, rzFieldValues As FieldDataCollection) As Boolean
    Try
      Select Case(HideFromDisplayItemExpression.ToUpper)
        Case "", "'FALSE'" : Return False
        Case "'TRUE'" : Return True
      End Select
      Return rzEvaluator.EvaluateToBoolean(ReferenceResolver.ResolveForEvaluation(HideFromDisplayItemExpression, rzFieldDefs,"",true,rzEvaluator.WorkingCalendar, rzEvaluator.User, rzFieldValues))

    Catch e As Exception
      ' Any failure, from resolving or evaluating, is rethrown as a section-specific exception
      ' that carries the original exception text.
      Throw New SectionHideFromDisplayFormEvaluationException(Me,"",e.ToString())
    End Try
  End Function

  ''' <summary>
  ''' Nothing or any object that is not a FormSection gives False.
  ''' </summary>
  Public Overloads Overrides Function Equals(obj As Object) As Boolean
    If TypeOf obj Is FormSection Then
      Return Equals(CType(Obj,FormSection))
    Else
      Return False
  End If
  End Function

  ''' <summary>
  ''' Compares raw stored strings exactly, including case, and compares thresholds through the
  ''' Strings overload with its flag set to True.
  ''' </summary>
  Public Overloads Function Equals(other As FormSection) As Boolean Implements IEquatable(Of FormSection).Equals
    If other Is Nothing then
      Return False
    End If
    If ID <> other.ID Then Return False
    If Name <> other.Name Then Return False
    If Description <> other.Description Then Return False
    If ShowExpanded <> other.ShowExpanded Then Return False
    If PreferredPosition <> other.PreferredPosition Then Return False
    If PositionNegotiation <> other.PositionNegotiation Then Return False
    If ReadOnlyExpressionString <> other.ReadOnlyExpressionString Then Return False
    If MandatoryExpressionString <> other.MandatoryExpressionString Then Return False
    If HideFromLists <> other.HideFromLists Then Return False
    If HideFromDisplayItemExpressionString <> other.HideFromDisplayItemExpressionString Then Return False
    If Comments <> other.Comments Then Return False
    If Not Thresholds.Equals(CType(other.Thresholds, Strings), TRUE) Then Return False
    Return True
  End Function

End Class
