' Provides the abstract base for serializable objects that carry a string object ID. Subclasses
' supply ObjectID and a SerializedObject form, and the type category is worked out from the ID
' each time it is asked for. For runtime serialization, GetObjectData stores the subclass's
' SerializedObject as one string under the name "BASE". GetCimeraObject runs the other way,
' picking the concrete subclass to build from the serialized form's class name. Two shared checks
' examine raw ID strings, one for overall shape and one for the system marker character.
Imports System.Runtime.Serialization

<Serializable()> Public MustInherit Class CimeraObject
  Implements System.Runtime.Serialization.ISerializable
  Implements ICimeraSerializable

#Region "ENUMERATIONS"
#End Region
#Region "ENUMERATION FUNCTIONS"
#End Region
#Region "CONSTANTS"
  ''' <summary>
  ''' These are the characters allowed after the colon of an ID. That part is uppercased before
  ''' checking, so lowercase letters also pass, while a space or a period does not.
  ''' </summary>
  Public Const CIMERA_OBJECT_ID_VALID_CHARS As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789$@_#-"
  ''' <summary>
  ''' The limit covers the whole ID, including the prefix and the colon.
  ''' </summary>
  Public Const MAX_OBJECT_ID_LENGTH As Integer = 50
#End Region
#Region "VARIABLES"
#End Region

#Region "PROPERTIES"
  Public MustOverride ReadOnly Property ObjectID As String
  Public MustOverride Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject

#End Region

#Region "NON-SHARED FUNCTIONS"
  Public ReadOnly Property CimeraObjectType As CimeraObjectType
    Get
      ' This is computed from ObjectID on every read and nothing is cached, so it always follows
      ' the current ID.
      Return ObjectID.GetCimeraObjectTypeFromObjectId
    End Get
  End Property


#End Region

#Region "CONSTRUCTORS & DESTRUCTORS"
  Protected Sub New()
    ' Do nothing.
    ' Empty default.
  End Sub

  Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
  End Sub
#End Region

#Region "SERIALIZATION"
  Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
    ' The subclass's serialized form is flattened to a single string stored under "BASE", and any
    ' code reading this data back must use the same name.
    info.AddValue("BASE", SerializeObject.ToString, GetType(String))
  End Sub

  Public Shared Function GetCimeraObject(ByVal rzSerializedObject As SerializedObject) As CimeraObject
    ' The match is on the unqualified Type.Name, so the class name inside the SerializedObject
    ' must equal that type name exactly. A subclass can only be created here once it has its own
    ' Case.
    Select Case rzSerializedObject.ClassName
      Case GetType(NonVersionableCI).Name
        Return New NonVersionableCI(rzSerializedObject)
      Case GetType(CIStem).Name
        Return New CIStem(rzSerializedObject)
      Case GetType(CIVersion).Name
        Return New CIVersion(rzSerializedObject)
      Case GetType(CILink).Name
        Return New CILink(rzSerializedObject)
      Case GetType(Bucket).Name
        Return New Bucket(rzSerializedObject)
      Case GetType(ItemType).Name
        Return New ItemType(rzSerializedObject)
      Case GetType(Link).Name
        Return New Link(rzSerializedObject)
      Case GetType(ValidLink).Name
        Return New ValidLink(rzSerializedObject)
      Case GetType(LifeCycle).Name
        Return New LifeCycle(rzSerializedObject)
      Case GetType(Status).Name
        Return New Status(rzSerializedObject)
      Case GetType(Group).Name
        Return New Group(rzSerializedObject)
      Case GetType(User).Name
        Return New User(rzSerializedObject)
      Case GetType(Role).Name
        Return New Role(rzSerializedObject)
      Case Else
        ' Any other class name ends in an ArgumentException that names the value. This includes a
        ' subclass that has no Case.
        Throw New ArgumentException("Invalid argument value: " & rzSerializedObject.ClassName, "rzSerializedObject.ClassName")
    End Select

  End Function
#End Region

#Region "SHARED FUNCTIONS"
  Public Shared Function IsValidCimeraObjectId(rstrId As String) As Boolean
    ' This cannot be 100% as folks can define whatever prefix they want to make it 
    ' look like CI or CIV and it would return true.
    ' For now, it's rather pragmatic.

    Dim lzId As String()
    Dim lzSeparator As Char() = {":"c}

    If rstrId.Length > MAX_OBJECT_ID_LENGTH Then
      Return False
    End If

    ' The ID must contain exactly one colon. "CIV:ABC1" splits into two parts and continues, while
    ' "CIV" (one part) and "A:B:C" (three parts) return False.
    lzId = rstrId.Split(lzSeparator)
    If lzId.Length <> 2 Then Return False


    ' Once the length and colon checks pass, an unlisted prefix returns True, while a listed
    ' prefix also needs every character of the ID part to be valid.
    Select Case lzId(0)
      Case "CI", "CIS", "CIV", "TYP", "LCY", "STA", "LNK", "VLK", "USR", "GRP", "ROL", "QRY", "DSH", "PUG", "PUB", "FLD", "TAB", "BKT", "JOB", "PRO", "EXT", "OLK"
        ' For example, "TYP:doc_1" is checked as "DOC_1", every character is listed, and the
        ' result is True. "TYP:a.b" fails on the period. An empty part after the colon, as in
        ' "CI:", has no characters to reject and returns True.
        For Each lchar As Char In lzId(1).ToUpper.ToCharArray()
          If Not CIMERA_OBJECT_ID_VALID_CHARS.Contains(lchar) Then Return False
        Next lchar
        Return True
      Case Else
        Return True
    End Select


  End Function

  Public Shared Function IsCimeraSystemObjectId(rstrId As String) As Boolean
    If rstrId Is Nothing Then Return False
    ' The prefix test is case-insensitive, so "fld:" matches as well.
    If rstrId.ToUpper.StartsWith("FLD:") Then
      ' The length guard keeps Substring in range. For this prefix the sixth character (index 5)
      ' is checked: "FLD:T$X" gives True and "FLD:$X" gives False.
      If rstrId.Length < 6 Then Return False
      Return rstrId.Substring(5, 1) = "$"
    Else
      ' For every other ID the fifth character (index 4) is checked, which is the one right after
      ' the colon of a three-letter prefix. "USR:$ADMIN" gives True and "USR:ADMIN" gives False.
      If rstrId.Length < 5 Then Return False
      Return rstrId.Substring(4, 1) = "$"
    End If
  End Function

#End Region

End Class
