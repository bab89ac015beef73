''' <summary>
''' Describes one kind of item a link may reach: an object kind (non-versionable item, versionable
''' stem, or version), an item type ID, and a list of status IDs, where an empty list places no
''' status limit in ValidLinkPart.MatchesItem. It is built directly from values, or from criteria
''' text whose type and status names are resolved against the cache, throwing ParseException on
''' failure, or from positional or XML serialized data. CacheValidation later rechecks a stored
''' criterion against the cache. ToString(rzCache) renders it with the type name, [Stem] or
''' [Version], and {status names}.
''' </summary>
Public Class ValidTypeCriteria
    Implements ICimeraSerializableXML
    Implements IEquatable(Of ValidTypeCriteria)

#Region "Constructors"

    Public Sub New(ByVal reCIObjType As CIObject.CIObjectType, ByVal rstrCIType As String, ByVal rstrStatusCSV As String)
        ' The CSV text becomes the status list through KeyList's own constructor.
        Me.New(reCIObjType, rstrCIType, New KeyList(rstrStatusCSV))
    End Sub

    Public Sub New(ByVal reCIObjType As CIObject.CIObjectType, ByVal rstrCITypeID As String, ByVal rzValidStatusList As KeyList)
        Me.meCIObjType = reCIObjType
        ' The type ID is upper-cased here and in the XML constructor. The text-parsing constructor
        ' stores the item type's ObjectID and the positional one stores the read text, both
        ' without upper-casing.
        Me.mstrCITypeID = rstrCITypeID.ToUpper()
        Me.mzValidStatusList = rzValidStatusList
    End Sub

    Public Sub New(ByVal rstrTypeName As String, ByVal rstrObjectType As String, ByVal rstrStatusList As String, ByVal rzCache As CacheBase)
        Dim lzItemType As ItemType
        ' The name or ID is looked up among built item types; no match ends construction with a
        ' ParseException quoting the trimmed text.
        lzItemType = rzCache.CITypes.BuiltItemTypes.FindByNameOrId(rstrTypeName)
        If lzItemType Is Nothing Then
            Throw New ParseException("Invalid Item Type '" & rstrTypeName.Trim & "'")
        Else
            Me.mstrCITypeID = lzItemType.ObjectID

            ' This default holds unless the object-type text names a component.
            Me.meCIObjType = CIObject.CIObjectType.NonVersionableCI
            ' The text is trimmed and upper-cased, so " stem " counts as STEM. A versionable type
            ' must name Stem or Version. A non-versionable type fails if it names either, but any
            ' other text, such as "Foo" or nothing, leaves it NonVersionableCI.
            Select Case rstrObjectType.Trim.ToUpper
                Case "STEM"
                    If lzItemType.IsVersionable Then
                        Me.meCIObjType = CIObject.CIObjectType.VersionableCIStem
                    Else
                        Throw New ParseException("Item Type '" & rstrTypeName.Trim & "' is not versionable and does not have a Stem component")
                    End If
                Case "VERSION"
                    If lzItemType.IsVersionable Then
                        Me.meCIObjType = CIObject.CIObjectType.CIVersion
                    Else
                        Throw New ParseException("Item Type '" & rstrTypeName.Trim & "' is not versionable and does not have a Version component")
                    End If
                Case Else
                    If lzItemType.IsVersionable Then
                        Throw New ParseException("Item Type '" & rstrTypeName.Trim & "' is versionable. Must specify Stem or Version component")
                    Else
                        'No problem: Default CIObjectType.NonVersionableCI has already been assigned
                    End If
            End Select

            Me.mzValidStatusList = New KeyList
            ' Each status name or ID is resolved and stored as the status's ObjectID; the first
            ' one that fails throws.
            Dim lzStrings As New Strings(rstrStatusList)
            ' An empty lifecycle ID means the type has no lifecycle, so any status at all is an
            ' error, reported using the first entry.
            If lzItemType.LifeCycleObjectId = "" Then
                'If Item Type has no LC, then don't bother even looking for Status
                If lzStrings.Count > 0 Then
                    Throw New ParseException("Invalid Status '" & lzStrings.Item(0).Trim & "'")
                End If
            Else
                'Limitation Statuses must be from this LC
                Dim lzLCStatusList As StatusCollection
                ' Parsing accepts only statuses from this type's own lifecycle, whereas
                ' CacheValidation also accepts statuses from descendant types.
                lzLCStatusList = rzCache.LifeCycles.Item(lzItemType.LifeCycleObjectId).GetAllStatuses(rzCache)
                For Each lstrStatus As String In lzStrings
                    Dim lzStatus As Status
                    lzStatus = lzLCStatusList.FindByNameOrId(lstrStatus)
                    If lzStatus Is Nothing Then
                        Throw New ParseException("Invalid Status '" & lstrStatus.Trim & "'")
                    Else
                        Me.mzValidStatusList.Add(lzStatus.ObjectID)
                    End If
                Next
            End If
        End If
    End Sub

#End Region

#Region "Clone, Serialization- Deserialize"
    Public Sub New(ByVal rzSO As SerializedObject)
        ' Positions 0 to 2 follow SerializeObject's array; the object type comes back as text and
        ' is converted implicitly to the enum.
        Me.meCIObjType = rzSO.GetString(0)
        Me.mstrCITypeID = rzSO.GetString(1)
        Me.mzValidStatusList = New KeyList(rzSO.GetSO(2))
    End Sub
#End Region

#Region "Clone, Serialization- Serialize"
    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Return New SerializedObject(Me.GetType.Name, Nothing, New Object() {Me.meCIObjType, Me.mstrCITypeID, mzValidStatusList})
    End Function
#End Region

#Region "XML Serialization- Deserialize/ItemTypeXML"

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        ' Node names match those written by XMLSerializeObject, and the object type is stored as
        ' its integer value.
        Me.meCIObjType = CType(rzXMLSerializedObject.GetValue("CIObjType"), Integer)
        Me.mstrCITypeID = rzXMLSerializedObject.GetValue("CITypeObjID").ToUpper
        Me.mzValidStatusList = New KeyList(rzXMLSerializedObject.GetSerializedObject("ValidStatusList"))
    End Sub

#End Region

#Region "XML Serialization- Serialize/ItemTypeXML"
    Public Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, New System.Xml.XmlNode() {rzXMLSerializer.CreateNode("CIObjType", CInt(Me.CIObjType)), rzXMLSerializer.CreateNode("CITypeObjID", Me.CITypeID), rzXMLSerializer.CreateNode("ValidStatusList", Me.mzValidStatusList)})
    End Function

#End Region

#Region "Cache Methods"

    ''' <summary>
    ''' Checks run in this order: object kind, type existence, status existence, then lifecycle
    ''' membership. A missing type or a missing status ends the method, because the later steps
    ''' fetch them by ID.
    ''' </summary>
    Public Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
        'Check for valid ObjType
        If CIObjType <> CIObject.CIObjectType.NonVersionableCI AndAlso
                CIObjType <> CIObject.CIObjectType.VersionableCIStem AndAlso
                CIObjType <> CIObject.CIObjectType.CIVersion Then
            rzCacheMsgs.AddError("ValidTypeCriteria has been given an Object Type of '" & CIObjType.ToString & "'. It must be 'Item', 'Stem' or 'Version'. ")
        End If
        If rzCache.CITypes.Exists(Me.CITypeID) = False Then
            rzCacheMsgs.AddError("ValidTypeCriteria has been given an Item Type of """ & Me.CITypeID & """ which does does not exist.")
            Exit Sub
        End If
        Dim lzItemType As ItemType = rzCache.CITypes.Item(Me.CITypeID)
        Dim lstrError As String = "ValidTypeCriteria Error, Item Type: " & lzItemType.Name & ". "
        For Each lstrStatusID As String In Me.ValidStatusList
            If rzCache.Statuses.Exists(lstrStatusID) = False Then
                rzCacheMsgs.AddError(lstrError & "Status """ & lstrStatusID & """ does not exist.")
                Exit Sub
            End If
        Next

        ' Statuses are pooled from the lifecycles of every built type that GetDescendents returns
        ' for this type; types whose lifecycle ID is not in the cache add nothing. Example: a
        ' status used only by descendant type B's lifecycle is accepted on a criterion for parent
        ' type A.
        Dim lzTypeIDs As KeyList = rzCache.CITypes.GetDescendents(Me.CITypeID)

        Dim lzStatusIDs As New KeyList
        For Each lzType As ItemType In rzCache.CITypes.GetItemTypesFromItemTypeIDs(lzTypeIDs, ItemTypes.eRawOrBuilt.Built)
            If rzCache.LifeCycles.Exists(lzType.LifeCycleObjectId) Then
                Dim lzLifeCycle As LifeCycle = rzCache.LifeCycles.Item(lzType.LifeCycleObjectId)
                lzStatusIDs.AddIfNotPresent(lzLifeCycle.GetAllStatusIDs())
            End If
        Next

        ' Each status outside the pool is reported separately, unlike the existence check above,
        ' which stops at the first.
        For Each lstrStatusID As String In Me.ValidStatusList
            If lzStatusIDs.Contains(lstrStatusID) = False Then
                Dim lzStatus As Status = rzCache.Statuses.Item(lstrStatusID)
                rzCacheMsgs.AddError(lstrError & "Status '" & lzStatus.Name & " (" & lzStatus.ObjectID & ")' is not in the Lifecycle used by '" & lzItemType.Name & "' nor any Item Type that inherits it.")
            End If
        Next
    End Sub
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' These fields are set only by the constructors and exposed through read-only properties.
    ''' </summary>
    Private meCIObjType As CIObject.CIObjectType

    Private mstrCITypeID As String

    Private mzValidStatusList As KeyList
    Public ReadOnly Property CIObjType As CIObject.CIObjectType
        Get
            Return Me.meCIObjType
        End Get
    End Property

    Public ReadOnly Property CITypeID As String
        Get
            Return Me.mstrCITypeID
        End Get
    End Property

    Public ReadOnly Property ValidStatusList As KeyList
        Get
            Return Me.mzValidStatusList
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Starts from the type's name and adds " [Stem]" or " [Version]" for those kinds, with nothing
    ''' for non-versionable. It appends " {names}" only when the status list is non-empty, turning
    ''' status IDs back into names through the cache.
    ''' </summary>
    Public Function ToString(ByVal rzCache As CacheBase) As String
        Dim lstrString As String
        lstrString = rzCache.CITypes.Item(Me.mstrCITypeID).Name
        If meCIObjType = CIObject.CIObjectType.VersionableCIStem Then
            lstrString &= " [Stem]"
        ElseIf meCIObjType = CIObject.CIObjectType.CIVersion Then
            lstrString &= " [Version]"
        End If

        Dim lzStatuses As New Strings
        For Each lstrStatusID As String In Me.mzValidStatusList
            lzStatuses.Add(rzCache.Statuses.Item(lstrStatusID).Name)
        Next

        If lzStatuses.Count > 0 Then
            lstrString = lstrString & " {" & lzStatuses.ToString & "}"
        End If

        Return lstrString
    End Function

    ''' <summary>
    ''' Thrown by the text-parsing constructor; ValidLinkTypes catches exceptions of this type and
    ''' skips the entry when asked to ignore errors.
    ''' </summary>
    Public Class ParseException
        Inherits System.Exception
        Public Sub New(ByVal rstrMessage As String)
            MyBase.New(rstrMessage)
        End Sub
    End Class
#Region " IEquatable(Of ValidTypeCriteria) Support "

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If TypeOf obj Is ValidTypeCriteria Then
            Return Me.Equals(DirectCast(obj, ValidTypeCriteria))
        End If
        Return False
    End Function

    ''' <summary>
    ''' The status lists are compared with KeyList's two-argument Equals, called here with True.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As ValidTypeCriteria) As Boolean Implements System.IEquatable(Of ValidTypeCriteria).Equals
        If other Is Nothing Then
            Return False
        ElseIf Me.CIObjType <> other.CIObjType Then
            Return False
        ElseIf Me.CITypeID <> other.CITypeID Then
            Return False
        ElseIf Not Me.ValidStatusList.Equals(other.ValidStatusList, True) Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region


End Class
