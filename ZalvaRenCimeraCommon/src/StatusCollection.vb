' Holds Status objects keyed by ObjectID, rebuilds members from serialized data through NewMember,
' and turns lists of status IDs, such as those from LifeCycle.GetAllStatusIDs, into names,
' sub-collections or filtered collections. GetStatusNames, GetStatusesFromStatusIDs and
' GetChangeAgentStatusesFromStatusIDs index by ID without checking existence, so callers can first
' use GetValidStatusIDsFromStatusIDs to split the IDs into known and unknown ones. The searches
' accept either an ID or a display name.
Imports System.Runtime.Serialization

''' <summary>A Collection of Statuses</summary>
<Serializable()> Public Class StatusCollection
    Inherits SerializableKeyedCollectionBase

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
#End Region

    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        ' Each serialized member is rebuilt through Status's SerializedObject constructor and
        ' keyed by its ObjectID.
        Me.Add(New Status(rzSO))
    End Sub
#Region "Add"
    Public Overloads Sub Add(rzStatus As Status)
        Call MyBase.AddItem(rzStatus, rzStatus.ObjectID)
    End Sub
    Public Overloads Sub AddReplace(rzStatus As Status)
        Call MyBase.AddReplaceItem(rzStatus, rzStatus.ObjectID)
    End Sub
#End Region

#Region "Retrieve"
    Default Public ReadOnly Property Item(rintIndex As Integer) As Status
        Get
            Return CType(MyBase.Item(rintIndex), Status)
        End Get
    End Property
    Default Public ReadOnly Property Item(rstrObjID As String) As Status
        Get
            Return CType(MyBase.Item(rstrObjID), Status)
        End Get
    End Property
#End Region

#Region "StatusIDs"
    Public ReadOnly Property StatusIDs As KeyList
        Get
            Return (Me.KeyList)
        End Get
    End Property
    ''' <summary>
    ''' Names come back in the order of the given IDs, and each ID must exist here.
    ''' </summary>
    Public Function GetStatusNames(rzStatusIDs As KeyList) As Strings
        Dim retStrings As New Strings
        For Each strStatusID As String In rzStatusIDs
            retStrings.Add(Me.Item(strStatusID).Name)
        Next
        Return retStrings
    End Function
    ''' <summary>
    ''' Each ID must exist here; the new collection holds the same Status objects, keyed by their
    ''' IDs.
    ''' </summary>
    Public Function GetStatusesFromStatusIDs(rzStatusIDs As KeyList) As StatusCollection
        Dim retCollection As New StatusCollection
        For Each strStatusID As String In rzStatusIDs
            retCollection.Add(Me.Item(strStatusID))
        Next
        Return retCollection
    End Function
    ''' <summary>
    ''' Filters this collection itself, so LifeCycle narrows to its own statuses before calling it.
    ''' </summary>
    Public Function GetAllStatuses_FinalState(rblnIsFinal As Boolean) As StatusCollection
        'returns all of the statuses in the collection where IsFinal = rblnIsFinal
        Dim rzRtnSC As New StatusCollection
        For Each rzStatus As Status In Me
            If rzStatus.IsFinal = rblnIsFinal Then
                rzRtnSC.Add(rzStatus)
            End If
        Next
        Return (rzRtnSC)
    End Function
    Public Function GetChangeAgentStatusesFromStatusIDs(rzStatusIDs As KeyList) As StatusCollection
        Dim rzChangeAgentCollection As New StatusCollection
        ' Builds an intermediate collection from the IDs, then keeps only statuses with IsChange
        ' set.
        For Each rzStatus As Status In GetStatusesFromStatusIDs(rzStatusIDs)
            If rzStatus.IsChange Then rzChangeAgentCollection.Add(rzStatus)
        Next
        Return rzChangeAgentCollection
    End Function

    ''' <summary>
    ''' Partitions rather than throws on unknown IDs, e.g. S1 and SX with only S1 present give a
    ''' valid list of S1 and an invalid list of SX.
    ''' </summary>
    Public Function GetValidStatusIDsFromStatusIDs(rzStatusIDs As KeyList) As ValidAndInvalidStatusLists
        Dim rzStatusLists As New ValidAndInvalidStatusLists
        For Each strStatusID As String In rzStatusIDs
            If Me.Exists(strStatusID) Then
                rzStatusLists.ValidStatusList.Add(strStatusID)
            Else
                rzStatusLists.InvalidStatusList.Add(strStatusID)
            End If
        Next
        Return rzStatusLists
    End Function

    ''' <summary>
    ''' Both lists are created by the constructor, so IsAllValid can count without a null check.
    ''' </summary>
    Public Class ValidAndInvalidStatusLists
        Public Sub New()
            Me.ValidStatusList = New KeyList
            Me.InvalidStatusList = New KeyList
        End Sub
        Public ValidStatusList As KeyList
        Public InvalidStatusList As KeyList

        Public Function IsAllValid() As Boolean
            Return (InvalidStatusList.Count = 0)
        End Function
    End Class
#End Region

#Region "Searching"
    ''' <summary>
    ''' Trims the input, tries it as an exact key first, and only then falls back to a name search,
    ''' returning Nothing when neither matches.
    ''' </summary>
    Public Function FindByNameOrId(rNameOrId As String) As Status
        rNameOrId = rNameOrId.Trim
        If Me.Exists(rNameOrId) Then Return Me.Item(rNameOrId)
        Return Me.FindByName(rNameOrId)
    End Function

    Public Function FindByName(rName As String) As Status
        rName = rName.Trim
        For Each rzStatus As Status In Me
            ' Ordinal, case-insensitive comparison; the first status with that name is returned.
            If rzStatus.Name.Equals(rName, StringComparison.OrdinalIgnoreCase) Then Return rzStatus
        Next
        Return Nothing
    End Function
#End Region
End Class
