' Carries the fields of a mail message as plain strings, a flag and a priority so it can pass
' between client and server through serialization. GetObjectData stores the whole object as one
' string under "BASE", built by SerializeObject. The deserialization constructor rebuilds a
' SerializedObject from that string and hands it to the positional constructor. The read order
' there must match the argument order in SerializeObject.
Imports System.Runtime.Serialization

''' <summary>
''' Serializable version of a MailMessage (to tunnel between client and server)
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class CimeraMailMessage
  Implements ISerializable
  Implements ICimeraSerializable

  ''' <summary>
  ''' The numeric values are what travel in the serialized form, so renumbering them changes how
  ''' existing serialized messages are read back.
  ''' </summary>
  Public Enum MailPriority
    Normal = 0
    Low = 1
    High = 2
  End Enum

  Public Property Bcc() As String = ""
  Public Property Body() As String = ""
  Public Property IsBodyHTML() As Boolean = True
  Public Property From() As String = ""
  Public Property Priority() As MailPriority = MailPriority.Normal
  Public Property [To]() As String = "" 'Warning To is a reserved keyword
  Public Property Subject() As String = ""
  Public Property Cc() As String = ""

  Public Sub New()
    IsBodyHTML = True
    Priority = MailPriority.Normal
  End Sub

  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    Me.New(New SerializedObject(info.GetString("BASE")))
  End Sub

  Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
    info.AddValue("BASE", SerializeObject.ToString, GetType(String))
  End Sub

  ''' <summary>
  ''' Positions 0 to 7 follow the field order passed to SerializedObject in SerializeObject: Bcc,
  ''' Body, IsBodyHTML, From, Priority, To, Subject, Cc.
  ''' </summary>
  Public Sub New(ByVal rzSO As SerializedObject)
    _Bcc = rzSO.GetString(0)
    _Body = rzSO.GetString(1)
    _IsBodyHTML = rzSO.GetBool(2)
    _From = rzSO.GetString(3)
    _Priority = CType(rzSO.GetString(4), CimeraMailMessage.MailPriority)
    _To = rzSO.GetString(5)
    _Subject = rzSO.GetString(6)
    _Cc = rzSO.GetString(7)
  End Sub

  Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
    ' The first two arguments are the class name and Nothing; the fields after them become
    ' positions 0 to 7. Adding a field means appending it here and reading it at the same position
    ' in the constructor.
    Return New SerializedObject(Me.GetType.Name, Nothing, Bcc, Body, IsBodyHTML, From, Priority, [To], Subject, Cc)
  End Function

End Class
