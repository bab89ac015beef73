''' <summary>
''' Stores PendingCacheUpdate entries in an ArrayList. The public Add and Insert take a
''' PendingCacheUpdate and forward it to the base list, next to empty private Object overloads. The
''' default Item casts each element back with CType, so an element of another type raises
''' InvalidCastException.
''' </summary>
Public Class PendingCacheUpdateList
    Inherits System.Collections.ArrayList


    Private Overloads Sub Add(ByRef obj As Object)
    End Sub
    Public Overloads Sub Add(ByRef rzPendingCacheUpdate As PendingCacheUpdate)
        MyBase.Add(rzPendingCacheUpdate)
    End Sub
    Private Overloads Sub Insert(ByVal index As Integer, ByRef obj As Object)
    End Sub
    Public Overloads Sub Insert(ByVal rintPos As Integer, ByRef rzPendingCacheUpdate As PendingCacheUpdate)
        MyBase.Insert(rintPos, rzPendingCacheUpdate)
    End Sub

    ' Typed Item property. Make this the default property.
    Public Default ReadOnly Property Item(ByVal rintIndex As Integer) As PendingCacheUpdate
        Get
            Return CType(MyBase.Item(rintIndex), PendingCacheUpdate)
        End Get
    End Property


End Class
