Imports System.Runtime.Serialization

''' <summary>
''' Attachments keyed by ItemLibraryID. Item(Integer) is 1-based, which the 1 To Count loop in
''' SerializeData relies on.
''' </summary>
Public Class FileAttachmentCollection
    Inherits KeyedCollectionBase
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Each path must name an existing file, because the entry constructor reads its size and
    ''' last write time through FileInfo. The path also serves as the key until a server ID
    ''' replaces it.
    ''' </summary>
    Public Sub New(ByVal rzFilePaths As Strings)
        Me.New()

        'Add a list of files that only have a FilePath (no previous history and no  Item Library ID
        For Each lstrFilePath As String In rzFilePaths
            Add(New FileAttachmentsEntry(lstrFilePath))
        Next lstrFilePath

    End Sub

    ''' <summary>
    ''' Each value is Name|ItemLibraryID|FilePath|FileSize|LastUpdated, the order SerializeData
    ''' writes. Any value with other than two fields needs at least five fields and a numeric
    ''' size, or the index or CLng conversion throws.
    ''' </summary>
    Public Sub New(ByVal rzSerializedData As SerializedData)

        For Each lstrEntry As String In rzSerializedData.Values

            'Parse the serialized data back into a collection

            Dim lzEntry As String() = lstrEntry.Split("|"c)

            Dim lzFileAttachmentsEntry As FileAttachmentsEntry
            'Check for v4.4 entries
            If lzEntry.Length = 2 Then
                'Previously no StorageID (came in as empty string) 

                'Previously fullFilePath was not saved, so text was set to location in filepath, same as the FullFilePath
                lzFileAttachmentsEntry = New FileAttachmentsEntry(
                    lzEntry(0),         'Text 
                    lzEntry(1),         'ItemLibraryID (came in as empty string)
                    lzEntry(0),         'FilePath (used to be stored in _Text field)  
                    0,                  'Filesize None
                    New CimeraDateTime(0))           'No date provided

            Else
                lzFileAttachmentsEntry = New FileAttachmentsEntry(
                    lzEntry(0),         'Text 
                    lzEntry(1),         'ItemLibraryID if empty means that it was added locally and not synced to the server yet
                    lzEntry(2),         'FilePath in my computer file system 
                    CLng(lzEntry(3)),   'Filesize
                    New CimeraDateTime(lzEntry(4)))      'LastUpdate

            End If

            Add(lzFileAttachmentsEntry)

        Next
    End Sub

    Public Function SerializeData() As SerializedData
        Dim lzSerializedData As New SerializedData

        For lintIX As Integer = 1 To Count
            With Me.Item(lintIX)
                ' Only Name has | replaced when set, so fields split back correctly only while
                ' ItemLibraryID and FilePath hold no |.
                lzSerializedData.Values.Add(.Name & "|" & .ItemLibraryID & "|" & .FilePath & "|" & .FileSize & "|" & .LastUpdated.ToString)
            End With
        Next lintIX

        Return lzSerializedData
    End Function

    'Cannot Change the ItemLibraryID of an Attachement.
    'When we re-Download a file attachement we need to change to a new ID(Temp) to avoid overwriting an exit file, thus instead of change the key, we will create a new one (Temp)
    Public Sub Add(ByVal rzFileAttachmentsEntry As FileAttachmentsEntry)
        ' The key is read from ItemLibraryID at this moment. The property setter only changes
        ' the field, so setting it later does not change the key passed here.
        MyBase.AddItem(rzFileAttachmentsEntry, rzFileAttachmentsEntry.ItemLibraryID)
    End Sub

    Public Sub AddReplace(ByVal rzFileAttachmentsEntry As FileAttachmentsEntry)
        MyBase.AddReplaceItem(rzFileAttachmentsEntry, rzFileAttachmentsEntry.ItemLibraryID)
    End Sub


    Default Public ReadOnly Property Item(rintIndex As Integer) As FileAttachmentsEntry
        Get
            Return CType(MyBase.Item(rintIndex), FileAttachmentsEntry)
        End Get
    End Property

    Default Public ReadOnly Property Item(rstrItemLibraryID As String) As FileAttachmentsEntry
        Get
            Return CType(MyBase.Item(rstrItemLibraryID), FileAttachmentsEntry)
        End Get
    End Property

    ''' <summary>
    ''' Compares this (old) collection with rzNewAttachments and records an eDelta for each
    ''' difference. A removed entry gives old text and "", an added entry gives "" and new text,
    ''' and an entry with the same ID that differs in any field IsEqual checks gives both.
    ''' </summary>
    Public Sub GetAudit(ByVal rzFieldActions As FieldActionsList, ByVal rstrFieldName As String, ByVal rzNewAttachments As FileAttachmentCollection)

        Dim lzOldAttachment As FileAttachmentsEntry

        For Each lzOldAttachment In Me
            If rzNewAttachments.Exists(lzOldAttachment.ItemLibraryID) Then
                'Delta
                If Not lzOldAttachment.IsEqual(rzNewAttachments.Item(lzOldAttachment.ItemLibraryID)) Then
                    'If the timestamp is different than add a DELTA action (update) if oterwise nothing
                    rzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, rstrFieldName, lzOldAttachment.ToString, rzNewAttachments.Item(lzOldAttachment.ItemLibraryID).ToString))
                End If
                ' Matched entries are removed from the caller's rzNewAttachments, so on return
                ' it holds only the added ones.
                rzNewAttachments.Remove(lzOldAttachment.ItemLibraryID)
            Else
                rzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, rstrFieldName, lzOldAttachment.ToString, ""))
            End If
        Next lzOldAttachment

        ' Whatever was not matched above exists only in the new collection, so it is reported
        ' as added.
        For Each lzNewAttachmentsItem As FileAttachmentsEntry In rzNewAttachments
            rzFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, rstrFieldName, "", lzNewAttachmentsItem.ToString))
        Next lzNewAttachmentsItem

    End Sub

    Public Function ToStringNames() As Strings
        Dim lzResult As New Strings

        For Each lzAttachment As FileAttachmentsEntry In Me
            lzResult.Add(lzAttachment.Name)
        Next lzAttachment

        Return lzResult
    End Function

    Public Function ToStrings() As Strings
        Dim lzResult As New Strings

        For Each lzAttachment As FileAttachmentsEntry In Me
            lzResult.Add(lzAttachment.ToString)
        Next lzAttachment

        Return lzResult
    End Function

    Public Function ToStringsFilePaths() As Strings
        Dim lzResult As New Strings

        For Each lzAttachment As FileAttachmentsEntry In Me
            lzResult.Add(lzAttachment.FilePath)
        Next lzAttachment

        Return lzResult
    End Function

End Class

<Serializable()>
Public Class FileAttachmentsEntry
    Implements ISerializable, ICimeraSerializable

    Private mstrName As String
    Private mstrItemLibraryID As String       'Maps to the Cimera DB DBID   -  Stores a unique number to identify each File Attachment entry in the database
    Private mstrFilePath As String            'Holds the filepath in the local computer
    Private mlngFileSize As Long              'Shows the size of the attachment to be displayed to the user
    Private mzLastUpdated As CimeraDateTime   'Last time the attachment was refreshed in the local DB file


    Public Sub New(ByVal rstrName As String, ByVal rstrItemLibraryID As String, ByVal rstrFilePath As String, ByVal rlngFileSize As Long, ByVal rzLastUpdated As CimeraDateTime)
        Name = rstrName
        mstrItemLibraryID = rstrItemLibraryID
        mstrFilePath = rstrFilePath
        mlngFileSize = rlngFileSize
        mzLastUpdated = rzLastUpdated

    End Sub

    Public Sub New(ByVal rstrFilePath As String)
        ' Name is the file name only, with any | turned into - by the setter.
        Name = System.IO.Path.GetFileName(rstrFilePath)
        mstrItemLibraryID = rstrFilePath    'This will trigger when new attachments need to be processed in the Sync Thread (Files to be uploaded to server)
        mstrFilePath = rstrFilePath

        Dim lzFileinfo As New IO.FileInfo(rstrFilePath)
        mlngFileSize = lzFileinfo.Length
        mzLastUpdated = New CimeraDateTime(lzFileinfo.LastWriteTimeUtc, CimeraDateTime.TimeZoneMode.eUTC)

    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' The whole entry travels as one string under "BASE", produced by SerializeObject, so
        ' both directions depend on that one field layout.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Protected Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("BASE", SerializeObject.ToString, GetType(String))
    End Sub


    Public Sub New(ByVal rzSO As SerializedObject)
        ' Positions 0 to 4 follow the order SerializeObject writes. The name goes straight
        ' into the field, so the | replacement in the Name setter is not applied here.
        mstrName = rzSO.GetString(0)
        mstrItemLibraryID = rzSO.GetString(1)
        mstrFilePath = rzSO.GetString(2)
        mlngFileSize = rzSO.GetLong(3)
        mzLastUpdated = New CimeraDateTime(rzSO.GetString(4))

    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject("FileAttachmentsEntry", Nothing,
                                    mstrName,
                                    mstrItemLibraryID,
                                    mstrFilePath,
                                    mlngFileSize,
                                    mzLastUpdated.ToString
                                   )
    End Function

    Public Property Name As String
        Get
            Return mstrName
        End Get
        'We do not allow to have | on the FileAttachment entry text so we change it into -
        Set(value As String)
            ' Keeps | out of the name, since SerializeData uses it as the field separator. A
            ' Nothing value throws here.
            mstrName = value.Replace("|", "-")
        End Set
    End Property

    'This property cannot be changed
    Public ReadOnly Property FilePath As String
        Get
            Return mstrFilePath
        End Get
    End Property

    'This property cannot be changed
    Public ReadOnly Property FileSize As Long
        Get
            Return mlngFileSize
        End Get
    End Property

    'This property cannot be changed
    Public ReadOnly Property LastUpdated As CimeraDateTime
        Get
            Return mzLastUpdated
        End Get
    End Property

    'This setting allow to set a Client Item ID for a new Attachement added locally in the client vs a Server Generated ID normally different
    Public Property ItemLibraryID As String
        Get
            Return mstrItemLibraryID
        End Get
        Set(value As String)
            mstrItemLibraryID = value
        End Set

    End Property

    ''' <summary>
    ''' Dates are compared by their ToString text. rzAttachment must not be Nothing.
    ''' </summary>
    Public Function IsEqual(rzAttachment As FileAttachmentsEntry) As Boolean

        If mstrName = rzAttachment.Name _
        AndAlso mstrFilePath = rzAttachment.FilePath _
        AndAlso mlngFileSize = rzAttachment.FileSize _
        AndAlso mzLastUpdated.ToString = rzAttachment.LastUpdated.ToString _
        AndAlso mstrItemLibraryID = rzAttachment.ItemLibraryID _
        Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Overrides Function ToString() As String
        ' GetAudit records this text as the old and new values. The date is shown in UTC.
        Return mstrName & " path=" & mstrFilePath & " filesize=" & mlngFileSize & " lastupdated=" & mzLastUpdated.ToDateAndTime(CimeraDateTime.TimeZoneMode.eUTC) & " ILID=" & mstrItemLibraryID
    End Function

End Class
