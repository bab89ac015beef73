''' <summary>Collection of LifeCycles</summary>
<Serializable()> Public Class LifeCycleCollection
    Inherits SerializableKeyedCollectionBase

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
#End Region
    ''' <summary>
    ''' Called while the collection is rebuilt from serialized data; each member goes through
    ''' LifeCycle's SerializedObject constructor.
    ''' </summary>
    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        Me.Add(New LifeCycle(rzSO))
    End Sub

#Region "Add"
    Public Overloads Sub Add(rzLifeCycle As LifeCycle)
        ' Members are keyed by ObjectID.
        Call MyBase.AddItem(rzLifeCycle, rzLifeCycle.ObjectID)
    End Sub
    Public Overloads Sub AddReplace(rzLifeCycle As LifeCycle)
        Call MyBase.AddReplaceItem(rzLifeCycle, rzLifeCycle.ObjectID)
    End Sub
#End Region

#Region "Retrieve"
    Default Public ReadOnly Property Item(rintIndex As Integer) As LifeCycle
        Get
            Return CType(MyBase.Item(rintIndex), LifeCycle)
        End Get
    End Property
    Default Public ReadOnly Property Item(rstrObjID As String) As LifeCycle
        Get
            Return CType(MyBase.Item(rstrObjID), LifeCycle)
        End Get
    End Property
#End Region

#Region "Searching"
    ''' <summary>
    ''' Every ID must be present in this collection, and the result follows the order of the given
    ''' list.
    ''' </summary>
    Public Function GetLifeCyclesFromLifeCycleIDs(rstrLifecycleIDs As KeyList) As LifeCycleCollection
        Dim rzLCs As New LifeCycleCollection
        For Each strLC As String In rstrLifecycleIDs
            rzLCs.Add(Me.Item(strLC))
        Next
        Return rzLCs
    End Function
    ''' <summary>
    ''' Finds a lifecycle whether the status is its initial status or appears in its transitions, by
    ''' exact ID match.
    ''' </summary>
    Public Function GetAllLifeCyclesUsingStatus(rstrStatusID As String) As LifeCycleCollection
        Dim rzLCs As New LifeCycleCollection
        For Each rzLC As LifeCycle In Me
            If (rzLC.GetAllStatusIDs.Contains(rstrStatusID)) Then
                rzLCs.Add(rzLC)
            End If
        Next
        Return rzLCs
    End Function
    Public Function GetLifeCycleNames() As Strings
        Dim retStrings As New Strings
        For Each rzLC As LifeCycle In Me
            retStrings.Add(rzLC.Name)
        Next
        Return retStrings
    End Function

    Public Function FindByName(rstrLifeCycleName As String) As LifeCycle
        For Each rzLC As LifeCycle In Me
            ' Only the search text is trimmed; both sides are upper-cased, and the first match
            ' wins, with Nothing when none match.
            If (rzLC.Name.ToUpper = rstrLifeCycleName.Trim.ToUpper) Then Return rzLC
        Next
        Return Nothing
    End Function
#End Region

End Class
