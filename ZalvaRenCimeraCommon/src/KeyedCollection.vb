''' <summary>
''' Exposes the base class's add, add-or-replace and lookup operations publicly for untyped Object
''' items, each member forwarding straight to KeyedCollectionBase. Adds take the item first, then
''' its key; reads go by integer position or string key.
''' </summary>
Public Class KeyedCollection
    Inherits KeyedCollectionBase

    Public Sub New()

    End Sub

    Public Overloads Sub Add(ByVal roItem As Object, ByVal rstrKey As String)
        MyBase.AddItem(roItem, rstrKey)
    End Sub

    Public Overloads Sub AddReplace(ByVal roItem As Object, ByVal rstrKey As String)
        MyBase.AddReplaceItem(roItem, rstrKey)
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As Object
        Get
            Return MyBase.Item(rintIndex)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal rstrKey As String) As Object
        Get
            Return MyBase.Item(rstrKey)
        End Get
    End Property
End Class
