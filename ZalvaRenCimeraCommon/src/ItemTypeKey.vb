''' <summary>
''' Identifies an item type together with a flag saying whether the key refers to versions of that
''' type, with a text form in which the flag is written as a ":V" suffix. The string constructor
''' uppercases its input and strips the suffix, and ToString adds it back, so parsing and then
''' printing gives back the uppercased text. Every constructor goes through the ItemTypeId setter,
''' which throws ArgumentException unless the id resolves to CimeraObjectType.ItemType. Equality and
''' the hash both combine the id and the flag, so the same type with and without ":V" gives two
''' distinct keys.
''' </summary>
Public Class ItemTypeKey
    Implements IEquatable(Of ItemTypeKey)

    Private mItemTypeId As String

    Public Property ItemTypeId() As String
        Get
            Return mItemTypeId
        End Get
        Set(value As String)
            If value.GetCimeraObjectTypeFromObjectId <> CimeraObjectType.ItemType Then
                Throw New ArgumentException("Invalid Item Type id: " + value, "value")
            End If
            mItemTypeId = value
        End Set
    End Property
    Public IsVersion As Boolean = False
    Public Const VERSION_SUFFIX As String = ":V"


    Public Sub New(rKey As String)
        rKey = rKey.ToUpper()

        If rKey.EndsWith(VERSION_SUFFIX) Then
            Me.ItemTypeId = rKey.Substring(0, rKey.Length - VERSION_SUFFIX.Length)
            Me.IsVersion = True
        Else
            Me.ItemTypeId = rKey
        End If
    End Sub


    Public Sub New(rItemTypeId As String, rIsVersion As Boolean)
        Me.ItemTypeId = rItemTypeId
        Me.IsVersion = rIsVersion
    End Sub


    ''' <summary>
    ''' NonVersionableCI and VersionableCIStem give a non-version key, CIVersion gives a version
    ''' key, and any other object type throws.
    ''' </summary>
    Public Sub New(rItemTypeId As String, rObjType As CIObject.CIObjectType)
        Me.ItemTypeId = rItemTypeId

        IsVersion = False
        Select Case rObjType
            Case CIObject.CIObjectType.NonVersionableCI, CIObject.CIObjectType.VersionableCIStem
                Me.IsVersion = False
            Case CIObject.CIObjectType.CIVersion
                Me.IsVersion = True
            Case Else
                Throw New ArgumentOutOfRangeException("rObjType is invalid: " & rObjType.ToString)
        End Select
    End Sub

    Overrides Function ToString() As String
        If Me.IsVersion Then
            Return Me.ItemTypeId & VERSION_SUFFIX
        Else
            Return Me.ItemTypeId
        End If
    End Function

    Overloads Overrides Function Equals(obj As Object) As Boolean

        If Not TypeOf obj Is ItemTypeKey Then
            Return False
        End If

        Return Equals(DirectCast(obj, ItemTypeKey))
    End Function

    Overloads Function Equals(other As ItemTypeKey) As Boolean Implements IEquatable(Of ItemTypeKey).Equals

        If other Is Nothing Then
            Return False
        End If

        Return Me.ItemTypeId = other.ItemTypeId AndAlso Me.IsVersion = other.IsVersion
    End Function

    Overrides Function GetHashCode() As Integer
        Return If(Me.ItemTypeId, "").GetHashCode() Xor Me.IsVersion.GetHashCode()
    End Function

End Class
