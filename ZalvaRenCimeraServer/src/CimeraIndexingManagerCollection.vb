' Stores indexing managers keyed by the DBID of each manager's CimeraDb, so the manager for one
' database can be fetched by position or by that ID string.
Imports ZalvaRen.Cimera.Common

Public Class CimeraIndexingManagerCollection
    Inherits KeyedCollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub Add(ByRef rzIndexer As CimeraIndexingManager)
        ' The key is read from rzIndexer.CimeraDb when the manager is added, so CimeraDb must
        ' already be set.
        MyBase.AddItem(rzIndexer, rzIndexer.CimeraDb.DBID)
    End Sub

    Public Sub AddReplace(ByRef rzIndexer As CimeraIndexingManager)
        MyBase.AddReplaceItem(rzIndexer, rzIndexer.CimeraDb.DBID)
    End Sub

    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As CimeraIndexingManager
        Get
            Return CType(MyBase.GetItem(rintIndex), CimeraIndexingManager)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal rstrObjID As String) As CimeraIndexingManager
        Get
            Return CType(MyBase.GetItem(rstrObjID), CimeraIndexingManager)
        End Get
    End Property


End Class
