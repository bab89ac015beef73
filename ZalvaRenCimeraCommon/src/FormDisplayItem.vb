' Holds the layout settings for one form display item, which shows a field, a valid link or a
' custom action depending on the prefix of ObjectID. It also lets a child item inherit from a
' parent item. A value that means "inherit" (-1, an Inherit enum member, or the marker "#I") is
' filled from the parent by MergeChild, and the two-item constructor merges into a copy of the
' parent rather than the parent itself. Items are saved as a positional SerializedObject or as
' named XML nodes, and both loading constructors finish with EnsureInheritedConsistencyFor43.
' CacheValidation checks a merged item against the cache, and GetFormattedString and
' GetFormattedHTML turn stored field values into display text, with GetFormat choosing which
' format string applies.
Imports ZalvaRen.CimeraDB

''' <summary>
''' Equality is by value over every persisted field, and position negotiation reads
''' PreferredPosition and PositionNegotiation directly.
''' </summary>
Public Class FormDisplayItem
    Implements ICimeraSerializable
    Implements ICimeraSerializableXML
    Implements IEquatable(Of FormDisplayItem)
    Implements INegotiatePosition

#Region " DEFAULT_STRING_FORMATS "

    ''' <summary>
    ''' Standard .NET format strings that the GetFieldValueFormatted_* methods fall back on when
    ''' GetFormat yields an empty string, so their output follows the current culture; for example
    ''' 1234567 under "n0" becomes "1,234,567" with an English culture.
    ''' </summary>
    Public Const DEFAULT_INTEGER_FORMAT As String = "n0"
    Public Const DEFAULT_FLOAT_FORMAT As String = "n"
    Public Const DEFAULT_HEX_FORMAT As String = "X"
    Public Const DEFAULT_DATE_FORMAT As String = "d"
    Public Const DEFAULT_DATETIME_FORMAT As String = "g"

#End Region

#Region "Inheritable enums"

    ''' <summary>
    ''' Inherit (-1) is the value MergeChild skips and CacheValidation reports as having nothing to
    ''' inherit from; No has the value 2, which is the default the XML loader uses for
    ''' HideFromLists.
    ''' </summary>
    Public Enum InheritableBoolean
        Inherit = -1
        Yes = 1
        No = 2
    End Enum

    ''' <summary>
    ''' Inherit (-1) plays the same role here as in InheritableBoolean: MergeChild keeps the
    ''' parent's alignment, and CacheValidation reports it if it survives merging.
    ''' </summary>
    Public Enum InheritableHorizontalAlignment
        Inherit = -1
        Left = 1
        Centre = 2
        Right = 3
    End Enum

#End Region

#Region "Member variables"

    ''' <summary>
    ''' These limits are checked only by the Validate* functions during CacheValidation; the
    ''' constructors and MergeChild accept longer text unchanged.
    ''' </summary>
    Public Const MAX_LABELTEXT_LENGTH As Integer = 50
    Public Const MAX_DISPLAYITEMLABELTEXT_LENGTH As Integer = 50
    Public Const MAX_HELPTEXT_LENGTH As Integer = 500
    ''' <summary>
    ''' SectionID and ObjectID are upper-cased by the main and XML constructors but not by the
    ''' SerializedObject constructor; a SectionID of "#I" means inherit and is tied to the two
    ''' position fields by EnsureInheritedConsistencyFor43.
    ''' </summary>
    Public SectionID As String
    Public ObjectID As String
    ''' <summary>
    ''' For the sizes and pixel counts, -1 means inherit from the parent and -2 means use the
    ''' default, as the CacheValidation messages state; other values must fall in the ranges the
    ''' Validate* functions accept.
    ''' </summary>
    Public ControlHeight As Integer
    Public ControlWidth As Integer
    Public LabelText As String
    Public DisplayItemLabelText As String
    Public HelpText As String

    ''' <summary>
    ''' Exposed through INegotiatePosition, and forced to Inherit together with PositionNegotiation
    ''' and SectionID whenever any one of the three is inherited.
    ''' </summary>
    Public PreferredPosition As PreferredPositionEnum
    Public PositionNegotiation As PositionNegotiationEnum
    Public DisplayOnNewLine As InheritableBoolean
    Public LabelAlignment As InheritableHorizontalAlignment
    ''' <summary>
    ''' Both pixel counts and LabelWidth accept -2 or 0 to 999 during validation, while -1 only has
    ''' meaning before MergeChild runs.
    ''' </summary>
    Public PixelsBeforeLabel As Integer
    Public PixelsBeforeControl As Integer
    Public LabelWidth As Integer
    Public HideFromLists As InheritableBoolean

    ''' <summary>
    ''' The raw expression as stored and serialized; readers use the HideFromDisplayItemExpression
    ''' property, which passes this text through
    ''' FieldRule.ConvertExpressionToInfragisticsTolerantString first.
    ''' </summary>
    Public HideFromDisplayItemExpressionString As String
    ''' <summary>
    ''' How the text is read depends on the display item type: a .NET format string for fields,
    ''' "button-text|command[|arguments]" for custom actions, and a list of option names for valid
    ''' links.
    ''' </summary>
    Public ControlFormat As String = "" 'n0 Number Format e.g #,##0.00
    ''' <summary>
    ''' MergeChild appends a child's comments to the parent's on a new line instead of replacing
    ''' them.
    ''' </summary>
    Public Comments As String

#End Region

#Region "Constructor/Destructor"

    ''' <summary>
    ''' Copies every argument into the matching field; rstrSectionID and rstrObjectID must not be
    ''' Nothing because .ToUpper is called on them.
    ''' </summary>
    Public Sub New(ByVal rstrSectionID As String, ByVal rstrObjectID As String, ByVal rintControlHeight As Integer,
                    ByVal rintControlWidth As Integer, ByVal rstrLabelText As String, ByVal rstrDisplayItemLabelText As String, ByVal rstrHelpText As String, ByVal rePreferredPosition As PreferredPositionEnum, ByVal rePositionNegotiation As PositionNegotiationEnum,
                    ByVal reDisplayOnNewLine As InheritableBoolean, ByVal reLabelAlignment As InheritableHorizontalAlignment, ByVal rintPixelsBeforeLabel As Integer,
                    ByVal rintPixelsBeforeControl As Integer, ByVal rintLabelWidth As Integer, ByVal reHideFromLists As InheritableBoolean,
                    ByVal rstrHideFromDisplayItemExpression As String, ByVal rstrControlFormat As String, ByVal rstrComments As String)

        ' Upper-casing here keeps SectionID and ObjectID comparable with the upper-case prefixes
        ' tested in GetDisplayItemType and the section keys checked in CacheValidation.
        Me.SectionID = rstrSectionID.ToUpper
        Me.ObjectID = rstrObjectID.ToUpper
        Me.ControlHeight = rintControlHeight
        Me.ControlWidth = rintControlWidth
        Me.LabelText = rstrLabelText
        Me.DisplayItemLabelText = rstrDisplayItemLabelText
        Me.HelpText = rstrHelpText

        Me.PreferredPosition = rePreferredPosition
        Me.PositionNegotiation = rePositionNegotiation
        Me.DisplayOnNewLine = reDisplayOnNewLine
        Me.LabelAlignment = reLabelAlignment
        Me.PixelsBeforeLabel = rintPixelsBeforeLabel
        Me.PixelsBeforeControl = rintPixelsBeforeControl
        Me.LabelWidth = rintLabelWidth
        Me.HideFromLists = reHideFromLists
        Me.HideFromDisplayItemExpressionString = rstrHideFromDisplayItemExpression
        Me.ControlFormat = rstrControlFormat
        Me.Comments = rstrComments

    End Sub

    ''' <summary>
    ''' Builds the effective item for a child that overrides a parent: first a copy of the parent,
    ''' then the child's non-inherit values are laid over it.
    ''' </summary>
    Public Sub New(ByVal rzParentItem As FormDisplayItem, ByVal rzChildItem As FormDisplayItem)
        ' The SerializedObject round trip gives a separate instance, so MergeChild below changes
        ' the copy and never the caller's parent item.
        Me.New(rzParentItem.SerializeObject)

        Me.MergeChild(rzChildItem)

    End Sub

    ''' <summary>
    ''' Overwrites each field of this item with the child's value unless the child holds that
    ''' field's inherit marker. ObjectID is never taken from the child, and the hide expression and
    ''' comments are combined rather than simply replaced.
    ''' </summary>
    Public Sub MergeChild(ByVal rzChildItem As FormDisplayItem)

        ' The marker differs by type: "#I" for strings, -1 for integers, and Inherit for the
        ' enums. For example, a child ControlHeight of -1 keeps the parent's height, while 3
        ' replaces it.
        If rzChildItem.SectionID <> "#I" Then Me.SectionID = rzChildItem.SectionID
        If rzChildItem.ControlHeight <> -1 Then Me.ControlHeight = rzChildItem.ControlHeight
        If rzChildItem.ControlWidth <> -1 Then Me.ControlWidth = rzChildItem.ControlWidth
        If rzChildItem.LabelText <> "#I" Then Me.LabelText = rzChildItem.LabelText
        If rzChildItem.DisplayItemLabelText <> "#I" Then Me.DisplayItemLabelText = rzChildItem.DisplayItemLabelText
        If rzChildItem.HelpText <> "#I" Then Me.HelpText = rzChildItem.HelpText
        If rzChildItem.DisplayOnNewLine <> InheritableBoolean.Inherit Then Me.DisplayOnNewLine = rzChildItem.DisplayOnNewLine
        If rzChildItem.LabelAlignment <> InheritableHorizontalAlignment.Inherit Then Me.LabelAlignment = rzChildItem.LabelAlignment
        If rzChildItem.PixelsBeforeLabel <> -1 Then Me.PixelsBeforeLabel = rzChildItem.PixelsBeforeLabel
        If rzChildItem.PixelsBeforeControl <> -1 Then Me.PixelsBeforeControl = rzChildItem.PixelsBeforeControl
        If rzChildItem.LabelWidth <> -1 Then Me.LabelWidth = rzChildItem.LabelWidth
        If rzChildItem.HideFromLists <> InheritableBoolean.Inherit Then Me.HideFromLists = rzChildItem.HideFromLists
        If rzChildItem.ControlFormat <> "#I" Then Me.ControlFormat = rzChildItem.ControlFormat

        ' The position pair is merged independently here, but when the item is next loaded,
        ' EnsureInheritedConsistencyFor43 resets all three of SectionID, PreferredPosition and
        ' PositionNegotiation to inherit if any one of them still is.
        If rzChildItem.PositionNegotiation <> PositionNegotiationEnum.Inherit Then Me.PositionNegotiation = rzChildItem.PositionNegotiation
        If rzChildItem.PreferredPosition <> PreferredPositionEnum.Inherit Then Me.PreferredPosition = rzChildItem.PreferredPosition

        ' A child expression containing [OVERRIDES_PARENTDISPLAYITEM] (any case) replaces the
        ' parent's outright, with the marker removed; for example "[OVERRIDES_PARENTDISPLAYITEM]X"
        ' becomes "X".
        If rzChildItem.HideFromDisplayItemExpression.IndexOf("[OVERRIDES_PARENTDISPLAYITEM]", StringComparison.OrdinalIgnoreCase) > -1 Then
            Me.HideFromDisplayItemExpressionString = rzChildItem.HideFromDisplayItemExpression.Replace("[OVERRIDES_PARENTDISPLAYITEM]", "", StringComparison.OrdinalIgnoreCase)

        ElseIf Me.HideFromDisplayItemExpression = "" Then
            Me.HideFromDisplayItemExpressionString = rzChildItem.HideFromDisplayItemExpression

        ElseIf rzChildItem.HideFromDisplayItemExpression = "" Then
            Me.HideFromDisplayItemExpressionString = Me.HideFromDisplayItemExpression

        Else
            ' Both sides are present, so they are joined into one expression; for example parent
            ' "A" and child "B" give " OR (A , B)".
            Me.HideFromDisplayItemExpressionString = " OR (" + Me.HideFromDisplayItemExpression + " , " + rzChildItem.HideFromDisplayItemExpression + ")"

        End If

        ' An empty child comment leaves the parent's untouched; otherwise parent "P" and child "C"
        ' become "P", a newline, then "C", and an empty parent simply takes "C".
        If rzChildItem.Comments <> "" Then
            If Me.Comments <> "" Then
                Me.Comments &= vbNewLine
            End If
            Me.Comments &= rzChildItem.Comments
        End If

    End Sub

    ''' <summary>
    ''' Copies by serializing and rebuilding, so the copy also passes through
    ''' EnsureInheritedConsistencyFor43 and keeps the case of SectionID and ObjectID as they are.
    ''' </summary>
    Public Function Clone() As FormDisplayItem
        Return New FormDisplayItem(Me.SerializeObject)
    End Function

    ''' <summary>
    ''' Same as Clone, but the copy's hide expression loses every [OVERRIDES_PARENTDISPLAYITEM]
    ''' marker, whatever its case. The stored string then holds the converted text from the
    ''' HideFromDisplayItemExpression property.
    ''' </summary>
    Public Function CloneRemovingParentOverrides() As FormDisplayItem
        Dim rzClone As FormDisplayItem

        rzClone = Me.Clone

        rzClone.HideFromDisplayItemExpressionString = rzClone.HideFromDisplayItemExpression.Replace("[OVERRIDES_PARENTDISPLAYITEM]", "", StringComparison.OrdinalIgnoreCase)

        Return rzClone

    End Function

    ''' <summary>
    ''' Reads fields by position, so indices 0 to 17 must stay in the exact argument order used by
    ''' SerializeObject. Integer fields rely on implicit string conversion, which throws
    ''' InvalidCastException on non-numeric text.
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)

        Me.SectionID = rzSO.GetString(0)
        Me.ObjectID = rzSO.GetString(1)
        Me.ControlHeight = rzSO.GetString(2)
        Me.ControlWidth = rzSO.GetString(3)
        Me.LabelText = rzSO.GetString(4)
        Me.DisplayItemLabelText = rzSO.GetString(5)
        Me.HelpText = rzSO.GetString(6)

        ' CType from a string to an enum goes through the underlying integer, so stored text such
        ' as "-1" becomes the Inherit member.
        Me.PreferredPosition = CType(rzSO.GetString(7), PreferredPositionEnum)
        Me.PositionNegotiation = CType(rzSO.GetString(8), PositionNegotiationEnum)
        Me.DisplayOnNewLine = CType(rzSO.GetString(9), InheritableBoolean)
        Me.LabelAlignment = CType(rzSO.GetString(10), InheritableHorizontalAlignment)
        Me.PixelsBeforeLabel = rzSO.GetString(11)
        Me.PixelsBeforeControl = rzSO.GetString(12)
        Me.LabelWidth = rzSO.GetString(13)
        Me.HideFromLists = CType(rzSO.GetString(14), InheritableBoolean)
        Me.HideFromDisplayItemExpressionString = rzSO.GetString(15)
        Me.ControlFormat = rzSO.GetString(16)
        Me.Comments = rzSO.GetString(17)

        ' Runs last, so the inherit rule is applied to the values just read.
        EnsureInheritedConsistencyFor43()

    End Sub

    ''' <summary>
    ''' Reads fields by node name, so order does not matter; nodes read with a second argument to
    ''' GetValue take that default when absent, while the others have no fallback here.
    ''' </summary>
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)

        Me.SectionID = rzXMLSerializedObject.GetValue("SectionID").ToUpper
        Me.ObjectID = rzXMLSerializedObject.GetValue("ObjectID").ToUpper
        Me.ControlHeight = rzXMLSerializedObject.GetValue("ControlHeight")
        Me.ControlWidth = rzXMLSerializedObject.GetValue("ControlWidth")
        Me.LabelText = rzXMLSerializedObject.GetValue("LabelText")
        ' DisplayItemLabelText, HideFromLists, ControlFormat and Comments are the only fields
        ' given defaults; an absent DisplayItemLabelText becomes "", so
        ' DisplayItemLabelTextOrLabelText falls back to LabelText.
        Me.DisplayItemLabelText = rzXMLSerializedObject.GetValue("DisplayItemLabelText", "")
        Me.HelpText = rzXMLSerializedObject.GetValue("HelpText")

        Me.PreferredPosition = CType(rzXMLSerializedObject.GetValue("PreferredPosition"), PreferredPositionEnum)
        Me.PositionNegotiation = CType(rzXMLSerializedObject.GetValue("PositionNegotiation"), PositionNegotiationEnum)

        Me.DisplayOnNewLine = CType(rzXMLSerializedObject.GetValue("DisplayOnNewLine"), InheritableBoolean)
        Me.LabelAlignment = CType(rzXMLSerializedObject.GetValue("LabelAlignment"), InheritableHorizontalAlignment)
        Me.PixelsBeforeLabel = rzXMLSerializedObject.GetValue("PixelsBeforeLabel")
        Me.PixelsBeforeControl = rzXMLSerializedObject.GetValue("PixelsBeforeControl")
        Me.LabelWidth = rzXMLSerializedObject.GetValue("LabelWidth")

        ' The default "2" converts to InheritableBoolean.No, so a missing node means the item is
        ' not hidden from lists.
        Me.HideFromLists = CType(rzXMLSerializedObject.GetValue("HideFromLists", "2"), InheritableBoolean)

        ' If there is no HideFromDisplayItemExpression node, an integer HideFromDisplayItem node
        ' is read instead and mapped to an expression.
        If rzXMLSerializedObject.Exists("HideFromDisplayItemExpression") Then
            Me.HideFromDisplayItemExpressionString = rzXMLSerializedObject.GetValue("HideFromDisplayItemExpression")
        Else
            ' Only the value 1 maps to the expression "TRUE"; "2", an absent node or any other
            ' number leaves the expression empty, which IsHideFromForm treats as not hidden.
            Dim lintHideFromDisplayItem As Integer = rzXMLSerializedObject.GetValue("HideFromDisplayItem", "2")
            Me.HideFromDisplayItemExpressionString = ""
            If lintHideFromDisplayItem = 1 Then
                Me.HideFromDisplayItemExpressionString = "TRUE"
            End If
        End If

        Me.ControlFormat = rzXMLSerializedObject.GetValue("ControlFormat", "")
        Me.Comments = rzXMLSerializedObject.GetValue("Comments", "")

        EnsureInheritedConsistencyFor43()

    End Sub

    ''' <summary>
    ''' Treats SectionID and the two position settings as one unit: if any of them is inherit, all
    ''' three are set to inherit. For example, PreferredPosition Middle with SectionID "#I" ends up
    ''' with PreferredPosition Inherit as well.
    ''' </summary>
    Private Sub EnsureInheritedConsistencyFor43()

        If Me.PreferredPosition = PreferredPositionEnum.Inherit OrElse
                    Me.PositionNegotiation = PositionNegotiationEnum.Inherit OrElse
                    Me.SectionID = "#I" Then

            Me.PreferredPosition = PreferredPositionEnum.Inherit
            Me.PositionNegotiation = PositionNegotiationEnum.Inherit
            Me.SectionID = "#I"

        End If

    End Sub

    ''' <summary>
    ''' The order of the values after Nothing is the positional contract read back by the
    ''' SerializedObject constructor; adding or reordering a field needs matching changes there.
    ''' </summary>
    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(Me.GetType.Name, Nothing, Me.SectionID, Me.ObjectID, Me.ControlHeight,
                Me.ControlWidth, Me.LabelText, Me.DisplayItemLabelText, Me.HelpText, Me.PreferredPosition, Me.PositionNegotiation, Me.DisplayOnNewLine,
                Me.LabelAlignment, Me.PixelsBeforeLabel, Me.PixelsBeforeControl, Me.LabelWidth, Me.HideFromLists, Me.HideFromDisplayItemExpressionString, Me.ControlFormat, Me.Comments)
    End Function

    ''' <summary>
    ''' Writes one named child node per field. The hide expression is written under
    ''' HideFromDisplayItemExpression from the raw string, so reloading takes the first branch of
    ''' the XML constructor.
    ''' </summary>
    Public Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject

        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, rzXMLSerializer.CreateNode("SectionID", Me.SectionID.ToUpper),
                                                                          rzXMLSerializer.CreateNode("ObjectID", Me.ObjectID.ToUpper),
                                                                          rzXMLSerializer.CreateNode("ControlHeight", Me.ControlHeight),
                                                                          rzXMLSerializer.CreateNode("ControlWidth", Me.ControlWidth),
                                                                          rzXMLSerializer.CreateNode("LabelText", Me.LabelText),
                                                                          rzXMLSerializer.CreateNode("DisplayItemLabelText", Me.DisplayItemLabelText),
                                                                          rzXMLSerializer.CreateNode("HelpText", Me.HelpText),
                                                                          rzXMLSerializer.CreateNode("PreferredPosition", Me.PreferredPosition),
                                                                          rzXMLSerializer.CreateNode("PositionNegotiation", Me.PositionNegotiation),
                                                                          rzXMLSerializer.CreateNode("DisplayOnNewLine", Me.DisplayOnNewLine),
                                                                          rzXMLSerializer.CreateNode("LabelAlignment", Me.LabelAlignment),
                                                                          rzXMLSerializer.CreateNode("PixelsBeforeLabel", Me.PixelsBeforeLabel),
                                                                          rzXMLSerializer.CreateNode("PixelsBeforeControl", Me.PixelsBeforeControl),
                                                                          rzXMLSerializer.CreateNode("LabelWidth", Me.LabelWidth),
                                                                          rzXMLSerializer.CreateNode("HideFromLists", Me.HideFromLists),
                                                                          rzXMLSerializer.CreateNode("HideFromDisplayItemExpression", Me.HideFromDisplayItemExpressionString),
                                                                          rzXMLSerializer.CreateNode("ControlFormat", Me.ControlFormat),
                                                                          rzXMLSerializer.CreateNode("Comments", Me.Comments))
    End Function

    ''' <summary>
    ''' Delegates to the shared serializer, which receives this whole item.
    ''' </summary>
    Public Function GetXMLFormattedString() As String
        Return CimeraXMLSerializer.GetXMLFormattedString(Me)
    End Function

    ''' <summary>
    ''' Creates a standalone item with no inherit markers: sizes and pixel counts use -2 (default),
    ''' the position is Middle/After, it starts on a new line with left-aligned labels, and it is
    ''' not hidden from lists. Its empty SectionID still has to pass the section check in
    ''' CacheValidation.
    ''' </summary>
    Public Shared Function NewSkeleton(ByVal rstrObjId As String) As FormDisplayItem

        Return New FormDisplayItem("", rstrObjId, -2, -2, "", "", "", PreferredPositionEnum.Middle, PositionNegotiationEnum.After,
            InheritableBoolean.Yes, InheritableHorizontalAlignment.Left, -2, -2, -2, InheritableBoolean.No, "", "", ""
            )

    End Function

    ''' <summary>
    ''' Creates a child item where every mergeable field holds its inherit marker, so MergeChild
    ''' changes nothing until a field is set. The empty hide expression keeps the parent's
    ''' expression, and the empty Comments adds nothing.
    ''' </summary>
    Public Shared Function NewOverrideSkeleton(ByVal rstrObjId As String) As FormDisplayItem

        Return New FormDisplayItem("#I", rstrObjId, -1, -1, "#I", "#I", "#I", PreferredPositionEnum.Inherit, PositionNegotiationEnum.Inherit,
                                   InheritableBoolean.Inherit, InheritableHorizontalAlignment.Inherit, -1, -1, -1, InheritableBoolean.Inherit, "", "#I", "")

    End Function

#End Region

#Region "Cache Validation"
    ''' <summary>
    ''' Adds an error to rzCacheMsgs for each problem rather than throwing. The first block resolves
    ''' what ObjectID refers to and returns early when it cannot, because the later checks need the
    ''' resolved name and, for fields, the FieldDef type.
    ''' </summary>
    Public Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzFieldDefs As FieldDefCollection, _
                                   ByVal rzFormDisplayItems As FormDisplayItemCollection, rzFormSections As FormSectionCollection, _
                                   ByVal rzAllAncestors As KeyList, ByVal reCIVersionLink As ge_BasicObjectType, ByVal rstrHostObjectID As String, _
                                   ByVal rzCacheMsgs As CacheValidationMessages)
        Dim lstrDisplayItemName As String

        ' Prefix for errors raised before the referenced object is found; later errors use
        ' lstrMsgDisplayItem, which names the object instead.
        Dim lstrMsgObjectID As String = "FDI '" & Me.ObjectID & "'. "
        'ERROR if not a Field or a Link

        If Me.DisplaysAValidLink Then

            Dim lstrHostObjectName As String
            ' The host type's name is used only in error text; an empty or unknown host ID is
            ' shown as "<New Item Type>".
            If rstrHostObjectID <> "" AndAlso rzCache.CITypes.Exists(rstrHostObjectID) Then
                lstrHostObjectName = rzCache.CITypes.Item(rstrHostObjectID).Name
            Else
                lstrHostObjectName = "<New Item Type>"
            End If

            'ERROR if VLK not in ValidLink names
            If Me.DisplayItemValidLink(rzCache) Is Nothing Then
                ' Exiting here matters because the rest of the link block reads the ValidLink's
                ' Type and type lists, and the later ControlFormat check indexes
                ' rzCache.ValidLinks by this ID.
                rzCacheMsgs.AddError(lstrMsgObjectID & "Form Display Item references a ValidLinkID """ & Me.DisplayItemValidLinkID & """ which does not exist")
                Exit Sub

            Else
                With Me.DisplayItemValidLink(rzCache)
                    lstrDisplayItemName = .Name

                    ' Describes the link by name, ID and the item/version selector so each message
                    ' below identifies which type list was checked.
                    Dim lstrValidLinkString As String = " '" & .Name & "' (" & .ObjectID & ") [Item or Version=" & reCIVersionLink.ToString() & "] "

                    'ERROR if ValidLink type (Directional/NonDirectional) not same as FDI
                    Select Case ValidLinkDirection()
                        ' The direction in ObjectID must agree with the link: F or R requires a
                        ' directional link, while N requires a NonDirectional one.
                        Case ValidLink.Direction.F, ValidLink.Direction.R
                            If .Type = ValidLink.LinkType.NonDirectional Then
                                rzCacheMsgs.AddError(lstrMsgObjectID & "Form Display Item has ValidLink" & lstrValidLinkString & "direction set to have a direction (i.e. Forward or Backwards) but the ValidLink itself is set to be ""Non Directional"". The Directional/Non Directional attribute specified on FormDisplayItem and the ValidLink must match.")
                            End If
                        Case ValidLink.Direction.N
                            If .Type <> ValidLink.LinkType.NonDirectional Then
                                rzCacheMsgs.AddError(lstrMsgObjectID & "Form Display Item has ValidLink" & lstrValidLinkString & "direction set to Non Directional. The ValidLink itself is NOT set to be Non Directional. The Directional/Non Directional attribute specified FormDisplayItem and the ValidLink must match.")
                            End If
                        ' Reached when ValidLinkKey yields a direction other than F, R or N.
                        Case Else
                            rzCacheMsgs.AddError(lstrMsgObjectID & "Form Display Item's ObjectID is a ValidLink" & lstrValidLinkString & "but the direction is invalid. Direction must be F,R or N")
                    End Select

                    'ERROR if VLK type(Bi/Intertype) not same as FDI - 

                    If .Type <> ValidLink.LinkType.InterType Then
                        ' For links that are not InterType, the host's ancestor list must be in
                        ' the permitted types for the side being shown: Part 1 for F and N, Part 2
                        ' for R, in each case for reCIVersionLink.
                        Select Case Me.ValidLinkDirection
                            Case ValidLink.Direction.F
                                'Permissions - will over-ride the default setting in the Validlink.
                                'Explicitly state this item type in the .GetAllTypeIDsPart1
                                If Not .GetAllTypeIDsPart1(reCIVersionLink).Contains(rzAllAncestors) Then
                                    rzCacheMsgs.AddError(lstrMsgObjectID & "Form Display Item displays a ValidLink" & lstrValidLinkString & "in the forward direction. The Valid Link does not have a ValidTypeCriteria set up, on Part 1, for the Host Item Type '" & lstrHostObjectName & "'.")
                                End If
                            Case ValidLink.Direction.R
                                'Permissions - will over-ride the default setting in the Validlink.
                                'Explicitly state this item type in the .GetAllTypeIDsPart1
                                If Not .GetAllTypeIDsPart2(reCIVersionLink).Contains(rzAllAncestors) Then
                                    rzCacheMsgs.AddError(lstrMsgObjectID & "Form Display Item displays a ValidLink" & lstrValidLinkString & "in the backward direction. The Valid Link does not have a ValidTypeCriteria set up, on Part 2, for the Host Item Type '" & lstrHostObjectName & "'.")
                                End If
                            Case ValidLink.Direction.N
                                'Permissions - will over-ride the default setting in the Validlink.
                                'Explicitly state this item type in the .GetAllTypeIDsPart1
                                If Not .GetAllTypeIDsPart1(reCIVersionLink).Contains(rzAllAncestors) Then
                                    rzCacheMsgs.AddError(lstrMsgObjectID & "Form Display Item displays a non directional ValidLink" & lstrValidLinkString & ". The Valid Link does not have a ValidTypeCriteria set up, on Part 1, for the Host Item Type '" & lstrHostObjectName & "'.")
                                End If
                        End Select

                    End If

                End With
            End If
        ElseIf Me.DisplaysAField Then
            ' The field must exist in rzFieldDefs; exiting here prevents the later
            ' rzFieldDefs.Item(Me.ObjectID).Type lookup from failing.
            If rzFieldDefs.Exists(Me.ObjectID) = False Then
                rzCacheMsgs.AddError(lstrMsgObjectID & "Form Display Item references a Field ID '" & Me.ObjectID & "' which does not exist")
                Exit Sub
            Else
                lstrDisplayItemName = rzFieldDefs.Item(Me.ObjectID).Name
            End If

        ElseIf DisplaysACustomAction Then
            lstrDisplayItemName = Me.ObjectID
            ' Five is the shortest ID with text after the prefix; "@CA:" alone is length 4 and is
            ' rejected, while "@CA:X" passes.
            If lstrDisplayItemName.Length < 5 Then 'minimum, for @CA:X.  
                rzCacheMsgs.AddError(lstrMsgObjectID & "Form Display Item references a 'Custom Action' """ & Me.ObjectID & """ with a blank ID")
                Exit Sub
            End If

        Else
            'Applicable to Field and ValidLinks. Cannot apply to Gallery/Pivot items

            rzCacheMsgs.AddError(lstrMsgObjectID & "Form Display Item's ObjectID referrs to neither a ValidLink (VLK:...), a Field (FLD:...), a Custom Action (@CA:...) or a Related Items (@RI:...).  ObjectID=""" & Me.ObjectID & """")
            ' Ends validation because no display item name could be resolved for the messages that
            ' follow.
            Exit Sub
        End If

        ' From here on, every check runs and adds its own message, so one item can produce several
        ' errors.
        Dim lstrMsgDisplayItem As String = "Error in Form Display Item """ & lstrDisplayItemName & """: "


        'ERROR if SectionID not in SectionName
        If Me.SectionID <> "TAB:$GENERAL" AndAlso Me.SectionID <> "TAB:$SYSTEMINFO" AndAlso
        Not rzFormSections.Exists(Me.SectionID) Then
            ' The two built-in tabs TAB:$GENERAL and TAB:$SYSTEMINFO are accepted without being
            ' looked up in rzFormSections.
            rzCacheMsgs.AddError(lstrMsgDisplayItem & " Section ID """ & Me.SectionID & """ does not exist")
        End If

        'ERROR if incorrect HxW
        Dim lstrError As String = ""
        ' An inherit marker is reported separately so the range check does not also reject -1 with
        ' a less helpful message.
        If Me.ControlHeight = -1 Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Control Height is 'inherit' but there is nothing to inherit from")
        Else
            lstrError = ValidateControlHeight(Me.ControlHeight)
            If lstrError <> "" Then
                rzCacheMsgs.AddError(lstrMsgDisplayItem & lstrError)
            End If
        End If

        If Me.ControlWidth = -1 Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Control Width is 'inherit' but there is nothing to inherit from")
        Else
            lstrError = ValidateControlWidth(Me.ControlWidth)
            If lstrError <> "" Then
                rzCacheMsgs.AddError(lstrMsgDisplayItem & lstrError)
            End If
        End If

        ' Each text field gets the same two-step check: "#I" is reported as inherit, and any other
        ' value is length-checked.
        If Me.LabelText = "#I" Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Label Text is 'inherit' but there is nothing to inherit from")
        Else
            lstrError = ValidateLabelText(Me.LabelText)
            If lstrError <> "" Then
                rzCacheMsgs.AddError(lstrMsgDisplayItem & lstrError)
            End If
        End If

        If Me.DisplayItemLabelText = "#I" Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Display Item Label Text is 'inherit' but there is nothing to inherit from")
        Else
            lstrError = ValidateDisplayItemLabelText(Me.DisplayItemLabelText)
            If lstrError <> "" Then
                rzCacheMsgs.AddError(lstrMsgDisplayItem & lstrError)
            End If
        End If

        If Me.HelpText = "#I" Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Help Text is 'inherit' but there is nothing to inherit from")
        Else
            lstrError = ValidateHelpText(Me.HelpText)
            If lstrError <> "" Then
                rzCacheMsgs.AddError(lstrMsgDisplayItem & lstrError)
            End If
        End If

        ' The enum fields have no range to check, only their leftover Inherit values.
        If Me.PreferredPosition = PreferredPositionEnum.Inherit Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Preferred position is 'inherit' but there is nothing to inherit from")
        End If

        If Me.PositionNegotiation = PositionNegotiationEnum.Inherit Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Position Negotiation is 'inherit' but there is nothing to inherit from")
        End If

        If Me.DisplayOnNewLine = InheritableBoolean.Inherit Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Display on a New Line is 'inherit' but there is nothing to inherit from")
        End If

        If Me.LabelAlignment = InheritableHorizontalAlignment.Inherit Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Label Alignment is 'inherit' but there is nothing to inherit from")
        End If

        'ERROR if incorrect PixelsBeforeLabel, PixelsBeforeControl
        If Me.PixelsBeforeLabel < -2 OrElse Me.PixelsBeforeLabel = -1 OrElse Me.PixelsBeforeLabel > 999 Then
            ' A value of -1 also fails this range test, so an unmerged value produces both this
            ' message and the inherit message below; -2, 0 and 999 pass, while 1000 fails.
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Pixels Before Label must be -2 (use default value) or in the range 0 - 999")
        End If
        If Me.PixelsBeforeLabel = -1 Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Pixels Before Label is 'inherit' but there is nothing to inherit from")
        End If

        If Me.PixelsBeforeControl < -2 OrElse Me.PixelsBeforeControl = -1 OrElse Me.PixelsBeforeControl > 999 Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Pixels Before Control must be -2 (use default value) or in the range 0 - 999")
        End If
        If Me.PixelsBeforeControl = -1 Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Pixels Before Control is 'inherit' but there is nothing to inherit from")
        End If

        ' LabelWidth uses the same -2 or 0 to 999 rule as the pixel counts.
        If Me.LabelWidth < -2 OrElse Me.LabelWidth = -1 OrElse Me.LabelWidth > 999 Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Label Width must be -2 (use default value) or in the range 0 - 999")
        End If
        If Me.LabelWidth = -1 Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Label Width is 'inherit' but there is nothing to inherit from")
        End If

        If Me.HideFromLists = InheritableBoolean.Inherit Then
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "HideFromLists is 'inherit' but there is nothing to inherit from")
        End If

        ' Supplies fixed symbolic values for $MODE$ and $ITEM-TYPE-HAS-PARENT$ so the expression
        ' can be test-evaluated without a real item.
        Dim lzSymbolicValues As New StringCollection
        lzSymbolicValues.Add("CREATE", "$MODE$")
        lzSymbolicValues.Add("TRUE", "$ITEM-TYPE-HAS-PARENT$")
        ' The evaluator runs as the USR:$ADMIN user with the database working calendar, and Using
        ' disposes it once the expression check is done.
        Using lzEvaluator As New ExpressionEvaluator(rzCache.CimeraDb.WorkingCalendar, rzCache.Users("USR:$ADMIN"), lzSymbolicValues)

            ' Only whether the expression resolves and evaluates without an exception is checked;
            ' the Boolean result is not used here.
            lstrError = ValidateHideFromDisplayItemExpression(Me.HideFromDisplayItemExpression, Me.ObjectID, lzEvaluator, rzFieldDefs)
            If lstrError <> "" Then
                rzCacheMsgs.AddError(lstrMsgDisplayItem & lstrError)
            End If
        End Using

        'ERROR if ControlFormat not set up as per Item ID
        If Me.ControlFormat = "#I" Then
            ' "#I" is reported but still passed to the per-type check below, which may add a
            ' second message.
            rzCacheMsgs.AddError(lstrMsgDisplayItem & "Control Format is set to 'inherit' but there is nothing to inherit from")
        End If

        ' ControlFormat is checked according to the display item type, and each branch returns
        ' after its first error; since this is the last step, that only means one format message
        ' at most.
        If Me.DisplaysACustomAction Then
            'Display Custom Action
            lstrError = ValidateControlFormat_CustomAction(Me.ControlFormat)
            If lstrError <> "" Then
                rzCacheMsgs.AddError(lstrMsgDisplayItem & lstrError)
                Exit Sub
            End If

        ElseIf Me.DisplaysAField Then
            'Display Field
            lstrError = ValidateControlFormat_Field(Me.ControlFormat, rzFieldDefs.Item(Me.ObjectID).Type)
            If lstrError <> "" Then
                rzCacheMsgs.AddError(lstrMsgDisplayItem & lstrError)
                Exit Sub
            End If

        ElseIf DisplaysAValidLink Then

            'Display ValidLink
            lstrError = ValidateControlFormat_ValidLink(Me.ControlFormat, New ValidLinkKey(Me.ObjectID), rzCache)
            If lstrError <> "" Then
                rzCacheMsgs.AddError(lstrMsgDisplayItem & lstrError)
                Exit Sub
            End If
        End If

    End Sub

    ''' <summary>
    ''' Accepts -2 or 0 to 50; for example 50 passes, while -1 and 51 fail.
    ''' </summary>
    Public Shared Function ValidateControlHeight(ByVal rintHeight As Integer) As String
        If rintHeight < -2 OrElse rintHeight = -1 OrElse rintHeight > 50 Then
            'ControlHeight has a specific meaning in Infragistics
            Return "Control Height must be -2 (use default value) or in the range 0 - 50"
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Same rule as height, but with an upper limit of 9999.
    ''' </summary>
    Public Shared Function ValidateControlWidth(ByVal rintWidth As Integer) As String
        If rintWidth < -2 OrElse rintWidth = -1 OrElse rintWidth > 9999 Then
            'ControlHeight has a specific meaning in Infragistics
            Return "Control Width must be -2 (use default value) or in the range 0 - 9999"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Fails only when the text is longer than the limit, so exactly 50 characters passes and 51
    ''' fails; the text must not be Nothing because .Length is read.
    ''' </summary>
    Public Shared Function ValidateLabelText(ByVal rstrLabelText As String) As String
        If rstrLabelText.Length > MAX_LABELTEXT_LENGTH Then
            Return "Label Text exceeds maximum length of " & MAX_LABELTEXT_LENGTH
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Same length rule as ValidateLabelText, using MAX_DISPLAYITEMLABELTEXT_LENGTH.
    ''' </summary>
    Public Shared Function ValidateDisplayItemLabelText(ByVal rstrDisplayItemLabelText As String) As String
        If rstrDisplayItemLabelText.Length > MAX_DISPLAYITEMLABELTEXT_LENGTH Then
            Return "Display Item Label Text exceeds maximum length of " & MAX_DISPLAYITEMLABELTEXT_LENGTH
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Allows up to 500 characters; any help text that is not Nothing and is within that limit
    ''' passes.
    ''' </summary>
    Public Shared Function ValidateHelpText(ByVal rstrHelpText As String) As String
        If rstrHelpText.Length > MAX_HELPTEXT_LENGTH Then
            Return "Help Text exceeds maximum length of " & MAX_HELPTEXT_LENGTH
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same -2 or 0 to 999 rule that CacheValidation applies inline to PixelsBeforeLabel.
    ''' </summary>
    Public Shared Function ValidatePixelsBeforeLabel(ByVal rintPixels As Integer) As String
        If rintPixels < -2 OrElse rintPixels = -1 OrElse rintPixels > 999 Then
            'ControlHeight has a specific meaning in Infragistics
            Return "Pixels Before Label must be -2 (use default value) or in the range 0 - 999"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Same rule as ValidatePixelsBeforeLabel, with a message for the control spacing.
    ''' </summary>
    Public Shared Function ValidatePixelsBeforeControl(ByVal rintPixels As Integer) As String
        If rintPixels < -2 OrElse rintPixels = -1 OrElse rintPixels > 999 Then
            'ControlHeight has a specific meaning in Infragistics
            Return "Pixels Before Control must be -2 (use default value) or in the range 0 - 999"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same -2 or 0 to 50 rule as ValidateControlHeight, with its own message.
    ''' </summary>
    Public Shared Function ValidateLabelHeight(ByVal rintHeight As Integer) As String
        If rintHeight < -2 OrElse rintHeight = -1 OrElse rintHeight > 50 Then
            'Label height has a specific meaning in Infragistics
            Return "Label Height must be -2 (use default value) or in the range 0 - 50"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Same rule as the inline LabelWidth check in CacheValidation: -2 or 0 to 999.
    ''' </summary>
    Public Shared Function ValidateLabelWidth(ByVal rintWidth As Integer) As String
        If rintWidth < -2 OrElse rintWidth = -1 OrElse rintWidth > 999 Then
            'Label width has a specific meaning in Infragistics
            Return "Label Width must be -2 (use default value) or in the range 0 - 999"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' An empty format is always valid because the formatters then use the DEFAULT_* constants.
    ''' Otherwise a sample value is formatted, and the format fails if formatting throws or returns
    ''' the format text unchanged.
    ''' </summary>
    Public Shared Function ValidateControlFormat_Field(ByVal rstrControlFormat As String, ByVal reFieldType As FieldDef.FieldType) As String
        If rstrControlFormat = "" Then Return ""

        'Nothing entered for formatting
        Select Case reFieldType
            Case FieldDef.FieldType.Integer, FieldDef.FieldType.Hexadecimal, FieldDef.FieldType.Binary
                Try
                    ' The output matching the format means every character was taken as a literal;
                    ' for example "abc" yields "abc" and fails, while "n0" yields "123,456" and
                    ' passes.
                    If CInt("123456").ToString(rstrControlFormat) = rstrControlFormat Then Return "Invalid integer display format"
                Catch tzex As Exception
                    Return "Invalid integer display format"
                End Try

            Case FieldDef.FieldType.Float
                Try
                    ' The same test on a double: "n" gives "1.23" and passes, while a format made
                    ' only of literal characters comes back unchanged and fails.
                    If CDbl("1.23456").ToString(rstrControlFormat) = rstrControlFormat Then Return "Invalid floating point number display format"
                Catch tzex As Exception
                    Return "Invalid floating point number display format"
                End Try

            Case FieldDef.FieldType.Date, FieldDef.FieldType.DateTime
                Try
                    ' Uses a fixed date and time with every component set, so date-only and
                    ' time-only formats both change the output.
                    If New Date(2015, 12, 31, 11, 22, 33, 44).ToString(rstrControlFormat) = rstrControlFormat Then Return "Invalid date/datetime display format"
                Catch tzex As Exception
                    Return "Invalid date/datetime display format"
                End Try

            Case FieldDef.FieldType.YesNo
                ' A Yes/No format gives the true text and optionally the false text; "Ja,Nein"
                ' passes, while "Y,N,X" has three parts and fails.
                If New Strings(rstrControlFormat, {","c}, True, False).Count > 2 Then
                    Return "Display Format for a Yes / No field has a maximum of 2 comma separated values"
                End If

            ' Any non-empty format on a type not listed above, such as Text, is an error.
            Case Else
                'Other field types cannot have display formats
                Return "Display format is not applicable for this type of field"
        End Select

        Return ""

    End Function

#Region "CacheValidation - Validate ControlFormat Custom Action"
    ''' <summary>
    ''' Unlike the field check, an empty format fails here because splitting "" on "|" yields one
    ''' element. "Go|" fails because the command is blank, and extra "|" parts after the command are
    ''' not checked.
    ''' </summary>
    Public Shared Function ValidateControlFormat_CustomAction(ByVal rstrControlFormat As String) As String
        Dim lastrArray() As String = rstrControlFormat.Split("|"c)
        If lastrArray.Length < 2 Then
            Return "Control Format (for a Custom Action) must be in the format 'button-text|command' or 'button-text|command|command-arguments'"
        End If

        If lastrArray(0).Trim = "" Then
            Return "Control Format (for a Custom Action) must contain button text"
        End If

        If lastrArray(1).Trim = "" Then
            Return "Control Format (for a Custom Action) must contain a command"
        End If

        Return ""

    End Function
#End Region

#Region "CacheValidation - Validate ControlFormat Valid Link"
    Public Shared Function ValidateControlFormat_ValidLink(ByVal rstrControlFormat As String, ByVal rzValidLinkKey As ValidLinkKey, ByVal rzCache As CacheBase) As String

        ' Turns spaces and CRLF pairs into commas and upper-cases the text; for example "HideAdd
        ' PlugInAddItemsList=X" becomes "HIDEADD,PLUGINADDITEMSLIST=X".
        Dim lstrControlFormatStandardised As String = rstrControlFormat.Replace(" "c, ","c).Replace(vbCrLf, ",").ToUpper
        Dim lastrArray() As String = lstrControlFormatStandardised.Split(","c)

        'ERROR if ControlFormat contains an unknown option
        For Each lstrCF As String In lastrArray
            ' Empty tokens from repeated separators are skipped; every other token must be an
            ' option name or a NAME=value GetValue setting, and the first bad token is named in
            ' the message.
            If lstrCF <> "" AndAlso
            Not FormDisplayItem.ControlFormatSettings_ValidateOption(lstrCF) AndAlso
            Not FormDisplayItem.ControlFormatSettings_ValidateGetValueSetting(lstrCF) Then
                Return "Control Format (for a Valid Link) contains an invalid option '" & lstrCF & "'"
            End If
        Next

        ' Indexes rzCache.ValidLinks directly, which relies on CacheValidation having already
        ' confirmed that the link exists.
        If rzValidLinkKey.Direction = ValidLink.Direction.R AndAlso rzCache.ValidLinks(rzValidLinkKey.Id).Type = ValidLink.LinkType.Owner Then
            'ERROR if ControlFormat has incorrect parameters for reverse link - for ParentOwned Child Links
            'Need to check for reverse direction as the directional states no longer match the owning link state.
            If lstrControlFormatStandardised.Contains(FormDisplayItem.ControlFormatSettings_ValidLink.HideFinalStateItems.ToString, StringComparison.OrdinalIgnoreCase) = True Then
                Return String.Format("Control Format cannot include '{0}' for an Owning Parent valid link", FormDisplayItem.ControlFormatSettings_ValidLink.HideFinalStateItems.ToString)
            End If
        End If

        ' Both tests are substring matches on the whole normalised string, not token matches, so
        ' any token that contains an option name counts as that option.
        If lstrControlFormatStandardised.Contains(FormDisplayItem.ControlFormatSettings_ValidLink.DisplayLinkedItems.ToString, StringComparison.OrdinalIgnoreCase) = True AndAlso
           lstrControlFormatStandardised.Contains(FormDisplayItem.ControlFormatSettings_ValidLink.ReverseOrder.ToString, StringComparison.OrdinalIgnoreCase) = True Then
            Return String.Format("Control Format cannot include both '{0}' and '{1}'. Item list ordering is configured on the Item Type", FormDisplayItem.ControlFormatSettings_ValidLink.DisplayLinkedItems.ToString, FormDisplayItem.ControlFormatSettings_ValidLink.ReverseOrder.ToString)
        End If

        Return ""


    End Function
#End Region

#Region "CacheValidation - Validate HideFromDisplayItemExpression"
    ''' <summary>
    ''' Removes the [OVERRIDES_PARENTDISPLAYITEM] marker in any case before validating, so an
    ''' expression made only of the marker counts as empty and valid.
    ''' </summary>
    Public Shared Function ValidateHideFromDisplayItemExpression(ByVal rstrHideExpression As String, ByVal rstrFieldId As String, ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection) As String
        Return ValidateHideFromDisplayItemExpressionNoSymbolics(rstrHideExpression.Replace("[OVERRIDES_PARENTDISPLAYITEM]", "", StringComparison.OrdinalIgnoreCase), rstrFieldId, rzEvaluator, rzFieldDefs)
    End Function

    Friend Shared Function ValidateHideFromDisplayItemExpressionNoSymbolics(ByVal rstrHideExpression As String, ByVal rstrFieldId As String, ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection) As String

        ' A blank or whitespace-only expression means "never hide" and needs no evaluation.
        If rstrHideExpression.Trim <> "" Then
            Dim lstrHideExpressionEvaluable As String
            Try
                ' Resolves field references into evaluable text with no field values supplied; any
                ' failure, such as an unknown field, becomes the returned error text.
                lstrHideExpressionEvaluable = ReferenceResolver.ResolveForEvaluation(rstrHideExpression, rzFieldDefs, rstrFieldId, True, rzEvaluator.WorkingCalendar, rzEvaluator.User, Nothing)
            Catch ex As Exception
                Return ex.Message
            End Try

            'Now have evaluable expression to use:

            'Evaluate it.  Any exceptions indicate the validity of the expression

            Try
                ' The result is discarded because only an exception signals an invalid expression;
                ' its message is returned as the validation error.
                Dim lblnResult As Boolean = rzEvaluator.EvaluateToBoolean(lstrHideExpressionEvaluable)
            Catch ex As Exception
                Return ex.Message
            End Try
        End If

        Return ""

    End Function
#End Region

#End Region

#Region "Properties"
    ''' <summary>
    ''' The link ID is parsed from ObjectID by ValidLinkKey; items that are not links return "".
    ''' </summary>
    Public Function DisplayItemValidLinkID() As String
        If Me.DisplaysAValidLink() Then
            Return New ValidLinkKey(Me.ObjectID).Id
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing both for non-link items and for links missing from the cache, which is the
    ''' case CacheValidation reports.
    ''' </summary>
    Public Function DisplayItemValidLink(ByVal rzCache As CacheBase) As ValidLink
        If Me.DisplaysAValidLink AndAlso rzCache.ValidLinks.Exists(Me.DisplayItemValidLinkID) Then
            Return rzCache.ValidLinks.Item(Me.DisplayItemValidLinkID)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The direction is parsed from ObjectID by ValidLinkKey.
    ''' </summary>
    Public Function ValidLinkDirection() As ValidLink.Direction
        If Me.DisplaysAValidLink Then
            Return New ValidLinkKey(Me.ObjectID).Direction
        Else
            'Default value, should not be used
            Return ValidLink.Direction.F
        End If
    End Function

    ''' <summary>
    ''' An empty DisplayItemLabelText falls back to LabelText; "#I" is not empty, so an unmerged
    ''' marker would be returned as is.
    ''' </summary>
    Public ReadOnly Property DisplayItemLabelTextOrLabelText() As String
        Get
            If Me.DisplayItemLabelText <> "" Then
                Return Me.DisplayItemLabelText
            Else
                Return Me.LabelText
            End If
        End Get
    End Property

#Region "INegotiatePosition Implementation"
    ''' <summary>
    ''' Both getters return the stored values unchanged, so Inherit is passed to the negotiator
    ''' unless the item has been merged.
    ''' </summary>
    Public Function GetPreferredPosition() As PreferredPositionEnum Implements INegotiatePosition.GetPreferredPosition
        GetPreferredPosition = Me.PreferredPosition
    End Function
    Public Function GetPositionNegotiation() As PositionNegotiationEnum Implements INegotiatePosition.GetPositionNegotiation
        GetPositionNegotiation = Me.PositionNegotiation
    End Function
#End Region

#Region "Generic Get methods"
    Public Enum DisplayItemType
        Field = 0
        ValidLink = 1 'For the sake of not reusing enum values this ValidLink is set to 1 and not 3
        CustomAction = 3

    End Enum

    ''' <summary>
    ''' Decides the item type only from the first four characters of ObjectID, which must be at
    ''' least four long for Substring to succeed.
    ''' </summary>
    Public Function GetDisplayItemType() As DisplayItemType
        Dim lstrObjIDFirstFour As String

        lstrObjIDFirstFour = Me.ObjectID.Substring(0, 4)

        Select Case lstrObjIDFirstFour
            Case "@CA:"
                Return DisplayItemType.CustomAction

            Case "FLD:"
                Return DisplayItemType.Field

            Case "VLK:"
                Return DisplayItemType.ValidLink

        End Select

        ' Any prefix other than @CA:, FLD: or VLK: throws, so the Displays* helpers below throw
        ' for such items instead of returning False.
        Throw New InvalidObjectStateException("Me.ObjectID", Me.ObjectID)

    End Function

    ''' <summary>
    ''' Each helper re-parses ObjectID on every call, so their cost and exceptions are those of
    ''' GetDisplayItemType.
    ''' </summary>
    Public Function DisplaysAValidLink() As Boolean
        Return (Me.GetDisplayItemType = DisplayItemType.ValidLink)
    End Function
    Public Function DisplaysAField() As Boolean
        Return (Me.GetDisplayItemType = DisplayItemType.Field)
    End Function
    Public Function DisplaysACustomAction() As Boolean
        Return (Me.GetDisplayItemType = DisplayItemType.CustomAction)
    End Function

    ''' <summary>
    ''' Valid link options are matched against these member names as text, so renaming a member
    ''' changes which ControlFormat strings validate and which IsOptionSet finds.
    ''' </summary>
    Public Enum ControlFormatSettings_ValidLink
        DisplayLinkedItems
        HideFinalStateItems
        HideAdd
        HideAddNew
        HidePaste
        HideAddAndPaste
        HideLinkActions
        AddItemsUseSimpleQuery
        AddItemsListAllItems
        AddItemsHideFinalState
        AddItemsDoNotHideFinalState
        ReverseOrder
        ''' <summary>
        ''' The explicit 12 continues the implicit 0 to 11 numbering, so ReverseOrder is 11.
        ''' </summary>
        IgnoreLinkedItems = 12
    End Enum

#Region "ValidLink"
    ''' <summary>
    ''' Case-insensitive match of one trimmed token against every member name; for example "
    ''' hideadd" matches HideAdd. The loop runs over all members even after a match.
    ''' </summary>
    Public Shared Function ControlFormatSettings_ValidateOption(ByVal rstrControlFormatSettings_Option As String) As Boolean
        Dim lblnIsValid As Boolean = False

        Dim laVLKSettings As Array = [Enum].GetValues(GetType(FormDisplayItem.ControlFormatSettings_ValidLink))
        For Each leVLKSetting As FormDisplayItem.ControlFormatSettings_ValidLink In laVLKSettings
            If rstrControlFormatSettings_Option.ToUpper.Trim = leVLKSetting.ToString.ToUpper Then
                lblnIsValid = True
            End If
        Next

        Return lblnIsValid
    End Function
#End Region

#Region "GetValue"
    ''' <summary>
    ''' Names of settings written as NAME=value in a valid link ControlFormat, read back by
    ''' ControlFormatSettings_GetValue.
    ''' </summary>
    Public Enum eControlFormatSettings_GetValue
        PlugInAddItemsList
        PlugInCustomAction
    End Enum

    ''' <summary>
    ''' A token is valid only if it splits on "=" into exactly two parts and the first part names a
    ''' member; the value part may be empty.
    ''' </summary>
    Public Shared Function ControlFormatSettings_ValidateGetValueSetting(ByVal rstrControlFormatSettings_GetValueSetting As String) As Boolean
        Dim lblnIsValid As Boolean = False

        ' For example "PlugInCustomAction=A" gives two parts and is checked, while
        ' "PlugInCustomAction=a=b" gives three and is rejected.
        Dim lastrSetting() As String = rstrControlFormatSettings_GetValueSetting.Split("="c)
        If lastrSetting.Length = 2 Then

            Dim lstrGetValueSetting As String = lastrSetting(0).Trim.ToUpper

            Dim laValues As Array = [Enum].GetValues(GetType(FormDisplayItem.eControlFormatSettings_GetValue))

            For Each leValue As FormDisplayItem.eControlFormatSettings_GetValue In laValues
                If lstrGetValueSetting = leValue.ToString.ToUpper Then
                    lblnIsValid = True
                End If
            Next

            Return lblnIsValid

        Else
            'Unexpected format to the getvalue
            Return False
        End If
    End Function
#End Region

    ''' <summary>
    ''' Looks up the upper-cased option name among the upper-cased tokens from GetControlFormatList.
    ''' </summary>
    Public Function ControlFormatSettings_IsOptionSet(ByVal reControlFormatSettings_Options As ControlFormatSettings_ValidLink) As Boolean

        Return Me.GetControlFormatList.Contains(reControlFormatSettings_Options.ToString.ToUpper)

    End Function

    ''' <summary>
    ''' Returns the text after NAME= in the first token that has a non-empty value, or "" when there
    ''' is none. The value comes back upper-cased and cannot contain spaces or commas, since those
    ''' split tokens.
    ''' </summary>
    Public Function ControlFormatSettings_GetValue(ByVal reControlFormatSettings_GetValue As eControlFormatSettings_GetValue) As String

        Dim lstrPrefix As String = reControlFormatSettings_GetValue.ToString.ToUpper & "="
        Dim lstrlist As Strings = Me.GetControlFormatList

        'loop through the list
        'if an entry starts with the prefix, test to see if its got a trailing setting.
        'return the setting when found

        For lintI As Integer = 0 To lstrlist.Count - 1
            Dim lstrTest As String = lstrlist.Item(lintI)
            If lstrTest.StartsWith(lstrPrefix) Then
                If lstrTest.Length > lstrPrefix.Length Then
                    ' For example ControlFormat "HideAdd PlugInAddItemsList=MyList" yields the
                    ' token PLUGINADDITEMSLIST=MYLIST, so "MYLIST" is returned.
                    Return lstrTest.Substring(lstrPrefix.Length)
                End If
            End If
        Next
        Return ""

    End Function

    ''' <summary>
    ''' Splits on CR, LF, space and comma separately, then drops empty parts and upper-cases the
    ''' rest.
    ''' </summary>
    Private Function GetControlFormatList() As KeyList

        Dim lastrParts() As String = Me.ControlFormat.Split(ControlChars.Cr, ControlChars.Lf, " "c, ","c)
        Dim lzList As New KeyList
        For Each lstrPart As String In lastrParts
            If lstrPart <> "" Then
                lzList.Add(lstrPart.ToUpper)
            End If
        Next
        Return lzList

    End Function

#End Region

#Region "Format from ControlFormat"
    ''' <summary>
    ''' Passes "" as the override so ControlFormat applies, 0 so no length truncation happens, and
    ''' True so text is cut at its first line break.
    ''' </summary>
    Public Function GetFormattedString(ByVal rzFieldType As FieldDef.FieldType, ByVal rstrFieldValue As String, ByVal rzCache As CacheBase) As String
        Return Me.GetFormattedString(rzFieldType, rstrFieldValue, "", rzCache, 0, True)
    End Function

    ''' <summary>
    ''' Chooses a formatter by field type and then truncates the result to
    ''' rintTruncateValueAtLength; an empty value returns "" before any formatter runs.
    ''' </summary>
    Public Function GetFormattedString(ByVal rzFieldType As FieldDef.FieldType, ByVal rstrFieldValue As String, ByVal rstrFormatOverride As String, ByVal rzCache As CacheBase, ByVal rintTruncateValueAtLength As Integer, ByVal rblnTruncateValueAtCRLF As Boolean) As String
        If rstrFieldValue = "" Then Return ""

        Dim lstrTruncatedValue As String
        Select Case rzFieldType
            ' CIObject values always throw InvalidOperationException from the called formatter.
            Case FieldDef.FieldType.CIObject
                'Not supported
                lstrTruncatedValue = Me.GetFieldValueFormatted_CIObjectReference(rstrFieldValue)

            Case FieldDef.FieldType.Group, FieldDef.FieldType.User, FieldDef.FieldType.Group_User, FieldDef.FieldType.Group_OptUser, FieldDef.FieldType.CIType, FieldDef.FieldType.CIBucket, FieldDef.FieldType.CIStatus
                lstrTruncatedValue = Me.GetFieldValueFormatted_CacheObject(rstrFieldValue, rzCache)

            Case FieldDef.FieldType.YesNo
                lstrTruncatedValue = Me.GetFieldValueFormatted_YesNo(rstrFieldValue, rstrFormatOverride)

            Case FieldDef.FieldType.Integer
                lstrTruncatedValue = Me.GetFieldValueFormatted_Integer(rstrFieldValue, rstrFormatOverride)

            Case FieldDef.FieldType.Float
                lstrTruncatedValue = Me.GetFieldValueFormatted_Float(rstrFieldValue, rstrFormatOverride)

            Case FieldDef.FieldType.Hexadecimal
                lstrTruncatedValue = Me.GetFieldValueFormatted_Hex(rstrFieldValue, rstrFormatOverride)

            Case FieldDef.FieldType.Binary
                lstrTruncatedValue = Me.GetFieldValueFormatted_Binary(rstrFieldValue)

            Case FieldDef.FieldType.Date
                lstrTruncatedValue = Me.GetFieldValueFormatted_Date(rstrFieldValue, rstrFormatOverride)

            Case FieldDef.FieldType.DateTime
                lstrTruncatedValue = Me.GetFieldValueFormatted_DateTime(rstrFieldValue, rstrFormatOverride)

            Case FieldDef.FieldType.Time
                lstrTruncatedValue = Me.GetFieldValueFormatted_Time(rstrFieldValue, rstrFormatOverride)

            Case FieldDef.FieldType.Attachments
                lstrTruncatedValue = Me.GetFieldValueFormatted_Attachments(rstrFieldValue)

            ' Text-like types use their value as is, except History, which is first rendered in
            ' export style; none of these use ControlFormat.
            Case FieldDef.FieldType.History, FieldDef.FieldType.Text, FieldDef.FieldType.Alphanumeric, FieldDef.FieldType.SelectionListRestricted, FieldDef.FieldType.SelectionListUnrestricted
                Dim lstrValue As String = rstrFieldValue
                If rzFieldType = FieldDef.FieldType.History Then lstrValue = Me.GetFieldValueFormatted_History(lstrValue)

                If rblnTruncateValueAtCRLF = True Then
                    Dim lintCRLFindex As Integer = lstrValue.IndexOf(vbCrLf)
                    ' The value is cut only when the CRLF comes after the first character; a value
                    ' starting with CRLF is kept whole.
                    If lintCRLFindex > 0 Then
                        lstrTruncatedValue = lstrValue.Substring(0, lintCRLFindex)
                    Else
                        lstrTruncatedValue = lstrValue
                    End If
                Else
                    lstrTruncatedValue = lstrValue
                End If


            Case Else
                'Invalid
                lstrTruncatedValue = rstrFieldValue
        End Select

        ' Truncation happens after formatting, so it applies to the display text, such as the
        ' YES/NO label or the formatted number.
        lstrTruncatedValue = TruncateString(lstrTruncatedValue, rintTruncateValueAtLength)

        Return lstrTruncatedValue

    End Function

    ''' <summary>
    ''' Truncates only when the limit is above 3 and the text is longer, replacing the tail with
    ''' "..." so the result is exactly the limit long; for example "abcdefghij" at 8 gives
    ''' "abcde...".
    ''' </summary>
    Public Shared Function TruncateString(ByVal rstrStringToTruncate As String, ByVal rintTruncateValueAtLength As Integer) As String
        If rintTruncateValueAtLength > 3 Then
            If rstrStringToTruncate.Length > rintTruncateValueAtLength Then
                Return rstrStringToTruncate.Substring(0, rintTruncateValueAtLength - 3) & "..."
            End If
        End If
        Return rstrStringToTruncate
    End Function

    ''' <summary>
    ''' The HTML form has no truncation, and it always passes "" as the override, so ControlFormat
    ''' applies to the types that take a format here.
    ''' </summary>
    Public Function GetFormattedHTML(ByVal rzFieldType As FieldDef.FieldType, ByVal rstrFieldValue As String, ByVal rzCache As CacheBase) As String
        Dim lstrFormatOverride As String = ""

        If rstrFieldValue = "" Then Return ""

        Select Case rzFieldType
            Case FieldDef.FieldType.CIObject
                'Not supported
                Return Me.GetFieldValueFormatted_CIObjectReference(rstrFieldValue)

            Case FieldDef.FieldType.Group, FieldDef.FieldType.User, FieldDef.FieldType.Group_User, FieldDef.FieldType.Group_OptUser, FieldDef.FieldType.CIType, FieldDef.FieldType.CIBucket, FieldDef.FieldType.CIStatus
                Return Me.GetFieldValueFormatted_CacheObject(rstrFieldValue, rzCache)

            Case FieldDef.FieldType.YesNo
                Return Me.GetFieldValueFormatted_YesNo(rstrFieldValue, lstrFormatOverride)

            Case FieldDef.FieldType.Date
                Return Me.GetFieldValueFormatted_Date(rstrFieldValue, lstrFormatOverride)

            Case FieldDef.FieldType.DateTime
                Return Me.GetFieldValueFormatted_DateTime(rstrFieldValue, lstrFormatOverride)

            Case FieldDef.FieldType.Time
                Return Me.GetFieldValueFormatted_Time(rstrFieldValue, lstrFormatOverride)

            Case FieldDef.FieldType.Attachments
                Return Me.GetFieldValueFormattedHTML_Attachments(rstrFieldValue)

            Case FieldDef.FieldType.History
                Return Me.GetFieldValueFormattedHTML_History(rstrFieldValue)
            ' Integer, Float, Hexadecimal, Binary and the text types all come through here
            ' unformatted, then HTML-encoded with CRLF turned into <BR>.
            Case Else
                'Invalid
                Return System.Net.WebUtility.HtmlEncode(rstrFieldValue).Replace(vbCrLf, "<BR>")

        End Select

    End Function

    Public Function GetFieldValueFormatted_CIObjectReference(ByVal rstrFieldValue As String) As String
        Throw New InvalidOperationException("FormDisplayItem invalidly asked to format CIObject type field")
    End Function

    ''' <summary>
    ''' The text comes from rzCache.ToString for the stored value.
    ''' </summary>
    Public Function GetFieldValueFormatted_CacheObject(ByVal rstrFieldValue As String, ByVal rzCache As CacheBase) As String
        If rstrFieldValue = "" Then Return ""

        Return rzCache.ToString(rstrFieldValue)

    End Function


    ''' <summary>
    ''' Parses with Convert.ToInt64, so text that is not a whole number throws; for example
    ''' "1234567" with no format gives "1,234,567" under an English culture.
    ''' </summary>
    Public Function GetFieldValueFormatted_Integer(ByVal rstrFieldValue As String, ByVal rstrFormatOverride As String) As String
        If rstrFieldValue = "" Then Return ""

        Dim lstrFormat As String = GetFormat(rstrFormatOverride)
        If lstrFormat = "" Then
            Return Convert.ToInt64(rstrFieldValue).ToString(DEFAULT_INTEGER_FORMAT)
        Else
            Return Convert.ToInt64(rstrFieldValue).ToString(lstrFormat)
        End If
    End Function
    ''' <summary>
    ''' Parses with CDbl using the current culture; for example "1234.5" with the default "n" gives
    ''' "1,234.50" under an English culture.
    ''' </summary>
    Public Function GetFieldValueFormatted_Float(ByVal rstrFieldValue As String, ByVal rstrFormatOverride As String) As String
        If rstrFieldValue = "" Then Return ""

        Dim lstrFormat As String = GetFormat(rstrFormatOverride)
        If lstrFormat = "" Then
            Return CDbl(rstrFieldValue).ToString(DEFAULT_FLOAT_FORMAT)
        Else
            Return CDbl(rstrFieldValue).ToString(lstrFormat)
        End If

    End Function
    ''' <summary>
    ''' The stored value is decimal text formatted as hex, so "255" gives "FF" by default, and a
    ''' format such as "X4" gives "00FF".
    ''' </summary>
    Public Function GetFieldValueFormatted_Hex(ByVal rstrFieldValue As String, ByVal rstrFormatOverride As String) As String
        If rstrFieldValue = "" Then Return ""

        Dim lstrFormat As String = GetFormat(rstrFormatOverride)
        If lstrFormat = "" Then
            Return Convert.ToInt64(rstrFieldValue).ToString(DEFAULT_HEX_FORMAT)
        Else
            Return Convert.ToInt64(rstrFieldValue).ToString(lstrFormat)
        End If

    End Function
    ''' <summary>
    ''' Ignores ControlFormat and writes base 2, so "5" gives "101"; a negative value gives its
    ''' 64-bit two's complement pattern.
    ''' </summary>
    Public Shared Function GetFieldValueFormatted_Binary(ByVal rstrFieldValue As String) As String
        If rstrFieldValue = "" Then Return ""

        Return Convert.ToString(Convert.ToInt64(rstrFieldValue), 2)
    End Function
    ''' <summary>
    ''' CimeraDate parses the stored text; the default "d" gives the culture's short date.
    ''' </summary>
    Public Function GetFieldValueFormatted_Date(ByVal rstrFieldValue As String, ByVal rstrFormatOverride As String) As String
        If rstrFieldValue = "" Then Return ""

        Dim lstrFormat As String = GetFormat(rstrFormatOverride)
        If lstrFormat = "" Then
            Return (New CimeraDate(rstrFieldValue)).ToDate.ToString(DEFAULT_DATE_FORMAT)
        Else
            Return (New CimeraDate(rstrFieldValue)).ToDate.ToString(lstrFormat)
        End If
    End Function

    ''' <summary>
    ''' Shows the start of the week that contains the date. The format is used as given without
    ''' GetFormat, so "" gives the general DateTime format.
    ''' </summary>
    Public Function GetFieldValueFormatted_Date_WeekCommencing(ByVal rstrFieldValue As String,
                                                               ByVal rDOWFirstDayOfWeek As DayOfWeek,
                                                               ByVal rstrControlFormat As String) As String
        If rstrFieldValue = "" Then Return ""

        Return GetFieldValueFormatted_Date_WeekCommencing((New CimeraDate(rstrFieldValue)).ToDate, rDOWFirstDayOfWeek, rstrControlFormat)

    End Function
    Private Shared Function GetFieldValueFormatted_Date_WeekCommencing(ByVal rdtFieldValue As DateTime,
                                                                ByVal rDOWFirstDayOfWeek As DayOfWeek,
                                                                ByVal rstrControlFormat As String) As String

        ' Counts how many days have passed since the week start; for example Wednesday (3) with
        ' Monday (1) gives 2, and Sunday (0) with Monday gives -1, corrected to 6, so both go back
        ' to Monday.
        Dim lintCorrection As Integer = CInt(rdtFieldValue.DayOfWeek) - CInt(rDOWFirstDayOfWeek)
        If lintCorrection < 0 Then lintCorrection += 7
        Return rdtFieldValue.AddDays(-lintCorrection).ToString(rstrControlFormat)

    End Function
    ''' <summary>
    ''' The stored value is taken as local time and then passed through ConvertDateToUsersTimeZone
    ''' before formatting; the default "g" shows the short date and short time.
    ''' </summary>
    Public Function GetFieldValueFormatted_DateTime(ByVal rstrFieldValue As String, ByVal rstrFormatOverride As String) As String
        If rstrFieldValue = "" Then Return ""

        Dim lstrFormat As String = GetFormat(rstrFormatOverride)
        Dim ldtLocalDate As Date = ZalvaRen.Utilities.Globals.ConvertDateToUsersTimeZone((New CimeraDateTime(rstrFieldValue)).ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal))
        If lstrFormat = "" Then
            Return ldtLocalDate.ToString(DEFAULT_DATETIME_FORMAT)
        Else
            Return ldtLocalDate.ToString(lstrFormat)
        End If
    End Function

    ''' <summary>
    ''' Unlike GetFieldValueFormatted_DateTime, no ConvertDateToUsersTimeZone step is applied before
    ''' the week start is computed.
    ''' </summary>
    Public Function GetFieldValueFormatted_DateTime_WeekCommencing(ByVal rstrFieldValue As String,
                                                               ByVal rDOWFirstDayOfWeek As DayOfWeek,
                                                               ByVal rstrControlFormat As String) As String
        If rstrFieldValue = "" Then Return ""

        Return GetFieldValueFormatted_Date_WeekCommencing((New CimeraDateTime(rstrFieldValue)).ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal), rDOWFirstDayOfWeek, rstrControlFormat)

    End Function


    ''' <summary>
    ''' Without a format, the CimeraTime short time is used; with one, the time is formatted through
    ''' a DateTime.
    ''' </summary>
    Public Function GetFieldValueFormatted_Time(ByVal rstrFieldValue As String, ByVal rstrFormatOverride As String) As String
        If rstrFieldValue = "" Then Return ""

        Dim lstrFormat As String = GetFormat(rstrFormatOverride)
        If lstrFormat = "" Then
            Return (New CimeraTime(rstrFieldValue)).ShortTime
        Else
            With (New CimeraTime(rstrFieldValue))
                ' Placing the time on 1 January of year 1 lets DateTime time formats apply; for
                ' example "HH:mm" on 14:05:09 gives "14:05".
                Dim ldtDate As DateTime = New DateTime(1, 1, 1, .Hours, .Minutes, .Seconds)
                Return ldtDate.ToString(lstrFormat)
            End With

        End If

    End Function
    ''' <summary>
    ''' An empty format uses Yes/No; otherwise the format supplies the true and false texts, with
    ''' ",No" appended so a one-part format still has a false text.
    ''' </summary>
    Private Function GetFieldValueFormatted_YesNo(ByVal rstrFieldValue As String, ByVal rstrFormatOverride As String) As String
        If rstrFieldValue = "" Then Return ""

        Dim lastrYesNo() As String = {"Yes", "No", "Undecided"}

        Dim lstrFormat As String = GetFormat(rstrFormatOverride)
        If lstrFormat <> "" Then
            ' "Ja,Nein" becomes {"Ja","Nein","No"}, so false shows "Nein"; "Ja" becomes
            ' {"Ja","No"}, so false shows "No".
            lastrYesNo = (lstrFormat & ",No").Split(","c)
        End If

        ' Undecided shows as "" rather than the third default text, and any value CTriState
        ' returns outside the three states throws ArgumentException.
        Select Case CTriState(rstrFieldValue)
            Case ge_TriState.eTrue
                Return lastrYesNo(0).Trim
            Case ge_TriState.eFalse
                Return lastrYesNo(1).Trim
            Case ge_TriState.eUndecided
                Return ""
            Case Else
                Throw New ArgumentException("Invalid argument value: " & rstrFieldValue, "rstrFieldValue")
        End Select

    End Function
    ''' <summary>
    ''' Parses the stored history and renders it in the Export style.
    ''' </summary>
    Public Shared Function GetFieldValueFormatted_History(ByVal rstrFieldValue As String) As String
        If rstrFieldValue = "" Then Return ""

        Return New HistoryEntryList(rstrFieldValue).ToFormattedString(HistoryEntry.FormatStyle.Export)
    End Function
    ''' <summary>
    ''' Same as GetFieldValueFormatted_History, but in the Html style for GetFormattedHTML.
    ''' </summary>
    Public Shared Function GetFieldValueFormattedHTML_History(ByVal rstrFieldValue As String) As String
        If rstrFieldValue = "" Then Return ""

        Return New HistoryEntryList(rstrFieldValue).ToFormattedString(HistoryEntry.FormatStyle.Html)
    End Function
    ''' <summary>
    ''' Rebuilds the attachment collection from its serialized form and returns only the file names
    ''' as text.
    ''' </summary>
    Public Shared Function GetFieldValueFormatted_Attachments(ByVal rstrFieldValue As String) As String
        If rstrFieldValue = "" Then Return ""

        Dim lzAttachments As FileAttachmentCollection = New FileAttachmentCollection(New SerializedData(rstrFieldValue))

        Return lzAttachments.ToStringNames.ToString

    End Function
    ''' <summary>
    ''' Builds a three-column HTML table with name, size and last-updated date per attachment; names
    ''' are HTML-encoded and no empty-value check is made here.
    ''' </summary>
    Public Shared Function GetFieldValueFormattedHTML_Attachments(ByVal rstrFieldValue As String) As String

        Dim lzString As New System.Text.StringBuilder
        Dim lzAttachments As FileAttachmentCollection = New FileAttachmentCollection(New SerializedData(rstrFieldValue))
        lzString.Append("<TABLE width=100% cellpadding=0 cellspacing=0>")
        lzString.Append("<TR><TH Class=AttachmentsHeader>Filename</TH>")
        lzString.Append("<TH Class=AttachmentsHeader>Size</TH>")
        lzString.Append("<TH Class=AttachmentsHeader>Last Updated</TH></TR>")
        For Each lz As FileAttachmentsEntry In lzAttachments
            lzString.Append("<TR>")
            lzString.Append("<TD class=FieldData>" & System.Net.WebUtility.HtmlEncode(lz.Name) & "</TD>")
            Dim llngFileSize As Long = lz.FileSize
            Dim lstrUnits As String
            ' Each step divides the rounded result of the previous one and CLng rounds to nearest,
            ' so 1536 bytes gives 1.5, which rounds to 2 KB.
            If llngFileSize < 1024 Then
                lstrUnits = CStr(llngFileSize) & " Bytes"
            Else
                llngFileSize = CLng(llngFileSize / 1024)
                If llngFileSize < 1024 Then
                    lstrUnits = CStr(llngFileSize) & " KB"
                Else
                    llngFileSize = CLng(llngFileSize / 1024)
                    If llngFileSize < 1024 Then
                        lstrUnits = CStr(llngFileSize) & " MB"
                    Else
                        llngFileSize = CLng(llngFileSize / 1024)
                        lstrUnits = CStr(llngFileSize) & " GB"
                    End If
                End If
            End If
            lzString.Append("<TD class=FieldData>" & lstrUnits & "</TD>")
            ' The last-updated time is taken in local mode and written with the culture's full
            ' date and time pattern "G".
            lzString.Append("<TD class=FieldData>" & lz.LastUpdated.ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal).ToString("G") & "</TD>")
            lzString.Append("</TR>")
        Next
        lzString.Append("</TABLE>")
        Return lzString.ToString
    End Function

    ''' <summary>
    ''' Callers treat an empty result as "use the type's DEFAULT_* format", which is why both
    ''' "[DEFAULT]" and an empty ControlFormat end up on the default format.
    ''' </summary>
    Private Function GetFormat(ByVal rstrFormatOverride As String) As String
        If rstrFormatOverride Is Nothing Then Return Me.ControlFormat 'If Not specified, then return Display item format
        If rstrFormatOverride.ToUpper = "[DEFAULT]" Then Return ""  'If [DEFAULT], then it means return default type format - don't use field or item specified format.  Relevant for Combos for example.
        If rstrFormatOverride <> "" Then Return rstrFormatOverride  'If anything else passed in, then use  that rather than field or item specifed format
        Return Me.ControlFormat 'If empty string, then inherit presentation format
    End Function

#End Region

#Region "HideFromDisplayItem expression"
    ''' <summary>
    ''' All readers of the hide expression, including MergeChild, IsHideFromForm and
    ''' CacheValidation, see this converted text rather than the raw stored string.
    ''' </summary>
    Public ReadOnly Property HideFromDisplayItemExpression() As String
        Get
            Return FieldRule.ConvertExpressionToInfragisticsTolerantString(Me.HideFromDisplayItemExpressionString)
        End Get
    End Property

    ''' <summary>
    ''' Rewrites the raw stored expression into user-friendly text by delegating to the item type.
    ''' </summary>
    Public ReadOnly Property HideFromDisplayItemExpressionUserReadable(ByVal rzItemType As ItemType, ByVal rzCache As CacheBase) As String
        Get
            Return rzItemType.ResolveFieldsGetUserFriendlyText(Me.HideFromDisplayItemExpressionString, rzCache)
        End Get
    End Property

    ''' <summary>
    ''' Decides whether this item is hidden on a form for the given field values; any failure is
    ''' rethrown as DisplayItemHideFromDisplayFormEvaluationException carrying this item and the
    ''' full exception text.
    ''' </summary>
    Public Function IsHideFromForm(ByVal rzEvaluator As ExpressionEvaluator, _
                                        ByVal rzFieldDefs As FieldDefCollection, _
                                        ByVal rzFieldValues As FieldDataCollection) As Boolean
        Try

            Dim lstrExpression As String = Me.HideFromDisplayItemExpression.ToUpper
            ' The converted expression is upper-cased and compared with "", 'FALSE' and 'TRUE' so
            ' common cases skip resolution and evaluation; anything else is resolved against
            ' rzFieldValues and evaluated.
            Select Case lstrExpression
                Case "", "'FALSE'"
                    Return False
                Case "'TRUE'"
                    Return True
                Case Else
                    Return rzEvaluator.EvaluateToBoolean(ReferenceResolver.ResolveForEvaluation(Me.HideFromDisplayItemExpression, rzFieldDefs, Me.ObjectID, True, rzEvaluator.WorkingCalendar, rzEvaluator.User, rzFieldValues))
            End Select

        Catch ex As Exception
            Throw New DisplayItemHideFromDisplayFormEvaluationException(Me, "", ex.ToString)
        End Try
    End Function
#End Region

#Region "Equals overriding"
    ''' <summary>
    ''' A value that is Nothing or of another type fails the TypeOf test and returns False.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If Not TypeOf obj Is FormDisplayItem Then Return False

        Return Me.Equals(CType(obj, FormDisplayItem))

    End Function

    ''' <summary>
    ''' Compares all eighteen persisted fields one by one and returns False at the first difference.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As FormDisplayItem) As Boolean Implements IEquatable(Of FormDisplayItem).Equals
        If other Is Nothing Then Return False

        ' String fields use Visual Basic string comparison, which treats Nothing and "" as equal.
        If Me.SectionID <> other.SectionID Then Return False
        If Me.ObjectID <> other.ObjectID Then Return False
        If Me.ControlHeight <> other.ControlHeight Then Return False
        If Me.ControlWidth <> other.ControlWidth Then Return False
        If Me.LabelText <> other.LabelText Then Return False
        If Me.DisplayItemLabelText <> other.DisplayItemLabelText Then Return False
        If Me.HelpText <> other.HelpText Then Return False

        If Me.PreferredPosition <> other.PreferredPosition Then Return False
        If Me.PositionNegotiation <> other.PositionNegotiation Then Return False
        If Me.DisplayOnNewLine <> other.DisplayOnNewLine Then Return False
        If Me.LabelAlignment <> other.LabelAlignment Then Return False
        If Me.PixelsBeforeLabel <> other.PixelsBeforeLabel Then Return False
        If Me.PixelsBeforeControl <> other.PixelsBeforeControl Then Return False
        If Me.LabelWidth <> other.LabelWidth Then Return False
        If Me.HideFromLists <> other.HideFromLists Then Return False
        If Me.HideFromDisplayItemExpressionString <> other.HideFromDisplayItemExpressionString Then Return False

        If Me.ControlFormat <> other.ControlFormat Then Return False

        If Me.Comments <> other.Comments Then Return False

        Return True

    End Function

#End Region

#End Region

End Class
