''' <summary>
''' Holds the integrity error messages recorded against one object, identified by its ObjectSpec,
''' together with a collection of such records keyed by that object's id. ItemIntegrityErrors pairs
''' an ObjectSpec with a Strings list of messages and round-trips both through SerializedObject in a
''' fixed order. ItemIntegrityErrorsCollection groups the records by ObjectId. Its AddIntegrityError
''' either appends a message to the record already held for that object or creates a new record, and
''' ignores a message the object already has.
''' </summary>
Public Class ItemIntegrityErrors
    Implements ICimeraSerializable

    Private mzObjSpec As ObjectSpec
    Private mzErrors As Strings

#Region "Constructors"
    Public Sub New(rzObjSpec As ObjectSpec)
        If rzObjSpec Is Nothing Then Throw New System.ArgumentNullException("rzOBjSpec")
        mzObjSpec = rzObjSpec
        mzErrors = New Strings
    End Sub

    Public Sub New(rzObjSpec As ObjectSpec, rstrError As String)
        Me.New(rzObjSpec)
        mzErrors.Add(rstrError)
    End Sub

    Public Sub New(rzObjSpec As ObjectSpec, rzErrors As Strings)
        Me.New(rzObjSpec)
        mzErrors.Add(rzErrors)
    End Sub

#End Region

#Region "Serialization"
    ''' <summary>
    ''' Reads index 0 as the spec and index 1 as the message list, the same order SerializeObject
    ''' writes them, so changing one side requires changing the other.
    ''' </summary>
    Public Sub New(rzSO As SerializedObject)
        mzObjSpec = New ObjectSpec(rzSO.GetSO(0))
        mzErrors = New Strings(rzSO.GetSO(1))
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(Me.GetType.Name, Nothing, mzObjSpec, mzErrors)
    End Function

#End Region

#Region "Properties"
    Public ReadOnly Property ObjectId() As String
        Get
            Return mzObjSpec.ObjectID
        End Get
    End Property

    Public ReadOnly Property ObjectSpec() As ObjectSpec
        Get
            Return mzObjSpec
        End Get
    End Property

    Public ReadOnly Property Errors() As Strings
        Get
            Return mzErrors
        End Get
    End Property
#End Region

End Class


''' <summary>
''' A collection of ItemIntegrityErrors objects, keyed using ObjectId.
''' </summary>
<Serializable()>
Public Class ItemIntegrityErrorsCollection
    Inherits SerializableKeyedCollectionBase

    Public Sub New()
        MyBase.new()
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New(rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    ''' <summary>
    ''' Rebuilds each serialized member as an ItemIntegrityErrors and stores it under its ObjectId
    ''' through Add.
    ''' </summary>
    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        Me.Add(New ItemIntegrityErrors(rzSO))
    End Sub

    ''' <summary>
    ''' The key is always the ObjectId of the record's spec, which is the key that the string
    ''' indexer and AddIntegrityError look up.
    ''' </summary>
    Public Overloads Sub Add(ByVal rzItemIntegrityErrors As ItemIntegrityErrors)
        MyBase.AddItem(rzItemIntegrityErrors, rzItemIntegrityErrors.ObjectId)
    End Sub

    Public Overloads Sub AddReplace(ByVal rzItemIntegrityErrors As ItemIntegrityErrors)
        MyBase.AddReplaceItem(rzItemIntegrityErrors, rzItemIntegrityErrors.ObjectId)
    End Sub

    ''' <summary>
    ''' Messages are de-duplicated per object by a linear scan of that object's list. For example,
    ''' if the list already holds "Missing owner", adding "Missing owner" again returns without
    ''' change, while any other text is appended to the same record. An object with no record yet
    ''' gets a new ItemIntegrityErrors holding only this message.
    ''' </summary>
    Public Sub AddIntegrityError(ByVal rzObjSpec As ObjectSpec, ByVal rstrError As String)

        If Me.Exists(rzObjSpec.ObjectID) Then
            Dim lzExisting As ItemIntegrityErrors = Me(rzObjSpec.ObjectID)

            For Each lstrError As String In lzExisting.Errors
                If lstrError = rstrError Then Return
            Next

            Me(rzObjSpec.ObjectID).Errors.Add(rstrError)
        Else
            Me.Add(New ItemIntegrityErrors(rzObjSpec, rstrError))
        End If
    End Sub

    Default Overloads ReadOnly Property Item(ByVal rintIndex As Int32) As ItemIntegrityErrors
        Get
            Return MyBase.Item(rintIndex)
        End Get
    End Property

    Default Overloads ReadOnly Property Item(ByVal rstrObjID As String) As ItemIntegrityErrors
        Get
            Return MyBase.Item(rstrObjID)
        End Get
    End Property

End Class
