' Wraps one CILink together with a pending-change flag, so a caller can tell whether the link must
' be inserted, deleted or updated on the next save. Added and Deleted are set explicitly through
' the Friend Mark methods, while Updated is never stored and is worked out on each read from the
' link's own IsChanged. Both serialization routes share one positional layout: SerializeObject
' writes the link at index 0 and the state at index 1, and the ISerializable pair wraps that as a
' single "BASE" string.
Imports System.Runtime.Serialization
Imports System.Text

''' <summary>
''' Stores a change-state as well as the CI Link.
''' </summary>
<Serializable()>
Public Class CILinkData
    Implements ISerializable, ICimeraSerializable

#Region " Structures & Enumerations "
    ''' <summary>
    ''' The distinct values are NoChange 0, Added 1, Updated 2, Deleted 3 and Reverse 4; every other
    ''' name is an alias. ChangeType can never return Reverse.
    ''' </summary>
    Public Enum LinkChange
        NoChange = 0
        Added
        Updated
        Deleted
        Unchanged = NoChange
        Add = Added
        LinkCreated = Added
        LinkUpdate = Updated
        Delete = Deleted
        LinkDelete = Deleted
        Reverse = 4
    End Enum
#End Region

#Region " Members "
    Private mzCILink As CILink
    Private meState As LinkChange
#End Region

#Region " Constructors "
    Public Sub New(ByVal rzCILink As CILink)
        mzCILink = rzCILink
        meState = LinkChange.NoChange
    End Sub

    Friend Sub MarkAsAdded()
        meState = LinkChange.Added
    End Sub

    Friend Sub MarkAsDeleted()
        meState = LinkChange.Deleted
    End Sub
    ''' <summary>
    ''' Resets to NoChange whatever the previous state was, so calling it on an Added entry also
    ''' clears Added.
    ''' </summary>
    Friend Sub MarkAsUnDeleted()
        meState = LinkChange.NoChange
    End Sub

#End Region

#Region " Serialization "
    Public Sub New(ByVal rzSO As SerializedObject)
        mzCILink = New CILink(rzSO.GetSO(0))
        ' The state comes back as its integer text, so it goes through CInt before the cast; the
        ' indexes must match the argument order in SerializeObject.
        meState = CType(CInt(rzSO.GetString(1)), LinkChange)
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(Me.GetType.Name, Nothing,
                                    mzCILink, meState)
    End Function

    ''' <summary>
    ''' Support LinkInfo classes serialization. To a stream.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overridable Shadows Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("BASE", Me.SerializeObject.ToString, GetType(String))
    End Sub
#End Region

#Region " Properties "
    '----------------------------------
    Public ReadOnly Property ObjectID() As String
        Get
            Return mzCILink.ObjectID
        End Get
    End Property
    '----------------------------------
    Public ReadOnly Property CILink() As CILink
        Get
            Return mzCILink
        End Get
    End Property
    Public Sub ReplaceCILink(ByVal rzCILink As CILink)
        mzCILink = rzCILink
    End Sub
    '----------------------------------
    Public ReadOnly Property ChangeType() As LinkChange
        Get
            ' An explicit Added or Deleted wins over field edits, so a deleted link whose fields
            ' changed still reports Deleted. Only a NoChange entry can turn into Updated, and only
            ' while mzCILink.IsChanged is True.
            Select Case meState
                Case LinkChange.Added,
                     LinkChange.Deleted
                    Return meState
                Case Else
                    If mzCILink.IsChanged Then
                        Return LinkChange.Updated
                    End If
            End Select
            Return LinkChange.NoChange
        End Get
    End Property
    '----------------------------------
#End Region
End Class
