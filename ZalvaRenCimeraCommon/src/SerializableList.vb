''' <summary>
''' Base for ordered lists of serialisable members; derived classes decide how each stored child
''' becomes a member.
''' </summary>
Public MustInherit Class SerializableList(Of T As ICimeraSerializable)
    Implements ICimeraSerializable, IEnumerable(Of T)

    Private mzList As List(Of T)

    'This function creates the derived object from serialized object data. Any particular
    'behaviors used by tjhe particular class being created should be done here.
    Protected MustOverride Sub NewMember(rzSO As SerializedObject)

    'Create a empty list
    Protected Sub New()
        mzList = New List(Of T)
    End Sub

    'Create a list with only one item
    Public Sub New(rzItem As T)
        Me.New()
        Me.Add(rzItem)
    End Sub

    'Add an item to the list
    Public Sub Add(rzItem As T)
        mzList.Add(rzItem)
    End Sub

    'Default property to get to individual elements of list by integer index.
    Default Public ReadOnly Property Item(rintIndex As Integer) As T
        Get
            Return mzList.Item(rintIndex)
        End Get
    End Property

    'Create an object to be used on the cache service from serialized data
    Public Sub New(rzSO As SerializedObject)
        Me.New()

        Dim zintIndex As Integer

        ' A stored object with no children gives an empty list, not an error.
        If rzSO.Count = 0 Then
            Exit Sub
        End If

        'Cache Load Optimization 2012 09 10
        For zintIndex = 0 To rzSO.Count - 1
            NewMember(rzSO.GetSO(zintIndex))
        Next
    End Sub

    'Serialize the object so it can be passed over a wire or preserved to disk.
    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        ' Records the runtime class name, not SerializableList, together with every member in
        ' list order.
        Dim zzSO As SerializedObject
        Dim zzCimeraSerializable As ICimeraSerializable

        zzSO = New SerializedObject(Me.GetType.Name, Nothing)

        For Each zzCimeraSerializable In Me.mzList
            zzSO.Add(zzCimeraSerializable)
        Next

        Return zzSO
    End Function

    ''' <summary>
    ''' Enumerates the underlying List, so adding during a For Each throws
    ''' InvalidOperationException.
    ''' </summary>
    Public Function GetEnumeratorOfT() As System.Collections.Generic.IEnumerator(Of T)
        Return CType(Me.mzList.GetEnumerator(), IEnumerator(Of T))
    End Function

    Private Function GetEnumeratorGeneric() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
        Return Me.GetEnumeratorOfT()
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return CType(Me.mzList.GetEnumerator(), IEnumerator)
    End Function
End Class
