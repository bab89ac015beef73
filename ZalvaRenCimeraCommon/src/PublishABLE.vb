''' <summary>
''' Provides the common base for items that carry publishing options, such as saved user queries and
''' dashboards, along with a keyed collection of them and the options class itself. PublishableItem
''' stores an object id and a PublishingOptions, and serializes both in binary form through
''' SerializedObject and in XML form through the XML serializer. GetPublishableItem rebuilds the
''' concrete subclass from the serialized class name, which is how PublishableItemCollection
''' restores its members. PublishingOptions holds the name, category, description, owner and
''' permitted groups. The owner prefix "USR:" or "GRP:" drives visibility, display names and which
''' audit entries are produced. Both classes build FieldActionsList entries for create, delete and
''' update audits.
''' </summary>
Public MustInherit Class PublishableItem
    Inherits CimeraObject
    Implements ICimeraSerializableXML

#Region " Members "
    ''' <summary>
    ''' Empty until SetObjectID or a deserializing constructor assigns it. SetObjectID and the XML
    ''' writer uppercase it, but the binary path stores whatever text it reads.
    ''' </summary>
    Dim mstrObjId As String
    Dim mzPublishingOptions As PublishingOptions
#End Region

#Region " Constructors "

    ''' <summary>
    ''' The options object is kept by reference, so later changes made through it are visible here.
    ''' </summary>
    Protected Sub New(rzPublishingOptions As PublishingOptions)
        mstrObjId = ""
        mzPublishingOptions = rzPublishingOptions
    End Sub

    ''' <summary>
    ''' The base version compares only the publishing options. Subclasses override it to include
    ''' their own fields.
    ''' </summary>
    Public Overridable Function IsChanged(rzOriginalItem As PublishableItem) As Boolean
        Return mzPublishingOptions.IsChanged(rzOriginalItem.PublishingOptions)
    End Function

    Public Overrides Function ToString() As String
        Return mzPublishingOptions.Name
    End Function
#End Region

#Region " Serialization "

    ''' <summary>
    ''' Index 0 is the id and index 1 is the options, matching the argument order in
    ''' SerializeObject.
    ''' </summary>
    Protected Sub New(rzSO As SerializedObject)
        mstrObjId = rzSO.GetString(0)
        mzPublishingOptions = New PublishingOptions(rzSO.GetSO(1))
    End Sub

    Public Overrides Function SerializeObject() As SerializedObject
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrObjId, mzPublishingOptions)
    End Function

    ''' <summary>
    ''' Reads the "ObjectId" and "Publishing" nodes that XMLSerializeObject writes.
    ''' </summary>
    Protected Sub New(rzXMLSerializedObject As XMLSerializedObject)
        mstrObjId = rzXMLSerializedObject.GetValue("ObjectId")
        mzPublishingOptions = New PublishingOptions(rzXMLSerializedObject.GetSerializedObject("Publishing"))
    End Sub

    ''' <summary>
    ''' The options are passed as ICimeraSerializableXML so they are written as a nested object,
    ''' which the XML constructor reads back with GetSerializedObject.
    ''' </summary>
    Public Overridable Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing,
                                                rzXMLSerializer.CreateNode("ObjectId", mstrObjId.ToUpper),
                                                rzXMLSerializer.CreateNode("Publishing", CType(mzPublishingOptions, ICimeraSerializableXML)))
    End Function

#End Region

#Region " Properties "
    Public Overrides ReadOnly Property ObjectID As String
        Get
            Return mstrObjId
        End Get
    End Property

    Public MustOverride ReadOnly Property ItemKey As String

    ''' <summary>
    ''' Uppercases the id, so passing Nothing throws NullReferenceException.
    ''' </summary>
    Public Sub SetObjectID(rstrObjID As String)
        mstrObjId = rstrObjID.ToUpper
    End Sub

    ''' <summary>
    ''' The setter replaces the reference without copying it. Use PublishingOptions.Clone when an
    ''' unchanged original is needed for IsChanged or for update audits.
    ''' </summary>
    Public Property PublishingOptions As PublishingOptions
        Get
            Return mzPublishingOptions
        End Get
        Set(value As PublishingOptions)
            mzPublishingOptions = value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Dispatches on the ClassName that SerializeObject writes from Me.GetType.Name, so only
    ''' UserQuery and Dashboard are recognised and any other name throws ArgumentException. A new
    ''' subclass needs its own case here before PublishableItemCollection can restore it.
    ''' </summary>
    Public Shared Function GetPublishableItem(rzSerializedObject As SerializedObject) As PublishableItem
        Select Case rzSerializedObject.ClassName
            Case GetType(UserQuery).Name
                Return New UserQuery(rzSerializedObject)
            Case GetType(Dashboard).Name
                Return New Dashboard(rzSerializedObject)
            Case Else
                Throw New ArgumentException("Invalid argument value: " & rzSerializedObject.ClassName, "rzSerializedObject.ClassName")
        End Select
    End Function

    ''' <summary>
    ''' A private item, whose owner starts with "USR:", is visible only when the owner equals the
    ''' given user id. Any other item with an empty permitted-group list is visible to everyone.
    ''' Otherwise the result depends on KeyList.Contains applied to the user's workflow groups.
    ''' </summary>
    Public Function IsVisibleToUser(rstrUserObjectId As String, rzUsersWorkflowGroups As KeyList) As Boolean
        If Me.PublishingOptions.IsPrivate Then
            Return (Me.PublishingOptions.Owner = rstrUserObjectId)
        Else
            If Me.PublishingOptions.PermittedGroups.Count = 0 Then
                Return True
            Else
                Return Me.PublishingOptions.PermittedGroups.Contains(rzUsersWorkflowGroups)
            End If
        End If
    End Function


    ''' <summary>
    ''' Records the object id as changing from empty to its current value, then adds the entries
    ''' produced by the options.
    ''' </summary>
    Public Overridable Function GetAuditDetailsForCreate(rzCache As CacheBase) As FieldActionsList
        Dim lzFieldActionsList As New FieldActionsList
        lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Object Id", "", Me.ObjectID))
        lzFieldActionsList.Add(Me.mzPublishingOptions.GetAuditDetailsForCreate(rzCache))
        Return lzFieldActionsList
    End Function

    ''' <summary>
    ''' Mirrors the create audit, with the current values as the old side and empty text as the new
    ''' side.
    ''' </summary>
    Public Overridable Function GetAuditDetailsForDelete(rzCache As CacheBase) As FieldActionsList
        Dim lzFieldActionsList As New FieldActionsList
        lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Object Id", Me.ObjectID, ""))
        lzFieldActionsList.Add(Me.mzPublishingOptions.GetAuditDetailsForDelete(rzCache))
        Return lzFieldActionsList
    End Function

    ''' <summary>
    ''' Only the options are compared, so a changed object id produces no entry here.
    ''' </summary>
    Public Overridable Function GetAuditDetailsForUpdate(rzCache As CacheBase, rzOriginalItem As PublishableItem) As FieldActionsList
        Return Me.mzPublishingOptions.GetAuditDetailsForUpdate(rzCache, rzOriginalItem.PublishingOptions)
    End Function

#End Region

End Class

#Region " PublishableItemCollection "

''' <summary>
''' Members are keyed by ObjectID, so an item added before SetObjectID is stored under the empty
''' string.
''' </summary>
Public Class PublishableItemCollection
    Inherits SerializableKeyedCollectionBase

#Region " Constructors "

    Public Sub New()
    End Sub

    Public Sub New(rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

#End Region

#Region " Methods " ' ------------------------------------------------------------------------------

    ''' <summary>
    ''' Builds the concrete item for a serialized member through GetPublishableItem, so a member
    ''' with an unknown class name throws.
    ''' </summary>
    Protected Overrides Sub NewMember(rzSO As SerializedObject)
        Me.Add(PublishableItem.GetPublishableItem(rzSO))
    End Sub

    Public Overloads Sub Add(rzPublishableItem As PublishableItem)
        MyBase.AddItem(rzPublishableItem, rzPublishableItem.ObjectID)
    End Sub

    Public Overloads Sub AddReplace(rzPublishableItem As PublishableItem)
        MyBase.AddReplaceItem(rzPublishableItem, rzPublishableItem.ObjectID)
    End Sub
#End Region

#Region " Properties " ' ---------------------------------------------------------------------------

    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Int32) As PublishableItem
        Get
            Return MyBase.Item(rintIndex)
        End Get
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal rstrObjID As String) As PublishableItem
        Get
            Return MyBase.Item(rstrObjID)
        End Get
    End Property

    ''' <summary>
    ''' The caller must know the entry's concrete type, because a Dashboard entry cannot be returned
    ''' as a UserQuery, and the reverse holds for GetDashboard.
    ''' </summary>
    Public Overloads Function GetUserQuery(ByVal rintIndex As Int32) As UserQuery
        Return MyBase.Item(rintIndex)
    End Function

    Public Overloads Function GetUserQuery(ByVal rstrObjID As String) As UserQuery
        Return MyBase.Item(rstrObjID)
    End Function

    Public Overloads Function GetDashboard(ByVal rintIndex As Int32) As Dashboard
        Return MyBase.Item(rintIndex)
    End Function

    Public Overloads Function GetDashboard(ByVal rstrObjID As String) As Dashboard
        Return MyBase.Item(rstrObjID)
    End Function
#End Region

End Class
#End Region

''' <summary>
''' Holds the publishing settings of an item and compares two snapshots of them for change detection
''' and auditing.
''' </summary>
Public Class PublishingOptions
    Implements ICimeraSerializable, ICimeraSerializableXML


#Region " Constructors "
    ''' <summary>
    ''' A Nothing group list is replaced by an empty KeyList so the loops in IsChanged and the audit
    ''' methods can iterate without null checks.
    ''' </summary>
    Public Sub New(rstrName As String, rstrShortcutCategory As String, rstrDesc As String, rstrOwner As String, rzPermittedGroups As KeyList)

        mstrName = rstrName
        mstrShortcutCategory = rstrShortcutCategory
        mstrDesc = rstrDesc
        mstrOwner = rstrOwner
        If rzPermittedGroups Is Nothing Then
            mzPermittedGroups = New KeyList
        Else
            mzPermittedGroups = rzPermittedGroups
        End If
    End Sub

#End Region

#Region "IsChanged"

    ''' <summary>
    ''' Compares the four text fields and then checks the groups in both directions, so an added or
    ''' a removed group is detected whatever the order. Duplicates are not counted: {A, A} against
    ''' {A} is reported unchanged. GetAuditDetailsForUpdate lists no group entries, so a change to
    ''' the groups alone returns True here but produces an empty update audit.
    ''' </summary>
    Public Function IsChanged(rzOriginalOptions As PublishingOptions) As Boolean

        If rzOriginalOptions.Name <> Me.Name Then Return True
        If rzOriginalOptions.ShortcutCategory <> Me.ShortcutCategory Then Return True
        If rzOriginalOptions.Description <> Me.Description Then Return True
        If rzOriginalOptions.Owner <> Me.Owner Then Return True

        For Each lstrPermittedGroup As String In rzOriginalOptions.PermittedGroups
            If Not Me.PermittedGroups.Contains(lstrPermittedGroup) Then Return True
        Next

        For Each lstrPermittedGroup As String In Me.PermittedGroups
            If Not rzOriginalOptions.PermittedGroups.Contains(lstrPermittedGroup) Then Return True
        Next

        Return False

    End Function
#End Region

#Region " Members "
    Dim mstrName As String
    Dim mstrShortcutCategory As String
    Dim mstrDesc As String
    Dim mstrOwner As String
    ''' <summary>
    ''' Every constructor assigns a KeyList here, so this field is never Nothing after construction.
    ''' </summary>
    Dim mzPermittedGroups As KeyList
#End Region

#Region " Methods "

    ''' <summary>
    ''' The two tests are independent. An owner with neither prefix is neither public nor private,
    ''' and a Nothing owner throws.
    ''' </summary>
    Public Function IsPublic() As Boolean
        Return mstrOwner.StartsWith("GRP:")
    End Function

    Public Function IsPrivate() As Boolean
        Return mstrOwner.StartsWith("USR:")
    End Function

    ''' <summary>
    ''' Copies by round-tripping through SerializeObject, which gives the copy its own KeyList of
    ''' groups.
    ''' </summary>
    Public Function Clone() As PublishingOptions
        Return New PublishingOptions(SerializeObject)
    End Function

#End Region

#Region " Serialization "
    ''' <summary>
    ''' Indexes 0 to 4 follow the argument order of SerializeObject, with the groups stored as a
    ''' nested object.
    ''' </summary>
    Public Sub New(rzSO As SerializedObject)
        mstrName = rzSO.GetString(0)
        mstrShortcutCategory = rzSO.GetString(1)
        mstrDesc = rzSO.GetString(2)
        mstrOwner = rzSO.GetString(3)
        mzPermittedGroups = New KeyList(rzSO.GetSO(4))
    End Sub

    Public Overridable Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrName, mstrShortcutCategory, mstrDesc, mstrOwner, mzPermittedGroups)
    End Function

    ''' <summary>
    ''' The groups arrive as one value and are parsed by the KeyList string constructor, which must
    ''' accept the KeyList.ToString text that XMLSerializeObject writes. The category element is
    ''' named "Category".
    ''' </summary>
    Public Sub New(rzXmlSerializedObject As XMLSerializedObject)
        mstrName = rzXmlSerializedObject.GetValue("Name")
        mstrShortcutCategory = rzXmlSerializedObject.GetValue("Category")
        mstrDesc = rzXmlSerializedObject.GetValue("Description")
        mstrOwner = rzXmlSerializedObject.GetValue("Owner")
        mzPermittedGroups = New KeyList(rzXmlSerializedObject.GetValue("PermittedGroups"))
    End Sub

    ''' <summary>
    ''' Serialize these publishing options to XML
    ''' </summary>
    Public Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing,
                                                rzXMLSerializer.CreateNode("Name", mstrName),
                                                rzXMLSerializer.CreateNode("Category", mstrShortcutCategory),
                                                rzXMLSerializer.CreateNode("Description", mstrDesc),
                                                rzXMLSerializer.CreateNode("Owner", mstrOwner),
                                                rzXMLSerializer.CreateNode("PermittedGroups", mzPermittedGroups.ToString))
    End Function
#End Region

#Region " Properties "
    Public ReadOnly Property Name As String
        Get
            Return mstrName
        End Get
    End Property

    ''' <summary>
    ''' Every owner that is not "USR:", including one with no prefix at all, gets the suffix. For
    ''' example, "Sales" owned by a group displays as "Sales [public]".
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            If IsPrivate() Then
                Return mstrName
            Else
                Return mstrName & " [public]"
            End If
        End Get
    End Property

    Public ReadOnly Property ShortcutCategory As String
        Get
            Return mstrShortcutCategory
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return mstrDesc
        End Get
    End Property
    Public ReadOnly Property Owner As String
        Get
            Return mstrOwner
        End Get
    End Property
    Public ReadOnly Property PermittedGroups As KeyList
        Get
            Return mzPermittedGroups
        End Get
    End Property


    ''' <summary>
    ''' Name and Owner are always recorded, and the owner is turned into readable text by the cache.
    ''' Groups are listed only for a "GRP:" owner and only for ids the cache knows. The group entry
    ''' is added only if at least one id resolves, and the description and category are added only
    ''' when they are non-empty.
    ''' </summary>
    Public Function GetAuditDetailsForCreate(rzCache As CacheBase) As FieldActionsList
        Dim lzFieldActionsList As New FieldActionsList

        lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Name", "", Me.Name))
        lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Owner", "", rzCache.ToString(Me.Owner)))

        If Me.Owner.StartsWith("GRP:") Then
            Dim gzPermittedGroups As New Strings
            For Each lstrPermittedGroup As String In Me.PermittedGroups
                If rzCache.Exists(lstrPermittedGroup) Then
                    gzPermittedGroups.Add(rzCache.ToString(lstrPermittedGroup))
                End If
            Next
            If gzPermittedGroups.Count > 0 Then
                lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Permitted Groups", "", gzPermittedGroups.ToString))
            End If
        End If

        If Me.Description <> "" Then
            lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Description", "", Me.Description))
        End If

        If Me.ShortcutCategory <> "" Then
            lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Shortcut Category", "", Me.ShortcutCategory))
        End If

        Return lzFieldActionsList
    End Function

    ''' <summary>
    ''' Mirrors GetAuditDetailsForCreate with the values on the old side, using the same filtering
    ''' rules for groups and empty fields.
    ''' </summary>
    Public Function GetAuditDetailsForDelete(rzCache As CacheBase) As FieldActionsList
        Dim lzFieldActionsList As New FieldActionsList

        lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Name", Me.Name, ""))
        lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Owner", rzCache.ToString(Me.Owner), ""))

        If Me.Owner.StartsWith("GRP:") Then
            Dim gzPermittedGroups As New Strings
            For Each lstrPermittedGroup As String In Me.PermittedGroups
                If rzCache.Exists(lstrPermittedGroup) Then
                    gzPermittedGroups.Add(rzCache.ToString(lstrPermittedGroup))
                End If
            Next
            If gzPermittedGroups.Count > 0 Then
                lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Permitted Groups", gzPermittedGroups.ToString, ""))
            End If
        End If

        If Me.Description <> "" Then
            lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Description", Me.Description, ""))
        End If

        If Me.ShortcutCategory <> "" Then
            lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Shortcut Category", Me.ShortcutCategory, ""))
        End If

        Return lzFieldActionsList
    End Function


    ''' <summary>
    ''' Adds an entry only for each field that differs, with both owner values resolved through the
    ''' cache. When nothing differs, the list is empty.
    ''' </summary>
    Public Function GetAuditDetailsForUpdate(rzCache As CacheBase, rzOriginalOptions As PublishingOptions) As FieldActionsList
        Dim lzFieldActionsList As New FieldActionsList

        If rzOriginalOptions.Name <> Me.Name Then
            lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Name", rzOriginalOptions.Name, Me.Name))
        End If

        If rzOriginalOptions.Owner <> Me.Owner Then
            lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Owner", rzCache.ToString(rzOriginalOptions.Owner), rzCache.ToString(Me.Owner)))
        End If


        If rzOriginalOptions.Description <> Me.Description Then
            lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Description", rzOriginalOptions.Description, Me.Description))
        End If

        If rzOriginalOptions.ShortcutCategory <> Me.ShortcutCategory Then
            lzFieldActionsList.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Shortcut Category", rzOriginalOptions.ShortcutCategory, Me.ShortcutCategory))
        End If

        Return lzFieldActionsList
    End Function

#End Region


End Class
