Imports System.Runtime.Serialization
Imports ZalvaRen.ZalvaRenUtilities.SecurityServices

''' <summary>
''' A session token holds the session ID and a timestamp encrypted with the session key. It is
''' valid when decrypting that value with the key reproduces the timestamp text.
''' </summary>
<Serializable()> Public Class SecurityToken
    Implements ISerializable, ICimeraSerializable

    Private mstrSessionID As String
    Private mzTimeStamp As CimeraDateTime
    Private mstrEncryptedTimeStamp As String

    Public Sub New(ByVal rstrSessionID As String, ByVal rstrSessionKey As String)
        mstrSessionID = rstrSessionID
        mzTimeStamp = New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.eLocal)
        ' With the key "SSPI" no encrypted stamp is stored. The empty value is what
        ' IsSystemAuthenticated tests for.
        If rstrSessionKey = "SSPI" Then
            mstrEncryptedTimeStamp = ""
        Else
            mstrEncryptedTimeStamp = Encrypt(mzTimeStamp.ToString, rstrSessionKey)
        End If
    End Sub

    ' THIS IS FOR SERIALIZING A CLASS DERIVED FROM ISerializable (THIS IS PART 1 OF 2)
    ' NEXT STEP IS TO ADD CONSTRUCTOR TO CLASS WHICH ACTS AS DE-SERIALIZER (THIS IS PART 2 OF 2)
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("BASE", SerializeObject.ToString, GetType(String))
    End Sub
    Public Sub New(ByVal rzSO As SerializedObject)
        ' Field order is 0 session ID, 1 timestamp text, 2 encrypted timestamp. It must match
        ' the value order in SerializeObject.
        mstrSessionID = rzSO.GetString(0)
        mzTimeStamp = New CimeraDateTime(rzSO.GetString(1))
        mstrEncryptedTimeStamp = rzSO.GetString(2)
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(MyClass.GetType.Name, Nothing, mstrSessionID, mzTimeStamp.ToString, mstrEncryptedTimeStamp)
    End Function

    Public ReadOnly Property SessionID() As String
        Get
            Return mstrSessionID
        End Get
    End Property
    Public ReadOnly Property TimeStamp() As CimeraDateTime
        Get
            Return mzTimeStamp
        End Get
    End Property
    Public ReadOnly Property IsSystemAuthenticated() As Boolean
        Get
            Return mstrEncryptedTimeStamp = ""
        End Get
    End Property
    Public Function IsValid(ByVal rstrSessionKey As String) As Boolean
        ' An empty encrypted stamp passes without decrypting only when the session key is "SSPI". Otherwise the check compares
        ' text, so a deserialized token only validates if the timestamp text survives
        ' CimeraDateTime parsing and ToString unchanged.
        If (Me.IsSystemAuthenticated AndAlso rstrSessionKey = "SSPI") OrElse (Not Me.IsSystemAuthenticated AndAlso Decrypt(mstrEncryptedTimeStamp, rstrSessionKey) = mzTimeStamp.ToString) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
