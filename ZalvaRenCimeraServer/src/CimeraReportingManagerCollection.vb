''' <summary>
''' Holds CimeraReportingManager objects in a keyed collection, each stored under its CimeraDb's
''' DBID, and reads them back by position or string key, casting each result.
''' </summary>
Public Class CimeraReportingManagerCollection
  Inherits Common.KeyedCollectionBase

  Public Sub Add(ByRef rzReportMgr As CimeraReportingManager)
    ' CimeraDb must already be set on the manager, because its DBID becomes the key.
    Me.AddItem(rzReportMgr, rzReportMgr.CimeraDb.DBID)
  End Sub
  Public Sub AddReplace(ByRef rzReportMgr As CimeraReportingManager)
    Me.AddReplaceItem(rzReportMgr, rzReportMgr.CimeraDb.DBID)
  End Sub

  Default Public ReadOnly Property Item(ByVal rintIndex As Integer) _
                     As CimeraReportingManager
    Get
      Return CType(Me.GetItem(rintIndex), CimeraReportingManager)
    End Get
  End Property
  Default Public ReadOnly Property Item(ByVal rstrObjID As String) _
    As CimeraReportingManager
    Get
      Return CType(Me.GetItem(rstrObjID), CimeraReportingManager)
    End Get
  End Property

End Class
