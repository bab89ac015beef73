' Keeps live objects keyed by their ObjectID and builds typed views, subsets and DataTables from
' them. Deserializing rebuilds each member as the class named in its serialized form, and the
' typed Get accessors convert a looked-up member to the type asked for. ToDataTable, reached
' through the grid and chart wrappers, first works out a common item type and object type for the
' members. It then builds columns either from that type's form display items or from a fixed
' item/status/assignee set, and fills one row per member, turning stored text into typed values by
' each column's data type. For charts, group/user fields get extra split columns and columns with
' no values are removed.
#Region " Imports "

Imports ZalvaRen.Cimera.Common.ClassExtensions
Imports ZalvaRen.Cimera.Common.GeneralCimeraFunctions
Imports System.Runtime.Serialization
Imports System.Text

#End Region

<Serializable()>
Partial Public Class LiveObjects
  Inherits SerializableKeyedCollectionBase

#Region " Code "

#Region " Constructors/Destructors "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal rzLiveObjects As LiveObjects)
    MyBase.New(rzLiveObjects)
  End Sub

  Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    MyBase.New(info, context)
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    MyBase.New(rzSO)
  End Sub

#End Region

#Region " Serialization "

  ''' <summary>
  ''' Each serialized member carries its class name, as CILink.SerializeObject writes it, and that
  ''' name picks the constructor. A class not listed here, including any new LiveObject subclass,
  ''' stops deserialization with an ArgumentException.
  ''' </summary>
  Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
    Select Case rzSO.ClassName
      Case GetType(ObjectSpec).Name : Add(New ObjectSpec(rzSO))
      Case GetType(CILink).Name : Add(New CILink(rzSO))
      Case GetType(CIStem).Name : Add(New CIStem(rzSO))
      Case GetType(CIVersion).Name : Add(New CIVersion(rzSO))
      Case GetType(NonVersionableCI).Name : Add(New NonVersionableCI(rzSO))
      Case Else
        Throw New ArgumentException("Invalid Type '" & rzSO.ClassName & "' found when deserializing collection", "rzSO")
    End Select
  End Sub

#End Region

#Region " Public Interface "

#Region " Public Properties "

  ''' <summary>
  ''' Looks a member up by the key it was added under, its ObjectID.
  ''' </summary>
  Default Public ReadOnly Property GetLiveObject(ByVal rstrObjID As String) As LiveObject
    Get
      Return MyBase.Item(rstrObjID)
    End Get
  End Property

  Default Public ReadOnly Property GetLiveObject(ByVal rintIndex As Integer) As LiveObject
    Get
      Return MyBase.Item(rintIndex)
    End Get
  End Property

  ''' <summary>
  ''' Uses the GetSubset overload that looks each ID up without checking first whether it exists.
  ''' </summary>
  Public ReadOnly Property GetLiveObjects(ByVal rzObjIDs As KeyList) As LiveObjects
    Get
      Return GetSubset(rzObjIDs)
    End Get
  End Property

  ''' <summary>
  ''' The typed accessors return the looked-up LiveObject converted to the named type; a member of
  ''' another type raises an InvalidCastException at the conversion.
  ''' </summary>
  Public ReadOnly Property GetObjectSpec(ByVal rstrObjID As String) As ObjectSpec
    Get
      Return Me(rstrObjID)
    End Get
  End Property

  Public ReadOnly Property GetObjectSpec(ByVal rintIndex As Integer) As ObjectSpec
    Get
      Return Me(rintIndex)
    End Get
  End Property

  Public ReadOnly Property GetCIObject(ByVal rstrObjID As String) As CIObject
    Get
      Return Me(rstrObjID)
    End Get
  End Property

  Public ReadOnly Property GetCIObject(ByVal rintIndex As Integer) As CIObject
    Get
      Return Me(rintIndex)
    End Get
  End Property

  Public ReadOnly Property GetCIStem(ByVal rstrObjID As String) As CIStem
    Get
      Return Me(rstrObjID)
    End Get
  End Property

  Public ReadOnly Property GetCIStem(ByVal rintIndex As Integer) As CIStem
    Get
      Return Me(rintIndex)
    End Get
  End Property

  Public ReadOnly Property GetNonVersionableCI(ByVal rstrObjID As String) As NonVersionableCI
    Get
      Return Me(rstrObjID)
    End Get
  End Property

  Public ReadOnly Property GetNonVersionableCI(ByVal rintIndex As Integer) As NonVersionableCI
    Get
      Return Me(rintIndex)
    End Get
  End Property

  Public ReadOnly Property GetCIVersion(ByVal rstrObjID As String) As CIVersion
    Get
      Return Me(rstrObjID)
    End Get
  End Property

  ''' <summary>
  ''' Goes through the base Item directly instead of the default property, with the same conversion,
  ''' here to CILink.
  ''' </summary>
  Public ReadOnly Property GetCILink(ByVal rintIndex As Integer) As CILink
    Get
      Return Item(rintIndex)
    End Get
  End Property
  Public ReadOnly Property GetCILink(ByVal rstrObjID As String) As CILink
    Get
      Return Item(rstrObjID)
    End Get
  End Property

  Public ReadOnly Property GetCIVersion(ByVal rintIndex As Integer) As CIVersion
    Get
      Return Me(rintIndex)
    End Get
  End Property

  ''' <summary>
  ''' The member is passed through Object before it is converted to User.
  ''' </summary>
  Public ReadOnly Property GetUser(ByVal rstrObjID As String) As User
    Get
      Return CObj(Me(rstrObjID))
    End Get
  End Property

  Public ReadOnly Property GetUser(ByVal rintIndex As Integer) As User
    Get
      Return CObj(Me(rintIndex))
    End Get
  End Property

#End Region

#Region " Public Functions "

  ''' <summary>
  ''' Nothing adds nothing; each member goes through the single-object Add, which keys it by
  ''' ObjectID.
  ''' </summary>
  Public Overloads Sub Add(ByVal rzLiveObjects As LiveObjects)
    If rzLiveObjects IsNot Nothing Then
      For Each lzLiveObject As LiveObject In rzLiveObjects
        Add(lzLiveObject)
      Next lzLiveObject
    End If
  End Sub

  Public Overloads Sub Add(ByVal rzLiveObject As LiveObject)
    ' The key is whatever ObjectID returns at this moment, for a CILink the FLD:A$LKOBJID field.
    If rzLiveObject IsNot Nothing Then AddItem(rzLiveObject, rzLiveObject.ObjectID)
  End Sub

  Public Sub AddIfNotPresent(ByVal rzLiveObjects As LiveObjects)
    If rzLiveObjects IsNot Nothing Then
      For Each lzLiveObject As LiveObject In rzLiveObjects
        AddIfNotPresent(lzLiveObject)
      Next lzLiveObject
    End If
  End Sub

  Public Sub AddIfNotPresent(ByVal rzLiveObject As LiveObject)
    ' A member whose ObjectID is already present is left in place, and the incoming one is
    ' ignored.
    If rzLiveObject IsNot Nothing AndAlso Not Exists(rzLiveObject.ObjectID) Then AddItem(rzLiveObject, rzLiveObject.ObjectID)
  End Sub

  Public Sub AddOrUpdate(ByVal rzLiveObject As LiveObject)
    If rzLiveObject IsNot Nothing Then
      Dim lstrObjID As String = rzLiveObject.ObjectID
      ' An existing member with the same ObjectID is removed first, so the incoming instance
      ' replaces it rather than being merged with it.
      If Exists(lstrObjID) Then Remove(lstrObjID)
      AddItem(rzLiveObject, lstrObjID)
    End If
  End Sub

  ''' <summary>
  ''' The new collection holds the same member instances, so a change made to a member shows through
  ''' both collections.
  ''' </summary>
  Public Function Clone() As LiveObjects
    Dim lzLiveObjects As New LiveObjects
    lzLiveObjects.Add(Me)
    Return lzLiveObjects
  End Function

  Public Function GetSubset(ByVal rzObjIDs As KeyList) As LiveObjects
    Return GetSubset(rzObjIDs, True)
  End Function

  Public Function GetSubset(ByVal rzObjIDs As KeyList, ByVal rblnRaiseExceptionIfObjectIDNotFound As Boolean) As LiveObjects
    Dim lzSubset As New LiveObjects

    ' Nothing gives an empty subset, never Nothing.
    If rzObjIDs Is Nothing Then Return lzSubset

    For Each lstrObjID As String In rzObjIDs
      ' Empty IDs are skipped in both modes. With the flag set, every other ID is looked up with
      ' no Exists check; with it cleared, IDs that are not present are left out.
      If lstrObjID <> "" Then
        If rblnRaiseExceptionIfObjectIDNotFound Then
          lzSubset.Add(Me(lstrObjID))
        ElseIf Exists(lstrObjID) Then
          lzSubset.Add(Me(lstrObjID))
        End If
      End If
    Next lstrObjID

    Return lzSubset
  End Function

  Public Overrides Function ToString() As String
    Dim lzSB As New StringBuilder

    For Each lzLiveObject As LiveObject In Me
      ' Example: two members give one line each from their own ToString, then a final line "Count:
      ' 2".
      lzSB.Append(lzLiveObject.ToString & vbCrLf)
    Next lzLiveObject

    lzSB.Append("Count: " & Count & vbCrLf)
    ToString = lzSB.ToString
  End Function

  Public Overloads Function ToString(rzCache As CacheBase) As String
    ' The plain text is passed through the cache's reference resolution, as ToDataTable also does
    ' for its ObjectSpec column.
    Return rzCache.ResolveObjectReferences(Me.ToString())
  End Function

#Region " DataTable Functions "

  Public Function ToDataTableForGrid(ByVal rzCache As CacheBase, ByVal rzObjectSpecs As ObjectSpecs, ByVal rblnIgnoreHiddenItems As Boolean) As DataTable
    ' An empty item type and an Undefined object type let ToDataTable derive both from the
    ' members.
    Return ToDataTableForGrid(rzCache, rzObjectSpecs, "", CIObject.CIObjectType.Undefined, rblnIgnoreHiddenItems)
  End Function

  Public Function ToDataTableForGrid(ByVal rzCache As CacheBase, ByVal rzObjectSpecs As ObjectSpecs, ByVal rstrItemTypeId As String, ByVal reItemObjectType As CIObject.CIObjectType, ByVal rblnIgnoreHiddenItems As Boolean) As DataTable
    ' Grid tables keep empty columns and get no separate group/user columns.
    Return ToDataTable(rzCache, rzObjectSpecs, rstrItemTypeId, reItemObjectType, rblnIgnoreHiddenItems, False)
  End Function

  Public Function ToDataTableForChart(ByVal rzCache As CacheBase, ByVal rzObjectSpecs As ObjectSpecs, ByVal rblnIgnoreHiddenItems As Boolean) As DataTable
    Return ToDataTableForChart(rzCache, rzObjectSpecs, "", CIObject.CIObjectType.Undefined, rblnIgnoreHiddenItems)
  End Function

  Public Function ToDataTableForChart(ByVal rzCache As CacheBase, ByVal rzObjectSpecs As ObjectSpecs, ByVal rstrItemTypeId As String, ByVal reItemObjectType As CIObject.CIObjectType, ByVal rblnIgnoreHiddenItems As Boolean) As DataTable
    ' Chart tables leave out text-like fields, add split group/user columns and drop empty
    ' columns.
    Return ToDataTable(rzCache, rzObjectSpecs, rstrItemTypeId, reItemObjectType, rblnIgnoreHiddenItems, True)
  End Function

#End Region

#End Region

#Region " Private Functions "

#Region " DataTable Functions "

  ''' <summary>
  ''' One row per member. The columns follow the form of rstrItemTypeId (the version form when
  ''' reItemObjectType is CIVersion); with no type given, the nearest common type of the members
  ''' and their own object type are used. Members of mixed object types, or with no common type,
  ''' get the fixed item/status/assignee columns. Numeric and date columns hold typed values, the
  ''' others display text. For a chart, empty columns are dropped.
  ''' </summary>
  Private Function ToDataTable(ByVal rzCache As CacheBase, ByVal rzObjectSpecs As ObjectSpecs, ByVal rstrItemTypeId As String, ByVal reItemObjectType As CIObject.CIObjectType, ByVal rblnIgnoreHiddenItems As Boolean, ByVal rblnForChart As Boolean) As DataTable
    Dim lzDataTable As New DataTable
    Dim lzAncestors As KeyList = Nothing
    Dim leObjectTypes As CIObject.CIObjectType

    ' Computed even when a type is passed in, because the object types are still needed when
    ' reItemObjectType is Undefined.
    GetCommonAncestorsOfItems(rzCache, lzAncestors, leObjectTypes)
    ' Only the first common ancestor in the list is used.
    If rstrItemTypeId = "" AndAlso lzAncestors.Count > 0 Then rstrItemTypeId = lzAncestors(0)
    If reItemObjectType = CIObject.CIObjectType.Undefined Then reItemObjectType = leObjectTypes

    ' Mixed columns are used when no item type is known, or when the object types hold the version
    ' flag together with others. Example: stems plus versions combine to a value that differs from
    ' CIVersion but contains its flag, so mixed columns follow; versions alone use the version
    ' form.
    If rstrItemTypeId = "" OrElse (reItemObjectType <> CIObject.CIObjectType.CIVersion AndAlso (reItemObjectType And CIObject.CIObjectType.CIVersion) = CIObject.CIObjectType.CIVersion) Then
      ' The chart flag also decides whether the assignee gets split group and user columns.
      CreateDataTableColumnsForMixedItems(lzDataTable, rblnForChart)
    Else
      Dim lzItemType As ItemType = rzCache.CITypes(rstrItemTypeId)
      ' Versions read the version sections, display items and fields; any other object type reads
      ' the item ones.
      If reItemObjectType = CIObject.CIObjectType.CIVersion Then
        CreateDataTableColumns(lzDataTable, rzCache, lzItemType.CIVSections, lzItemType.CIVDisplayItems, lzItemType.CIVFields, rblnIgnoreHiddenItems, rblnForChart)
      Else
        CreateDataTableColumns(lzDataTable, rzCache, lzItemType.CISections, lzItemType.CIDisplayItems, lzItemType.CIFields, rblnIgnoreHiddenItems, rblnForChart)
      End If
    End If

    ' Columns are fixed before any row is filled. Each cell is matched to its column by the column
    ' name, which is a field ID, a valid link key or "ObjectSpec".
    For Each lzLiveObject As LiveObject In Me
      Dim lzRow As DataRow = lzDataTable.NewRow
      For Each lzColumn As DataColumn In lzDataTable.Columns
        Dim lstrValue As String
        ' Shows the ObjectSpec from rzObjectSpecs when one is given for this member, otherwise the
        ' member's own ToString, either way resolved through the cache.
        If lzColumn.ColumnName = "ObjectSpec" Then
          If rzObjectSpecs IsNot Nothing AndAlso rzObjectSpecs.Exists(lzLiveObject.ObjectID) Then
            lstrValue = rzCache.ResolveObjectReferences(rzObjectSpecs(lzLiveObject.ObjectID).ToString)
          Else
            lstrValue = rzCache.ResolveObjectReferences(lzLiveObject.ToString)
          End If
        ElseIf Not lzLiveObject.Fields.Exists(lzColumn.ColumnName) AndAlso lzLiveObject.Fields.Exists(lzColumn.ColumnName.Substring(0, lzColumn.ColumnName.Length - 1)) Then
          ' The separate group (…G) and user (…U) columns of a "group/user" value
          Dim lstrParts() As String = lzLiveObject.Fields(lzColumn.ColumnName.Substring(0, lzColumn.ColumnName.Length - 1)).Value.Split("/"c)
          ' A column ending in G takes the part before the slash, and any other column takes the
          ' part after it. Example: the value "a/b" gives "a" in the G column and "b" in the U
          ' column, each passed through rzCache.ToString; "a" alone leaves the U column empty.
          Dim lintPart As Integer = If(lzColumn.ColumnName.EndsWith("G"), 0, 1)
          lstrValue = If(lstrParts.Length > lintPart AndAlso lstrParts(lintPart) <> "", rzCache.ToString(lstrParts(lintPart)), "")
        ElseIf lzColumn.DataType Is GetType(System.String) Then
          ' String columns get the display-formatted value.
          lstrValue = lzLiveObject.GetValue(LiveObject.Format.FormatValueForDisplay, rzCache, rzObjectSpecs, lzColumn.ColumnName)
        Else
          ' Typed columns get the stored, unformatted text so that it can be parsed into the
          ' column type below.
          lstrValue = lzLiveObject.GetValue(LiveObject.Format.DoNotFormatValue, rzCache, rzObjectSpecs, lzColumn.ColumnName)
        End If

        ' Empty text becomes DBNull, which RemoveEmptyColumns counts as no content.
        If lstrValue = "" Then
          lzRow(lzColumn) = DBNull.Value
        ElseIf lzColumn.DataType Is GetType(System.Double) Then
          lzRow(lzColumn) = CDbl(lstrValue)
        ElseIf lzColumn.DataType Is GetType(System.Int64) Then
          lzRow(lzColumn) = Convert.ToInt64(lstrValue)
        ElseIf lzColumn.DataType Is GetType(System.DateTime) Then
          ' The field type stored when the column was created tells a date-only field from a
          ' date-and-time field; only the latter is converted to local time. Only form columns can
          ' reach this branch, because every mixed-item column is a string.
          If CType(lzColumn.ExtendedProperties(GetType(FieldDef.FieldType).Name), FieldDef.FieldType) = FieldDef.FieldType.Date Then
            lzRow(lzColumn) = (New CimeraDate(lstrValue)).ToDate
          Else
            lzRow(lzColumn) = (New CimeraDateTime(lstrValue)).ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal)
          End If
        Else
          lzRow(lzColumn) = lstrValue
        End If
      Next
      lzDataTable.Rows.Add(lzRow)
    Next

    ' Runs after all rows are added, because a column counts as empty only when no row has a value
    ' in it.
    If rblnForChart Then RemoveEmptyColumns(lzDataTable)
    Return lzDataTable
  End Function

  ''' <summary>
  ''' Both results come back through ByRef parameters. With no CI members the ancestor list is a new
  ''' empty KeyList, not Nothing, so ToDataTable can read its Count.
  ''' </summary>
  Private Sub GetCommonAncestorsOfItems(ByVal rzCache As CacheBase, ByRef rzAncestors As KeyList, ByRef reObjectTypes As CIObject.CIObjectType)
    reObjectTypes = GetCIObjectTypes()
    Dim lzItemTypes As KeyList = GetItemTypes()
    If lzItemTypes.Count > 0 Then
      rzAncestors = rzCache.CITypes.GetAncestors_Common(lzItemTypes)
    Else
      rzAncestors = New KeyList
    End If
  End Sub

  ''' <summary>
  ''' Combines the ObjType of each CIObject member with Or, so the result carries the flag of each
  ''' object type present; other members add nothing, and an empty collection gives zero.
  ''' </summary>
  Public Function GetCIObjectTypes() As CIObject.CIObjectType
    Dim lzObjectTypes As CIObject.CIObjectType = Nothing
    For Each lzLiveObject As LiveObject In Me
      If TypeOf lzLiveObject Is CIObject Then
        lzObjectTypes = lzObjectTypes Or DirectCast(lzLiveObject, CIObject).ObjType
      End If
    Next lzLiveObject
    Return lzObjectTypes
  End Function

  ''' <summary>
  ''' Each item type appears once; members that are not CIObjects are skipped.
  ''' </summary>
  Public Function GetItemTypes() As KeyList
    Dim lzItemTypes As New KeyList

    For Each lzLiveObject As LiveObject In Me
      If TypeOf lzLiveObject Is CIObject Then lzItemTypes.AddIfNotPresent(DirectCast(lzLiveObject, CIObject).CIType)
    Next lzLiveObject

    Return lzItemTypes
  End Function

  ''' <summary>
  ''' These fixed columns are used when the members have no single form. The assignee's G and U
  ''' columns follow the naming that ToDataTable splits on.
  ''' </summary>
  Private Sub CreateDataTableColumnsForMixedItems(ByVal rzDataTable As DataTable, ByVal rblnAddSeparateGroupUserColumns As Boolean)
    Dim lzColumn As DataColumn

    lzColumn = New DataColumn("ObjectSpec", GetType(System.String))
    lzColumn.Caption = "Item"
    rzDataTable.Columns.Add(lzColumn)

    lzColumn = New DataColumn("FLD:O$CISTATUS", GetType(System.String))
    lzColumn.Caption = "Status"
    rzDataTable.Columns.Add(lzColumn)

    lzColumn = New DataColumn("FLD:O$CIASSIGNEE", GetType(System.String))
    lzColumn.Caption = "Assignee"
    rzDataTable.Columns.Add(lzColumn)

    If rblnAddSeparateGroupUserColumns Then
      lzColumn = New DataColumn("FLD:O$CIASSIGNEEG", GetType(System.String))
      lzColumn.Caption = GetGroupColumnCaption("Assignee")
      rzDataTable.Columns.Add(lzColumn)

      lzColumn = New DataColumn("FLD:O$CIASSIGNEEU", GetType(System.String))
      lzColumn.Caption = GetUserColumnCaption("Assignee")
      rzDataTable.Columns.Add(lzColumn)
    End If

    lzColumn = New DataColumn("FLD:A$CIOBJID", GetType(System.String))
    lzColumn.Caption = "ID"
    rzDataTable.Columns.Add(lzColumn)
  End Sub

  ''' <summary>
  ''' Adds one column for each display item that shows a field or a valid link, in display-item
  ''' order. Hidden items are skipped when asked, and for charts so are fields whose type is left
  ''' out.
  ''' </summary>
  Private Sub CreateDataTableColumns(ByVal rzDataTable As DataTable, ByVal rzCache As CacheBase, ByVal rzSections As FormSectionCollection, ByVal rzDisplayItems As FormDisplayItemCollection, ByVal rzFieldDefs As FieldDefCollection, ByVal rblnIgnoreHiddenItems As Boolean, ByVal rblnForChart As Boolean)
    Dim lstrColumnHeader As String
    Dim lzDataColumn As DataColumn
    Dim lzValidLinkKey As ValidLinkKey
    Dim lzLink As Link
    Dim lzFieldDef As FieldDef

    For Each lzFormDisplayItem As FormDisplayItem In rzDisplayItems
      If lzFormDisplayItem.DisplaysAField OrElse lzFormDisplayItem.DisplaysAValidLink Then
        ' The section is looked up for every such item, because both a non-unique label and the
        ' hidden check need it.
        Dim lzSection As FormSection = rzSections(lzFormDisplayItem.SectionID)
        lstrColumnHeader = ""
        If lzFormDisplayItem.LabelText <> "" Then
          ' A label shared with another display item is prefixed by its section name, e.g.
          ' "Main-Owner". An item with no label falls back to the field name or to the link text
          ' below.
          If rzDisplayItems.IsDisplayItemLabelUnique(lzFormDisplayItem) Then
            lstrColumnHeader = lzFormDisplayItem.LabelText
          Else
            lstrColumnHeader = lzSection.Name & "-" & lzFormDisplayItem.LabelText
          End If
        End If

        If lstrColumnHeader = "" Then
          If lzFormDisplayItem.DisplaysAField Then
            lstrColumnHeader = rzFieldDefs(lzFormDisplayItem.ObjectID).Name
          Else 'A Valid Link
            lzValidLinkKey = New ValidLinkKey(lzFormDisplayItem.ObjectID)
            lzLink = rzCache.Links(rzCache.ValidLinks(lzValidLinkKey.Id).LinkObjectID)
            ' Direction R takes the link's backward text; any other direction takes the forward
            ' text.
            If lzValidLinkKey.Direction = ValidLink.Direction.R Then
              lstrColumnHeader = lzLink.BackwardText
            Else
              lstrColumnHeader = lzLink.ForwardText
            End If
          End If
        End If


        ' With rblnIgnoreHiddenItems set, an item is left out when it or its section has
        ' HideFromLists set to Yes; any other value keeps it.
        If rblnIgnoreHiddenItems = False OrElse (lzSection.HideFromLists <> FormDisplayItem.InheritableBoolean.Yes AndAlso lzFormDisplayItem.HideFromLists <> FormDisplayItem.InheritableBoolean.Yes) Then
          If lzFormDisplayItem.DisplaysAField Then
            lzFieldDef = rzFieldDefs(lzFormDisplayItem.ObjectID)
            ' Chart tables leave out Attachments, Text and History fields.
            If Not rblnForChart OrElse (lzFieldDef.Type <> FieldDef.FieldType.Attachments AndAlso lzFieldDef.Type <> FieldDef.FieldType.Text AndAlso lzFieldDef.Type <> FieldDef.FieldType.History) Then
              lzDataColumn = New DataColumn(lzFormDisplayItem.ObjectID, GetType(System.String))
              lzDataColumn.Caption = lstrColumnHeader
              ' Keyed by the FieldType enum's type name; ToDataTable reads it back to tell Date
              ' from DateTime.
              lzDataColumn.ExtendedProperties.Add(GetType(FieldDef.FieldType).Name, lzFieldDef.Type)

              Select Case lzFieldDef.Type
                ' Numeric and date types get a FORMAT property. It holds the display item's
                ' ControlFormat when one is set, otherwise a standard .NET format string such as
                ' "n0" for Integer or "g" for DateTime.
                Case FieldDef.FieldType.Integer, FieldDef.FieldType.Float, FieldDef.FieldType.Hexadecimal, FieldDef.FieldType.Date, FieldDef.FieldType.DateTime
                  'Unless there is a ControlFormat defined, set reasonable defaults
                  If lzFormDisplayItem Is Nothing OrElse lzFormDisplayItem.ControlFormat = "" Then
                    Select Case lzFieldDef.Type
                      Case FieldDef.FieldType.Integer : lzDataColumn.ExtendedProperties.Add("FORMAT", "n0")
                      Case FieldDef.FieldType.Float : lzDataColumn.ExtendedProperties.Add("FORMAT", "n")
                      Case FieldDef.FieldType.Hexadecimal : lzDataColumn.ExtendedProperties.Add("FORMAT", "X")
                      Case FieldDef.FieldType.Date : lzDataColumn.ExtendedProperties.Add("FORMAT", "d")
                      Case FieldDef.FieldType.DateTime : lzDataColumn.ExtendedProperties.Add("FORMAT", "g")
                    End Select
                  Else
                    lzDataColumn.ExtendedProperties.Add("FORMAT", lzFormDisplayItem.ControlFormat)
                  End If
              End Select

              ' The column type follows the field's format first and its type second. Float format
              ' gives Double. Integer format gives Int64, except Binary fields, and Hexadecimal
              ' fields in charts, which stay String. Any other format gives DateTime only for Date
              ' and DateTime types. All remaining columns stay String and are filled with display
              ' text.
              Select Case lzFieldDef.Format
                Case FieldDef.FieldFormat.Float
                  lzDataColumn.DataType = GetType(System.Double)
                Case FieldDef.FieldFormat.Integer
                  Select Case lzFieldDef.Type
                    Case FieldDef.FieldType.Binary
                      'Leave Binary fields alone
                    Case FieldDef.FieldType.Hexadecimal
                      If rblnForChart Then
                        'Leave HEX fields alone
                      Else
                        lzDataColumn.DataType = GetType(System.Int64)
                      End If
                    Case Else
                      lzDataColumn.DataType = GetType(System.Int64)
                  End Select
                Case Else
                  Select Case lzFieldDef.Type
                    Case FieldDef.FieldType.Date : lzDataColumn.DataType = GetType(System.DateTime)
                    Case FieldDef.FieldType.DateTime : lzDataColumn.DataType = GetType(System.DateTime)
                  End Select
              End Select

              rzDataTable.Columns.Add(lzDataColumn)
              'For Chart, add separate Group & User columns for Group_OptUser and Group_User fields
              If rblnForChart AndAlso (lzFieldDef.Type = FieldDef.FieldType.Group_OptUser OrElse lzFieldDef.Type = FieldDef.FieldType.Group_User) Then
                ' For charts, group/user fields also get two String columns named with the field
                ' ID plus "G" and "U", which ToDataTable fills from the parts of the "group/user"
                ' value.
                lzDataColumn = New DataColumn(lzFieldDef.ID & "G", GetType(System.String))
                lzDataColumn.Caption = GetGroupColumnCaption(lstrColumnHeader)
                rzDataTable.Columns.Add(lzDataColumn)
                lzDataColumn = New DataColumn(lzFieldDef.ID & "U", GetType(System.String))
                lzDataColumn.Caption = GetUserColumnCaption(lstrColumnHeader)
                rzDataTable.Columns.Add(lzDataColumn)
              End If
            End If
          Else 'Must be a Valid Link. Determine if it is a List Link, and if it is include it...
            ' A valid link gets a String column only when its source part is a list link;
            ' ToDataTable fills that column from the member's link set through GetValue.
            If rzCache.ValidLinks.GetSourcePart(lzFormDisplayItem.ObjectID).ListLink Then
              lzDataColumn = New DataColumn(lzFormDisplayItem.ObjectID, GetType(System.String))
              lzDataColumn.Caption = lstrColumnHeader
              rzDataTable.Columns.Add(lzDataColumn)
            End If
          End If
        End If
      End If
    Next lzFormDisplayItem
  End Sub

  Private Shared Sub RemoveEmptyColumns(ByVal rzDataTable As DataTable)

    ' One flag per column, each False at the start.
    Dim lblnColumnHasContent(rzDataTable.Columns.Count - 1) As Boolean


    ' A column stops being checked once any row has a value in it.
    For Each lzRow As DataRow In rzDataTable.Rows
      For lintCounter As Integer = 0 To rzDataTable.Columns.Count - 1
        If lblnColumnHasContent(lintCounter) = False Then
          If lzRow.IsNull(lintCounter) = False Then lblnColumnHasContent(lintCounter) = True
        End If
      Next
    Next lzRow

    ' Removing from the last index down keeps the lower indices, and so the flags, matched to
    ' their columns. Example: with three columns where only column 1 is all null, column 1 is
    ' removed and columns 0 and 2 stay. With no rows every column is removed.
    For lintCounter As Integer = rzDataTable.Columns.Count - 1 To 0 Step -1
      If lblnColumnHasContent(lintCounter) = False Then rzDataTable.Columns.RemoveAt(lintCounter)
    Next

  End Sub

  ''' <summary>
  ''' Example: "Assignee" gives "Assignee (Group)".
  ''' </summary>
  Private Shared Function GetGroupColumnCaption(ByVal rstrCaption As String) As String
    Return rstrCaption & " (Group)"
  End Function

  ''' <summary>
  ''' Example: "Assignee" gives "Assignee (User)".
  ''' </summary>
  Private Shared Function GetUserColumnCaption(ByVal rstrCaption As String) As String
    Return rstrCaption & " (User)"
  End Function

#End Region

#End Region

#End Region

#End Region

End Class
