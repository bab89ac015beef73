''' <summary>
''' Holds the rules for one end of a link: the access level a user needs, the allowed range of link
''' counts, flags for list links, revision inheritance and copying on clone, and a ValidLinkTypes
''' collection saying which item types, object kinds and statuses may be linked. It is stored in two
''' ways: by position through SerializedObject and by named nodes through the XML serializer. Each
''' reading constructor must follow the order or the names its matching writer uses. CacheValidation
''' adds range and access errors to a message list and then passes the work to the type collection,
''' while MatchesItem tests a candidate item against that collection.
''' </summary>
<Serializable()>
Public Class ValidLinkPart
    Implements ICimeraSerializableXML
    Implements IEquatable(Of ValidLinkPart)

#Region "Constructors"

    Friend Shared Function NewSkeleton() As ValidLinkPart
        ' Starts with access Undefined, so CacheValidation reports an access error until a real
        ' level is set. Both counts are 0, which passes the min-greater-than-max check because
        ' that check is skipped when MaxLinks is 0.
        Return New ValidLinkPart(ge_AccessLevel.Undefined, 0, 0, False, False, True)
    End Function

    Public Sub New(ByVal reAccessReq As ge_AccessLevel, ByVal rintMinLinks As Integer, ByVal rintMaxLinks As Integer, ByVal rblnListLink As Boolean, ByVal rblnRevInherit As Boolean, ByVal rCopyOnClone As Boolean)
        ' The type collection starts empty, and with no criteria MatchesItem returns False for
        ' every item.
        ValidLinkTypes = New ValidLinkTypes
        Me.AccessRequired = reAccessReq
        Me.MinLinks = rintMinLinks
        Me.MaxLinks = rintMaxLinks
        Me.ListLink = rblnListLink
        Me.RevisionInheritLinks = rblnRevInherit
        Me.CopyOnClone = rCopyOnClone
    End Sub
#End Region

#Region "Standard Serialization- Deserialize"
    Public Sub New(ByVal rzSO As SerializedObject)
        ' Values are read by position and must follow the array order built in SerializeObject:
        ' types, access, min, max, list flag, revision flag, copy flag.
        ValidLinkTypes = New ValidLinkTypes(rzSO.GetSO(0))
        ' The access level is stored as its numeric value, so the text is converted to Integer
        ' before it becomes the enum.
        AccessRequired = CInt(rzSO.GetString(1))
        MinLinks = Convert.ToInt32(rzSO.GetString(2))
        MaxLinks = Convert.ToInt32(rzSO.GetString(3))
        ListLink = Convert.ToBoolean(rzSO.GetString(4))
        RevisionInheritLinks = Convert.ToBoolean(rzSO.GetString(5))
        ' Data holding only six values keeps the field default of True for CopyOnClone.
        If rzSO.Count > 6 Then CopyOnClone = Convert.ToBoolean(rzSO.GetString(6))
    End Sub
#End Region

#Region "Standard Serialization- Serialize"
    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(Me.GetType.Name, Nothing, New Object() {ValidLinkTypes, AccessRequired, MinLinks, MaxLinks, ListLink, RevisionInheritLinks, CopyOnClone})
    End Function
#End Region

#Region "XML Serialization- Deserialize/ItemTypeXML"
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        ValidLinkTypes = New ValidLinkTypes(rzXMLSerializedObject.GetSerializedObject("ValidLinkTypes"))
        AccessRequired = rzXMLSerializedObject.GetValue("Access")
        MinLinks = rzXMLSerializedObject.GetValue("MinCount")
        MaxLinks = rzXMLSerializedObject.GetValue("MaxCount")
        ListLink = rzXMLSerializedObject.GetValue("ListLink")
        RevisionInheritLinks = rzXMLSerializedObject.GetValue("RevInherit")
        ' When no CopyOnClone node exists the value falls back to "True", matching the positional
        ' constructor's default.
        CopyOnClone = rzXMLSerializedObject.GetValue("CopyOnClone", "True")
    End Sub
#End Region

#Region "XML Serialization- Serialize/ItemTypeXML"
    Public Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
        ' Node names here must match those read by the XML constructor; the access level is
        ' written as an integer.
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, New System.Xml.XmlNode() {rzXMLSerializer.CreateNode("ValidLinkTypes", ValidLinkTypes), rzXMLSerializer.CreateNode("Access", CInt(AccessRequired)), rzXMLSerializer.CreateNode("MinCount", MinLinks), rzXMLSerializer.CreateNode("MaxCount", MaxLinks), rzXMLSerializer.CreateNode("ListLink", ListLink), rzXMLSerializer.CreateNode("RevInherit", RevisionInheritLinks), rzXMLSerializer.CreateNode("CopyOnClone", CopyOnClone)})
    End Function
#End Region

    Public Function Clone() As ValidLinkPart
        ' Copies by a serialize-then-deserialize round trip, so the clone's ValidLinkTypes is
        ' rebuilt through that class's SerializedObject constructor rather than reusing this
        ' instance's collection object.
        Return New ValidLinkPart(Me.SerializeObject)
    End Function

#Region "Cache Methods"

    ''' <summary>
    ''' Errors are added to rzCacheMsgs instead of thrown, so every check runs and all problems are
    ''' reported together; an empty string from a validator means that check passed.
    ''' </summary>
    Public Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
        Dim lstrErr As String = ""

        lstrErr = ValidateMinLinks(MinLinks)
        If lstrErr <> "" Then
            rzCacheMsgs.AddError(lstrErr)
        End If

        lstrErr = ValidateMaxLinks(MaxLinks)
        If lstrErr <> "" Then
            rzCacheMsgs.AddError(lstrErr)
        End If

        ' A MaxLinks of 0 skips this check: Min 5 with Max 3 is reported, but Min 5 with Max 0 is
        ' not.
        If MinLinks > MaxLinks AndAlso MaxLinks > 0 Then
            rzCacheMsgs.AddError("The Minimum number of links must not be greater than the Maximum number of links.")
        End If

        lstrErr = ValidateAccessLevel(AccessRequired)
        If lstrErr <> "" Then
            rzCacheMsgs.AddError(lstrErr)
        End If

        ValidLinkTypes.CacheValidation(rzCache, rzCacheMsgs)
    End Sub
#End Region

#Region "Validation Atomic Functions"
    ''' <summary>
    ''' Both bounds are inclusive: 0 and 999 pass, while -1 and 1000 fail.
    ''' </summary>
    Public Shared Function ValidateMinLinks(ByVal rintMin As Integer) As String
        If rintMin < 0 OrElse rintMin > 999 Then
            Return "Minimum number of links must be between 0 and 999"
        Else
            Return ""
        End If
    End Function

    Public Shared Function ValidateMaxLinks(ByVal rintMax As Integer) As String
        If rintMax < 0 OrElse rintMax > 999 Then
            Return "Maximum number of links must be between 0 and 999"
        Else
            Return ""
        End If
    End Function

    Public Shared Function ValidateAccessLevel(ByVal reAccess As ge_AccessLevel) As String
        If reAccess = ge_AccessLevel.Undefined Then
            Return "Access Required must be set. If there are no Access requirements then set the level to 'None'"
        Else
            Return ""
        End If
    End Function
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns True at the first criterion that passes three tests in turn. Its object-type value
    ''' must share at least one bit with the item's ObjType. The descendant list returned for its
    ''' type ID must contain the item's type. Its status list must be empty, meaning any status, or
    ''' contain the item's status. Example: a criterion with no statuses accepts the item in any
    ''' status once type and object kind fit.
    ''' </summary>
    Public Function MatchesItem(ByVal rItem As ObjectSpec, ByVal rItemTypes As ItemTypes) As Boolean
        For Each recValidTypeCriteria As ValidTypeCriteria In ValidLinkTypes
            'Only compare if ObjectType matches
            If (recValidTypeCriteria.CIObjType And rItem.ObjType) <> 0 Then
                If rItemTypes.GetDescendents(recValidTypeCriteria.CITypeID).Contains(rItem.CIType) Then
                    If recValidTypeCriteria.ValidStatusList.Count = 0 Then Return True
                    If recValidTypeCriteria.ValidStatusList.Contains(rItem.Status) Then Return True
                End If
            End If
        Next
        Return False
    End Function
#End Region

#Region " IEquatable(Of ValidLinkPart) Support "

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If TypeOf obj Is ValidLinkPart Then
            Return Me.Equals(DirectCast(obj, ValidLinkPart))
        End If
        Return False
    End Function

    ''' <summary>
    ''' Every field takes part, ending with the type collection, which is compared by the
    ''' collection's own Equals.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As ValidLinkPart) As Boolean Implements IEquatable(Of ValidLinkPart).Equals
        If other Is Nothing Then
            Return False
        ElseIf Me.AccessRequired <> other.AccessRequired Then
            Return False
        ElseIf Me.MinLinks <> other.MinLinks Then
            Return False
        ElseIf Me.MaxLinks <> other.MaxLinks Then
            Return False
        ElseIf Me.ListLink <> other.ListLink Then
            Return False
        ElseIf Me.RevisionInheritLinks <> other.RevisionInheritLinks Then
            Return False
        ElseIf Me.CopyOnClone <> other.CopyOnClone Then
            Return False
        ElseIf Not Me.ValidLinkTypes.Equals(other.ValidLinkTypes) Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region "Public Properties"
    Public ValidLinkTypes As ValidLinkTypes
    Public AccessRequired As ge_AccessLevel
    Public MinLinks As Integer
    Public MaxLinks As Integer
    Public ListLink As Boolean
    Public RevisionInheritLinks As Boolean
    Public CopyOnClone As Boolean = True
#End Region

End Class
