''' <summary>
''' Represents one access-control entry: a group-side reference, a user-side reference and an access
''' level, with helpers for display, auditing and validation. The group side is either a GRP: group
''' ID or a type/field reference. The user side is a USR: user, a ROL: role or a type/field
''' reference. An empty reference on either side is shown as "*" and always passes validation. The
''' constructor trims and upper-cases both references, and the shared Validate methods apply the
''' same normalization before checking IDs against the cache, using SeparateTypeAndFieldFromString
''' to split TYP: references into type and field parts.
''' </summary>
<Serializable>
Public Class ResourceACLEntry
    Implements ICimeraSerializable

    '-------------------------------------------------------
#Region "CONSTRUCTORS & DESERIALIZATION"
    Public Sub New(rstrGroupObjID As String, rstrUserObjID As String, reAccess As ge_AccessLevel)
        mstrGroupObjID = rstrGroupObjID.Trim.ToUpper
        mstrUserObjID = rstrUserObjID.Trim.ToUpper
        meAccess = reAccess
    End Sub

    Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    Public Sub New(rzSO As SerializedObject)
        ' Values are taken as stored, without trimming. The access level comes back as text
        ' converted with CInt, so it must be stored as its numeric value.
        mstrGroupObjID = rzSO.GetString(0)
        mstrUserObjID = rzSO.GetString(1)
        meAccess = CType(CInt(rzSO.GetString(2)), ge_AccessLevel)
    End Sub

    Public Function SerializeObject() As SerializedObject _
                Implements ICimeraSerializable.SerializeObject
        'Caller must set IsTemplate if appropriate.
        Return New SerializedObject(Me.GetType.Name, Nothing, mstrGroupObjID, mstrUserObjID, meAccess)
    End Function
#End Region

    '-------------------------------------------------------
#Region "TO STRING"
    ''' <summary>
    ''' Example: group GRP:ENG with user ROL:REV gives "GROUP: ^GRP:ENG^ | ROLE: ^ROL:REV^ | Access:
    ''' " followed by the enum name. A non-GRP: group reference is labelled FIELD, and any user
    ''' reference that is neither empty nor USR:, including a field reference, is labelled ROLE.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim strGroupText As String

        If mstrGroupObjID = "" Then
            strGroupText = "GROUP: *"
        ElseIf mstrGroupObjID.StartsWith("GRP:") Then
            strGroupText = "GROUP: ^" & mstrGroupObjID & "^"
        Else
            strGroupText = "FIELD: ^" & mstrGroupObjID & "^"
        End If

        Dim strUserText As String
        If mstrUserObjID = "" Then
            strUserText = "USER: *"
        ElseIf mstrUserObjID.StartsWith("USR:") Then
            strUserText = "USER: ^" & mstrUserObjID & "^"
        Else
            strUserText = "ROLE: ^" & mstrUserObjID & "^"
        End If

        Return strGroupText & " | " & strUserText & " | Access: " & meAccess.ToString
    End Function
#End Region

    '-------------------------------------------------------
#Region "PROPERTIES"
    Private mstrGroupObjID As String
    Public ReadOnly Property GroupObjectID As String
        Get
            GroupObjectID = mstrGroupObjID
        End Get
    End Property

    Private mstrUserObjID As String
    Public ReadOnly Property UserObjectID As String
        Get
            UserObjectID = mstrUserObjID
        End Get
    End Property

    Private meAccess As ge_AccessLevel
    Public ReadOnly Property AccessLevel As ge_AccessLevel
        Get
            AccessLevel = meAccess
        End Get
    End Property

    ''' <summary>
    ''' Lists the audit fields for granting this entry. Each non-empty reference shows the cache's
    ''' display text when the ID exists there, otherwise the raw ID. The access level is always
    ''' listed. Each value goes in the last FieldAction argument, with the argument before it empty.
    ''' </summary>
    Public Function GetAuditDetailsForPermit(rzCache As CacheBase) As FieldActionsList
        Dim zAL As New FieldActionsList
        Dim strValue As String
        If GroupObjectID <> "" Then
            If rzCache.Exists(GroupObjectID) Then
                strValue = rzCache.ToString(GroupObjectID)
            Else
                strValue = GroupObjectID
            End If
            zAL.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Group", "", strValue))
        End If

        If UserObjectID <> "" Then
            If rzCache.Exists(UserObjectID) Then
                strValue = rzCache.ToString(UserObjectID)
            Else
                strValue = UserObjectID
            End If
            zAL.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "User/Role", "", strValue))
        End If

        zAL.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Access", "", Me.AccessLevel.ToString))

        Return zAL
    End Function

    ''' <summary>
    ''' Lists the same fields as GetAuditDetailsForPermit, but with each value in the other argument
    ''' slot and the last one empty.
    ''' </summary>
    Public Function GetAuditDetailsForRemove(rzCache As CacheBase) As FieldActionsList
        Dim zAL As New FieldActionsList
        Dim strValue As String
        If GroupObjectID <> "" Then
            If rzCache.Exists(GroupObjectID) Then
                strValue = rzCache.ToString(GroupObjectID)
            Else
                strValue = GroupObjectID
            End If
            zAL.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Group", strValue, ""))
        End If

        If UserObjectID <> "" Then
            If rzCache.Exists(UserObjectID) Then
                strValue = rzCache.ToString(UserObjectID)
            Else
                strValue = UserObjectID
            End If
            zAL.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "User/Role", strValue, ""))
        End If

        zAL.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Access", Me.AccessLevel.ToString, ""))

        Return zAL
    End Function
#End Region

    '-------------------------------------------------------
#Region "VALIDATION"

    ''' <summary>
    ''' Both references are checked independently, so one entry can add two errors.
    ''' </summary>
    Public Sub CacheValidation(rzCache As CacheBase, rzCacheMsgs As CacheValidationMessages)
        Dim strErr As String

        strErr = ValidateGroupRef(GroupObjectID, rzCache)
        If strErr <> "" Then
            rzCacheMsgs.AddError(strErr)
        End If

        strErr = ValidateUserRef(UserObjectID, rzCache)
        If strErr <> "" Then
            rzCacheMsgs.AddError(strErr)
        End If

    End Sub
    ''' <summary>
    ''' Returns an error message, or "" when the reference is valid.
    ''' </summary>
    Public Shared Function ValidateGroupRef(rstrGroupRef As String, rzCache As CacheBase) As String
        rstrGroupRef = rstrGroupRef.Trim.ToUpper

        If rstrGroupRef = "" Then Return ""

        If rstrGroupRef.StartsWith("GRP:") Then
            If Not rzCache.Groups.Exists(rstrGroupRef) Then
                Return "Invalid Group id '" & rstrGroupRef & "' specified"
            End If
        Else
            ' Any reference without the GRP: prefix is treated as a type/field reference. An
            ' unknown TYP: part fails here; otherwise the result of FieldDef.ValidateId on the
            ' field part is returned, even when that part is empty.
            Dim strTyp As String = ""
            Dim strFld As String = ""
            SeparateTypeAndFieldFromString(rstrGroupRef, strTyp, strFld)

            If strTyp <> "" Then
                If Not rzCache.CITypes.Exists(strTyp) Then
                    Return "Invalid Item Type id '" & strTyp & "' specified"
                End If
            End If

            Return FieldDef.ValidateId(strFld)
        End If

        Return ""
    End Function
    ''' <summary>
    ''' Same scheme as ValidateGroupRef: USR: IDs are checked against Users and ROL: IDs against
    ''' Roles, and anything else falls back to the type/field form.
    ''' </summary>
    Public Shared Function ValidateUserRef(rstrUserRef As String, rzCache As CacheBase) As String
        rstrUserRef = rstrUserRef.Trim.ToUpper

        If rstrUserRef = "" Then Return ""

        If rstrUserRef.StartsWith("USR:") Then
            If Not rzCache.Users.Exists(rstrUserRef) Then
                Return "Invalid User id '" & rstrUserRef & "' specified"
            End If
        ElseIf rstrUserRef.StartsWith("ROL:") Then
            If Not rzCache.Roles.Exists(rstrUserRef) Then
                Return "Invalid Role id '" & rstrUserRef & "' specified"
            End If
        Else
            Dim strTyp As String = ""
            Dim strFld As String = ""
            SeparateTypeAndFieldFromString(rstrUserRef, strTyp, strFld)

            If strTyp <> "" Then
                If Not rzCache.CITypes.Exists(strTyp) Then
                    Return "Invalid Item Type id '" & strTyp & "' specified"
                End If
            End If

            Return FieldDef.ValidateId(strFld)
        End If

        Return ""
    End Function
    Public Shared Sub SeparateTypeAndFieldFromString(rstrTypeAndFieldString As String, ByRef rstrTypeId As String, ByRef rstrFieldId As String)
        rstrTypeAndFieldString = rstrTypeAndFieldString.Trim.ToUpper

        ' Both outputs are reset first, so the caller's earlier values never come back out.
        rstrTypeId = ""
        rstrFieldId = ""

        '------------------------------------------------
        '    Entry 1 = Can be Type ID (TYP:????) or the field related to Folders or Users
        '    Entry 2 = Field ID - when present. (Not when Macro/Trigger etc is used for user)


        '    TYP prefix is ALWAYS followed by the Item Type ID.
        '    TYP:ASSY or TYP:COMPONT
        '
        '	FLD:DOCNAME
        '	~DRAUTH
        '	^DRIMGLOC
        '
        If rstrTypeAndFieldString.StartsWith("TYP:") Then
            Dim asPartName() As String
            ' Examples: "TYP:ASSY/FLD:DOCNAME" gives type TYP:ASSY and field FLD:DOCNAME.
            ' "TYP:ASSY" gives that type and an empty field. "~DRAUTH" gives no type, with the
            ' whole string as the field. The split is limited to two parts, so "TYP:A/B/C" leaves
            ' "B/C" as the field.
            asPartName = rstrTypeAndFieldString.Split("/".ToCharArray(), 2)
            rstrTypeId = asPartName(0).Trim
            If asPartName.Length > 1 Then
                rstrFieldId = asPartName(1).Trim
            End If
        Else
            rstrFieldId = rstrTypeAndFieldString
        End If
    End Sub
#End Region

End Class
