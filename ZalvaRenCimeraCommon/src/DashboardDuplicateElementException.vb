''' <summary>
''' Thrown when a dashboard list already holds an element with the same query and view.
''' </summary>
Public Class DashboardDuplicateElementException
Inherits Exception

    Public Sub New(ByVal rstrQueryObjId As String, ByVal reView As UserQuery.ViewType)
        MyBase.New("An element already exists for query " & rstrQueryObjId & " and view " & reView.GetDescription())
    End Sub

End Class
