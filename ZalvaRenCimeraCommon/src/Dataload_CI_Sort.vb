''' <summary>
''' Holds one parsed data-load row and applies it to an item. DataloadRow is a list of values whose
''' positions match Cols. DataloadRowValueField entries carry a resolved field ID and a value in
''' stored form, and DataloadRowValueLinks entries carry resolved link targets, each a
''' DataloadRowValueLink with its own field values. DataloadRowValueField converts raw text by field
''' type, turning names of buckets, statuses, groups and users into object IDs and normalising dates
''' and times. LoadDataIntoItem then writes fields, creates or restores links and, for synchronised
''' link columns, deletes links whose targets the row does not list.
''' </summary>
Public Class DataloadRow
    Inherits List(Of DataloadRowValue)
    ''' <summary>
    ''' Column definitions in the same order as the values; LoadDataIntoItem reads the column at the
    ''' same index as each value.
    ''' </summary>
    Public ReadOnly Property Cols As List(Of DataloadCol)

    Public Sub New(rCols As List(Of DataloadCol))
        _Cols = rCols
    End Sub

    ''' <summary>
    ''' Sets the row's field values and links on the item as pending changes, so IsChanged tells
    ''' whether the row differs from it. A field the item does not hold yet is added. Links of a
    ''' column are synchronised (other targets deleted) unless the column says not to.
    ''' </summary>
    Public Sub LoadDataIntoItem(rzItem As CIObject)
        For i As Integer = 0 To Me.Count - 1
            If TypeOf Me(i) Is DataloadRowValueField Then
                SetFieldValue(rzItem.Fields, DirectCast(Me(i), DataloadRowValueField))
            ElseIf TypeOf Me(i) Is DataloadRowValueLinks Then
                ' The column at a links value's index must be a DataloadColLink, or DirectCast
                ' throws.
                Dim zCol As DataloadColLink = DirectCast(Cols(i), DataloadColLink)
                ' Collects every target the row names for this column, so the sync step below
                ' keeps those and deletes the rest.
                Dim zTargets As New KeyList
                For Each zLink As DataloadRowValueLink In DirectCast(Me(i), DataloadRowValueLinks).Links
                    zTargets.Add(zLink.TargetId)
                    Dim zLinkData As CILinkData = rzItem.LinkSets.FindLink(zCol.Id, zLink.TargetId)
                    Dim zCILink As CILink
                    If zLinkData Is Nothing Then
                        zCILink = rzItem.LinkSets.CreateLink(zCol.Id, zLink.TargetId)
                    Else
                        ' Creating it again undeletes a link marked Deleted.
                        If zLinkData.ChangeType = CILinkData.LinkChange.Deleted Then rzItem.LinkSets.CreateLink(zCol.Id, zLink.TargetId)
                        zCILink = zLinkData.CILink
                    End If
                    ' Link field values apply to new and existing links alike; a link given
                    ' without fields has an empty list here.
                    For Each zField As DataloadRowValueField In zLink.LinkFields
                        SetFieldValue(zCILink.Fields, zField)
                    Next
                Next
                If Not zCol.DontSync AndAlso rzItem.LinkSets.Exists(zCol.Id) Then
                    Dim zCILinks As CILinkDataCollection = rzItem.LinkSets(zCol.Id).CILinks
                    ' IDs are gathered first and deleted in a second loop, so the link collection
                    ' is not changed while it is being enumerated.
                    Dim zToDelete As New KeyList
                    For Each zLinkData As CILinkData In zCILinks
                        ' Links already marked Deleted are skipped so they are not deleted a
                        ' second time.
                        If zLinkData.ChangeType <> CILinkData.LinkChange.Deleted AndAlso Not zTargets.Contains(zLinkData.CILink.TargetObjectID) Then
                            zToDelete.Add(zLinkData.ObjectID)
                        End If
                    Next
                    For Each zstrLinkObjID As String In zToDelete
                        zCILinks.Delete(zstrLinkObjID)
                    Next
                End If
            End If
        Next
    End Sub

    Private Shared Sub SetFieldValue(rzFields As FieldDataCollection, rzValue As DataloadRowValueField)
        ' A field the collection lacks is added empty first, so the indexer below finds it.
        If Not rzFields.Exists(rzValue.Id) Then
            rzFields.Add(New FieldData(rzValue.Id, ""))
        End If
        rzFields(rzValue.Id).Value = rzValue.Value
    End Sub
End Class

''' <summary>
''' Common base so a row can hold field values and link values in one list.
''' </summary>
Public MustInherit Class DataloadRowValue

End Class

Public Class DataloadRowValueField
    Inherits DataloadRowValue
    Public Id As String
    Public Value As String

    Public Sub New(rNameOrId As String, rRawValue As String, rCache As CacheBase, rGroupsAndUsersList As KeyList, rItemType As ItemType, rVersion As Boolean)
        Dim zzFieldDef As FieldDef = Nothing
        ' rVersion chooses the version field definitions (CIVFields) instead of the item's own
        ' (CIFields).
        If rVersion Then
            zzFieldDef = rItemType.CIVFields.FindByNameOrId(rNameOrId)
        Else
            zzFieldDef = rItemType.CIFields.FindByNameOrId(rNameOrId)
        End If
        If zzFieldDef Is Nothing Then
            Throw New DataloadInvalidDataException(String.Format("Field '{0}' does not exist on Item Type {1}", rNameOrId, rItemType.Name))
        End If
        ' Id stores the definition's ID, so later lookups do not depend on how the name was
        ' written in the load.
        Id = zzFieldDef.ID
        Value = GetFieldValue(zzFieldDef, rRawValue, rCache, rGroupsAndUsersList, rItemType)
    End Sub

    Public Sub New(rNameOrId As String, rRawValue As String, rCache As CacheBase, rGroupsAndUsersList As KeyList, rLink As Link)
        Dim zFieldDef = rLink.Fields.FindByNameOrId(rNameOrId)

        If zFieldDef Is Nothing Then
            Throw New DataloadInvalidDataException(String.Format("Field '{0}' does not exist on LinkItem Type {1}", rNameOrId, rLink.Name))
        End If
        Id = zFieldDef.ID
        Value = GetFieldValue(zFieldDef, rRawValue, rCache, rGroupsAndUsersList)
    End Sub


    Public Shared Function GetFieldValue(rFieldDef As FieldDef, rValue As String, rCache As CacheBase, rGroupsAndUsersList As KeyList, Optional rzItemType As ItemType = Nothing) As String
        '      resolve values and format for db

        If rValue = "" Then
            Return rValue
        End If

        ' Lookups use trimmed upper-case text, while error messages quote the value as given.
        Dim zstrupper As String = rValue.ToUpper.Trim
        Select Case rFieldDef.Type
            Case FieldDef.FieldType.CIBucket
                Dim zzBucket = rCache.Buckets.FindByNameOrId(zstrupper)
                If zzBucket Is Nothing Then Throw New DataloadInvalidDataException(String.Format("Invalid Bucket specified '{0}'", rValue))
                Return zzBucket.ObjectID

            Case FieldDef.FieldType.CIStatus
                ' Statuses are searched within the lifecycle of rzItemType, so status fields need
                ' the item type argument.
                Dim zzStatus = rCache.LifeCycles(rzItemType.LifeCycleObjectId).GetAllStatuses(rCache).FindByNameOrId(zstrupper)
                If zzStatus Is Nothing Then Throw New DataloadInvalidDataException(String.Format("Invalid Status specified '{0}'", rValue))
                Return zzStatus.ObjectID

            Case FieldDef.FieldType.Group
                Dim zzGroup = rCache.Groups.FindByNameOrId(zstrupper)
                If zzGroup Is Nothing Then Throw New DataloadInvalidDataException(String.Format("Invalid Group specified '{0}'", rValue))
                Return zzGroup.ObjectID

            Case FieldDef.FieldType.User
                Dim zzUser = rCache.Users.FindByNameOrUseridOrId(zstrupper)
                If zzUser Is Nothing Then Throw New DataloadInvalidDataException(String.Format("Invalid User specified '{0}'", rValue))
                Return zzUser.ObjectID

            Case FieldDef.FieldType.Group_User,
                 FieldDef.FieldType.Group_OptUser
                ' 'SUPPORT/USER1' resolves both parts to IDs G and U and returns 'G/U' only when
                ' that pair is in rGroupsAndUsersList; 'SUPPORT' or 'SUPPORT/' returns 'G/' for
                ' Group_OptUser and fails for Group_User.
                Dim zzValues As String() = zstrupper.Split("/"c)
                Dim zzGroup = rCache.Groups.FindByNameOrId(zzValues(0))
                If zzGroup Is Nothing Then Throw New DataloadInvalidDataException(String.Format("Invalid Group specified '{0}'", zzValues(0)))

                If zzValues.Length = 1 OrElse zzValues(1) = "" Then
                    If rFieldDef.Type = FieldDef.FieldType.Group_User Then
                        Throw New DataloadInvalidDataException("User is not optional and must be provided")
                    Else
                        Return String.Format("{0}/", zzGroup.ObjectID)
                    End If
                Else

                    Dim zzUser = rCache.Users.FindByNameOrUseridOrId(zzValues(1))
                    If zzUser Is Nothing Then Throw New DataloadInvalidDataException(String.Format("Invalid User specified '{0}'", zzValues(1)))
                    Dim zzstrGroupUserKey = String.Format("{0}/{1}", zzGroup.ObjectID, zzUser.ObjectID)
                    If Not rGroupsAndUsersList.Exists(zzstrGroupUserKey) Then Throw New DataloadInvalidDataException(String.Format("User '{0}' is not a member of group '{1}'", zzValues(1), zzValues(0)))
                    Return zzstrGroupUserKey
                End If
            Case FieldDef.FieldType.Date
                ' CDate reads the text by current culture rules and CimeraDate rewrites it as
                ' yyyy-MM-dd, e.g. '7 March 2024' in an English culture becomes '2024-03-07'.
                Dim zzdate As New CimeraDate(CDate(rValue))
                Return zzdate.ToString

            Case FieldDef.FieldType.Time
                ' Only the time of day is kept, and zero seconds are left out of the text: '2:30
                ' PM' becomes '14:30'.
                Dim zztime As New CimeraTime(CDate(rValue))
                Return zztime.ToString

            Case FieldDef.FieldType.DateTime
                Dim zzdateTime As New CimeraDateTime(CDate(rValue), CimeraDateTime.TimeZoneMode.eLocal)
                Return zzdateTime.ToString

            Case FieldDef.FieldType.Alphanumeric
                ' Text longer than 255 characters is cut to its first 255; other types fall
                ' through and return the value untrimmed and in its original case.
                If rValue.Length > 255 Then
                    Return rValue.Substring(0, 255)
                End If
                Return rValue
            Case Else
        End Select
        Return rValue
    End Function


End Class

Public Class DataloadRowValueLink
    Public ReadOnly Property TargetId As String
    Public ReadOnly Property LinkFields As List(Of DataloadRowValueField)

    ''' <summary>
    ''' Starts with an empty field list so loops over LinkFields need no null check.
    ''' </summary>
    Public Sub New(rTargetId As String)
        _TargetId = rTargetId
        _LinkFields = New List(Of DataloadRowValueField)
    End Sub

    Public Sub New(rTargetId As String, rLinkFields As List(Of DataloadRowValueField))
        _TargetId = rTargetId
        _LinkFields = rLinkFields
    End Sub


End Class

Public Class DataloadRowValueLinks
    Inherits DataloadRowValue
    ''' <summary>
    ''' All links one row gives for one link column.
    ''' </summary>
    Public Links As List(Of DataloadRowValueLink)

    Public Sub New()
        Links = New List(Of DataloadRowValueLink)
    End Sub
End Class
