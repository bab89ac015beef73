Option Explicit On
Option Strict On

''' <summary>
''' Keeps ExternalDataSource items keyed by their ObjectID, readable by position or by ID. Items
''' rebuilt from a SerializedObject go through NewMember, while callers add built items with Add or
''' AddReplace.
''' </summary>
<Serializable()> Public Class ExternalDataSourceCollection
  Inherits SerializableKeyedCollectionBase

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.New(info, context)
  End Sub

  Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
    ' The SerializedObject constructor keeps the ObjectID exactly as stored, without upper-casing,
    ' so the key follows the serialized text.
    Me.Add(New ExternalDataSource(rzSO))
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    MyBase.New(rzSO)
  End Sub

  Public Overloads Sub Add(ByVal rzExtDataSrc As ExternalDataSource)
    ' Keyed by ObjectID as stored. The creating and XML constructors and SetObjectID upper-case
    ' it. Use AddReplace to overwrite an entry with the same ID.
    AddItem(rzExtDataSrc, rzExtDataSrc.ObjectID)
  End Sub

  Public Sub AddReplace(ByVal rzExtDataSrc As ExternalDataSource)
    AddReplaceItem(rzExtDataSrc, rzExtDataSrc.ObjectID)
  End Sub

  Default Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As ExternalDataSource
    Get
      Return CType(MyBase.Item(rintIndex), ExternalDataSource)
    End Get
  End Property

  Default Overloads ReadOnly Property Item(ByVal rstrObjID As String) As ExternalDataSource
    Get
      ' The ID given is passed on unchanged; it is not upper-cased here.
      Return CType(MyBase.Item(rstrObjID), ExternalDataSource)
    End Get
  End Property

End Class
