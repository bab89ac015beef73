' Keeps a record's free-text history as a list of entries, reading either a bracketed serialized
' string or a legacy marker-delimited text and turning the latter into HistoryEntry objects.
' HistoryEntry holds one note with original and edit stamps, the user and time zone names, text
' and a FileAttachmentCollection, and renders itself in four styles. HistoryEntryListChanges
' carries the entries that were added or edited plus the Ids to delete. It can stamp them with a
' time and user, report them as audit actions, and ApplyChanges then merges it into a
' HistoryEntryList, using up the change object.
Imports ZalvaRen.Utilities

''' <summary>
''' Current Format is:
''' <Company user="xxx" timestamp="xxxxx" attachment="xxxxxx">Nice talk to the client<#Company user="xxx"/>
''' </summary>
Public Class HistoryEntryList
    Inherits List(Of HistoryEntry)

    Public Const BOLD_START_MARKER As String = "<$"
    Public Const BOLD_END_MARKER As String = "$>"

    Public Sub New()
    End Sub


    ''' <summary>
    ''' This function is to read the history that has not been converted into the new XML format
    ''' </summary>
    ''' <param name="rHistory"></param>
    Public Sub New(rHistory As String)
        If rHistory <> "" Then

            ' Only a string that starts with "[" and ends with "]" goes to the serialized path;
            ' anything else is parsed as legacy marker text.
            If IsNewFormat(rHistory) Then
                LoadFromSerializedData(New SerializedData(rHistory))

            Else

                Try

                    'We need to convert from:
                    'Nice talk to the client
                    '<$ Company 2012-01-26 12:13 (gmt standard time) FirstName LastName attachment:01CBD2D1-BB4F-45FA-BC6A-CDA13C703CBE
                    'Just call these were on the other orders <$
                    'Company 2012-02-03 13:16 (gmt standard time) FirstName LastName attachment: <$

                    'Into HistoryEntry objects.

                    Dim lzstringSplits As String() = rHistory.Split(New String() {BOLD_START_MARKER, BOLD_END_MARKER}, StringSplitOptions.None)

                    ' Text before the first marker has no header, so it becomes an entry with a
                    ' fixed timestamp at the start of 2000 UTC, the zone name "UTC" and a
                    ' placeholder user.
                    If lzstringSplits(0).Trim <> "" Then
                        ' Trim(vbLf, vbCr) strips only leading and trailing line breaks, so
                        ' surrounding spaces are kept.
                        Add(New HistoryEntry(New CimeraDateTime(#01/01/2000#, CimeraDateTime.TimeZoneMode.eUTC), "UTC", "Unrecorded user", lzstringSplits(0).Trim(vbLf, vbCr), New FileAttachmentCollection))
                    End If

                    Dim lintBlockStart As Integer = 0
                    Dim lzBlocks As New List(Of Strings)

                    Dim lintStringIX As Integer
                    ' A piece equal to a GMT zone label marks a header, and the piece before it is
                    ' the date. For splits [intro, x, date, " (gmt standard time) ", user, text,
                    ' …], a match at index 3 sets the block start to 2. A later match at index 9
                    ' closes that block at 7 and starts the next at 8.
                    For lintStringIX = 2 To lzstringSplits.Length - 1
                        If lzstringSplits(lintStringIX).Equals(" (gmt standard time) ", StringComparison.OrdinalIgnoreCase) OrElse lzstringSplits(lintStringIX).Equals(" (gmt daylight time) ", StringComparison.OrdinalIgnoreCase) Then

                            ' Nothing is emitted on the first header, because the previous block
                            ' only ends when the next header is found.
                            If lintBlockStart > 0 Then
                                'Add new block to list of previous block and their attachment (if any).
                                Add(GetNewHistoricEntry(lzstringSplits, lintBlockStart, lintStringIX - 2, "GMT Standard Time"))
                            End If

                            lintBlockStart = lintStringIX - 1
                        End If
                    Next

                    ' After a completed For loop the counter is one past its end, so lintStringIX
                    ' - 1 is the last split index. If the array has fewer than three pieces, the
                    ' loop never runs, lintBlockStart stays 0 and no entry is added here.
                    If lintBlockStart > 0 Then
                        'Add new block to list of previous block and their attachment (if any).
                        Add(GetNewHistoricEntry(lzstringSplits, lintBlockStart, lintStringIX - 1, "GMT Standard Time"))
                    End If

                Catch ex As Exception

                    Throw ex
                End Try
            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads one legacy block: the date is at rStartIx, the user name two pieces later, and every
    ''' piece from rStartIx + 3 through rEndIx is joined as the text.
    ''' </summary>
    Private Shared Function GetNewHistoricEntry(ByVal rBits() As String, ByVal rStartIx As Integer, ByVal rEndIx As Integer, ByVal rTimezoneName As String) As HistoryEntry
        ' DateTime.Parse uses the current culture, and the result is stored as local time, even
        ' though the entry is labelled with the fixed zone name passed in.
        Dim lDate As DateTime = DateTime.Parse(rBits(rStartIx))
        Dim lUsername As String = rBits(rStartIx + 2)
        Dim lText As New System.Text.StringBuilder
        For lintStringIX As Integer = (rStartIx + 3) To rEndIx
            lText.Append(rBits(lintStringIX))
        Next

        Return New HistoryEntry(New CimeraDateTime(lDate, CimeraDateTime.TimeZoneMode.eLocal),
        rTimezoneName,
                                lUsername,
                                lText.ToString.Trim(vbLf, vbCr),
                                New FileAttachmentCollection)
    End Function

    Public Sub New(rSerializedData As SerializedData)
        LoadFromSerializedData(rSerializedData)
    End Sub

    Public Function SerializeData() As SerializedData
        'This class needs its own Serialisation logic, since on the client (simplified datamodel) it is persisted as a string within the appropriate field in your object's db row and not as regular cimera db record
        Dim lzResult As New SerializedData
        For Each lzEntry As HistoryEntry In Me
            ' Each entry becomes one value holding that entry's own serialized string, so the list
            ' nests one level of SerializedData per entry.
            lzResult.Values.Add(lzEntry.SerializeData.ToString)
        Next
        Return lzResult
    End Function

    Private Sub LoadFromSerializedData(rSerializedData As SerializedData)
        For Each lstrEntry As String In rSerializedData.Values
            ' Each value must be a string produced by HistoryEntry.SerializeData, because the
            ' HistoryEntry constructor reads it by fixed positions.
            Add(New HistoryEntry(New SerializedData(lstrEntry)))
        Next

    End Sub

    'this is required for backward compatibility
    Private Function IsNewFormat(rHistoryData As String) As Boolean
        Return rHistoryData.StartsWith("[") AndAlso rHistoryData.EndsWith("]")
    End Function

    ''' <summary>
    ''' Merges and consumes rChanges. Matched deletion Ids and matched edits are removed from it,
    ''' and any entries left over are appended as new. Edits copy only Text, Attachments,
    ''' EditedTimestamp and EditedUserName; the original fields and EditedTimezoneName are kept.
    ''' </summary>
    Public Sub ApplyChanges(rChanges As HistoryEntryListChanges)
        Dim i As Integer
        ' The loop walks backwards, so RemoveAt never shifts an index that has not been visited
        ' yet.
        For i = Me.Count - 1 To 0 Step -1
            Dim entry = Me(i)
            If rChanges.DeletedIds.Contains(entry.Id) Then
                Me.RemoveAt(i)
                rChanges.DeletedIds.Remove(entry.Id)
            Else
                Dim changedEntry = rChanges.Find(Function(x) x.Id = entry.Id)
                If changedEntry IsNot Nothing Then
                    entry.Text = changedEntry.Text
                    entry.Attachments = changedEntry.Attachments
                    entry.EditedTimestamp = changedEntry.EditedTimestamp
                    entry.EditedUserName = changedEntry.EditedUserName
                    rChanges.Remove(changedEntry)
                End If
            End If
        Next i

        ' Entries whose Id matched nothing here are added in their original order. Deletion Ids
        ' that matched nothing stay in DeletedIds.
        While rChanges.Count > 0
            Me.Add(rChanges(0))
            rChanges.RemoveAt(0)
        End While

    End Sub

    Public Function IsEmpty() As Boolean
        Return Me.Count = 0
    End Function

    ''' <summary>
    ''' Entry strings are joined with CRLF, or with "&lt;br&gt;" for Html. An entry that renders as
    ''' "" still takes up a slot between delimiters.
    ''' </summary>
    Public Function ToFormattedString(rStyle As HistoryEntry.FormatStyle) As String
        If IsEmpty() Then
            Return ""
        Else
            Dim lzEntryTexts As New Strings
            For Each lzHistoryEntry As HistoryEntry In Me
                lzEntryTexts.Add(lzHistoryEntry.ToFormattedString(rStyle))
            Next

            Dim lstrLineDelim = vbCrLf
            If rStyle = HistoryEntry.FormatStyle.Html Then
                lstrLineDelim = "<br>"
            End If

            Return lzEntryTexts.ToString(lstrLineDelim)
        End If
    End Function

End Class

Public Class HistoryEntry

    Public Sub New(rOriginalTimeStamp As CimeraDateTime, rOriginalTimezone As String, roriginalUserName As String, rText As String, rAttachments As FileAttachmentCollection)
        ' Each new entry gets a fresh upper-case GUID. Id is read-only and otherwise comes only
        ' from serialized data, so it is the stable key used by ApplyChanges and GetAudit.
        _Id = Guid.NewGuid.ToString.ToUpper

        Me.OriginalTimestamp = rOriginalTimeStamp
        Me.OriginalTimezoneName = rOriginalTimezone
        Me.OriginalUserName = roriginalUserName
        ' The edit fields start blank, and EnsureTimestampAndUserSet later fills EditedTimestamp
        ' when IsNull reports it unset.
        Me.EditedTimestamp = New CimeraDateTime("")
        Me.EditedTimezoneName = ""
        Me.EditedUserName = ""
        Me.Text = rText
        Me.Attachments = rAttachments
    End Sub

    ''' <summary>
    ''' Creates a blank entry whose timestamp and user are left for EnsureTimestampAndUserSet to
    ''' fill.
    ''' </summary>
    Public Sub New(rTimezoneName As String)
        Me.New(New CimeraDateTime(""), rTimezoneName, "", "", New FileAttachmentCollection)
    End Sub

    ''' <summary>
    ''' The positions 0 to 8 must match the order written by SerializeData. Index 8 holds the
    ''' attachments as their own nested serialized string.
    ''' </summary>
    Public Sub New(rzSerializedData As SerializedData)
        _Id = rzSerializedData.Values(0)
        Me.OriginalTimestamp = New CimeraDateTime(rzSerializedData.Values(1))
        Me.OriginalTimezoneName = rzSerializedData.Values(2)
        Me.OriginalUserName = rzSerializedData.Values(3)
        Me.EditedTimestamp = New CimeraDateTime(rzSerializedData.Values(4))
        Me.EditedTimezoneName = rzSerializedData.Values(5)
        Me.EditedUserName = rzSerializedData.Values(6)
        Me.Text = rzSerializedData.Values(7)
        Me.Attachments = New FileAttachmentCollection(New SerializedData(rzSerializedData.Values(8)))
    End Sub

    Public Function SerializeData() As SerializedData
        Dim lzResult As New SerializedData
        lzResult.Values.Add(Id)
        lzResult.Values.Add(OriginalTimestamp.ToString)
        lzResult.Values.Add(OriginalTimezoneName)
        lzResult.Values.Add(OriginalUserName)
        lzResult.Values.Add(EditedTimestamp.ToString)
        lzResult.Values.Add(EditedTimezoneName)
        lzResult.Values.Add(EditedUserName)
        lzResult.Values.Add(Text)
        lzResult.Values.Add(Attachments.SerializeData.ToString)
        Return lzResult
    End Function

    Public Function IsEmpty() As Boolean
        ' The header fields are ignored here, so an entry with no text and no attachments counts
        ' as empty even if it has stamps.
        Return Text = "" AndAlso Attachments.Count = 0
    End Function

    Public Enum FormatStyle
        Export
        History
        Indexing
        Html
        ''' <summary>
        ''' Normal shares Export's value, so any test against Export also matches Normal.
        ''' </summary>
        Normal = Export
    End Enum

    ''' <summary>
    ''' For History, an entry yields the user, then the time as "dd MMM yyyy HH:mm" with the zone
    ''' name in brackets and CRLF. An Edited line follows if one exists, then the text plus CRLF,
    ''' then one "File: name (ILID)" line per attachment.
    ''' </summary>
    Public Function ToFormattedString(rStyle As FormatStyle) As String
        If IsEmpty() Then
            Return ""
        End If

        Dim lzResult As New System.Text.StringBuilder
        Dim lstrLineDelim = vbCrLf

        If rStyle = FormatStyle.Html Then
            lstrLineDelim = "<br>"
        End If

        If rStyle = FormatStyle.Html Then
            lzResult.Append("<strong>")
        End If

        lzResult.Append($"{EncodeForStyle(OriginalUserName, rStyle)} ")

        If rStyle = FormatStyle.Html Then
            lzResult.Append("</strong>")
        End If

        ' Indexing leaves out every timestamp and attachment line, so only the user name and text
        ' are output.
        If rStyle <> FormatStyle.Indexing Then
            Dim lzTimeZoneInfo As TimeZoneInfo = Nothing
            If rStyle = FormatStyle.History Then
                ' History shows times in the zone stored on the entry, while Export and Html use
                ' the current user's zone. FindSystemTimeZoneById throws if the stored name is not
                ' a system zone id.
                lzTimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(OriginalTimezoneName)
            Else
                lzTimeZoneInfo = Globals.GetUsersTimeZone
            End If
            Dim lzTimestamp As DateTime = GetOriginalTimestamp(lzTimeZoneInfo)

            lzResult.Append($"{lzTimestamp.ToString("dd MMM yyyy HH:mm")}")

            If rStyle = FormatStyle.History Then
                lzResult.Append($" ({ lzTimeZoneInfo.GetTimeZoneName(lzTimestamp)})")
            End If

            lzResult.Append(lstrLineDelim)

            ' For Export and Html, and for History without an edit time zone, the time zone
            ' found above is reused for the edit time.
            If EditedTimestamp.IsNotNull Then
                If rStyle = FormatStyle.History AndAlso EditedTimezoneName <> "" Then
                    lzTimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(EditedTimezoneName)
                End If
                lzTimestamp = GetEditedTimestamp(lzTimeZoneInfo)
                lzResult.Append($"Edited: {EncodeForStyle(EditedUserName, rStyle)} {lzTimestamp.ToString("dd MMM yyyy HH:mm")}")
                If rStyle = FormatStyle.History Then
                    lzResult.Append($" ({ lzTimeZoneInfo.GetTimeZoneName(lzTimestamp)})")
                End If
                lzResult.Append(lstrLineDelim)
            End If
        End If

        ' Html adds an extra "<br>" so that a blank line separates the header from the text.
        If rStyle = FormatStyle.Html Then
            lzResult.Append(lstrLineDelim)
        End If

        If Text <> "" Then
            If rStyle = FormatStyle.Html Then
                ' The text is HTML-encoded before CRLF is replaced, so the inserted "<br>" tags
                ' are not escaped themselves. Only CRLF pairs are converted; a lone LF stays as it
                ' is.
                lzResult.Append(EncodeForStyle(Text, rStyle).Replace(vbCrLf, lstrLineDelim))
            Else
                lzResult.Append(Text)
            End If
            lzResult.Append(lstrLineDelim)
        End If

        If rStyle <> FormatStyle.Indexing AndAlso Attachments.Count > 0 Then
            For Each lzAttachment As FileAttachmentsEntry In Attachments
                lzResult.Append("File: ")
                lzResult.Append(EncodeForStyle(lzAttachment.Name, rStyle))
                ' Only History adds the ItemLibraryID in brackets, and encoding does nothing in
                ' that style.
                If rStyle = FormatStyle.History Then
                    lzResult.Append(" (")
                    lzResult.Append(lzAttachment.ItemLibraryID)
                    lzResult.Append(")")
                End If
                lzResult.Append(lstrLineDelim)
            Next
        End If

        Return lzResult.ToString
    End Function

    ''' <summary>
    ''' Only Html escapes its input; every other style returns the value unchanged.
    ''' </summary>
    Private Shared Function EncodeForStyle(rValue As String, rStyle As FormatStyle) As String
        If rStyle = FormatStyle.Html Then
            Return System.Net.WebUtility.HtmlEncode(rValue)
        End If
        Return rValue
    End Function


    ''' <summary>
    ''' The stored value is read as UTC and converted into the given zone, or into the entry's own
    ''' zone when none is given. For example, 12:00 UTC in "GMT Standard Time" during summer time
    ''' gives 13:00.
    ''' </summary>
    Public Function GetOriginalTimestamp(Optional rTimezone As TimeZoneInfo = Nothing) As DateTime
        If rTimezone Is Nothing Then
            rTimezone = TimeZoneInfo.FindSystemTimeZoneById(OriginalTimezoneName)
        End If
        Return TimeZoneInfo.ConvertTimeFromUtc(OriginalTimestamp.ToDateAndTime(CimeraDateTime.TimeZoneMode.eUTC), rTimezone)
    End Function

    Public Function GetEditedTimestamp(Optional rTimezone As TimeZoneInfo = Nothing) As DateTime
        If rTimezone Is Nothing Then
            rTimezone = TimeZoneInfo.FindSystemTimeZoneById(EditedTimezoneName)
        End If
        Return TimeZoneInfo.ConvertTimeFromUtc(EditedTimestamp.ToDateAndTime(CimeraDateTime.TimeZoneMode.eUTC), rTimezone)
    End Function

    Public ReadOnly Property Id As String
    Public Property OriginalTimestamp As CimeraDateTime
    Public Property OriginalTimezoneName As String
    Public Property OriginalUserName As String

    Public Property EditedTimestamp As CimeraDateTime
    Public Property EditedTimezoneName As String
    Public Property EditedUserName As String

    Public Property Text As String
    Public Property Attachments As FileAttachmentCollection

End Class


''' <summary>
''' Holds the added and edited entries as list items, and the Ids of entries to remove in
''' DeletedIds.
''' </summary>
Public Class HistoryEntryListChanges
    Inherits List(Of HistoryEntry)
    Public Property DeletedIds As KeyList

    Public Sub New()
        DeletedIds = New KeyList
    End Sub

    Public Sub New(rData As String)
        Me.New(New SerializedData(rData))
    End Sub

    ''' <summary>
    ''' Value 0 holds the serialized DeletedIds, and each later value is one serialized
    ''' HistoryEntry, which mirrors SerializeData below.
    ''' </summary>
    Public Sub New(rSerializedData As SerializedData)
        If rSerializedData.IsEmpty Then
            DeletedIds = New KeyList
        Else
            DeletedIds = New KeyList(rSerializedData.Values(0))
            For i = 1 To rSerializedData.Values.Count - 1
                Add(New HistoryEntry(New SerializedData(rSerializedData.Values(i))))
            Next
        End If
    End Sub

    Public Function SerializeData() As SerializedData

        Dim lzResult As New SerializedData

        lzResult.Values.Add(DeletedIds.ToString)

        For Each lzHistoryEntry As HistoryEntry In Me
            lzResult.Values.Add(lzHistoryEntry.SerializeData.ToString)
        Next

        Return lzResult

    End Function

    ''' <summary>
    ''' Any pending deletion makes the changes non-empty. Otherwise they are empty only when every
    ''' entry is blank by HistoryEntry.IsEmpty.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        If DeletedIds.Count > 0 Then Return False
        If Me.Count = 0 Then Return True
        For Each changedEntry In Me
            If Not changedEntry.IsEmpty Then Return False
        Next
        Return True
    End Function


    ''' <summary>
    ''' Given no original history, every change is reported as an addition.
    ''' </summary>
    Public Sub GetAudit(rFieldActions As FieldActionsList, rFieldName As String, rOriginalHistory As HistoryEntryList)
        If rOriginalHistory Is Nothing Then
            rOriginalHistory = New HistoryEntryList
        End If

        ' The entries are copied so that matched ones can be removed without changing this list.
        Dim lzNewHistory As New HistoryEntryList
        For Each lzNewEntry As HistoryEntry In Me
            lzNewHistory.Add(lzNewEntry)
        Next

        For Each lzOriginalHistoryEntry As HistoryEntry In rOriginalHistory
            If DeletedIds.Contains(lzOriginalHistoryEntry.Id) Then
                rFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, rFieldName, lzOriginalHistoryEntry.ToFormattedString(HistoryEntry.FormatStyle.History), ""))
            Else
                Dim lzNewEntry As HistoryEntry = lzNewHistory.Find(Function(x) x.Id = lzOriginalHistoryEntry.Id)
                If lzNewEntry IsNot Nothing Then
                    ' A matched Id always produces a delta, even when the text is unchanged,
                    ' unlike FileAttachmentCollection.GetAudit, which first checks IsEqual.
                    rFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, rFieldName, lzOriginalHistoryEntry.ToFormattedString(HistoryEntry.FormatStyle.History), lzNewEntry.ToFormattedString(HistoryEntry.FormatStyle.History)))
                    lzNewHistory.Remove(lzNewEntry)
                End If
            End If
        Next lzOriginalHistoryEntry

        ' Whatever is left matched no original Id, so it is reported as a new entry with an empty
        ' old value.
        For Each lzEntry As HistoryEntry In lzNewHistory
            rFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, rFieldName, "", lzEntry.ToFormattedString(HistoryEntry.FormatStyle.History)))
        Next lzEntry
    End Sub

    ''' <summary>
    ''' An Id that is missing from the original history marks a new entry, which gets its original
    ''' stamp and user filled. An Id that is found marks an edit, which gets its edit stamp and user
    ''' filled. Values that are already set are kept, and the time zone names are not touched.
    ''' </summary>
    Public Sub EnsureTimestampAndUserSet(rTimestamp As CimeraDateTime, rUsername As String, rOriginalHistory As HistoryEntryList)
        For Each lzChangedHistoryEntry In Me
            Dim lzOriginalEntry As HistoryEntry = rOriginalHistory.Find(Function(x) x.Id = lzChangedHistoryEntry.Id)
            If lzOriginalEntry Is Nothing Then
                'if number, date or user is not set - set them
                If lzChangedHistoryEntry.OriginalTimestamp.IsNull Then
                    lzChangedHistoryEntry.OriginalTimestamp = rTimestamp
                End If
                If lzChangedHistoryEntry.OriginalUserName = "" Then
                    lzChangedHistoryEntry.OriginalUserName = rUsername
                End If
            Else
                'if edited timestamp or user is not set - set them
                If lzChangedHistoryEntry.EditedTimestamp.IsNull Then
                    lzChangedHistoryEntry.EditedTimestamp = rTimestamp
                End If
                If lzChangedHistoryEntry.EditedUserName = "" Then
                    lzChangedHistoryEntry.EditedUserName = rUsername
                End If
            End If
        Next
    End Sub

End Class
