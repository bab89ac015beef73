''' <summary>
''' Stores found links by referencing a UserObject Link Key and the Display item they display.
''' This link was validated (either explicitly in the VLK column for a direct field or property column
''' or through a lookup for an indirect field or property column. 
''' </summary>
''' <remarks></remarks>
Public Class DataloadLinkedItemsLookup
    ''' <summary>
    ''' Maps a combined "length:linkKey|itemName" key to the CI object id found for that link.
    ''' </summary>
    Private mzSavedItemList As StringCollection

    Public Sub New()
        mzSavedItemList = New StringCollection()
    End Sub

    Private Shared Function MakeKey(ByVal rstrValidLinkKey As String, ByVal rstrItemName As String) As String
        Return CStr(Len(rstrValidLinkKey)) & ":" & rstrValidLinkKey & "|" & rstrItemName
    End Function

    Public Function GetLinkedItem(ByVal rstrValidLinkKey As String, ByVal rstrItemName As String) As String
        ' Keys are joined with "|" after the length of the link key, so each pair gives its own
        ' key.
        Return mzSavedItemList.Item(MakeKey(rstrValidLinkKey, rstrItemName))
    End Function

    Public Function Exists(ByVal rstrValidLinkKey As String, ByVal rstrItemName As String) As Boolean
        Return mzSavedItemList.Exists(MakeKey(rstrValidLinkKey, rstrItemName))
    End Function

    Public Sub AddLinkedItem(ByVal rstrValidLinkKey As String, ByVal rstrItemName As String, ByVal rstrCIObjID As String)
        mzSavedItemList.Add(rstrCIObjID, MakeKey(rstrValidLinkKey, rstrItemName))
        Return
    End Sub
End Class
