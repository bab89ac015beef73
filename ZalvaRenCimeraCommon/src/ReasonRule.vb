''' <summary>
''' Describes a rule tied to one CI object type and one activity, optionally narrowed to a target
''' status, with flags saying whether a comment or a CI is required. It round-trips through a
''' positional SerializedObject, with fields 0 to 5 in constructor order, and through a named-node
''' XML form; both enum fields are stored as their integer values. The status ID is upper-cased by
''' the main and XML constructors but kept as stored by the positional one. CacheValidation checks
''' the description length and that a given status exists in the cache, and it reports problems as
''' errors rather than throwing.
''' </summary>
Public Class ReasonRule
    Implements ICimeraSerializable
    Implements ICimeraSerializableXML

    Private mstrDesc As String
    Private meCIObjType As CIObject.CIObjectType
    Private meActivity As Activity.ActivityType
    Private mstrToStateObjID As String
    Private mblnCommentRequired As Boolean
    Private mblnCIRequired As Boolean


    ''' <summary>
    ''' CacheValidation reports an error when the description is longer than this, so 250 characters
    ''' passes and 251 fails.
    ''' </summary>
    Public Const MaxLengthDesc As Integer = 250

#Region "Construction"

    Public Sub New(ByVal rstrDesc As String, ByVal reCIObjType As CIObject.CIObjectType, ByVal reActivity As Activity.ActivityType, ByVal rstrToStateObjID As String, ByVal rblnCommentRequired As Boolean, ByVal rblnCIRequired As Boolean)
        mstrDesc = rstrDesc
        meCIObjType = reCIObjType
        meActivity = reActivity
        ' The status ID is upper-cased here and in the XML constructor, so a Nothing argument
        ' throws NullReferenceException. The SerializedObject constructor keeps the stored case.
        mstrToStateObjID = rstrToStateObjID.ToUpper
        mblnCommentRequired = rblnCommentRequired
        mblnCIRequired = rblnCIRequired
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        mstrDesc = rzSO.GetString(0)
        meCIObjType = CType(CInt(rzSO.GetString(1)), CIObject.CIObjectType)
        meActivity = CType(CInt(rzSO.GetString(2)), Activity.ActivityType)
        mstrToStateObjID = rzSO.GetString(3)
        mblnCommentRequired = CBool(rzSO.GetString(4))
        mblnCIRequired = CBool(rzSO.GetString(5))
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        ' The argument order fixes indexes 0 to 5 read by the SerializedObject constructor, with
        ' both enums stored as values that are parsed back through CInt.
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrDesc, meCIObjType, meActivity, mstrToStateObjID, mblnCommentRequired, mblnCIRequired)
    End Function
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        mstrDesc = rzXMLSerializedObject.GetValue("Desc", "")
        meCIObjType = CType(CInt(rzXMLSerializedObject.GetValue("CIObjType")), CIObject.CIObjectType)
        meActivity = CType(CInt(rzXMLSerializedObject.GetValue("Activity")), Activity.ActivityType)
        mstrToStateObjID = rzXMLSerializedObject.GetValue("ToStateObjId").ToUpper
        mblnCommentRequired = CBool(rzXMLSerializedObject.GetValue("CommentRequired"))
        mblnCIRequired = CBool(rzXMLSerializedObject.GetValue("CIRequired"))
    End Sub
    Public Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing,
             rzXMLSerializer.CreateNode("Desc", mstrDesc),
             rzXMLSerializer.CreateNode("CIObjType", CStr(CInt(meCIObjType))),
             rzXMLSerializer.CreateNode("Activity", CStr(CInt(meActivity))),
             rzXMLSerializer.CreateNode("ToStateObjId", mstrToStateObjID),
             rzXMLSerializer.CreateNode("CommentRequired", CStr(mblnCommentRequired)),
             rzXMLSerializer.CreateNode("CIRequired", CStr(mblnCIRequired)))
    End Function
#End Region

    ''' <summary>
    ''' Adds errors to rzCacheMsgs instead of throwing. An empty ToState skips the status existence
    ''' check.
    ''' </summary>
    Public Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzReasonRules As ReasonRuleCollection, ByVal rzCacheMsgs As CacheValidationMessages)
        If Me.Description.Length > MaxLengthDesc Then
            rzCacheMsgs.AddError("Reason Rule Description, '" & Me.Description & "', must not be greater than " & MaxLengthDesc & " characters.")
        End If

        If Me.ToState <> "" AndAlso Not rzCache.Statuses.Exists(Me.ToState) Then
            rzCacheMsgs.AddError("Reason Rule To Status has been specified as """ & Me.ToState & """ which does does not exist.")
        End If
    End Sub

    Public ReadOnly Property ID() As String
        Get
            ' Joins the integer enum codes: type 3 and activity 5 give "3.5", or "3.5.OPEN" when
            ' ToState is "OPEN". Two rules with the same type, activity and status get the same
            ' ID.
            Dim rstrID As String = CInt(meCIObjType) & "." & CInt(meActivity)
            If mstrToStateObjID <> "" Then
                rstrID = rstrID & "." & mstrToStateObjID
            End If
            Return rstrID
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Return mstrDesc
        End Get
    End Property
    Public ReadOnly Property CIObjectType() As CIObject.CIObjectType
        Get
            Return meCIObjType
        End Get
    End Property
    Public ReadOnly Property ActivityType() As Activity.ActivityType
        Get
            Return meActivity
        End Get
    End Property
    Public ReadOnly Property ToState() As String
        Get
            Return mstrToStateObjID
        End Get
    End Property
    Public ReadOnly Property IsCommentRequired() As Boolean
        Get
            Return mblnCommentRequired
        End Get
    End Property
    Public ReadOnly Property IsCIRequired() As Boolean
        Get
            Return mblnCIRequired
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' ToState is not included, so rules that differ only by status render alike.
        Return "Rule applies to Object type: " & meCIObjType.GetDescription & ", Activity type: " & Activity.ToString(meActivity) & ". Rule - Comment Required: " & CStr(mblnCommentRequired) & ", CI Required: " & CStr(mblnCIRequired)
    End Function

End Class
