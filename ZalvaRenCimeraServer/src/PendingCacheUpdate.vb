' Holds one pending change to a cache as an immutable record. The constructor sets the action
' (add, update or delete), the object ID and the CacheObject once, and read-only properties expose
' them. No argument is checked.
Imports ZalvaRen.Cimera.Common

Public Class PendingCacheUpdate

	Enum CacheAction
		eAdd
		eUpdate
		eDelete
	End Enum

	Private meAction As CacheAction
	Private mstrCacheObjID As String
	Private mzCacheObject As CacheObject

	Public Sub New(ByVal reAction As CacheAction, ByVal rstrCacheObjID As String, ByVal rzCacheObject As CacheObject)
		meAction = reAction
		mstrCacheObjID = rstrCacheObjID
		mzCacheObject = rzCacheObject
	End Sub

	Public ReadOnly Property Action() As CacheAction
		Get
			Return meAction
		End Get
	End Property

	Public ReadOnly Property ObjectID() As String
		Get
			Return mstrCacheObjID
		End Get
	End Property

	Public ReadOnly Property CacheObject() As CacheObject
		Get
			Return mzCacheObject
		End Get
	End Property

End Class
