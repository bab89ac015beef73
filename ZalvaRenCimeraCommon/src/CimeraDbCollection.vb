' Holds CimeraDb entries keyed by their DBID on top of SerializableKeyedCollectionBase. NewMember
' turns each serialized member back into a CimeraDb and adds it. The collection can also produce a
' copy of itself with the update credentials cleared on every member's main and reporting
' databases.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

<Serializable()> _
Public Class CimeraDbCollection
    Inherits SerializableKeyedCollectionBase

    ''' <summary>
    ''' Set only by the path constructor. The serialization constructors leave it Nothing, so copies
    ''' made by GetCopyWithUpdateCredentialsRemoved carry no path.
    ''' </summary>
    Private mstrConfigFilePath As String

    Public Sub New()
        MyBase.New()

    End Sub
    ''' <summary>
    ''' An empty collection that remembers the configuration file its members are read from.
    ''' </summary>
    Public Sub New(ByVal rstrConfigFilePath As String)
        MyBase.New()
        mstrConfigFilePath = rstrConfigFilePath
    End Sub

#Region " Required ISerializable Region "
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
    ''' <summary>
    ''' Rebuilds one member from its serialized form and adds it through Add, keyed by DBID.
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        Me.Add(New CimeraDb(rzSO))
    End Sub
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub
#End Region

    Public Overloads Sub Add(ByVal rzCimeraDb As CimeraDb)
        Me.AddItem(rzCimeraDb, rzCimeraDb.DBID)
    End Sub
    Public Overloads Sub AddReplace(ByVal rzCimeraDb As CimeraDb)
        Me.AddReplaceItem(rzCimeraDb, rzCimeraDb.DBID)
    End Sub
    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As CimeraDb
        Get
            Return CType(MyBase.Item(rintIndex), CimeraDb)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal rstrDBID As String) As CimeraDb
        Get
            Return CType(MyBase.Item(rstrDBID), CimeraDb)
        End Get
    End Property
    Public ReadOnly Property ConfigFilePath() As String
        Get
            Return mstrConfigFilePath
        End Get
    End Property


    ''' <summary>
    ''' Builds the copy by serializing this collection and reading it back. It then clears the
    ''' update credentials on whichever of MainDb and ReportingDb each copied member has.
    ''' </summary>
    Public Function GetCopyWithUpdateCredentialsRemoved() As CimeraDbCollection
        Dim rzCopy As New CimeraDbCollection(Me.SerializeObject)

        For Each rzDb As CimeraDb In rzCopy
            If Not rzDb.MainDb Is Nothing Then
                rzDb.MainDb.ClearUpdateCredentials()
            End If
            If Not rzDb.ReportingDb Is Nothing Then
                rzDb.ReportingDb.ClearUpdateCredentials()
            End If
        Next

        Return rzCopy
    End Function

End Class


''' <summary>
''' Exception that carries only a message string.
''' </summary>
Public Class CimeraDbAttributeException
    Inherits Exception
    Public Sub New(ByVal rstrError As String)
        MyBase.New(rstrError)
    End Sub
End Class
