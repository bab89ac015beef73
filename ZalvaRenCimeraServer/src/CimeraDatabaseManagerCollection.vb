' Keeps CimeraDatabaseManager objects in a KeyedCollectionBase keyed by the DBID of each manager's
' CimeraDb. Typed indexers look them up by position or by that key.
Imports ZalvaRen.Cimera.Common

Public Class CimeraDatabaseManagerException
  Inherits Exception

  Public Sub New()
    MyBase.New()

  End Sub

End Class

Public Class CimeraDatabaseManagerCollection
  Inherits KeyedCollectionBase

  Public Sub New()

    MyBase.New()

  End Sub

  Public Overloads Sub Add(ByRef rzCimeraDBManager As CimeraDatabaseManager)
    ' The key is read from CimeraDb, so CimeraDb must be set before the manager is added.
    AddItem(rzCimeraDBManager, rzCimeraDBManager.CimeraDb.DBID)

  End Sub

  Public Overloads Sub AddReplace(ByRef rzCimeraDBManager As CimeraDatabaseManager)

    AddReplaceItem(rzCimeraDBManager, rzCimeraDBManager.CimeraDb.DBID)

  End Sub

  Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As CimeraDatabaseManager
    Get
      ' CType converts the base collection's untyped item back to CimeraDatabaseManager.
      Return CType(GetItem(rintIndex), CimeraDatabaseManager)
    End Get
  End Property

  Default Public Overloads ReadOnly Property Item(ByVal rstrObjID As String) As CimeraDatabaseManager
    Get
      Return CType(GetItem(rstrObjID), CimeraDatabaseManager)
    End Get
  End Property

End Class
