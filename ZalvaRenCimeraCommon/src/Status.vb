' Defines a cached status record: an id with the 'STA' prefix, a name, a description and four
' flags (Static, Workflow, Change, Final). The record converts to and from two forms, a positional
' SerializedObject and named XML nodes, and each reader must match its writer field for field. The
' audit methods report the same seven fields as old/new pairs for create, delete and update.
' CacheValidation checks the record against the rest of the cache, including the life cycles that
' use it.
Imports System.Runtime.Serialization

<Serializable()>
Public Class Status
   Inherits CacheObject
   Implements IEquatable(Of Status)

#Region " Class Level Constants "
   ''' <summary>
   ''' Used by GetObjectIdPrefix and by ValidateObjectId when checking the form of an id.
   ''' </summary>
   Public Const OBJECTID_PREFIX As String = "STA"

#End Region

#Region " Constructor and Member Variables "

   Public Name As String
   Public Description As String
   Public IsStatic As Boolean
   Public IsWorkFlow As Boolean
   Public IsChange As Boolean
   ''' <summary>
   ''' Final may not be combined with Change or Workflow; CacheValidation reports either combination
   ''' as an error.
   ''' </summary>
   Public IsFinal As Boolean

   Public Sub New(ByVal rstrObjID As String, ByVal rstrName As String, ByVal rstrDesc As String, ByVal rblnStatic As Boolean, ByVal rblnWorkflow As Boolean, ByVal rblnChange As Boolean, ByVal rblnFinal As Boolean, rintLastCacheUpdateLevel As Integer)
      'Pass the rintLastCacheUpdateLevel to the Base class Cache Object
      MyBase.New(rstrObjID, rintLastCacheUpdateLevel)
      Name = rstrName
      Description = rstrDesc
      IsStatic = rblnStatic
      IsWorkFlow = rblnWorkflow
      IsChange = rblnChange

      IsFinal = rblnFinal

   End Sub

   ''' <summary>
   ''' Binary serialization path: the whole object travels as one string under 'BASE', which is
   ''' rebuilt into a SerializedObject and handed to the positional constructor.
   ''' </summary>
   Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyClass.New(New SerializedObject(info.GetString("BASE")))
   End Sub

#End Region

#Region " Serialization Methods "

   ''' <summary>
   ''' The index order must match the value order written by SerializeObject: 0 id, 1 cache update
   ''' level, 2 name, 3 static, 4 workflow, 5 change, 6 final, 7 description. The flags are read
   ''' back with CBool, so they must be stored as text CBool can convert, such as 'True'.
   ''' </summary>
   Public Sub New(ByVal rzSO As SerializedObject)
      MyBase.New(rzSO.GetString(0), Convert.ToInt32(rzSO.GetString(1)))
      Name = rzSO.GetString(2)
      IsStatic = CBool(rzSO.GetString(3))
      IsWorkFlow = CBool(rzSO.GetString(4))
      IsChange = CBool(rzSO.GetString(5))
      IsFinal = CBool(rzSO.GetString(6))
      Description = rzSO.GetString(7)
   End Sub

   ''' <summary>
   ''' Writes the type name and Nothing ahead of the values. Changing the order of the values here
   ''' means changing the indexes in the reading constructor as well.
   ''' </summary>
   Public Overrides Function SerializeObject() As SerializedObject
      Return New SerializedObject( _
                               MyClass.GetType.Name, _
                               Nothing, _
                               mstrObjID, _
                               CacheUpdateLevel, _
                               Name, _
                               IsStatic, _
                               IsWorkFlow, _
                               IsChange, _
                               IsFinal, _
                               Description)

    End Function

#End Region

#Region " XML Serialization Methods "

   ''' <summary>
   ''' Reads by element name. Only Desc is read with a default, so a missing Desc gives an empty
   ''' description; the other elements are read without a default.
   ''' </summary>
   Public Sub New(rzXMLSerializedObject As XMLSerializedObject)
      MyBase.New(rzXMLSerializedObject.GetValue("ObjID"), Convert.ToInt32(rzXMLSerializedObject.GetValue("CacheUpdateLevel")))
      Name = rzXMLSerializedObject.GetValue("Name")
      Description = rzXMLSerializedObject.GetValue("Desc", "")
      IsStatic = CBool(rzXMLSerializedObject.GetValue("Static"))
      IsWorkFlow = CBool(rzXMLSerializedObject.GetValue("Workflow"))
      IsChange = CBool(rzXMLSerializedObject.GetValue("Change"))
      IsFinal = CBool(rzXMLSerializedObject.GetValue("Final"))
   End Sub

   ''' <summary>
   ''' The element names here must match those the XML constructor reads. Desc is always written,
   ''' even though the reader can do without it.
   ''' </summary>
   Public Overrides Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As Xml.XmlNode
      Return rzXMLSerializer.CreateObjectNode(MyClass.GetType.Name, Nothing, _
                  rzXMLSerializer.CreateNode("ObjID", mstrObjID), _
                  rzXMLSerializer.CreateNode("Name", Name), _
                  rzXMLSerializer.CreateNode("Desc", Description), _
                  rzXMLSerializer.CreateNode("Static", IsStatic), _
                  rzXMLSerializer.CreateNode("Workflow", IsWorkFlow), _
                  rzXMLSerializer.CreateNode("Change", IsChange), _
                  rzXMLSerializer.CreateNode("Final", IsFinal), _
                  rzXMLSerializer.CreateNode("CacheUpdateLevel", CacheUpdateLevel))
   End Function

#End Region

#Region " Public Methods And Functions (Many Overridable) "
   Public Overrides Function GetObjectIdPrefix() As String
      Return OBJECTID_PREFIX
   End Function

   ''' <summary>
   ''' Makes a full copy through SerializeObject and the positional constructor, so the id and cache
   ''' update level are kept.
   ''' </summary>
   Public Function Clone() As Status
      Return New Status(Me.SerializeObject())
   End Function

   ''' <summary>
   ''' Copies the name, description and flags into a status with an empty id and update level 0,
   ''' unlike Clone, which keeps both.
   ''' </summary>
   Public Function CreateClone() As Status
      Return New Status("", Name, Description, IsStatic, IsWorkFlow, IsChange, IsFinal, 0)
   End Function

   Public Overrides Function CacheType() As String
      Return "Status"
   End Function

   Public Overrides Function CacheObjectName() As String
      Return Name
   End Function

   ''' <summary>
   ''' For a create, each field has an empty old value and its current value as the new one. Delete
   ''' reverses the pair, and update pairs the original's value with the current one.
   ''' </summary>
   Public Overrides Function GetAuditDetailsForCreate(ByVal rzCache As CacheBase) As FieldActionsList
      Return New FieldActionsList _
          From {{FieldAction.FieldChangeType.eNormal, "ObjectID", "", ObjectID}, _
                {FieldAction.FieldChangeType.eNormal, "Name", "", Name}, _
                {FieldAction.FieldChangeType.eNormal, "Description", "", Description}, _
                {FieldAction.FieldChangeType.eNormal, "Static", "", IsStatic.ToString()}, _
                {FieldAction.FieldChangeType.eNormal, "Workflow", "", IsWorkFlow.ToString()}, _
                {FieldAction.FieldChangeType.eNormal, "Change", "", IsChange.ToString()}, _
                {FieldAction.FieldChangeType.eNormal, "Final", "", IsFinal.ToString()}}
   End Function

   Public Overrides Function GetAuditDetailsForDelete(ByVal rzCache As CacheBase) As FieldActionsList
      Return New FieldActionsList _
          From {{FieldAction.FieldChangeType.eNormal, "ObjectID", ObjectID, ""}, _
                {FieldAction.FieldChangeType.eNormal, "Name", Name, ""}, _
                {FieldAction.FieldChangeType.eNormal, "Description", Description, ""}, _
                {FieldAction.FieldChangeType.eNormal, "Static", IsStatic.ToString, ""}, _
                {FieldAction.FieldChangeType.eNormal, "Workflow", IsWorkFlow.ToString, ""}, _
                {FieldAction.FieldChangeType.eNormal, "Change", IsChange.ToString, ""}, _
                {FieldAction.FieldChangeType.eNormal, "Final", IsFinal.ToString, ""}}
   End Function

   ''' <summary>
   ''' rzOriginalObject must be a Status, or DirectCast throws InvalidCastException.
   ''' </summary>
   Public Overrides Function GetAuditDetailsForUpdate(ByVal rzCache As CacheBase, ByVal rzOriginalObject As CacheObject) As FieldActionsList

      Dim rzOriginalStatus As Status = DirectCast(rzOriginalObject, Status)

      Return New FieldActionsList _
          From {{FieldAction.FieldChangeType.eNormal, "ObjectID", rzOriginalStatus.ObjectID, ObjectID}, _
                {FieldAction.FieldChangeType.eNormal, "Name", rzOriginalStatus.Name, Name}, _
                {FieldAction.FieldChangeType.eNormal, "Description", rzOriginalStatus.Description, Description}, _
                {FieldAction.FieldChangeType.eNormal, "Static", rzOriginalStatus.IsStatic.ToString(), IsStatic.ToString()}, _
                {FieldAction.FieldChangeType.eNormal, "Workflow", rzOriginalStatus.IsWorkFlow.ToString(), IsWorkFlow.ToString()}, _
                {FieldAction.FieldChangeType.eNormal, "Change", rzOriginalStatus.IsChange.ToString(), IsChange.ToString()}, _
                {FieldAction.FieldChangeType.eNormal, "Final", rzOriginalStatus.IsFinal.ToString(), IsFinal.ToString()}}
   End Function

   ''' <summary>
   ''' Each validator returns an empty string when the value passes, so only non-empty messages
   ''' become errors. Flag conflicts are errors, a near duplicate elsewhere in the cache is only a
   ''' warning, and a name clash inside a shared life cycle is an error.
   ''' </summary>
   Public Overrides Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
      Dim rstrMsg As String

      rstrMsg = ValidateObjectId(ObjectID)
      If rstrMsg <> "" Then rzCacheMsgs.AddError(rstrMsg)
      rstrMsg = ValidateName(Name)
      If rstrMsg <> "" Then rzCacheMsgs.AddError(rstrMsg)
      rstrMsg = ValidateDescription(Description)
      If rstrMsg <> "" Then rzCacheMsgs.AddError(rstrMsg)

      If IsFinal AndAlso IsChange Then
         rzCacheMsgs.AddError("Status is set to be an 'Agent for Change' and a 'Final' state, this is an invalid combination.")
         System.Diagnostics.Debug.WriteLine("SSP DEBUG LifeCycle: Status: ", ToFlags(), " : ", Me.CacheObjectName)
      End If

      If IsFinal AndAlso IsWorkFlow Then
         rzCacheMsgs.AddError("Status is set to be both a 'Workflow' state and a 'Final' state, this is an invalid combination.")
         System.Diagnostics.Debug.WriteLine("SSP DEBUG LifeCycle: Status: ", ToFlags(), " : ", Me.CacheObjectName)
      End If

      '07-MAY-2014 changed name check to NOT be case sensitive and to compare ALL common attributes of the Status
      Dim identicalStatus As Status = FindIdenticalStatusUnique(rzCache)
      ' Example: 'Open' with only Change set matches another status named 'OPEN' with only Change
      ' set, but not one that also has Static set.
      If identicalStatus IsNot Nothing Then
         rzCacheMsgs.AddWarning("There is already a Status defined with this name and the same attributes (id: '" & identicalStatus.ObjectID & "')")
      End If

      ' For each life cycle that uses this status, every other status in it with the same name,
      ' ignoring case, adds one error.
      For Each rzLifeCycle As LifeCycle In rzCache.LifeCycles.GetAllLifeCyclesUsingStatus(ObjectID)
         For Each otherStatus As Status In rzLifeCycle.GetAllStatuses(rzCache)
            If otherStatus.ObjectID <> ObjectID AndAlso otherStatus.Name.ToUpper = Name.ToUpper Then
               rzCacheMsgs.AddError("Status with name '" & Name & "' already exists in Lifecycle '" & rzLifeCycle.Name & "' (" & rzLifeCycle.ObjectID & "). You cannot have multiple Statuses with the same name in a Lifecycle.")
            End If
         Next
      Next
   End Sub

#End Region

#Region " Additional Functionality "

   Public Shared Function ValidateObjectId(ByVal rstrObjId As String) As String
      Return CacheObject.ValidateObjectId(rstrObjId, OBJECTID_PREFIX)
   End Function

   ''' <summary>
   ''' Scans rzCache.Statuses in order and returns the first other status (one with a different
   ''' ObjectID) whose name matches ignoring case and whose four flags are all equal. Returns
   ''' Nothing when none matches.
   ''' </summary>
   Public Function FindIdenticalStatusUnique(ByVal rzCache As CacheBase) As Status
      For Each checkStatus As Status In rzCache.Statuses
         If checkStatus.ObjectID <> ObjectID AndAlso checkStatus.Name.ToUpper = Name.ToUpper _
                AndAlso checkStatus.IsChange = IsChange AndAlso _
                        checkStatus.IsFinal = IsFinal AndAlso _
                        checkStatus.IsStatic = IsStatic AndAlso _
                        checkStatus.IsWorkFlow = IsWorkFlow Then

            Return checkStatus
         End If
      Next

      '' identical status SHOULD at this point, Return NULL rather than throwing an exception.
      Return Nothing
   End Function

   ''' <summary>
   ''' Builds four characters in the fixed order C, F, S, W, with '-' for each unset flag; Final
   ''' plus Static gives '-FS-'.
   ''' </summary>
   Public Function ToFlags() As String
      Dim rstrFlags As String = ""

      If IsChange Then
         rstrFlags &= "C"
      Else
         rstrFlags &= "-"
      End If

      If IsFinal Then
         rstrFlags &= "F"
      Else
         rstrFlags &= "-"
      End If

      If IsStatic Then
         rstrFlags &= "S"
      Else
         rstrFlags &= "-"
      End If

      If IsWorkFlow Then
         rstrFlags &= "W"
      Else
         rstrFlags &= "-"
      End If
      Return rstrFlags
   End Function

#End Region

#Region " Equality "

   Public Overrides Function Equals(obj As Object) As Boolean
      If Not TypeOf obj Is Status Then Return False
      Return Equals(DirectCast(obj, Status))
   End Function

   ''' <summary>
   ''' Compares the id, name, description and four flags. Names are compared case-sensitively here,
   ''' unlike the name checks in CacheValidation, and the cache update level is not compared.
   ''' </summary>
   Public Overloads Function Equals(ByVal other As Status) _
      As Boolean Implements System.IEquatable(Of Status).Equals

      If other Is Nothing Then Return False

      If ObjectID <> other.ObjectID Then Return False
      If Name <> other.Name Then Return False
      If Description <> other.Description Then Return False

      If IsChange <> other.IsChange Then Return False
      If IsWorkFlow <> other.IsWorkFlow Then Return False
      If IsFinal <> other.IsFinal Then Return False
      If IsStatic <> other.IsStatic Then Return False

      Return True
   End Function

#End Region

End Class
