' Defines the abstract base for cached configuration objects, holding an upper-cased object ID and
' the cache level of the object's last update. Subclasses supply XML serialization, audit details,
' an ID prefix and validation rules, and the shared helpers here build on those. Validation
' collects subclass checks in a CacheValidationMessages and copies them into an ErrorInfo, change
' detection compares serialized XML, and cloning and XML rebuilding both dispatch over the same
' nine concrete types. The shared Validate* functions return an empty string when a value passes
' and a readable message when it fails.
Option Explicit On
Option Strict On

Imports System.Xml

<Serializable()>
Public MustInherit Class CacheObject
   Inherits CimeraObject
   Implements ICimeraSerializableXML

   ''' <summary>
   ''' Upper limits, in characters, that ValidateName and ValidateDescription check.
   ''' </summary>
   Public Const MAX_NAME_LENGTH As Integer = 50
   Public Const MAX_DESC_LENGTH As Integer = 250

   Protected mstrObjID As String
   ''' <summary>
   ''' Cache level recorded when the object was last updated, set by the constructor and exposed
   ''' through CacheUpdateLevel.
   ''' </summary>
   Protected mintLastUpdateCacheLevel As Integer

   Public MustOverride Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As XmlNode Implements ICimeraSerializableXML.XMLSerializeObject

   Public MustOverride Function CacheType() As String
   Public MustOverride Function CacheObjectName() As String
   Public MustOverride Function GetAuditDetailsForCreate(rzCache As CacheBase) As FieldActionsList
   Public MustOverride Function GetAuditDetailsForDelete(rzCache As CacheBase) As FieldActionsList
   Public MustOverride Function GetAuditDetailsForUpdate(rzCache As CacheBase, rzOriginalObject As CacheObject) As FieldActionsList

   Public MustOverride Function GetObjectIdPrefix() As String
   Public MustOverride Sub CacheValidation(rzCache As CacheBase, rzCacheMsgs As CacheValidationMessages)

   Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
   End Sub

   ''' <summary>
   ''' Rebuilds a concrete cache object from its XML form by matching the serialized class name
   ''' against each known type's short name, with no namespace. An unknown name throws
   ''' ArgumentOutOfRangeException instead of returning Nothing.
   ''' </summary>
   Public Shared Function DeXMLSerializeCacheObject(rXMLSerializedObject As XMLSerializedObject) As CacheObject

      Select Case rXMLSerializedObject.ClassName

         Case GetType(User).Name
            Return New User(rXMLSerializedObject)

         Case GetType(Group).Name
            Return New Group(rXMLSerializedObject)

         Case GetType(Role).Name
            Return New Role(rXMLSerializedObject)

         Case GetType(Bucket).Name
            Return New Bucket(rXMLSerializedObject)

         Case GetType(Status).Name
            Return New Status(rXMLSerializedObject)

         Case GetType(LifeCycle).Name
            Return New LifeCycle(rXMLSerializedObject)

         Case GetType(Link).Name
            Return New Link(rXMLSerializedObject)

         Case GetType(ValidLink).Name
            Return New ValidLink(rXMLSerializedObject)

         Case GetType(ItemType).Name
            Return New ItemType(rXMLSerializedObject)

         Case Else
            Throw New ArgumentOutOfRangeException("Invalid class name found in XML: " & rXMLSerializedObject.ClassName)

      End Select
   End Function

   Protected Sub New()
      '  Used For XML Serialization
   End Sub

   Public Sub New(rstrObjID As String, rintLastUpdateCacheLevel As Integer)
      ' Object IDs are stored upper-cased, so IDs that differ only in case become the same value.
      ' A null ID throws here because ToUpper is called on it.
      Me.mstrObjID = rstrObjID.ToUpper
      mintLastUpdateCacheLevel = rintLastUpdateCacheLevel
   End Sub

   Public Overrides ReadOnly Property ObjectID() As String
      Get
         Return Me.mstrObjID
      End Get
   End Property
   Public Sub SetObjectID(rstrObjID As String)
      ' Upper-cases the ID in the same way as the constructor, so IDs stay in one form however
      ' they are set.
      Me.mstrObjID = rstrObjID.ToUpper
   End Sub
   Public Property CacheUpdateLevel() As Integer
      Get
         Return Me.mintLastUpdateCacheLevel
      End Get
      Set(value As Integer)
         mintLastUpdateCacheLevel = value
      End Set
   End Property

   Public Function GetXMLFormattedString() As String
      Return CimeraXMLSerializer.GetXMLFormattedString(Me)
   End Function

   ''' <summary>
   ''' Runs the subclass's checks into a fresh message list built for this user, so admin users get
   ''' warnings where others get errors, then copies every message into rzErr. The highest severity
   ''' that WriteToErrorInfo returns is discarded, so callers must inspect rzErr.
   ''' </summary>
   Public Sub CacheValidation(rzCache As CacheBase, rzUser As User, rzErr As ErrorInfo)

      Dim rzCacheMsgs As New CacheValidationMessages(rzUser)
      CacheValidation(rzCache, rzCacheMsgs)
      rzCacheMsgs.WriteToErrorInfo(Me, rzErr)

   End Sub

   Public Shared Function IsObjectIdValid(rstrObjId As String, rstrAllowedObjectIdPrefix As String) As Boolean
      '  Check input ObjId length
      If rstrObjId.Length > MAX_OBJECT_ID_LENGTH Then
         Return False
      End If

      '  Check format of ObjId
      Dim strParts() As String = rstrObjId.Split(":"c)
      '  Check to make sure we only have 2 parts
      If strParts.Length <> 2 Then
         ' Exactly one colon is allowed: "A:B" splits into two parts, while "A:B:C" gives three
         ' and "AB" gives one.
         Return False
      End If

      '  Check the prefix
      If Not strParts(0) = rstrAllowedObjectIdPrefix Then
         Return False
      End If

      '  Make sure all characters in the name are valid
      Dim strName As String = strParts(1)
      ' An empty name after the colon passes this loop, so "PFX:" counts as valid here;
      ' ValidateObjectId rejects that case separately through its length check.
      For Each c As Char In strName
         If CIMERA_OBJECT_ID_VALID_CHARS.Contains(c) = False Then
            Return False
         End If
      Next

      Return True
   End Function

   Public Function IsObjectIdValid() As Boolean
      Return IsObjectIdValid(Me.ObjectID, GetObjectIdPrefix())
   End Function

   ''' <summary>
   ''' Treats the objects as different when their serialized XML differs in any way. Both outputs
   ''' come from one shared serializer and are compared as full OuterXml strings.
   ''' </summary>
   Public Function IsChanged(rzOriginalCacheObject As CacheObject) As Boolean

      Dim rzXMLSerializer As New CimeraXMLSerializer

      Dim strOldValue As String = rzOriginalCacheObject.XMLSerializeObject(rzXMLSerializer).OuterXml
      Dim strNewValue As String = Me.XMLSerializeObject(rzXMLSerializer).OuterXml

      Return (strOldValue <> strNewValue)
   End Function

   ''' <summary>
   ''' Gets type of the object cache type.
   ''' </summary>
   ''' <returns>Returns proper cache type.</returns>
   Public Overrides Function ToString() As String
      Return CacheObjectName()
   End Function

   Public Overloads Function ToXMLString() As String
      Dim rzSerializer As New CimeraXMLSerializer
      Return Me.ToXMLString(rzSerializer)
   End Function

   Public Overloads Function ToXMLString(rzCimeraXMLSerializer As CimeraXMLSerializer) As String

      Return Me.XMLSerializeObject(rzCimeraXMLSerializer).OuterXml

   End Function

   ''' <summary>
   ''' Copies the object by serializing it and constructing a new instance of the same concrete type
   ''' from that data. TypeOf also matches derived types, so the first matching case decides which
   ''' type is built.
   ''' </summary>
   Public Function CloneCacheObject() As CacheObject

      Select Case True
         Case TypeOf Me Is User
            Return New User(Me.SerializeObject)
         Case TypeOf Me Is Group
            Return New Group(Me.SerializeObject)
         Case TypeOf Me Is Role
            Return New Role(Me.SerializeObject)
         Case TypeOf Me Is Bucket
            Return New Bucket(Me.SerializeObject)
         Case TypeOf Me Is Status
            Return New Status(Me.SerializeObject)
         Case TypeOf Me Is LifeCycle
            Return New LifeCycle(Me.SerializeObject)
         Case TypeOf Me Is Link
            Return New Link(Me.SerializeObject)
         Case TypeOf Me Is ValidLink
            Return New ValidLink(Me.SerializeObject)
         Case TypeOf Me Is ItemType
            Return New ItemType(Me.SerializeObject)
         Case Else
            Throw New ArgumentOutOfRangeException("Invalid object of type: " & Me.GetType.Name)
      End Select

   End Function

   Public Function IsSystem() As Boolean
      Return IsCimeraSystemObjectId(ObjectID)
   End Function

   Public Shared Function ValidateObjectId(rstrObjId As String, rstrAllowedObjectIdPrefix As String) As String

      ' The checks run in order and return the first failure's message; an empty ID is accepted
      ' outright.
      If rstrObjId = "" Then
         Return ""   '  Null ObjectID is Valid

      ElseIf Not rstrObjId.StartsWith(rstrAllowedObjectIdPrefix & ":") Then
         Return "Object ID '" & rstrObjId & "' does not begin with " & rstrAllowedObjectIdPrefix & ":"

      ElseIf rstrObjId.Length < (rstrAllowedObjectIdPrefix.Length + 2) Then
         ' With a three-character prefix the minimum length is 5. The prefix check above already
         ' guarantees the colon, so "ABC:" has length 4 and fails here because it has no name.
         Return "Object ID '" & rstrObjId & "' is less than " & (rstrAllowedObjectIdPrefix.Length + 2) & " characters long"

      ElseIf Not IsObjectIdValid(rstrObjId, rstrAllowedObjectIdPrefix) Then
         Return "Object ID '" & rstrObjId & "' has invalid format or exceeds " & CimeraObject.MAX_OBJECT_ID_LENGTH & " characters"

      Else
         Return "" '  Valid ObjectId
      End If

   End Function

   Public Shared Function ValidateName(rstrName As String) As String
      ' Blankness is tested on the trimmed name but the limit on the untrimmed one, so surrounding
      ' spaces count toward the 50 characters.
      If rstrName.Trim = "" Then
         Return "Name must be specified"
      ElseIf rstrName.Length > MAX_NAME_LENGTH Then
         Return "Name '" & rstrName & "' is greater than " & MAX_NAME_LENGTH & " characters"
      End If
      Return ""
   End Function

   Public Shared Function ValidateDescription(rstrDesc As String) As String
      If rstrDesc.Length > MAX_DESC_LENGTH Then
         Return "Description, '" & rstrDesc & "', is greater than " & MAX_DESC_LENGTH & " characters"
      Else
         Return ""
      End If
   End Function

End Class
