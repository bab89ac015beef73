''' <summary>
''' Keeps an ordered list of ValidTypeCriteria, built either from serialized data, where NewMember
''' turns each serialized element into a criterion, or from a criteria string such as
''' "A[Stem]{S1,S2}, B" read one character at a time by a small state machine. Each finished entry
''' is handed to the ValidTypeCriteria text-parsing constructor, which resolves names against the
''' cache and throws ValidTypeCriteria.ParseException when they do not resolve. The query methods
''' turn the list into item type IDs or keys. CacheValidation checks each criterion and looks for
''' repeats, and ToString(rzCache) renders the list as readable text.
''' </summary>
Public Class ValidLinkTypes
    Inherits ZalvaRen.Cimera.Common.XMLSerializableTypedArrayList

#Region "Parsing String Support Enumerations and Classes"
    ''' <summary>
    ''' States of the criteria parser: type text, text inside [ ], after ] (waiting for { or a
    ''' comma), text inside { }, and after } (waiting for a comma).
    ''' </summary>
    Private Enum ValidLinkTypeParseStatus
        ReadingType
        ReadingObjType
        ExpectingStatusOrEnd
        ReadingStatus
        ExpectingEnd
    End Enum

    ''' <summary>
    ''' Thrown for a stray character after ] or }; criteria that fail to resolve raise
    ''' ValidTypeCriteria.ParseException instead.
    ''' </summary>
    Public Class ParseException
        Inherits System.Exception
        Public Sub New(ByVal rstrMessage As String)
            MyBase.New(rstrMessage)
        End Sub
    End Class
#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Splits entries on commas only outside [ ] and { }, so commas inside braces stay in the
    ''' status text. Trace for "A[Stem]{S1,S2}, B": "A" collects, then "Stem", then "S1,S2". The
    ''' comma adds the A entry and resets the buffers, and " B", leading space included, is added
    ''' after the loop. With rblnIgnoreErrors True, an entry that fails to resolve is skipped and
    ''' parsing continues.
    ''' </summary>
    Public Sub New(ByVal rstrCriteria As String, ByVal rzCache As CacheBase, ByVal rblnIgnoreErrors As Boolean)
        Dim lreStatus As ValidLinkTypeParseStatus = ValidLinkTypeParseStatus.ReadingType
        Dim lstrType As String = ""
        Dim lstrObjType As String = ""
        Dim lstrStatusList As String = ""

        ' An empty string runs no iterations and leaves the list empty.
        For lintPos As Integer = 0 To rstrCriteria.Length - 1
            Select Case lreStatus
                Case ValidLinkTypeParseStatus.ReadingType
                    Select Case rstrCriteria.Chars(lintPos)
                        Case "["c
                            lreStatus = ValidLinkTypeParseStatus.ReadingObjType
                        Case "{"c
                            lreStatus = ValidLinkTypeParseStatus.ReadingStatus
                        ' A comma here adds an entry even when the type text is empty, as after
                        ' two commas in a row, whereas the end-of-string step adds only non-blank
                        ' text.
                        Case ","c
                            ' Only ValidTypeCriteria.ParseException is caught; any other exception
                            ' from the lookup propagates whatever rblnIgnoreErrors says.
                            Try
                                Me.Add(New ValidTypeCriteria(lstrType, lstrObjType, lstrStatusList, rzCache))
                            Catch ex As ValidTypeCriteria.ParseException
                                If rblnIgnoreErrors = False Then
                                    Throw
                                Else
                                    'It is up to the calling procedure to check for duplicates etc
                                End If
                            End Try
                            ' All three buffers are cleared so the next entry does not inherit an
                            ' object type or statuses.
                            lstrType = ""
                            lstrObjType = ""
                            lstrStatusList = ""
                            lreStatus = ValidLinkTypeParseStatus.ReadingType
                        Case Else
                            lstrType += rstrCriteria.Chars(lintPos)
                    End Select
                ' Every character up to ']' is kept, spaces included; the criteria constructor
                ' trims this text before comparing it.
                Case ValidLinkTypeParseStatus.ReadingObjType
                    Select Case rstrCriteria.Chars(lintPos)
                        Case "]"c
                            lreStatus = ValidLinkTypeParseStatus.ExpectingStatusOrEnd
                        Case Else
                            lstrObjType += rstrCriteria.Chars(lintPos)
                    End Select
                Case ValidLinkTypeParseStatus.ExpectingStatusOrEnd
                    Select Case rstrCriteria.Chars(lintPos)
                        Case "{"c
                            lreStatus = ValidLinkTypeParseStatus.ReadingStatus
                        Case ","
                            Try
                                Me.Add(New ValidTypeCriteria(lstrType, lstrObjType, lstrStatusList, rzCache))
                            Catch ex As ValidTypeCriteria.ParseException
                                If rblnIgnoreErrors = False Then
                                    Throw
                                Else
                                    'It is up to the calling procedure to check for duplicates etc
                                End If
                            End Try
                            lstrType = ""
                            lstrObjType = ""
                            lstrStatusList = ""
                            lreStatus = ValidLinkTypeParseStatus.ReadingType
                        ' Spaces between ']' or '}' and the next '{' or comma are ignored.
                        Case " "
                        Case Else
                            ' Exiting here drops the entry being built and all text after it, but
                            ' keeps entries already added.
                            If rblnIgnoreErrors = True Then
                                Exit Sub
                            Else
                                Throw New ParseException("Invalid character '" & rstrCriteria.Chars(lintPos) & "' found at position " & lintPos)
                            End If
                    End Select
                ' Commas and spaces are kept as status text until '}'.
                Case ValidLinkTypeParseStatus.ReadingStatus
                    Select Case rstrCriteria.Chars(lintPos)
                        Case "}"c
                            lreStatus = ValidLinkTypeParseStatus.ExpectingEnd
                        Case Else
                            lstrStatusList += rstrCriteria.Chars(lintPos)
                    End Select
                Case ValidLinkTypeParseStatus.ExpectingEnd
                    Select Case rstrCriteria.Chars(lintPos)
                        Case ","c
                            Try
                                Me.Add(New ValidTypeCriteria(lstrType, lstrObjType, lstrStatusList, rzCache))
                            Catch ex As ValidTypeCriteria.ParseException
                                If rblnIgnoreErrors = False Then
                                    Throw ex
                                Else
                                    'It is up to the calling procedure to check for duplicates etc
                                End If
                            End Try
                            lstrType = ""
                            lstrObjType = ""
                            lstrStatusList = ""
                            lreStatus = ValidLinkTypeParseStatus.ReadingType
                        Case " "
                        Case Else
                            If rblnIgnoreErrors = True Then
                                Exit Sub
                            Else
                                Throw New ParseException("Invalid character '" & rstrCriteria.Chars(lintPos) & "' found at position " & lintPos)
                            End If
                    End Select
            End Select
        Next
        ' The last entry has no trailing comma, so it is added here, even if the string ended
        ' inside [ ] or { } with partial text. A blank tail, such as after a trailing comma, adds
        ' nothing.
        If lstrType.Trim <> "" Then
            Try
                Me.Add(New ValidTypeCriteria(lstrType, lstrObjType, lstrStatusList, rzCache))
            Catch ex As ValidTypeCriteria.ParseException
                If rblnIgnoreErrors = False Then
                    Throw
                Else
                    'It is up to the calling procedure to check for duplicates etc
                End If
            End Try
        End If
    End Sub

#End Region

#Region "Clone, Serialization- Deserialize"

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject)
    End Sub

    ''' <summary>
    ''' Rebuilds one member from its positional serialized form; the XML overload below does the
    ''' same from XML.
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        Me.Add(New ValidTypeCriteria(rzSO))
    End Sub

    Protected Overrides Sub NewMember(ByVal rzXMLSerializedObject As XMLSerializedObject)
        Me.Add(New ValidTypeCriteria(rzXMLSerializedObject))
    End Sub

    Public Function Clone() As ValidLinkTypes
        ' Copies through the inherited SerializeObject, so each criterion is rebuilt from its
        ' serialized form.
        Return New ValidLinkTypes(Me.SerializeObject)
    End Function
#End Region

#Region "Public Methods"

    Public Sub Add(ByVal rzValidTypeCriteria As ValidTypeCriteria)
        MyBase.Add(rzValidTypeCriteria)
    End Sub

    Public Sub Insert(ByVal rintPos As Integer, ByVal rzValidTypeCriteria As ValidTypeCriteria)
        MyBase.Insert(rintPos, rzValidTypeCriteria)
    End Sub

    ''' <summary>
    ''' Casts the stored element; a member that is not a ValidTypeCriteria would fail here.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As ValidTypeCriteria
        Get
            Return CType(MyBase.Item(rintIndex), ValidTypeCriteria)
        End Get
    End Property

    ''' <summary>
    ''' Needs an exact object-type match, unlike the bit test in ValidLinkPart.MatchesItem. Returns
    ''' the first criterion, in list order, whose type ID appears in rzCITypeList, or Nothing when
    ''' none does.
    ''' </summary>
    Public Function GetTypeCriteria(ByVal reObjType As CIObject.CIObjectType, ByVal rzCITypeList As KeyList) As ValidTypeCriteria
        For Each lzTC As ValidTypeCriteria In Me
            If lzTC.CIObjType = reObjType Then
                For Each lstrCITypeID As String In rzCITypeList
                    If lzTC.CITypeID = lstrCITypeID Then Return lzTC
                Next
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches are gathered first and removed in a second loop, because removing inside the first
    ''' loop would change the list during its own enumeration.
    ''' </summary>
    Public Sub RemoveValidTypeCriteriaReferencingItemType(ByVal rstrItemTypeID As String)
        Dim lzRemoveList As New ValidLinkTypes()

        For Each recTypeCriteria As ValidTypeCriteria In Me
            If recTypeCriteria.CITypeID = rstrItemTypeID Then
                lzRemoveList.Add(recTypeCriteria)
            End If
        Next

        For Each recTypeCriteria As ValidTypeCriteria In lzRemoveList
            Me.Remove(recTypeCriteria)
        Next
    End Sub

    ''' <summary>
    ''' Each ID appears once, in the order first met, even when several criteria share it with
    ''' different object types.
    ''' </summary>
    Public Function GetAllItemTypeIDs() As KeyList
        Dim rzIDList As New KeyList
        For Each recValidTypeCriteria As ValidTypeCriteria In Me
            rzIDList.AddIfNotPresent(recValidTypeCriteria.CITypeID)
        Next
        Return rzIDList
    End Function

    ''' <summary>
    ''' LINK returns an empty list at once. CI collects IDs from non-versionable and stem criteria,
    ''' and CIV from version criteria; any other value also yields an empty list. Example: criteria
    ''' A (non-versionable), B (stem) and B (version) give A,B for CI and B for CIV.
    ''' </summary>
    Public Function GetAllItemTypeIDs(ByVal reCIVersionLink As ge_BasicObjectType) As KeyList
        Dim rzIDList As New KeyList
        If reCIVersionLink = ge_BasicObjectType.LINK Then Return rzIDList

        For Each recValidTypeCriteria As ValidTypeCriteria In Me
            If reCIVersionLink = ge_BasicObjectType.CI Then
                If recValidTypeCriteria.CIObjType = CIObject.CIObjectType.NonVersionableCI OrElse recValidTypeCriteria.CIObjType = CIObject.CIObjectType.VersionableCIStem Then
                    rzIDList.AddIfNotPresent(recValidTypeCriteria.CITypeID)
                End If
            End If

            If reCIVersionLink = ge_BasicObjectType.CIV AndAlso
                    recValidTypeCriteria.CIObjType = CIObject.CIObjectType.CIVersion Then
                rzIDList.AddIfNotPresent(recValidTypeCriteria.CITypeID)
            End If
        Next
        Return rzIDList
    End Function

    ''' <summary>
    ''' One key per criterion with no de-duplication, so the result has as many entries as the list.
    ''' </summary>
    Public Function GetAllItemTypeKeys() As List(Of ItemTypeKey)
        Dim lzItemTypeKeys As New List(Of ItemTypeKey)

        For Each recValidTypeCriteria As ValidTypeCriteria In Me
            lzItemTypeKeys.Add(New ItemTypeKey(recValidTypeCriteria.CITypeID, recValidTypeCriteria.CIObjType))
        Next
        Return lzItemTypeKeys
    End Function


#End Region

#Region "Cache Methods"

    ''' <summary>
    ''' Each criterion reports its own problems first; the repeat error is then added once, however
    ''' many repeats exist.
    ''' </summary>
    Public Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
        For Each lzVTC As ValidTypeCriteria In Me
            lzVTC.CacheValidation(rzCache, rzCacheMsgs)
        Next
        If IsMultipleValidTypeCriteria() Then
            rzCacheMsgs.AddError("Valid Link Types contains two identical ValidTypeCriteria")
        End If
    End Sub

    ''' <summary>
    ''' Compares each pair once, using 1-based counters shifted to 0-based indexes. Only object type
    ''' and type ID count, so "A[Stem]{S1}" and "A[Stem]{S2}" are a repeat; a list of zero or one
    ''' entry returns False.
    ''' </summary>
    Public Function IsMultipleValidTypeCriteria() As Boolean
        For lintVTC1 As Integer = 1 To Me.Count
            For lintVTC2 As Integer = lintVTC1 + 1 To Me.Count
                Dim lzVTC1 As ValidTypeCriteria = Me.Item(lintVTC1 - 1)
                Dim lzVTC2 As ValidTypeCriteria = Me.Item(lintVTC2 - 1)
                If lzVTC1.CIObjType = lzVTC2.CIObjType AndAlso lzVTC1.CITypeID = lzVTC2.CITypeID Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Each criterion renders itself against the cache, and Strings joins the pieces.
    ''' </summary>
    Public Function ToString(ByVal rzCache As CacheBase) As String
        Dim lzStrings As New Strings()
        For Each recValidTypeCriteria As ValidTypeCriteria In Me
            lzStrings.Add(recValidTypeCriteria.ToString(rzCache))
        Next
        Return lzStrings.ToString
    End Function

End Class
