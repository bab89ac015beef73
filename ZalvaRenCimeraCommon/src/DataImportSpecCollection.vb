''' <summary>
''' Stores an item's field values keyed by field object ID and converts them to and from a
''' serialized list of "name|value" lines. DeSerializeUserFields adds the "FLD:" prefix to each
''' upper-cased name, and SerializeUserFields removes it again. Change tracking depends on each
''' FieldData's NewValue and IsChanged. SetFieldDefaults fills fields from rule defaults through
''' GetDefaultValue and reports any failure as FieldDataDefaultValueException. History fields
''' combine their OriginalValue list with the changes held in NewValue, both when they are
''' serialized and when user and timestamp are stamped onto pending edits.
''' </summary>
Public Class FieldDataDefaultValueException
    Inherits Exception

    Public Sub New(rzCollectionType As Type,
                   rzFieldRule As FieldRule,
                   rstrExceptionText As String)
        MyBase.New("" & vbCrLf &
                   "Exception setting default values" & vbCrLf &
                   "Collection type: " & rzCollectionType.Name & vbCrLf &
                   "Field ID: " & rzFieldRule.FieldID & "'" & vbCrLf &
                   "Default Value: " & rzFieldRule.DefaultValue & vbCrLf & vbCrLf &
                   "Field Rule:" & vbCrLf &
                   rzFieldRule.GetXMLFormattedString & vbCrLf & vbCrLf &
                   "Exception : " & vbCrLf &
                   rstrExceptionText & vbCrLf & vbCrLf)
    End Sub
End Class

Public Class FieldDataCollection
    Inherits SerializableKeyedCollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' For deserialization
    ''' </summary>
    ''' <param name="info"></param>
    ''' <param name="context"></param>
    Public Sub New(info As System.Runtime.Serialization.SerializationInfo,
                   context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

#Region " Serialization/Deserialization "
    Public Sub New(rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    ' Add constructor for deserialization
    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        ' Rebuilds one FieldData from its serialized form and adds it under its FieldObjectID, the
        ' same key that Add uses.
        Me.Add(New FieldData(rzSO))
    End Sub
#End Region
    ' History clearing password

    Const HISTORY_CLEARING_PASSWORD As String = vbCrLf & "HISTORY_CLEARING_PASSWORD_PLACEHOLDER"


#Region " Collection mgmt methods "

    ' Add
    Public Overloads Sub Add(rzFieldData As FieldData)
        ' Note: as a convenience (to the user) the Key is the individual Data Item (a String).
        ' Best readability in code is with the short form without the short form prepended

        ' Let the base class add it...
        MyBase.AddItem(rzFieldData, rzFieldData.FieldObjectID)
    End Sub

    ''' <summary>
    ''' Uses the same key as Add but goes through the base AddReplaceItem, for callers that may
    ''' already hold an entry under that FieldObjectID.
    ''' </summary>
    Public Overloads Sub AddReplace(rzFieldData As FieldData)
        MyBase.AddReplaceItem(rzFieldData, rzFieldData.FieldObjectID)
    End Sub

    ' Item(index)
    Default Public Overloads ReadOnly Property Item(rintIndex As Int32) As FieldData
        Get
            Return DirectCast(MyBase.Item(rintIndex), FieldData)
        End Get
    End Property

    ' Item(FieldId) -- Item looks up a DataItemInfo object by Data Item
    Default Public Overloads ReadOnly Property Item(rstrObjID As String) As FieldData
        Get
            ' The key is the full field object ID, with its prefix, such as the "FLD:NAME" keys
            ' built by DeSerializeUserFields.
            Return DirectCast(MyBase.Item(rstrObjID), FieldData)
        End Get
    End Property

    ' GetChangedFieldsCollection
    Public Function GetChangedFields() As FieldDataCollection
        Dim lzFieldData As FieldData
        Dim lzChanged As New FieldDataCollection

        ' Walks positions 1 through Count using the base indexer.
        For lintNdx As Integer = 1 To Me.Count
            lzFieldData = DirectCast(MyBase.Item(lintNdx), FieldData)
            ' A field counts as changed whenever NewValue is not Nothing, so an empty-string
            ' NewValue still counts.
            If Not IsNothing(lzFieldData.NewValue) Then
                lzChanged.Add(lzFieldData)
            End If
        Next

        Return lzChanged
    End Function


    Public Function IsChanged() As Boolean

        ' Uses FieldData.IsChanged rather than the NewValue test used by GetChangedFields, and
        ' returns at the first changed field.
        For Each lzFD As FieldData In Me
            If lzFD.IsChanged Then
                Return True
            End If
        Next

        Return False
    End Function

    Public ReadOnly Property ChangedFieldCount As Int32
        Get
            Dim lintChangeCount As Int32 = 0

            ' Counts with the same NewValue test as GetChangedFields but builds no collection, so
            ' for the same contents it matches that collection's count.
            For lintNdx As Integer = 1 To Me.Count
                If Not IsNothing(DirectCast(MyBase.Item(lintNdx), FieldData).NewValue) Then
                    lintChangeCount += 1
                End If
            Next

            Return lintChangeCount
        End Get
    End Property
#End Region


#Region " DeserializeUserFields "

    Public Sub DeSerializeUserFields(ByVal rstrUserData As String,
                                     Optional ByVal reAccess As ge_AccessLevel = ge_AccessLevel.Read)
        Dim lzUserData As New SerializedData(rstrUserData)
        Dim lastrFieldData As Strings = lzUserData.Values
        For Each lstrLine As String In lastrFieldData

            ' Splits only at the first "|", so the data may itself contain "|": "Priority|High|x"
            ' gives key "FLD:PRIORITY" and value "High|x".
            Dim lastrFieldAndData() As String = lstrLine.Split({"|"c}, 2)
            ' Every field created here gets the same access level, which is Read unless the caller
            ' passes another; the name is upper-cased before the prefix is added.
            Dim lzFD As FieldData =
                New FieldData("FLD:" & lastrFieldAndData(0).ToUpper, lastrFieldAndData(1),
                              reAccess, Nothing)
            Add(lzFD)
        Next
    End Sub
#End Region

#Region " SerializeUserFields "

    Public Function SerializeUserFields() As String
        Dim lzSD As New SerializedData
        Dim lzFieldData As FieldData
        Dim lenFieldFormat As FieldDef.FieldFormat
        Dim lzCurrentHistoryList As HistoryEntryList
        Dim lzHistoryEntryListChanges As HistoryEntryListChanges

        For lintNdx As Integer = 1 To Me.Count
            lzFieldData = Me.Item(lintNdx)
            ' System fields and fields whose Value is empty are left out of the output, so they
            ' are not written back.
            If Not FieldDef.IsSystemField(lzFieldData.FieldObjectID) AndAlso
               lzFieldData.Value <> "" Then
                lenFieldFormat = FieldDef.GetFieldFormat(lzFieldData.FieldObjectID)
                If lenFieldFormat = FieldDef.FieldFormat.History Then
                    ' For history fields the stored text is the original list with the pending
                    ' changes from NewValue applied, so the output holds the merged history and
                    ' not the raw change set.
                    lzCurrentHistoryList = New HistoryEntryList(lzFieldData.OriginalValue)
                    lzHistoryEntryListChanges = New HistoryEntryListChanges(New SerializedData(lzFieldData.NewValue))
                    lzCurrentHistoryList.ApplyChanges(lzHistoryEntryListChanges)
                    ' Substring(4) removes the four-character "FLD:" prefix added on read, so
                    ' "FLD:PRIORITY" is written as "PRIORITY".
                    lzSD.Values.Add(lzFieldData.FieldObjectID.Substring(4) & "|" &
                                    lzCurrentHistoryList.SerializeData.ToString)
                Else
                    lzSD.Values.Add(lzFieldData.FieldObjectID.Substring(4) & "|" &
                                    lzFieldData.Value)
                End If
            End If
        Next

        Return lzSD.ToString
    End Function

#End Region

#Region " SetFieldDefaults "

    Public Sub SetFieldDefaults(rzFieldDefs As FieldDefCollection,
                                rzFieldRules As FieldRuleCollection,
                                rzCopyFields As FieldDataCollection,
                                rstrCurrentUserObjID As String,
                                rzWorkingCalendar As WorkingCalendar)
        ' If the data item has just been created there is more work to do. This
        'is where we do data item "defaulting". Loop thru all the fields
        'and set the fields which have a default value
        Dim lstrDefaultValue As String

        ' Rules are applied in collection order, and processing stops at the first rule that
        ' fails.
        For Each lzFR As FieldRule In rzFieldRules

            Try
                ' Do we have to do a headline?
                If lzFR.DefaultValue = "" Then
                    ' Nope, skip to next field
                    Continue For
                End If

                ' Yup, get the field def
                Dim lzFD As FieldDef = rzFieldDefs(lzFR.FieldID)

                ' Get teh value to assign
                lstrDefaultValue = ""
                ' "[COPY]" takes the value of the same field from rzCopyFields; every other
                ' default is interpreted by field type in GetDefaultValue.
                Select Case lzFR.DefaultValue.Trim
                    Case "[COPY]"
                        ' If there is no copy source, or it lacks the field, the value stays ""
                        ' and the field is left untouched.
                        If Not (rzCopyFields Is Nothing) AndAlso rzCopyFields.Exists(lzFR.FieldID) Then
                            lstrDefaultValue = rzCopyFields(lzFR.FieldID).Value
                        End If
                    Case Else
                        lstrDefaultValue = GetDefaultValue(lzFD, lzFR.DefaultValue.Trim, rstrCurrentUserObjID, rzWorkingCalendar)
                End Select

                ' Only do a headline if there is a value to copy
                If lstrDefaultValue <> "" Then
                    ' Requires that this collection already holds an entry for the rule's FieldID;
                    ' an empty default never overwrites an existing value.
                    Me.Item(lzFR.FieldID).Value = lstrDefaultValue
                End If

            Catch zDFVEx As FieldDataDefaultValueException
                ' An exception that is already wrapped passes through unchanged so it is not
                ' wrapped a second time.
                Throw

            Catch ex As Exception
                ' Any other failure is reported with the failing rule and the full exception text:
                ' a missing field def, an unparsable date, or a non-Boolean YesNo default.
                Throw New FieldDataDefaultValueException(Me.GetType,
                                                      lzFR,
                                                      ex.ToString)
            End Try
        Next

    End Sub

    Private Function GetDefaultValue(rzFieldDef As FieldDef,
                                     ByVal rstrRuleDefaultValue As String,
                                     ByVal rstrCurrentUserObjID As String,
                                     ByVal rzWorkingCalendar As WorkingCalendar) As String
        ' Returns "" for types that take no default, which makes SetFieldDefaults skip them.
        Select Case rzFieldDef.Type

            ' Standard fields -- straight transfer of default value to field value
            Case FieldDef.FieldType.Alphanumeric,
                FieldDef.FieldType.Integer,
                FieldDef.FieldType.Float,
                FieldDef.FieldType.Hexadecimal,
                FieldDef.FieldType.Binary,
                FieldDef.FieldType.SelectionListRestricted,
                FieldDef.FieldType.Text,
                FieldDef.FieldType.History,
                FieldDef.FieldType.SelectionListUnrestricted
                Return rstrRuleDefaultValue

            Case FieldDef.FieldType.CIObject
                Return ""

                ' Attachments are N/S

            Case FieldDef.FieldType.Attachments
                Return ""

            Case FieldDef.FieldType.CIBucket
                Return ""

            Case FieldDef.FieldType.CIType
                Return ""

            Case FieldDef.FieldType.CIStatus
                Return ""

                ' Security fields
            Case FieldDef.FieldType.User
                If rstrRuleDefaultValue.Equals("[ME]", StringComparison.OrdinalIgnoreCase) Then
                    Return rstrCurrentUserObjID
                Else
                    ' Single quotes are stripped, so "'abc'" becomes "abc"; "[ME]", in any case,
                    ' becomes the current user's object ID instead.
                    Return rstrRuleDefaultValue.Replace("'", "")
                End If

            Case FieldDef.FieldType.Group
                If rstrRuleDefaultValue.Equals("[HOMEGROUP]", StringComparison.OrdinalIgnoreCase) Then
                    ' The symbolic value is returned literally, in upper case, without being
                    ' resolved here.
                    Return "[HOMEGROUP]"
                Else
                    Return rstrRuleDefaultValue.Replace("'", "")
                End If

            Case FieldDef.FieldType.Group_User,
                 FieldDef.FieldType.Group_OptUser
                ' The default val would ideally be G/U, or [me] (shucks)
                If rstrRuleDefaultValue.Equals("[ME]", StringComparison.OrdinalIgnoreCase) Then
                    ' Unlike the User case, "[ME]" is returned as a literal and is not replaced by
                    ' the current user ID.
                    Return "[ME]"
                Else
                    ' Take away possible extra " and make sure it has a / 
                    rstrRuleDefaultValue = rstrRuleDefaultValue.Replace("'", "")
                    ' Guarantees the group/user separator, so "'G1'" becomes "G1/" and "G1/U1" is
                    ' left as it is.
                    If Not rstrRuleDefaultValue.Contains("/") Then
                        rstrRuleDefaultValue &= "/"
                    End If
                    Return rstrRuleDefaultValue
                End If

                ' Time field
            Case FieldDef.FieldType.Time
                Dim lzTime As CimeraTime
                ' A value starting with "[" is symbolic: it is resolved against the working
                ' calendar, surrounding single quotes are trimmed, and the result is read by
                ' CDate. Any other value is parsed by CimeraTime directly.
                If rstrRuleDefaultValue.StartsWith("[") Then
                    Dim lzDTR As New DateTimeReferenceResolver(rzWorkingCalendar)
                    lzTime = New CimeraTime(CDate(lzDTR.ResolveDateTimeSymbolics(rstrRuleDefaultValue).Trim("'")))
                Else
                    lzTime = New CimeraTime(rstrRuleDefaultValue)
                End If
                Return lzTime.ToString

                ' Date field
            Case FieldDef.FieldType.Date
                Dim lzDate As CimeraDate
                If rstrRuleDefaultValue.StartsWith("[") Then
                    Dim lzDTR As New DateTimeReferenceResolver(rzWorkingCalendar)
                    lzDate = New CimeraDate(CDate(lzDTR.ResolveDateTimeSymbolics(rstrRuleDefaultValue).Trim("'")))
                Else
                    lzDate = New CimeraDate(rstrRuleDefaultValue)
                End If
                Return lzDate.ToString

                ' DateTime field
            Case FieldDef.FieldType.DateTime
                Dim lzDateTime As CimeraDateTime
                If rstrRuleDefaultValue.StartsWith("[") Then
                    Dim lzDTR As New DateTimeReferenceResolver(rzWorkingCalendar)
                    ' A resolved symbolic date-time is built in UTC mode; a literal value is
                    ' parsed by CimeraDateTime with no mode given.
                    lzDateTime = New CimeraDateTime(CDate(lzDTR.ResolveDateTimeSymbolics(rstrRuleDefaultValue).Trim("'")),
                                                    CimeraDateTime.TimeZoneMode.eUTC)
                Else
                    lzDateTime = New CimeraDateTime(rstrRuleDefaultValue)
                End If
                Return lzDateTime.ToString

                ' Special handling of Yes/No fields whose value is *capitalized*
            Case FieldDef.FieldType.YesNo
                ' CBool followed by ToString yields "True" or "False" whatever the input form, so
                ' "true" and "1" both give "True"; text that is not Boolean or numeric throws.
                Return CBool(rstrRuleDefaultValue).ToString

                ' Fields where no default value allowed
            Case Else
                Return ""
        End Select

    End Function

#End Region

    Public Sub SetUnconditionalReadOnlyFields(rzFieldDefCollection As FieldDefCollection,
                                              rzFieldRuleCollection As FieldRuleCollection)
        For Each lzFieldDef As FieldDef In rzFieldDefCollection
            ' Assumes every field def has a FieldData entry here. Only entries with Update access
            ' and an unconditionally read-only rule are lowered to Read, and fields without a rule
            ' keep their access.
            Dim lzFieldData As FieldData = Me.Item(lzFieldDef.ID)

            If lzFieldData.Access = ge_AccessLevel.Update AndAlso
                rzFieldRuleCollection.Exists(lzFieldDef.ID) AndAlso
                rzFieldRuleCollection(lzFieldDef.ID).IsReadOnlyUnconditionally Then
                lzFieldData.Access = ge_AccessLevel.Read
            End If
        Next
    End Sub

#Region " ApplyChanges "

    ' -- Apply New Value to AfterValue and NewValue
    Friend Sub ApplyChanges()
        For Each lzFD As FieldData In Me
            ' Each FieldData folds its own pending NewValue in; the collection keeps no state of
            ' its own for this.
            lzFD.ApplyNewValue()
        Next
    End Sub
#End Region


#Region " SetHistoryFieldsUsersAndTimestamps "
    ' Sets user and timestamp for each history field (if changed)
    Public Sub SetHistoryFieldsTimestampsAndUsers(rDateUpdated As CimeraDateTime, rUser As User)
        For Each lzFD As FieldData In Me
            ' Only history fields with pending changes are touched.
            If lzFD.GetFieldFormat = FieldDef.FieldFormat.History AndAlso lzFD.IsChanged Then
                Dim lzHEL As New HistoryEntryListChanges(lzFD.NewValue)
                ' The change set parsed from NewValue is stamped with the update time and the
                ' user's full name, using the original list for reference, and is then written
                ' back through Value.
                lzHEL.EnsureTimestampAndUserSet(rDateUpdated, rUser.FullName, New HistoryEntryList(lzFD.OriginalValue))
                lzFD.Value = lzHEL.SerializeData.ToString
            End If
        Next
    End Sub
#End Region
End Class   ' FieldDataCollection
