' Keeps ObjectSpec members keyed by ObjectID, with the same add, replace and subset rules as
' LiveObjects but typed to ObjectSpec. Deserialization rebuilds every member as an ObjectSpec, and
' the default properties look a spec up by ID or by index.
#Region " Imports "

Imports ZalvaRen.Cimera.Common.ClassExtensions
Imports ZalvaRen.Cimera.Common.GeneralCimeraFunctions
Imports System.Runtime.Serialization

#End Region

<Serializable()>
Public Class ObjectSpecs
  Inherits SerializableKeyedCollectionBase

#Region " Code "

#Region " Constructors/Destructors "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal rzObjectSpecs As ObjectSpecs)
    MyBase.New(rzObjectSpecs)
  End Sub

  Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    MyBase.New(info, context)
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    MyBase.New(rzSO)
  End Sub

#End Region

#Region " Serialization "

  ''' <summary>
  ''' Every serialized member is rebuilt as an ObjectSpec; unlike LiveObjects, the class name is not
  ''' checked.
  ''' </summary>
  Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
    Add(New ObjectSpec(rzSO))
  End Sub

#End Region

#Region " Public Interface "

#Region " Public Properties "

  Default Public ReadOnly Property GetObjectSpec(ByVal rstrObjID As String) As ObjectSpec
    Get
      Return MyBase.Item(rstrObjID)
    End Get
  End Property

  Default Public ReadOnly Property GetObjectSpec(ByVal rintIndex As Integer) As ObjectSpec
    Get
      Return MyBase.Item(rintIndex)
    End Get
  End Property

#End Region

#Region " Public Functions "

  Public Sub Add(ByVal rzObjectSpec As ObjectSpec)
    ' Nothing is ignored. The spec is keyed by its ObjectID, which is how ToDataTable finds the
    ' spec for a live object.
    If rzObjectSpec IsNot Nothing Then AddItem(rzObjectSpec, rzObjectSpec.ObjectID)
  End Sub

  Public Sub AddIfNotPresent(ByVal rzObjectSpecs As ObjectSpecs)
    If rzObjectSpecs IsNot Nothing Then
      For Each lzObjectSpec As ObjectSpec In rzObjectSpecs
        AddIfNotPresent(lzObjectSpec)
      Next lzObjectSpec
    End If
  End Sub

  Public Sub AddIfNotPresent(ByVal rzObjectSpec As ObjectSpec)
    ' A spec already present under the same ObjectID is kept, and the new one is ignored.
    If rzObjectSpec IsNot Nothing AndAlso Not Exists(rzObjectSpec.ObjectID) Then AddItem(rzObjectSpec, rzObjectSpec.ObjectID)
  End Sub

  Public Sub AddOrUpdate(ByVal rzObjectSpec As ObjectSpec)
    If rzObjectSpec IsNot Nothing Then
      Dim lstrObjID As String = rzObjectSpec.ObjectID
      ' The existing spec is removed first, so the new instance replaces it.
      If Exists(lstrObjID) Then Remove(lstrObjID)
      AddItem(rzObjectSpec, lstrObjID)
    End If
  End Sub

  Public Function GetSubset(ByVal rzObjIDs As KeyList) As ObjectSpecs
    Return GetSubset(rzObjIDs, True)
  End Function

  Public Function GetSubset(ByVal rzObjIDs As KeyList, ByVal rblnRaiseExceptionIfObjectIDNotFound As Boolean) As ObjectSpecs
    Dim lzSubset As New ObjectSpecs

    ' Nothing gives an empty collection. Empty IDs are skipped, and with the flag cleared, missing
    ' IDs are left out instead of being looked up.
    If rzObjIDs Is Nothing Then Return lzSubset

    For Each lstrObjID As String In rzObjIDs
      If lstrObjID <> "" Then
        If rblnRaiseExceptionIfObjectIDNotFound Then
          lzSubset.Add(Me(lstrObjID))
        ElseIf Exists(lstrObjID) Then
          lzSubset.Add(Me(lstrObjID))
        End If
      End If
    Next lstrObjID

    Return lzSubset
  End Function

#End Region

#Region " Private Functions "
#End Region

#End Region

#End Region

End Class
