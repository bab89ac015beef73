''' <summary>
''' Stores found links by referencing a UserObject Link Key and the Display item they display.
''' This link was validated (either explicitly in the VLK column for a direct field or property column
''' or through a lookup for an indirect field or property column. 
''' </summary>
''' <remarks></remarks>
Public Class DataloadLinkedItemsLookup
    ''' <summary>
    ''' Maps a combined "linkKey|itemName" key to the CI object id found for that link.
    ''' </summary>
    Private mzSavedItemList As StringCollection

    Public Sub New()
        mzSavedItemList = New StringCollection()
    End Sub

    Public Function GetLinkedItem(ByVal rstrValidLinkKey As String, ByVal rstrItemName As String) As String
        ' Keys are joined with "|". For example, "A|B" with "C" and "A" with "B|C" both give the
        ' key "A|B|C".
        Return mzSavedItemList.Item(rstrValidLinkKey & "|" & rstrItemName)
    End Function

    Public Function Exists(ByVal rstrValidLinkKey As String, ByVal rstrItemName As String) As Boolean
        Return mzSavedItemList.Exists(rstrValidLinkKey & "|" & rstrItemName)
    End Function

    Public Sub AddLinkedItem(ByVal rstrValidLinkKey As String, ByVal rstrItemName As String, ByVal rstrCIObjID As String)
        mzSavedItemList.Add(rstrCIObjID, rstrValidLinkKey & "|" & rstrItemName)
        Return
    End Sub
End Class
