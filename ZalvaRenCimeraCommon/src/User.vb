' Defines the group and user records kept in the cache, along with the keyed collections that hold
' them. GroupMemberList pairs an upper-cased group ID with a KeyList of member IDs. Group and the
' two collections rebuild themselves from a SerializedObject whose positional fields must match
' what SerializeObject writes; the binary serialization constructors also route through that form.
' Group also supports XML, audit records and cache validation. GroupCollection and UserCollection
' are keyed by ObjectID and add linear lookups by name or user ID. GroupCollection can also build
' a CIQuery that finds CIs whose group-type fields name given groups.
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Linq
Imports System.Security.Cryptography

<Serializable()>
Public Class GroupMemberList
    Implements System.Runtime.Serialization.ISerializable, ICimeraSerializable

    ''' <summary>
    ''' Upper-cased only by the string constructor; the SerializedObject constructor stores whatever
    ''' was serialized.
    ''' </summary>
    Private mstrGroupID As String

    Private mzMemberIDs As KeyList

    Public Sub New(ByVal rstrGroupID As String)
        ' ToUpper throws if rstrGroupID is Nothing.
        mstrGroupID = rstrGroupID.ToUpper
        mzMemberIDs = New KeyList()
    End Sub
    'for serialization
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' The binary form carries the whole object as one string under "BASE", written by
        ' GetObjectData, so both directions go through the SerializedObject form.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("BASE", Me.SerializeObject().ToString, GetType(System.String))
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Reads field 0 as the group ID and field 1 as the member KeyList; this order must stay in
    ''' step with SerializeObject.
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)
        mstrGroupID = rzSO.GetString(0)
        mzMemberIDs = New KeyList(rzSO.GetSO(1))

    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        ' Writes the type name, then Nothing, then the values in the positions read back by the
        ' SerializedObject constructor.
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrGroupID, mzMemberIDs)

    End Function

#End Region

    Public ReadOnly Property GroupID As String
        Get
            Return mstrGroupID
        End Get
    End Property

    ''' <summary>
    ''' Returns the held KeyList itself, so a caller adding or removing IDs changes this object.
    ''' </summary>
    Public ReadOnly Property MemberIDs As KeyList
        Get
            Return mzMemberIDs
        End Get
    End Property

End Class

<Serializable()>
Public Class GroupCollection
    Inherits SerializableKeyedCollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Override hook that turns one serialized entry into a Group and adds it under its ObjectID.
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzSO As ZalvaRen.Cimera.Common.SerializedObject)
        Me.Add(New Group(rzSO))
    End Sub

#Region "Serialization"

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.new(rzSO)
    End Sub

#End Region

    ''' <summary>
    ''' Shadows the base Add so entries are always keyed by the group's ObjectID.
    ''' </summary>
    Public Shadows Sub Add(ByVal rzGroup As Group)
        MyBase.AddItem(rzGroup, rzGroup.ObjectID)
    End Sub

    Public Sub AddReplace(ByVal rzGroup As Group)
        MyBase.AddReplaceItem(rzGroup, rzGroup.ObjectID)
    End Sub

    Default Public Shadows ReadOnly Property Item(ByVal rintIndex As Integer) As Group
        Get
            Return MyBase.Item(rintIndex)
        End Get
    End Property

    Default Public Shadows ReadOnly Property Item(ByVal rstrGroupID As String) As Group
        Get
            Return MyBase.Item(rstrGroupID)
        End Get
    End Property

    ''' <summary>
    ''' The result holds only groups whose IsWorkflow flag is set, in this collection's enumeration
    ''' order.
    ''' </summary>
    Public Function GetWorkflowGroups() As GroupCollection
        Dim lzGroups As New GroupCollection()
        For Each lzGroup As Group In Me
            If lzGroup.IsWorkflow Then lzGroups.Add(lzGroup)
        Next
        Return lzGroups
    End Function

    ''' <summary>
    ''' Covers every key held, so the result has one entry per distinct group name.
    ''' </summary>
    Public Function GetGroupNames() As Strings
        Return Me.GetGroupNames(Me.KeyList)
    End Function

    ''' <summary>
    ''' IDs that are not keys are skipped silently, and duplicate names collapse through
    ''' AddIfNotPresent; for example, {"GRP:1", "GRP:9"} with only GRP:1 present yields just GRP:1's
    ''' name.
    ''' </summary>
    Public Function GetGroupNames(ByVal rzGroupIDs As KeyList) As Strings
        Dim lzList As New Strings()
        For Each lstrGroupID As String In rzGroupIDs
            If Me.Exists(lstrGroupID) Then
                lzList.AddIfNotPresent(Me.Item(lstrGroupID).Name)
            End If
        Next
        Return lzList

    End Function

    ''' <summary>
    ''' An argument starting with "GRP:" is returned unchanged without checking that it exists.
    ''' Otherwise the upper-cased group name is compared with the argument as given, so the caller
    ''' must pass it upper-cased: "ADMINS" can match, but "Admins" never does. Returns "" when
    ''' nothing matches.
    ''' </summary>
    Public Function GetGroupObjID(ByVal rstrGROUPNAME As String) As String
        If rstrGROUPNAME.StartsWith("GRP:") Then
            Return rstrGROUPNAME
        End If

        For Each lzGroup As Group In Me
            If lzGroup.Name.ToUpper = rstrGROUPNAME Then
                Return lzGroup.ObjectID
            End If
        Next
        Return ""
    End Function

    Public Function FindByNameOrId(rNameOrId As String) As Group
        ' Trimming first means a key or name with surrounding spaces still resolves; Trim throws
        ' on Nothing.
        rNameOrId = rNameOrId.Trim

        ' A key match wins over a name match, so a group whose name equals another group's
        ' ObjectID is reached only by that ID.
        If Me.Exists(rNameOrId) Then
            Return Me.Item(rNameOrId)
        Else
            Return Me.FindByName(rNameOrId)
        End If
    End Function

    ''' <summary>
    ''' Returns the first group, in enumeration order, whose name equals the trimmed argument under
    ''' an ordinal, case-insensitive comparison; returns Nothing if none does.
    ''' </summary>
    Public Function FindByName(rName As String) As Group
        rName = rName.Trim

        For Each lobjGroup As Group In Me
            If lobjGroup.Name.Equals(rName, StringComparison.OrdinalIgnoreCase) Then
                Return lobjGroup
            End If
        Next

        Return Nothing
    End Function

#Region "Query Builders"

    ''' <summary>
    ''' Returns a CIQuery for Version CI Stems, CI Versions where any user type field (CITYPE, field.relatedgroup = Group(s))
    ''' Does not include O$CIOWNER or O$CIASSIGNEE. If the size of rzGroupIDs is zero, then NOTHING is returned
    ''' If the query can not be built, then NOTHING is returned
    ''' ObjectId is all that is returned; Update level is "current"
    ''' </summary>
    Public Shared Function BuildQuery_GroupsAnyUserField(rzCache As CacheBase,
                          ByVal rzGroupIDs As KeyList,
                          rstrItemTypeIDReqdForNamedQuery As String) As CIQuery
        ' An empty or missing group list yields Nothing rather than a query that matches nothing.
        If rzGroupIDs Is Nothing OrElse rzGroupIDs.Count = 0 Then Return Nothing


        Try
            Dim lzFieldIDs As New KeyList
            ' Collects item and version field definition IDs for all three group field types;
            ' AddIfNotPresent keeps a field shared by several types from being queried twice.
            With rzCache.CITypes.GetFieldDefsOfFieldType(FieldDef.FieldType.Group)
                lzFieldIDs.AddIfNotPresent(.ItemFieldDefs.KeyList)
                lzFieldIDs.AddIfNotPresent(.VersionFieldDefs.KeyList)
            End With
            With rzCache.CITypes.GetFieldDefsOfFieldType(FieldDef.FieldType.Group_OptUser)
                lzFieldIDs.AddIfNotPresent(.ItemFieldDefs.KeyList)
                lzFieldIDs.AddIfNotPresent(.VersionFieldDefs.KeyList)
            End With
            With rzCache.CITypes.GetFieldDefsOfFieldType(FieldDef.FieldType.Group_User)
                lzFieldIDs.AddIfNotPresent(.ItemFieldDefs.KeyList)
                lzFieldIDs.AddIfNotPresent(.VersionFieldDefs.KeyList)
            End With

            ' The owner and assignee fields are dropped here even when they are group-typed.
            lzFieldIDs.RemoveIfPresent("FLD:O$CIOWNER")
            lzFieldIDs.RemoveIfPresent("FLD:O$CIASSIGNEE")

            ' When no group fields are defined, there is nothing to search, so Nothing is
            ' returned.
            If lzFieldIDs.Count = 0 Then Return Nothing

            'all field values
            Dim lzfieldValues As New Strings
            ' Each group contributes three patterns, so "GRP:7" gives "GRP:7/USR:%", "GRP:7/" and
            ' "GRP:7". These cover a stored group-plus-user value, a group with a trailing slash,
            ' and a bare group.
            For Each lstrUserGroupID As String In rzGroupIDs
                lzfieldValues.Add(lstrUserGroupID & "/USR:%")
                lzfieldValues.Add(lstrUserGroupID & "/")
                lzfieldValues.Add(lstrUserGroupID)
            Next

            ' One INLIKE condition per field, joined by OR, so a CI matches when any group field
            ' holds any of the patterns.
            Dim lzQueryORFieldIDs As New QueryOR
            For Each lstrFieldID As String In lzFieldIDs
                lzQueryORFieldIDs.QueryBlocks.Add(New QueryCondition(lstrFieldID, QueryCondition.QueryOperator.eINLIKE, lzfieldValues))
            Next

            'if we have an item type, then we need the CITYPE =
            Dim lblkQuery As QueryBlock
            ' With no item type, the OR block is the whole query; otherwise it is ANDed with an
            ' O$CITYPE equality test.
            If rstrItemTypeIDReqdForNamedQuery = "" Then
                lblkQuery = lzQueryORFieldIDs
            Else
                Dim lzQCItemType As New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.eEQ, rstrItemTypeIDReqdForNamedQuery)
                lblkQuery = New QueryAND(lzQCItemType, lzQueryORFieldIDs)
            End If

            ' Searches non-versionable CIs, versionable stems and versions, returning object-spec
            ' detail for each.
            Return New CIQuery(CIObject.CIObjectType.NonVersionableCI Or
                                   CIObject.CIObjectType.VersionableCIStem Or
                                   CIObject.CIObjectType.CIVersion,
                                   ge_CIDetail.eObjectSpec, ge_CIDetail.eObjectSpec, ge_CIDetail.eObjectSpec,
                                   lblkQuery, False, False, Nothing, False)

        Catch ex As Exception
            ' Any failure while building is rethrown with a context header, keeping the original
            ' exception text in the message.
            Throw New Exception("GroupCollection::QueryItems_GroupsAnyUserField" & vbCrLf &
                                "Error building CIQuery" & vbCrLf &
                                ex.ToString & vbCrLf & vbCrLf)
        End Try

    End Function

#End Region

End Class

<Serializable()>
Public Class Group
    Inherits CacheObject

    ''' <summary>
    ''' Used both as the ObjectID prefix checked by ValidateObjectId and as the value of
    ''' GetObjectIdPrefix.
    ''' </summary>
    Public Const OBJECTID_PREFIX As String = "GRP"

    Private mstrName As String
    Private mstrDesc As String
    Private mzEmailNotifyees As Strings
    ''' <summary>
    ''' Written to and read from XML under the element name "IsEnabled".
    ''' </summary>
    Private mblnWorkflow As Boolean

    Public Sub New(ByVal rstrObjID As String, ByVal rstrName As String, ByVal rstrDesc As String, ByVal rblnWorkflow As Boolean, rzEmailNotifyees As Strings, ByVal rintLastCacheUpdateLevel As Int32)
        MyBase.New(rstrObjID, rintLastCacheUpdateLevel)
        mstrName = rstrName
        mstrDesc = rstrDesc
        mblnWorkflow = rblnWorkflow
        mzEmailNotifyees = rzEmailNotifyees
    End Sub
    'for serialization
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Me.New(New ZalvaRen.Cimera.Common.SerializedObject(info.GetString("BASE")))
    End Sub

#Region "Serialization"
    Public Sub New(ByVal rzSO As SerializedObject)
        ' Positional layout: 0 ObjID, 1 cache update level, 2 name, 3 description, 4 workflow
        ' flag, 5 notifyees as a single string. It must match the argument order in
        ' SerializeObject.
        MyBase.New(rzSO.GetString(0), Convert.ToInt32(rzSO.GetString(1)))
        mstrName = rzSO.GetString(2)
        mstrDesc = rzSO.GetString(3)
        ' The stored string is converted implicitly to Boolean.
        mblnWorkflow = rzSO.GetString(4)
        ' Notifyees round-trip through Strings.ToString on write and the Strings string
        ' constructor on read.
        mzEmailNotifyees = New Strings(rzSO.GetString(5))
    End Sub

    Public Overrides Function SerializeObject() As SerializedObject
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrObjID, MyBase.CacheUpdateLevel, mstrName, mstrDesc, mblnWorkflow, mzEmailNotifyees.ToString)

    End Function

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject.GetValue("ObjID"),
                           Convert.ToInt32(rzXMLSerializedObject.GetValue("CacheUpdateLevel")))
        mstrName = rzXMLSerializedObject.GetValue("Name")
        mstrDesc = rzXMLSerializedObject.GetValue("Description")

        ' When the element is absent, the workflow flag defaults to True.
        If rzXMLSerializedObject.Exists("IsEnabled") Then
            mblnWorkflow = rzXMLSerializedObject.GetValue("IsEnabled")
        Else
            mblnWorkflow = True
        End If

        ' When the element is absent, the notifyee list is empty rather than Nothing, so Notifyees
        ' can be enumerated safely in CacheValidation and IsChanged.
        If rzXMLSerializedObject.Exists("EmailNotifees") Then
            mzEmailNotifyees = New Strings(rzXMLSerializedObject.GetSerializedObject("EmailNotifees"))
        Else
            mzEmailNotifyees = New Strings()
        End If
    End Sub

    ''' <summary>
    ''' The element names here must match those read by the XML constructor, including the
    ''' "EmailNotifees" spelling.
    ''' </summary>
    Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
        Return rzXMLSerializer.CreateObjectNode(
            Me.GetType.Name, Nothing,
            rzXMLSerializer.CreateNode("ObjID", mstrObjID),
            rzXMLSerializer.CreateNode("Name", mstrName),
            rzXMLSerializer.CreateNode("Description", mstrDesc),
            rzXMLSerializer.CreateNode("IsEnabled", mblnWorkflow),
            rzXMLSerializer.CreateNode("EmailNotifees", mzEmailNotifyees),
            rzXMLSerializer.CreateNode("CacheUpdateLevel", Me.CacheUpdateLevel))
    End Function

#End Region

    Public Overrides Function GetObjectIdPrefix() As String
        Return OBJECTID_PREFIX
    End Function

    Public Function Clone() As Group
        ' Clones by a positional serialize and rebuild, so the copy gets its own notifyee list
        ' parsed from the string form.
        Return New Group(Me.SerializeObject())
    End Function

    Public Overrides Function CacheType() As String
        Return "Group"
    End Function

    Public Overrides Function CacheObjectName() As String
        Return Name
    End Function

    ''' <summary>
    ''' For a create, each field's old value is empty and its new value is the current one;
    ''' notifyees go through AddResolve with Nothing as the old side.
    ''' </summary>
    Public Overrides Function GetAuditDetailsForCreate(rzCache As CacheBase) As FieldActionsList
        Dim lzActions As New FieldActionsList From {
            {FieldAction.FieldChangeType.eNormal, "ObjectID", "", Me.ObjectID}, _
            {FieldAction.FieldChangeType.eNormal, "Name", "", Me.Name}, _
            {FieldAction.FieldChangeType.eNormal, "Description", "", Me.Description}
        }
        lzActions.Add(FieldAction.FieldChangeType.eNormal, "Workflow", "", IsWorkflow.ToString)
        lzActions.AddResolve(rzCache, "Email Notifyees", Nothing, Notifyees)
        Return lzActions
    End Function

    ''' <summary>
    ''' Mirror of the create audit: current values become the old side and the new side is empty.
    ''' </summary>
    Public Overrides Function GetAuditDetailsForDelete(rzCache As CacheBase) As FieldActionsList
        Dim lzActions As New FieldActionsList From {
            {FieldAction.FieldChangeType.eNormal, "ObjectID", Me.ObjectID, ""}, _
            {FieldAction.FieldChangeType.eNormal, "Name", Me.Name, ""}, _
            {FieldAction.FieldChangeType.eNormal, "Description", Me.Description, ""}
        }
        lzActions.Add(FieldAction.FieldChangeType.eNormal, "Workflow", IsWorkflow.ToString, "")
        lzActions.AddResolve(rzCache, "Email Notifyees", Notifyees, Nothing)
        Return lzActions
    End Function


    Public Overrides Function GetAuditDetailsForUpdate(rzCache As CacheBase, rzOriginalObject As CacheObject) As FieldActionsList
        ' The implicit cast throws InvalidCastException if the original object is not a Group.
        Dim lzOrigGroup As Group = rzOriginalObject
        ' Every field is listed whether or not it changed.
        Dim lzActions As New FieldActionsList From {
            {FieldAction.FieldChangeType.eNormal, "ObjectID", lzOrigGroup.ObjectID, Me.ObjectID}, _
            {FieldAction.FieldChangeType.eNormal, "Name", lzOrigGroup.Name, Me.Name}, _
            {FieldAction.FieldChangeType.eNormal, "Description", lzOrigGroup.Description, Me.Description}
        }
        lzActions.Add(FieldAction.FieldChangeType.eNormal, "Workflow", lzOrigGroup.IsWorkflow.ToString, IsWorkflow.ToString)
        lzActions.AddResolve(rzCache, "Email Notifyees", lzOrigGroup.Notifyees, Notifyees)
        Return lzActions
    End Function

    Public Function IsChanged(ByVal rzOriginalGroup As Group) As Boolean
        ' The workflow flag and notifyees are compared through their string forms, so notifyee
        ' lists with the same entries in a different order count as changed.
        If Me.ObjectID <> rzOriginalGroup.ObjectID OrElse
Me.Name <> rzOriginalGroup.Name OrElse
Me.Description <> rzOriginalGroup.Description OrElse
Me.IsWorkflow.ToString <> rzOriginalGroup.IsWorkflow.ToString OrElse
Me.Notifyees.ToString <> rzOriginalGroup.Notifyees.ToString Then Return True

        Return False
    End Function

    Public Function IsChanged(ByVal rzOriginalGroup As Group, ByVal rzOriginalMemberPrivileges As MemberPrivileges, ByVal rzUpdatedMemberPrivileges As MemberPrivileges) As Boolean
        ' Also counts as changed when only membership privileges differ, even if the group's own
        ' fields are equal.
        If Me.IsChanged(rzOriginalGroup) OrElse rzOriginalMemberPrivileges.IsChanged(rzUpdatedMemberPrivileges) Then Return True

        Return False
    End Function

#Region "CacheValidation"

    ''' <summary>
    ''' Adds every problem found rather than stopping at the first, so one pass reports all errors.
    ''' </summary>
    Public Overrides Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
        Dim lstrMsg As String

        lstrMsg = ValidateObjectId(Me.ObjectID)
        If lstrMsg <> "" Then rzCacheMsgs.AddError(lstrMsg)

        lstrMsg = ValidateName(Me.Name)
        If lstrMsg <> "" Then rzCacheMsgs.AddError(lstrMsg)

        ' The uniqueness check is case-insensitive and ignores the group's own ObjectID, so a
        ' group already in the cache does not clash with itself.
        If Not IsNameUnique(rzCache) Then rzCacheMsgs.AddError("Name must be unique. There is another Group with the name " & Me.Name)

        lstrMsg = ValidateDescription(Me.Description)
        If lstrMsg <> "" Then rzCacheMsgs.AddError(lstrMsg)

        For Each lstrEMailAddress As String In Me.Notifyees
            ' Trimmed before parsing, so surrounding spaces are not reported as errors, and the
            ' message shows the trimmed address.
            lstrEMailAddress = lstrEMailAddress.Trim
            Try
                ' Parsing with MailAddress is the format test. FormatException and
                ' ArgumentException are turned into a validation error.
                Dim lobjEMailAddress = New System.Net.Mail.MailAddress(lstrEMailAddress)
            Catch ex As System.FormatException
                rzCacheMsgs.AddError("Notification email address is invalid: " & lstrEMailAddress)
            Catch ex As System.ArgumentException
                rzCacheMsgs.AddError("Notification email address is invalid: " & lstrEMailAddress)
            End Try
        Next
    End Sub

    Public Shared Function ValidateObjectId(ByVal rstrObjId As String) As String
        Return CacheObject.ValidateObjectId(rstrObjId, OBJECTID_PREFIX)
    End Function

    Public Shared Function IsNameUnique(ByVal rstrName As String, ByVal rstrObjId As String, ByVal rzCache As CacheBase) As Boolean
        ' A linear scan over the cache's Groups; both names are upper-cased, so "Admins" and
        ' "ADMINS" clash.
        For Each lobjGroup As Group In rzCache.Groups
            If lobjGroup.ObjectID <> rstrObjId AndAlso lobjGroup.Name.ToUpper = rstrName.ToUpper Then Return False
        Next
        Return True
    End Function

    Public Function IsNameUnique(ByVal rzCache As CacheBase) As Boolean
        Return IsNameUnique(Me.Name, Me.ObjectID, rzCache)
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns the name, so controls or strings that render a Group show its name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mstrName
    End Function

    Public ReadOnly Property Name() As String
        Get
            Return mstrName
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return mstrDesc
        End Get
    End Property

    Public ReadOnly Property IsWorkflow() As Boolean
        Get
            Return mblnWorkflow
        End Get
    End Property

    Public ReadOnly Property Notifyees() As Strings
        Get
            Return mzEmailNotifyees
        End Get
    End Property

#End Region

End Class

<Serializable()>
Public Class UserCollection
    Inherits SerializableKeyedCollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

#Region "Serialization"
    ''' <summary>
    ''' Override hook that turns one serialized entry into a User and adds it under its ObjectID.
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzSO As ZalvaRen.Cimera.Common.SerializedObject)
        Me.Add(New User(rzSO))
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub
#End Region

    Public Shadows Sub Add(ByVal rzUser As User)
        MyBase.AddItem(rzUser, rzUser.ObjectID)
    End Sub

    ''' <summary>
    ''' Checks the key first; GetUsersFromUserNameOrIDs relies on this so a user matched by several
    ''' inputs appears once.
    ''' </summary>
    Public Sub AddIfNotPresent(ByVal rzUser As User)
        If Not Me.Exists(rzUser.ObjectID) Then
            MyBase.AddItem(rzUser, rzUser.ObjectID)
        End If
    End Sub

    Public Sub AddReplace(ByVal rzUser As User)
        MyBase.AddReplaceItem(rzUser, rzUser.ObjectID)
    End Sub

    Default Public Shadows ReadOnly Property Item(ByVal rintIndex As Integer) As User
        Get
            Return MyBase.Item(rintIndex)
        End Get
    End Property

    Default Public Shadows ReadOnly Property Item(ByVal rstrUserObjectID As String) As User
        Get
            Return MyBase.Item(rstrUserObjectID)
        End Get
    End Property

    ''' <summary>
    ''' A parameterized property that performs a linear scan comparing user IDs upper-cased; it
    ''' returns the first match or Nothing.
    ''' </summary>
    Public ReadOnly Property GetUserFromUserID(ByVal rstrUserID As String) As User
        Get
            For Each lobjUser As User In Me
                If lobjUser.Userid.ToUpper = rstrUserID.ToUpper Then Return lobjUser
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Result holder: Matched collects the users found, and NotMatched collects the inputs that
    ''' found no user.
    ''' </summary>
    Public Class MatchingAndNonMatchingUsers
        Public Matched As UserCollection
        Public NotMatched As Strings

        Sub New()
            Matched = New UserCollection()
            NotMatched = New Strings()
        End Sub
    End Class

    ''' <summary>
    ''' For each input, an exact ObjectID or Userid match ends the scan for that input. Otherwise
    ''' every display name is tested, so one input can match several users. In partial mode, "ann"
    ''' matches both "Ann Lee" and "Joanne Smith"; in exact mode, only a whole display name equal
    ''' ignoring case matches.
    ''' </summary>
    Public Function GetUsersFromUserNameOrIDs(
        rzUserNamesOrIDs As Strings,
        rblnMatchFullNameExactly As Boolean
    ) As MatchingAndNonMatchingUsers
        Dim lzUsers As New MatchingAndNonMatchingUsers()

        For Each lstrUserNameOrID As String In rzUserNamesOrIDs
            Dim lblnFoundUser = False
            For Each lzUser As User In Me
                ' This test is case-sensitive, unlike the display-name tests below.
                If lzUser.ObjectID = lstrUserNameOrID OrElse lzUser.Userid = lstrUserNameOrID Then
                    lzUsers.Matched.AddIfNotPresent(lzUser)
                    lblnFoundUser = True
                    Exit For
                ElseIf rblnMatchFullNameExactly Then
                    If lzUser.DisplayName.ToUpper = lstrUserNameOrID.ToUpper Then
                        lzUsers.Matched.AddIfNotPresent(lzUser)
                        lblnFoundUser = True
                    End If
                Else
                    If lzUser.DisplayName.ToUpper.IndexOf(lstrUserNameOrID.ToUpper) > -1 Then
                        lzUsers.Matched.AddIfNotPresent(lzUser)
                        lblnFoundUser = True
                    End If
                End If
            Next

            ' An input is reported as not matched only when no user matched it by any rule;
            ' duplicate inputs are listed once.
            If Not lblnFoundUser Then
                lzUsers.NotMatched.AddIfNotPresent(lstrUserNameOrID)
            End If
        Next

        Return lzUsers
    End Function

    ''' <summary>
    ''' A "USR:" argument is returned unchanged without checking that it exists. Otherwise full
    ''' name, then user ID, is compared upper-cased against the argument as given, so the caller
    ''' must pass it upper-cased. Returns "" when nothing matches.
    ''' </summary>
    Public Function GetUserObjID(ByVal rstrUSERSTRING As String) As String
        If rstrUSERSTRING.StartsWith("USR:") Then
            Return rstrUSERSTRING
        End If

        For Each lzUser As User In Me
            If lzUser.FullName.ToUpper = rstrUSERSTRING Then
                Return lzUser.ObjectID
            ElseIf lzUser.Userid.ToUpper = rstrUSERSTRING Then
                Return lzUser.ObjectID
            End If
        Next
        Return ""
    End Function

    Public Function GetDisplayNames() As Strings
        Return Me.GetDisplayNames(Me.KeyList)
    End Function

    ''' <summary>
    ''' Unlike GetGroupNames, there is no existence check here, so every ID passed must be a key in
    ''' this collection; duplicate display names collapse to one entry.
    ''' </summary>
    Public Function GetDisplayNames(ByVal rzUserObjectIDs As KeyList) As Strings
        Dim lzList As New Strings()
        For Each lstrUserID As String In rzUserObjectIDs
            lzList.AddIfNotPresent(Me.Item(lstrUserID).DisplayName())
        Next
        Return lzList
    End Function

    Public Function FindByNameOrUseridOrId(rNameUseridOrId As String) As User
        rNameUseridOrId = rNameUseridOrId.Trim

        ' After trimming, a key match wins; otherwise the lookup falls back to full name or user
        ' ID.
        If Me.Exists(rNameUseridOrId) Then
            Return Me.Item(rNameUseridOrId)
        Else
            Return Me.FindByNameOrUserid(rNameUseridOrId)
        End If
    End Function
    Public Function FindByNameOrUserid(rstrUserNameOrId As String) As User
        rstrUserNameOrId = rstrUserNameOrId.Trim

        ' Each user is tested on full name before user ID, so the first user in enumeration order
        ' matching either one wins, ignoring case; returns Nothing if none match.
        For Each lobjUser As User In Me
            If lobjUser.FullName.Equals(rstrUserNameOrId, StringComparison.OrdinalIgnoreCase) Then
                Return lobjUser
            End If

            If lobjUser.Userid.Equals(rstrUserNameOrId, StringComparison.OrdinalIgnoreCase) Then
                Return lobjUser
            End If
        Next

        Return Nothing
    End Function

End Class
