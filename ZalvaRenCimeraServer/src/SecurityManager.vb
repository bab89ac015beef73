' Holds the in-memory security structures. ResourceAccessQualifier stores access profiles in a
' tree keyed by the dot-separated segments of each profile name: the last segment is held as a
' rule, and earlier segments lead into nested qualifiers. FindMatchingProfile walks a resource
' name down the same tree, falling back to "*" and "**" entries. ResourceAccessClass is a named
' root of such a tree, and keyed collections also hold passwords by user object ID and sessions by
' session ID. PendingRAMUpdate subclasses are plain change records kept in order in a typed list.
Imports ZalvaRen.Cimera.Common

Public Class ResourceAccessQualifier

    ''' <summary>
    ''' Child qualifiers keyed by a non-final name segment, including "*", which FindMatchingProfile
    ''' tries for any single segment.
    ''' </summary>
    Private mzMLQs As New KeyedCollection
    ''' <summary>
    ''' Profiles keyed by the final segment of their name; the keys "*" and "**" act as wildcards
    ''' during matching.
    ''' </summary>
    Private mzRules As New KeyedCollection

    ''' <summary>
    ''' Splits the name at its first dot and recurses once per segment, creating child qualifiers as
    ''' needed. For example, "A.B.C" goes into child A, then its child B, and is stored there as
    ''' rule C.
    ''' </summary>
    Public Sub AddProfile(ByVal rzProfile As ResourceAccessProfile,
                          ByVal rstrProfileName_Remainder As String)
        Dim lintDotPos As Integer = InStr(rstrProfileName_Remainder, ".")
        Dim lstrKey As String
        Dim lstrKey_Remainder As String

        If lintDotPos = 0 Then
            lstrKey = rstrProfileName_Remainder
            lstrKey_Remainder = ""
        Else
            lstrKey = Left(rstrProfileName_Remainder, lintDotPos - 1)
            lstrKey_Remainder = Mid(rstrProfileName_Remainder, lintDotPos + 1)
        End If

        If lstrKey_Remainder = "" Then
            mzRules.Add(rzProfile, lstrKey)
        Else
            Dim lzMLQ As ResourceAccessQualifier
            If mzMLQs.Exists(lstrKey) Then
                lzMLQ = mzMLQs.Item(lstrKey)
            Else
                lzMLQ = New ResourceAccessQualifier
                mzMLQs.Add(lzMLQ, lstrKey)
            End If
            lzMLQ.AddProfile(rzProfile, lstrKey_Remainder)
        End If

    End Sub

    ''' <summary>
    ''' Follows the same path as AddProfile and removes the rule from the qualifier holding the
    ''' final segment; the child qualifiers on the way stay in place.
    ''' </summary>
    Public Sub DeleteProfile(ByVal rstrProfile As String)
        Dim lintDotPos As Integer = InStr(rstrProfile, ".")
        Dim lstrKey As String
        Dim lstrKey_Remainder As String

        If lintDotPos = 0 Then
            lstrKey = rstrProfile
            lstrKey_Remainder = ""
        Else
            lstrKey = Left(rstrProfile, lintDotPos - 1)
            lstrKey_Remainder = Mid(rstrProfile, lintDotPos + 1)
        End If

        If lstrKey_Remainder = "" Then
            mzRules.Remove(lstrKey)
        Else
            CType(mzMLQs.Item(lstrKey), ResourceAccessQualifier).DeleteProfile(lstrKey_Remainder)
        End If

    End Sub
    ''' <summary>
    ''' Returns a multi-line dump of the whole tree, starting at level 0.
    ''' </summary>
    Public Function ToString() As String
        Return ToString(0)
    End Function

    ''' <summary>
    ''' Lists this level's rules, then each child. A child's own dump is built one level deeper, so
    ''' its lines carry one more tab of indent.
    ''' </summary>
    Private Function ToString(ByVal rintLevel As Integer) As String
        Dim lstrRAQ As String = Chr(13) & Chr(10)

        AddToString(rintLevel, lstrRAQ, "____________ Start level " & rintLevel & "____________")
        AddToString(rintLevel, lstrRAQ, rintLevel & " RAQ Rules:")
        For lintLoop As Integer = 1 To mzRules.KeyList.Count
            Dim lstrKeyName As String = mzRules.Key(lintLoop)
            Dim lzProfile As ResourceAccessProfile = mzRules.Item(lstrKeyName)
            AddToString(rintLevel, lstrRAQ, rintLevel & _
                                            "Key" & lintLoop & "=" & lstrKeyName & _
                                            " | ProfileID=" & lzProfile.ObjectID & _
                                            " | ProfileName=" & lzProfile.ProfileName)
        Next
        AddToString(rintLevel, lstrRAQ, rintLevel & " RAQ MLQs:")
        For lintLoop As Integer = 1 To mzMLQs.KeyList.Count
            Dim lstrKeyName As String = mzMLQs.Key(lintLoop)
            Dim lzRAQ As ResourceAccessQualifier = mzMLQs.Item(lstrKeyName)
            AddToString(rintLevel, lstrRAQ, rintLevel & "Key" & lintLoop & "=" & lstrKeyName & " | RAQ=" & lzRAQ.ToString(rintLevel + 1))
        Next
        AddToString(rintLevel, lstrRAQ, "____________ End level " & rintLevel & "____________" + Chr(13) + Chr(10))

        Return lstrRAQ

    End Function

    ''' <summary>
    ''' Appends rintLevel tabs, the text and a CR LF to rstrString in place; at level 2 each line
    ''' starts with two tabs.
    ''' </summary>
    Private Sub AddToString(ByVal rintLevel As Integer,
                              ByRef rstrString As String,
                              ByVal rstrAddText As String)

        For lintLoop As Integer = 1 To rintLevel
            rstrString = rstrString & Chr(9)
        Next

        rstrString = rstrString & rstrAddText
        rstrString = rstrString & Chr(13) & Chr(10)

    End Sub

    ''' <summary>
    ''' For a name with further segments, tries an exact child, then the "*" child with the same
    ''' remainder, then a "**" rule here. For a last segment, tries an exact rule, then a child of
    ''' that name through its "**" rule, then a "*" rule, then a "**" rule. Returns Nothing when
    ''' nothing matches.
    ''' </summary>
    Public Function FindMatchingProfile(ByVal rstrResource As String) As ResourceAccessProfile
        Dim lzProfile As ResourceAccessProfile = Nothing
        Dim lintDotPos As Integer = InStr(rstrResource, ".")
        Dim lstrKey As String
        Dim lstrKey_Remainder As String

        If lintDotPos = 0 Then
            lstrKey = rstrResource
            lstrKey_Remainder = ""
        Else
            lstrKey = Left(rstrResource, lintDotPos - 1)
            lstrKey_Remainder = Mid(rstrResource, lintDotPos + 1)
        End If

        ' Example: with profiles "A.**" and "*", resource "A" reaches child A and its "**" rule,
        ' while "X" falls back to the "*" rule.
        If lstrKey_Remainder = "" Then
            If mzRules.Exists(lstrKey) Then
                lzProfile = mzRules.Item(lstrKey)
            ElseIf mzMLQs.Exists(lstrKey) Then
                ' Asking the child for "**" lets a bare name such as "A" match a profile named
                ' "A.**".
                lzProfile = CType(mzMLQs.Item(lstrKey), ResourceAccessQualifier).FindMatchingProfile("**")
            End If
            If lzProfile Is Nothing Then
                ' A "**" probe from a parent skips "*" rules, so a bare "A" does not match a
                ' profile named "A.*".
                If mzRules.Exists("*") AndAlso lstrKey <> "**" Then
                    lzProfile = mzRules.Item("*")
                ElseIf mzRules.Exists("**") Then
                    lzProfile = mzRules.Item("**")
                End If
            End If

        Else
            ' Example: for "A.C.D" with only profile "A.**", child A receives "C.D", finds neither
            ' a C nor a "*" child, and returns its "**" rule.
            If mzMLQs.Exists(lstrKey) Then
                lzProfile = CType(mzMLQs.Item(lstrKey), ResourceAccessQualifier).FindMatchingProfile(lstrKey_Remainder)
            End If
            If lzProfile Is Nothing AndAlso mzMLQs.Exists("*") Then
                lzProfile = CType(mzMLQs.Item("*"), ResourceAccessQualifier).FindMatchingProfile(lstrKey_Remainder)
            End If
            ' A "**" rule covers any number of further segments; a "*" rule is never consulted for
            ' a name that continues past this level.
            If lzProfile Is Nothing AndAlso mzRules.Exists("**") Then
                lzProfile = mzRules.Item("**")
            End If
        End If

        Return lzProfile

    End Function

End Class

''' <summary>
''' Resource access classes keyed by ClassName, readable by position or by name.
''' </summary>
Public Class ResourceAccessClassCollection
    Inherits KeyedCollectionBase

    Public Sub New()
    End Sub

    Public Sub Add(ByVal rzClass As ResourceAccessClass)
        AddItem(rzClass, rzClass.ClassName)
    End Sub

    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As ResourceAccessClass
        Get
            Return CType(GetItem(rintIndex), ResourceAccessClass)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal rstrObjID As String) As ResourceAccessClass
        Get
            Return CType(GetItem(rstrObjID), ResourceAccessClass)
        End Get
    End Property

End Class

Public Class ResourceAccessClass
    Inherits ResourceAccessQualifier

    Private mstrClassName As String

    Public Sub New(ByVal rstrClassName As String)
        mstrClassName = rstrClassName
    End Sub

    Public ReadOnly Property ClassName() As String
        Get
            Return mstrClassName
        End Get
    End Property

    ''' <summary>
    ''' The profile's own ProfileName is the path below this class, so a profile named "A.B" lands
    ''' in child A as rule B.
    ''' </summary>
    Public Overloads Sub AddProfile(ByVal rzProfile As ResourceAccessProfile)
        MyBase.AddProfile(rzProfile, rzProfile.ProfileName)
    End Sub

End Class

''' <summary>
''' Passwords keyed by the user's object ID; AddReplace passes the same key to the base
''' AddReplaceItem.
''' </summary>
Public Class PasswordCollection
    Inherits KeyedCollectionBase

    Public Sub New()
    End Sub

    Public Sub Add(ByVal rzPassword As Password)
        AddItem(rzPassword, rzPassword.UserObjectID)
    End Sub

    Public Sub AddReplace(ByVal rzPassword As Password)
        AddReplaceItem(rzPassword, rzPassword.UserObjectID)
    End Sub

    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As Password
        Get
            Return CType(GetItem(rintIndex), Password)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal rstrObjID As String) As Password
        Get
            Return CType(GetItem(rstrObjID), Password)
        End Get
    End Property

End Class

<Serializable()>
Public Class Password

    Private mstrUserObjID As String
    ''' <summary>
    ''' Backs Password, Key, SecurelyEncoded and ToString alike; all four return this one value.
    ''' </summary>
    Private mstrPassword As String

    Public Sub New(ByVal rstrUserObjID As String,
                   ByVal rstrPassword As String)
        mstrUserObjID = rstrUserObjID
        mstrPassword = rstrPassword
    End Sub

    Public Overrides Function ToString() As String
        Return mstrPassword
    End Function

    Public ReadOnly Property UserObjectID() As String
        Get
            Return mstrUserObjID
        End Get
    End Property

    Public ReadOnly Property Password() As String
        Get
            Return mstrPassword
        End Get
    End Property

    ''' <summary>
    ''' The stored key, as SecurityServices.GetKeyFromPassword made it from the password: the key
    ''' a logon's session key is encrypted with, and what a given current password is checked
    ''' against.
    ''' </summary>
    Public ReadOnly Property Key() As String
        Get
            Return mstrPassword
        End Get
    End Property

    ''' <summary>
    ''' The form written to PSWPassword: the stored key itself, never the clear password.
    ''' </summary>
    Public ReadOnly Property SecurelyEncoded() As String
        Get
            Return mstrPassword
        End Get
    End Property
End Class

''' <summary>
''' Sessions keyed by SessionID; the per-user lookups scan every session in order.
''' </summary>
Public Class UserSessionCollection
    Inherits KeyedCollectionBase

    Public Sub New()
    End Sub

    Public Sub Add(ByVal rzSession As UserSession)
        AddItem(rzSession, rzSession.SessionID)
    End Sub

    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As UserSession
        Get
            Return CType(GetItem(rintIndex), UserSession)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal rstrSessionID As String) As UserSession
        Get
            Return CType(GetItem(rstrSessionID), UserSession)
        End Get
    End Property

    Public Function IsUserSignedOn(ByVal rstrUserObjID As String) As Boolean
        For Each lzSession As UserSession In Me
            If lzSession.UserObjectID = rstrUserObjID Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes only the first session found for the user and returns at once, so the For Each never
    ''' continues over the changed collection. Any other sessions of that user remain.
    ''' </summary>
    Public Function ForceUserOff(ByVal rstrUserObjID As String) As Boolean
        For Each lzSession As UserSession In Me
            If lzSession.UserObjectID = rstrUserObjID Then
                Remove(lzSession.SessionID)
                Return True
            End If
        Next
        Return False
    End Function

End Class

Public Class UserSession
    Private mstrSessionID As String
    Private mstrUserObjID As String
    Private mstrSessionKey As String
    Private mdteLastCall As Date
    Private mblnAuthenticated As Boolean

    ''' <summary>
    ''' Each session gets an upper-case GUID as its ID. An already authenticated caller gets the
    ''' fixed key "SSPI" and starts authenticated. Any other caller gets a key from
    ''' SecurityServices.GetSessionKey and stays unauthenticated until Authenticate succeeds.
    ''' </summary>
    Public Sub New(ByVal rstrUserObjID As String,
                   ByVal rblnAlreadyAuthenticated As Boolean)
        mstrSessionID = Guid.NewGuid.ToString.ToUpper
        mstrUserObjID = rstrUserObjID
        If rblnAlreadyAuthenticated = True Then
            mstrSessionKey = "SSPI"
        Else
            mstrSessionKey = SecurityServices.GetSessionKey()
        End If
        ' Fixed starting value; no code in this class changes it.
        mdteLastCall = #1/1/2001#
        mblnAuthenticated = rblnAlreadyAuthenticated
    End Sub

    ''' <summary>
    ''' Succeeds when rstrAuthenticationKey decrypts with this session's key to the user object ID,
    ''' compared case-insensitively. A failed attempt does not clear an earlier success, and the
    ''' return value is the session's state after the check.
    ''' </summary>
    Public Function Authenticate(ByVal rstrAuthenticationKey As String) As Boolean
        If SecurityServices.Decrypt(rstrAuthenticationKey, SessionKey).ToUpper = UserObjectID.ToUpper Then
            mblnAuthenticated = True
        End If
        Return mblnAuthenticated
    End Function

    Public ReadOnly Property SessionID() As String
        Get
            Return mstrSessionID
        End Get
    End Property
    Public ReadOnly Property UserObjectID() As String
        Get
            Return mstrUserObjID
        End Get
    End Property
    Public ReadOnly Property SessionKey() As String
        Get
            Return mstrSessionKey
        End Get
    End Property
    Public ReadOnly Property LastCall() As Date
        Get
            Return mdteLastCall
        End Get
    End Property

    Public ReadOnly Property IsAuthenticated() As Boolean
        Get
            Return mblnAuthenticated
        End Get
    End Property

End Class

''' <summary>
''' Typed wrapper over ArrayList: the public Add and Insert take a PendingRAMUpdate, and Item casts
''' entries back. Items are kept in the order they were added or inserted.
''' </summary>
Public Class PendingRAMUpdateList
    Inherits ArrayList

    Public Sub New()

    End Sub

    Private Overloads Sub Add(ByRef obj As Object)

    End Sub

    Public Overloads Sub Add(ByRef rzPendingRAMUpdate As PendingRAMUpdate)
        MyBase.Add(rzPendingRAMUpdate)
    End Sub

    Private Overloads Sub Insert(ByVal index As Integer, ByRef obj As Object)

    End Sub

    Public Overloads Sub Insert(ByVal rintPos As Integer,
                                ByRef rzPendingRAMUpdate As PendingRAMUpdate)
        MyBase.Insert(rintPos, rzPendingRAMUpdate)
    End Sub

    Default Public Shadows ReadOnly Property Item(ByVal rintIndex As Integer) As PendingRAMUpdate
        Get
            Return CType(MyBase.Item(rintIndex), PendingRAMUpdate)
        End Get
    End Property

End Class

''' <summary>
''' Base for the change records below; each subclass only carries the values for one kind of change.
''' </summary>
Public MustInherit Class PendingRAMUpdate
    Protected Sub New()

    End Sub
End Class

Public Class PendingRamUpdate_AddUserToIndex
    Inherits PendingRAMUpdate

    Public UserObjID As String
    Public UserID As String
    Public Sub New(ByVal rstrUserObjID As String,
                   ByVal rstrUserID As String)
        UserObjID = rstrUserObjID
        UserID = rstrUserID
    End Sub
End Class
Public Class PendingRamUpdate_RemoveUserFromIndex
    Inherits PendingRAMUpdate

    Public UserID As String
    Public Sub New(ByVal rstrUserID As String)
        UserID = rstrUserID
    End Sub
End Class
Public Class PendingRamUpdate_SetPassword
    Inherits PendingRAMUpdate

    Public Password As Password
    Public Sub New(ByVal rzPassword As Password)
        Password = rzPassword
    End Sub
End Class
Public Class PendingRamUpdate_RemovePassword
    Inherits PendingRAMUpdate

    Public UserObjID As String
    Public Sub New(ByVal rstrUserObjID As String)
        UserObjID = rstrUserObjID
    End Sub
End Class

''' <summary>
''' Carries a member ID with its memberships; PendingRamUpdate_UpdateGroupMemberships holds the same
''' two fields.
''' </summary>
Public Class PendingRamUpdate_AddGroupMemberships
    Inherits PendingRAMUpdate

    Public MemberID As String
    Public GroupMemberships As GroupMembershipCollection
    Public Sub New(ByVal rstrMemberID As String,
                   ByVal rzGroupMemberships As GroupMembershipCollection)
        MemberID = rstrMemberID
        GroupMemberships = rzGroupMemberships
    End Sub
End Class

Public Class PendingRamUpdate_UpdateGroupMemberships
    Inherits PendingRAMUpdate

    Public MemberID As String
    Public GroupMemberships As GroupMembershipCollection
    Public Sub New(ByVal rstrMemberID As String,
                   ByVal rzGroupMemberships As GroupMembershipCollection)
        MemberID = rstrMemberID
        GroupMemberships = rzGroupMemberships
    End Sub
End Class

Public Class PendingRamUpdate_DeleteGroupMemberships
    Inherits PendingRAMUpdate

    Public UserGroupRoleID As String
    Public Sub New(ByVal rstrUserGroupRoleID As String)
        UserGroupRoleID = rstrUserGroupRoleID
    End Sub
End Class

Public Class PendingRamUpdate_AddProfile
    Inherits PendingRAMUpdate

    Public Profile As ResourceAccessProfile
    Public Sub New(ByVal rzProfile As ResourceAccessProfile)
        Profile = rzProfile
    End Sub
End Class

''' <summary>
''' Both the add and the remove record carry the whole profile object rather than only its name.
''' </summary>
Public Class PendingRamUpdate_RemoveProfile
    Inherits PendingRAMUpdate

    Public Profile As ResourceAccessProfile
    Public Sub New(ByVal rzProfile As ResourceAccessProfile)
        Profile = rzProfile
    End Sub
End Class
