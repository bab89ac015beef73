Imports System.Runtime.Serialization

''' <summary>
''' Link entries are keyed by the link's ObjectID.
''' </summary>
<Serializable()>
Public Class CILinkDataCollection
    Inherits SerializableKeyedCollectionBase
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.new(rzSO)
    End Sub

    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        Me.Add(New CILinkData(rzSO))
    End Sub

    ''' <summary>
    ''' Links loaded from the database start as NoChange. They count as changed only once deleted or
    ''' once their CILink reports changes.
    ''' </summary>
    Public Sub AddOriginal(ByVal rzCILink As CILink)
        Dim lzCILinkData As New CILinkData(rzCILink)
        Me.AddItem(lzCILinkData, lzCILinkData.ObjectID)
    End Sub

    Public Overloads Sub Add(ByVal rzNewCILink As CILink)
        '01 Then, if there is a currently deleted link that matches, undelete it.
        For lintCount As Integer = 1 To Count
            ' Re-adding a deleted link reuses the deleted entry and sets it back to NoChange
            ' instead of storing a second entry. Only entries marked Deleted are checked.
            If Item(lintCount).ChangeType = CILinkData.LinkChange.Deleted Then
                If rzNewCILink.IsDuplicate(Item(lintCount).CILink, True) Then
                    Item(lintCount).MarkAsUnDeleted()
                    Exit Sub
                End If
            End If
        Next lintCount

        '02 If we made it this far, then it's not a duplicate of one currently flagged as deleted.
        '   Create and flag as added.
        Dim lzCILinkData As New CILinkData(rzNewCILink)
        ' Reached only when no deleted entry matches, so the link is stored as Added.
        lzCILinkData.MarkAsAdded()
        Me.AddItem(lzCILinkData, lzCILinkData.ObjectID)
    End Sub
    ''' <summary>
    ''' Keeps the entry's existing change state, unlike the public Add.
    ''' </summary>
    Private Overloads Sub Add(ByVal rzCILinkData As CILinkData)
        MyBase.AddItem(rzCILinkData, rzCILinkData.ObjectID)
    End Sub
    Public Sub Delete(ByVal rstrCILinkObjID As String)
        Dim rzCILinkData As CILinkData = Me.Item(rstrCILinkObjID)

        If rzCILinkData.ChangeType = CILinkData.LinkChange.Added Then
            '01 Deleting a link that has not yet been saved to the database. Just remove it from the collection.
            Me.Remove(rstrCILinkObjID)
        Else
            '01 Deleting a link that has already been saved to the database. Mark as deleted so that it will be
            '   removed from the database when the next update is run.
            rzCILinkData.MarkAsDeleted()
        End If
    End Sub

    Public Sub DeleteAll()
        ' Walks backwards so that removing an entry by index does not shift entries not yet
        ' visited.
        For lintCount As Integer = Count To 1 Step -1
            Dim lzCILinkData As CILinkData = Item(lintCount)

            If lzCILinkData.ChangeType = CILinkData.LinkChange.Added Then
                '01 Deleting a link that has not yet been saved to the database. Just remove it from the collection.
                Remove(lintCount)
            Else
                '01 Deleting a link that has already been saved to the database. Mark as deleted so that it will be
                '   removed from the database when the next update is run.
                lzCILinkData.MarkAsDeleted()
            End If
        Next lintCount
    End Sub
    Public Function DoesDuplicateExist(ByVal rzCILink As CILink,
                                       ByVal rblnSameTargetAllowed As Boolean) As Boolean
        ' Entries marked Deleted never count as duplicates.
        For lintCount As Integer = 1 To Count
            If Not Item(lintCount).ChangeType = CILinkData.LinkChange.Deleted Then
                If rzCILink.IsDuplicate(Item(lintCount).CILink, rblnSameTargetAllowed) Then
                    Return True
                End If
            End If
        Next lintCount
        Return False
    End Function
    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As CILinkData
        Get
            Return MyBase.Item(rintIndex)
        End Get
    End Property
    Default Public Overloads ReadOnly Property Item(ByVal rstrObjID As String) As CILinkData
        Get
            Return MyBase.Item(rstrObjID)
        End Get
    End Property
    ''' <summary>
    ''' Includes Updated entries, whose state is derived from the CILink.
    ''' </summary>
    Public Function GetChangedLinks() As CILinkDataCollection
        Dim lzReturn As New CILinkDataCollection

        For Each lzCILinkData As CILinkData In Me
            If lzCILinkData.ChangeType <> CILinkData.LinkChange.NoChange Then
                lzReturn.Add(lzCILinkData)
            End If
        Next
        Return lzReturn
    End Function

    Public Function GetChangedLinks(ByVal rChangeType As CILinkData.LinkChange) As CILinkDataCollection
        Dim lzReturn As New CILinkDataCollection

        For Each lzCILinkData As CILinkData In Me
            If lzCILinkData.ChangeType = rChangeType Then
                lzReturn.Add(lzCILinkData)
            End If
        Next
        Return lzReturn
    End Function
    Public Function GetTargetObjectIds() As KeyList
        Dim lzReturn As New KeyList
        For Each lzCILinkData As CILinkData In Me
            lzReturn.Add(lzCILinkData.CILink.TargetObjectID)
        Next
        Return lzReturn
    End Function

    Friend Sub ApplyChange(ByVal rzCiLink As CILinkData)
        ' The incoming entry replaces any entry with the same ObjectID and keeps its own change
        ' state.
        If Me.Exists(rzCiLink.ObjectID) Then
            '01 Naive solution for now.. remove all instances of this link.
            Me.Remove(rzCiLink.ObjectID)
        End If

        '02 Add the changed (or new) link
        Me.Add(rzCiLink)
    End Sub

    ''' <summary>
    ''' The result is the highest level needed by any changed link, compared by ge_AccessLevel's
    ''' order. For example, one Added and one Updated link give whichever of Create and Update is
    ''' greater. The result is None when nothing changed.
    ''' </summary>
    Public Function GetSecurityAccessRequired() As ge_AccessLevel
        Dim leAccessLevelRequred As ge_AccessLevel = ge_AccessLevel.None

        For Each lzCILink As CILinkData In GetChangedLinks()
            Select Case lzCILink.ChangeType
                Case CILinkData.LinkChange.Added
                    If leAccessLevelRequred < ge_AccessLevel.Create Then leAccessLevelRequred = ge_AccessLevel.Create
                Case CILinkData.LinkChange.Deleted
                    If leAccessLevelRequred < ge_AccessLevel.Delete Then leAccessLevelRequred = ge_AccessLevel.Delete
                Case CILinkData.LinkChange.Updated
                    If leAccessLevelRequred < ge_AccessLevel.Update Then leAccessLevelRequred = ge_AccessLevel.Update
                Case CILinkData.LinkChange.NoChange
            End Select
        Next
        Return leAccessLevelRequred
    End Function

    Public ReadOnly Property LinksCount_Changed() As Integer
        Get
            Dim lintCount As Integer = 0

            For lintCount2 As Integer = 1 To Count
                If Item(lintCount2).ChangeType <> CILinkData.LinkChange.NoChange Then
                    lintCount += 1
                End If
            Next lintCount2

            Return lintCount
        End Get
    End Property

    Public ReadOnly Property LinksCount_NotDeleted() As Integer
        Get
            Dim lintCount As Integer = 0

            For lintCount2 As Integer = 1 To Count
                If Not Item(lintCount2).ChangeType = CILinkData.LinkChange.Deleted Then
                    lintCount += 1
                End If
            Next lintCount2

            Return lintCount
        End Get
    End Property
End Class
