' SimpleObjectSpec pairs an upper-cased object ID with a spec string, round-trips both through a
' positional SerializedObject, and returns the spec from ToString. SimpleObjectSpecs keys these by
' ID. Its add variants skip Nothing and offer a plain add, an add only when the ID is absent, and
' an add-or-update done by removing and then adding.
Imports System.Runtime.Serialization

<Serializable()>
Public Class SimpleObjectSpec
    Implements ICimeraSerializable

    Private mstrObjId As String
    Private mstrObjSpec As String

    Public Sub New(rstrObjId As String, rstrObjSpec As String)
        ' The ID is upper-cased so collection keys built through this constructor do not differ by
        ' case; a Nothing ID throws.
        mstrObjId = rstrObjId.ToUpper
        mstrObjSpec = rstrObjSpec
    End Sub

    ''' <summary>
    ''' .NET deserialization reads a single string stored under "BASE", builds a SerializedObject
    ''' from it and then reuses the positional constructor.
    ''' </summary>
    Public Sub New(info As System.Runtime.Serialization.SerializationInfo,
                   context As System.Runtime.Serialization.StreamingContext)

        'This support .NET deserialization, which isn't the recommended 
        'class-rehydration approach for Cimera.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    ''' <summary>
    ''' Positions 0 and 1 match SerializeObject; the ID is taken as stored, with no upper-casing
    ''' here.
    ''' </summary>
    Public Sub New(rzSO As SerializedObject)
        mstrObjId = rzSO.GetString(0)
        mstrObjSpec = rzSO.GetString(1)
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrObjId, mstrObjSpec)
    End Function

    Public ReadOnly Property ObjectID As String
        Get
            Return mstrObjId
        End Get
    End Property

    Public ReadOnly Property ObjectSpec As String
        Get
            Return mstrObjSpec
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return ObjectSpec
    End Function
End Class

<Serializable()>
Public Class SimpleObjectSpecs
    Inherits SerializableKeyedCollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(rzObjectSpecs As SimpleObjectSpecs)
        MyBase.New(rzObjectSpecs)
    End Sub

    Public Sub New(info As System.Runtime.Serialization.SerializationInfo,
                   context As System.Runtime.Serialization.StreamingContext)

        'This support .NET serialization, which isn't the recommended 
        'approach for Cloud persistence.
        MyBase.New(info, context)
    End Sub

    Public Sub New(rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        Add(New SimpleObjectSpec(rzSO))
    End Sub

    ''' <summary>
    ''' Passes each member through the single-item Add, so Nothing members are skipped.
    ''' </summary>
    Public Sub Add(rzObjectSpecs As SimpleObjectSpecs)
        If Not rzObjectSpecs Is Nothing Then
            For Each zzObjectSpec As SimpleObjectSpec In rzObjectSpecs
                Me.Add(zzObjectSpec)
            Next
        End If
    End Sub

    Public Sub Add(rzObjectSpec As SimpleObjectSpec)
        If rzObjectSpec IsNot Nothing Then AddItem(rzObjectSpec, rzObjectSpec.ObjectID)
    End Sub

    Public Sub AddIfNotPresent(rzObjectSpecs As SimpleObjectSpecs)
        If Not rzObjectSpecs Is Nothing Then
            For Each zzObjectSpec As SimpleObjectSpec In rzObjectSpecs
                AddIfNotPresent(zzObjectSpec)
            Next
        End If
    End Sub

    Public Sub AddIfNotPresent(rzObjectSpec As SimpleObjectSpec)
        ' The Exists check runs first, so an entry already present under the same ID is kept and
        ' the new one is dropped.
        If Not rzObjectSpec Is Nothing AndAlso Not Exists(rzObjectSpec.ObjectID) Then AddItem(rzObjectSpec, rzObjectSpec.ObjectID)
    End Sub

    ''' <summary>
    ''' Removing first lets the new spec replace an existing one under the same ID.
    ''' </summary>
    Public Sub AddOrUpdate(rzObjectSpec As SimpleObjectSpec)
        Dim zstrObjectId As String

        If Not rzObjectSpec Is Nothing Then
            zstrObjectId = rzObjectSpec.ObjectID
            If Exists(zstrObjectId) Then Remove(zstrObjectId)
            AddItem(rzObjectSpec, zstrObjectId)
        End If
    End Sub

    ''' <summary>
    ''' Keys are the upper-cased IDs produced by the SimpleObjectSpec constructor.
    ''' </summary>
    Default Public ReadOnly Property GetObjectSpec(rstrObjID As String) As SimpleObjectSpec
        Get
            Return DirectCast(Item(rstrObjID), SimpleObjectSpec)
        End Get
    End Property

    Default Public ReadOnly Property GetObjectSpec(rintIndex As Integer) As SimpleObjectSpec
        Get
            Return DirectCast(Item(rintIndex), SimpleObjectSpec)
        End Get
    End Property
End Class
