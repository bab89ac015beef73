''' <summary>
''' Abstract ArrayList base for typed lists, built only through its protected constructor. It
''' declares private Shadows versions of Add, AddRange, Insert, InsertRange and Item with empty
''' bodies, the Item getter returning Nothing.
''' </summary>
Public MustInherit Class TypedArrayList
    Inherits ArrayList

    Protected Sub New()
        MyBase.New()
    End Sub

    Private Shadows Sub Add(ByVal obj As Object)
    End Sub
    Private Shadows Sub AddRange(ByVal c As System.Collections.ICollection)
    End Sub
    Private Shadows Sub Insert(ByVal index As Integer, ByVal obj As Object)
    End Sub
    Private Shadows Sub InsertRange(ByVal index As Integer, ByVal c As System.Collections.ICollection)
    End Sub
    Private Shadows ReadOnly Property Item(ByVal index As Integer) As Object
        Get
            Return Nothing
        End Get
    End Property
End Class
