' Holds the server's in-memory security state and answers logon, session and access questions from
' it. Start fills that state: a userid index built from the cache's users, the stored passwords,
' the group memberships, and the resource access profiles sorted into classes by class name.
' Logon, LogonAuthenticatedUser and InternalLogon open sessions, and Authenticate and
' GetUserCredentials later resolve those sessions to a user and privileges. CheckAccess walks the
' access list of the profile matching a resource to find the access a user holds. The
' administrative create, update, disable and delete methods write to the database through the
' supplied data manager and queue pending RAM updates, and the in-memory collections change only
' when ProcessPendingRAMUpdates later applies that queue in order.
Option Strict On
Option Explicit On

Imports ZalvaRen.Cimera.Common

Public Class ResourceAccessManager

#Region "Data Members"

    ''' <summary>
    ''' Shared object cache given to the constructor; users, groups, buckets, item types and links
    ''' are read from it, and user lookups by object ID go straight to mzCache.Users.
    ''' </summary>
    Private mzCache As Cache
    ''' <summary>
    ''' Database descriptor given to the constructor; FindOwnedAssignedCIs is the only place that
    ''' reads it, to open its own DBAccessor on the main database.
    ''' </summary>
    Private mzCimeraDb As CimeraDb
    ''' <summary>
    ''' Every loaded profile keyed by its ObjectID; GetSecProfile, UpdateProfile and DeleteProfile
    ''' look profiles up here, and AddProfile and the private DeleteProfile keep it in step with
    ''' mzClasses.
    ''' </summary>
    Private mzProfiles As ResourceAccessProfileCollection
    ''' <summary>
    ''' Profiles grouped by class name; CheckAccess finds the class here and asks it for the profile
    ''' matching a resource, so a profile missing from its class is never matched.
    ''' </summary>
    Private mzClasses As ResourceAccessClassCollection

    ''' <summary>
    ''' Maps an upper-cased userid to the user's object ID, which is then used as the key into
    ''' mzCache.Users; userid lookups must upper-case their input or they miss.
    ''' </summary>
    Private mzUseridIndex As StringCollection

    ''' <summary>
    ''' All group memberships, keyed by member object ID through GroupMembers; privileges,
    ''' credentials, role queries and delete checks read it, and pending RAM updates change it.
    ''' </summary>
    Private mzGroupMembershipsUmbrella As GroupMembershipsUmbrella

    ''' <summary>
    ''' Open sessions keyed by session ID; stays Nothing until the end of Start, so no logon or
    ''' session lookup works before Start succeeds.
    ''' </summary>
    Private mzUserSessions As UserSessionCollection
    ''' <summary>
    ''' Stored password entries keyed by user object ID; each entry's Key is compared with the key
    ''' derived from a supplied password and encrypts the session key returned by Logon.
    ''' </summary>
    Private mzPasswords As PasswordCollection

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Only records the database descriptor and cache; every collection stays Nothing until Start
    ''' runs, so Start must be called before any other member.
    ''' </summary>
    Public Sub New(ByRef rzCimeraDb As CimeraDb, ByRef rzCache As Cache)
        mzCimeraDb = rzCimeraDb
        mzCache = rzCache
    End Sub

#End Region

#Region "Initialization"


    ''' <summary>
    ''' Loads all in-memory security state, stopping at the first step whose return code is above
    ''' RC_NON_CRITICAL_ERROR and returning that code; lower codes count as warnings and loading
    ''' continues. The DBAccessor is disconnected after the profiles are read, and sessions are
    ''' created last.
    ''' </summary>
    Public Function Start(ByRef rzDBaccessor As DBAccessor, ByRef rzErr As ErrorInfo) As Integer
        Dim rintRC As Integer
        Dim rzProfile As ResourceAccessProfile
        Dim rzProfiles As ResourceAccessProfileCollection

        ' The class collection starts empty on each Start and is filled only by AddProfile as the
        ' loaded profiles are added.
        mzClasses = New ResourceAccessClassCollection()

        mzProfiles = New ResourceAccessProfileCollection
        mzUseridIndex = New StringCollection

        ' The index is built from the users already in the cache, so the cache must be loaded
        ' before Start; each userid is upper-cased to match the lookups in GetUser and the logon
        ' methods.
        For Each rzUser As User In mzCache.Users
            mzUseridIndex.Add(rzUser.ObjectID, rzUser.Userid.ToUpper)
        Next

        ' Fills mzPasswords through the ByRef collection; a failure above the non-critical level
        ' ends Start before memberships or profiles are loaded.
        mzPasswords = New PasswordCollection()
        rintRC = PasswordControl.GetAllPasswords(rzDBaccessor, mzPasswords, rzErr)
        If rintRC > RC_NON_CRITICAL_ERROR Then
            Return rintRC
        End If

        ' The umbrella must exist before GetAllGroupMemberships runs, because that call receives
        ' this manager rather than a collection to fill.
        mzGroupMembershipsUmbrella = New GroupMembershipsUmbrella
        rintRC = GroupMembershipControl.GetAllGroupMemberships(rzDBaccessor, Me, rzErr)
        If rintRC > RC_NON_CRITICAL_ERROR Then
            Return rintRC
        End If

        ' rzProfiles is handed to GetAllProfiles ByRef and filled there; each returned profile
        ' then goes through AddProfile so it lands in both mzProfiles and its class.
        rzProfiles = Nothing
        rintRC = ProfileControl.GetAllProfiles(rzDBaccessor, rzProfiles, rzErr)
        If rintRC > RC_NON_CRITICAL_ERROR Then
            Return rintRC
        End If
        For Each rzProfile In rzProfiles
            AddProfile(rzProfile)
        Next
        ' Disconnect runs only after all three loads succeed; its own failure above the
        ' non-critical level is returned before sessions are created.
        rintRC = rzDBaccessor.Disconnect(rzErr)
        If rintRC > RC_NON_CRITICAL_ERROR Then
            Return rintRC
        End If

        mzUserSessions = New UserSessionCollection

        Return RC_SUCCESS
    End Function

    ''' <summary>
    ''' Applies queued in-memory changes in list order, choosing the handler with the first TypeOf
    ''' that matches; update types with no case here are passed over. Any exception from any step is
    ''' rethrown as a RAMIntegrityException, and updates applied before the failing one stay
    ''' applied.
    ''' </summary>
    Public Sub ProcessPendingRAMUpdates(rzPendingRAMUpdates As PendingRAMUpdateList)
        Try
            For Each rzPendingRamUpdate As PendingRAMUpdate In rzPendingRAMUpdates
                Select Case True
                    Case TypeOf rzPendingRamUpdate Is PendingRamUpdate_AddUserToIndex
                        Dim rzPRUp As PendingRamUpdate_AddUserToIndex = DirectCast(rzPendingRamUpdate, PendingRamUpdate_AddUserToIndex)
                        ' Keyed by the upper-cased userid so GetUser and the logon methods find
                        ' it; the value is the user's object ID.
                        mzUseridIndex.Add(rzPRUp.UserObjID, rzPRUp.UserID.ToUpper)

                    Case TypeOf rzPendingRamUpdate Is PendingRamUpdate_RemoveUserFromIndex
                        Dim rzPRUp As PendingRamUpdate_RemoveUserFromIndex = DirectCast(rzPendingRamUpdate, PendingRamUpdate_RemoveUserFromIndex)
                        ' The removal key must already be upper-cased by the caller's userid;
                        ' UpdateSecurityCacheObject and DeleteSecurityCacheObject upper-case it
                        ' when queuing, and it is upper-cased again here.
                        mzUseridIndex.Remove(rzPRUp.UserID.ToUpper)

                    Case TypeOf rzPendingRamUpdate Is PendingRamUpdate_SetPassword
                        Dim rzPRUp As PendingRamUpdate_SetPassword = DirectCast(rzPendingRamUpdate, PendingRamUpdate_SetPassword)
                        mzPasswords.AddReplace(rzPRUp.Password)

                    Case TypeOf rzPendingRamUpdate Is PendingRamUpdate_RemovePassword
                        Dim rzPRUp As PendingRamUpdate_RemovePassword = DirectCast(rzPendingRamUpdate, PendingRamUpdate_RemovePassword)
                        mzPasswords.Remove(rzPRUp.UserObjID)

                    Case TypeOf rzPendingRamUpdate Is PendingRamUpdate_AddGroupMemberships
                        Dim rzPRUp As PendingRamUpdate_AddGroupMemberships = DirectCast(rzPendingRamUpdate, PendingRamUpdate_AddGroupMemberships)
                        ' A new member entry is built from the member ID and its memberships; it
                        ' is queued only after the member is created in the database.
                        mzGroupMembershipsUmbrella.Add(New GroupMember(rzPRUp.MemberID, rzPRUp.GroupMemberships))

                    Case TypeOf rzPendingRamUpdate Is PendingRamUpdate_UpdateGroupMemberships
                        Dim rzPRUp As PendingRamUpdate_UpdateGroupMemberships = DirectCast(rzPendingRamUpdate, PendingRamUpdate_UpdateGroupMemberships)
                        mzGroupMembershipsUmbrella.UpdateGroupMemberships(rzPRUp.MemberID, rzPRUp.GroupMemberships)

                    Case TypeOf rzPendingRamUpdate Is PendingRamUpdate_DeleteGroupMemberships
                        Dim rzPRUp As PendingRamUpdate_DeleteGroupMemberships = DirectCast(rzPendingRamUpdate, PendingRamUpdate_DeleteGroupMemberships)
                        ' RemoveIfPresent lets the same update serve users, groups and roles,
                        ' whose object IDs may have no entry in the umbrella.
                        mzGroupMembershipsUmbrella.RemoveIfPresent(rzPRUp.UserGroupRoleID)

                    Case TypeOf rzPendingRamUpdate Is PendingRamUpdate_AddProfile
                        Dim rzPRUp As PendingRamUpdate_AddProfile = DirectCast(rzPendingRamUpdate, PendingRamUpdate_AddProfile)
                        ' Goes through AddProfile so the profile reaches both mzProfiles and its
                        ' class; UpdateProfile queues this right after the removal of the
                        ' original.
                        AddProfile(rzPRUp.Profile)

                    Case TypeOf rzPendingRamUpdate Is PendingRamUpdate_RemoveProfile
                        Dim rzPRUp As PendingRamUpdate_RemoveProfile = DirectCast(rzPendingRamUpdate, PendingRamUpdate_RemoveProfile)
                        ' DeleteProfile removes by the profile's own ObjectID, ClassName and
                        ' ProfileName, so the profile passed in must be the one as it was stored,
                        ' not an edited copy.
                        DeleteProfile(rzPRUp.Profile)
                End Select

            Next
        Catch ex As Exception
            ' CreateSecurityCacheObject, UpdateSecurityCacheObject and DeleteSecurityCacheObject
            ' rethrow this type instead of turning it into an error code.
            Throw New RAMIntegrityException
        End Try

    End Sub

#End Region

#Region "User Validation and Profiles"

    ''' <summary>
    ''' Accepts either an object ID or a userid. Only an argument starting with the upper-case
    ''' "USR:" goes straight to the cache; anything else is upper-cased and resolved through
    ''' mzUseridIndex, so a lower-case "usr:" prefix is treated as a userid.
    ''' </summary>
    Public Function GetUser(rstrUserObjectID As String) As User
        If rstrUserObjectID.StartsWith("USR:") Then
            Return mzCache.Users(rstrUserObjectID)
        Else
            Return mzCache.Users(mzUseridIndex(rstrUserObjectID.ToUpper))
        End If
    End Function

    ''' <summary>
    ''' Passes the integer straight to the cache's user collection indexer.
    ''' </summary>
    Public Function GetUser(rintIndex As Integer) As User
        Return mzCache.Users(rintIndex)
    End Function


    ''' <summary>
    ''' This and the next three methods delegate to the membership umbrella; the first two also pass
    ''' the cache so group and user objects can be returned instead of IDs.
    ''' </summary>
    Public Function GetUsersWithRoleOnGroup(rstrGroupObjID As String) As UserCollection
        Return mzGroupMembershipsUmbrella.GetUsersWithRoleOnGroup(rstrGroupObjID, mzCache)
    End Function
    Public Function GetGroupsWithRoleOnGroup(rstrGroupObjID As String) As GroupCollection
        Return mzGroupMembershipsUmbrella.GetGroupsWithRoleOnGroup(rstrGroupObjID, mzCache)
    End Function
    Public Function GetMembersWithRoleOnGroup(rstrGroupObjID As String) As MemberRolePairCollection
        Return mzGroupMembershipsUmbrella.GetMembersWithRoleOnGroup(rstrGroupObjID)
    End Function
    Public Function GetMembersUsingARole(rstrRoleID As String) As MemberGroupPairCollection
        Return mzGroupMembershipsUmbrella.GetMembersUsingARole(rstrRoleID)
    End Function
    ''' <summary>
    ''' Finds content items whose assignee field names a group/user pair in which the user's only
    ''' role on that group is the given role. Returns rzErr.RC when the query step reports a code
    ''' above zero.
    ''' </summary>
    Public Function GetItemsAssignedUsingARole(rstrRoleID As String, rzDataManager As CimeraDataManager, ByRef rzLOResults As LiveObjects, ByRef rzObjectBucket As LiveObjects, rzErr As ErrorInfo) As Integer
        Dim rintRC As Integer
        Dim rzMemberGroupPairs As MemberGroupPairCollection

        ' Passing True keeps only members whose IDs start with "USR:", which are also the only
        ' ones GetAllItemsAssignedToMemberGroups would use.
        rzMemberGroupPairs = GetMemberGroupsWhereOnlyOneRole(rstrRoleID, True)
        rintRC = GetAllItemsAssignedToMemberGroups(rzMemberGroupPairs, rzDataManager, rzLOResults, rzObjectBucket, rzErr)
        If rintRC > 0 Then
            Return rzErr.RC
        End If

        Return RC_SUCCESS
    End Function

    Public Function GetGroupsMemberHasRoleOn(rstrMemberObjID As String) As GroupCollection
        Return mzGroupMembershipsUmbrella.GetGroupsMemberHasRoleOn(rstrMemberObjID, mzCache)
    End Function

    ''' <summary>
    ''' Adds a single membership to the umbrella directly, outside the pending RAM update queue.
    ''' </summary>
    Public Sub AddGroupMembership(rstrMemberObjID As String, rstrGroupObjID As String, rstrRoleObjID As String)
        mzGroupMembershipsUmbrella.Add(rstrMemberObjID, rstrGroupObjID, rstrRoleObjID)
    End Sub

    ''' <summary>
    ''' Asks the cache's user collection by userid rather than using mzUseridIndex, so a user the
    ''' cache holds but the index does not yet has counts as registered.
    ''' </summary>
    Public Function IsUserRegistered(rstrWindowsUserID As String) As Boolean
        If mzCache.Users.GetUserFromUserID(rstrWindowsUserID) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Both IDs are upper-cased before comparing, so the stored group object IDs are expected in
    ''' upper case; a member with no entry in the umbrella is never in any group.
    ''' </summary>
    Public Function IsUserMemberOfGroup(rstrUserObjID As String, rstrGroupObjID As String) As Boolean
        Dim rzGroupMemberships As GroupMembershipCollection
        Dim i As Integer

        rstrUserObjID = rstrUserObjID.ToUpper
        rstrGroupObjID = rstrGroupObjID.ToUpper

        If mzGroupMembershipsUmbrella.GroupMembers.Exists(rstrUserObjID) = False Then
            Return False
        End If

        rzGroupMemberships = mzGroupMembershipsUmbrella.GroupMembers(rstrUserObjID).GroupMemberships
        ' The memberships collection is indexed from 1 to Count; a group present in any membership
        ' of this member returns True at once.
        For i = 1 To rzGroupMemberships.Count
            If rzGroupMemberships(i).GroupObjectID = rstrGroupObjID Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns a new collection holding the same profile objects as mzProfiles, so adding or
    ''' removing in the result leaves mzProfiles unchanged.
    ''' </summary>
    Public Function GetProfiles() As ResourceAccessProfileCollection
        Dim rzProfileCollection As New ResourceAccessProfileCollection
        For Each rzProfile As ResourceAccessProfile In mzProfiles
            rzProfileCollection.Add(rzProfile)
        Next
        Return rzProfileCollection
    End Function

    ''' <summary>
    ''' Adds the profile to mzProfiles first, then to its class, creating the class the first time a
    ''' profile names it. Class names are matched exactly, so two names differing only in case make
    ''' two classes.
    ''' </summary>
    Private Sub AddProfile(rzProfile As ResourceAccessProfile)
        Dim rzClass As ResourceAccessClass

        mzProfiles.Add(rzProfile)
        If mzClasses.Exists(rzProfile.ClassName) = True Then
            rzClass = mzClasses(rzProfile.ClassName)
        Else
            rzClass = New ResourceAccessClass(rzProfile.ClassName)
            mzClasses.Add(rzClass)
        End If
        rzClass.AddProfile(rzProfile)
    End Sub

    ''' <summary>
    ''' Removes by ObjectID from mzProfiles and by ProfileName from its class. Indexing mzClasses by
    ''' ClassName expects the class to exist; a class left with no profiles stays in mzClasses.
    ''' </summary>
    Private Sub DeleteProfile(rzProfile As ResourceAccessProfile)
        Dim rzClass As ResourceAccessClass

        mzProfiles.Remove(rzProfile.ObjectID)

        rzClass = mzClasses(rzProfile.ClassName)
        rzClass.DeleteProfile(rzProfile.ProfileName)
    End Sub

    ''' <summary>
    ''' Decides the access a user holds on one resource of a class. With a desired level of eNone
    ''' the call is a probe: a missing class grants eNoAccess, a missing profile grants eUse, and a
    ''' found profile copies the granted level into reDesiredAccess, each returning RC_SUCCESS.
    ''' Otherwise it returns RC_SUCCESS when the granted level is at least the desired one and 8
    ''' when denied, when the class is unknown or when no profile matches; rstrAccessMsg explains
    ''' the result.
    ''' </summary>
    Public Function CheckAccess(rzUserCreds As UserCredentials, rzCIUserFieldValues As StringCollection, rstrClass As String, rstrResourceToCheck As String, ByRef reDesiredAccess As ge_AccessLevel, ByRef reUserAccessGranted As ge_AccessLevel, ByRef rzMatchingProfile As ResourceAccessProfile, ByRef rstrAccessMsg As String, rzErr As ErrorInfo) As Integer
        Dim rzACLEntry As ResourceACLEntry
        Dim rstrGrantedBy As String
        Dim rzTopACLEntry As ResourceACLEntry
        Dim reTopPrecedence As ACLEntryPrecedence
        Dim reNewPrecedence As ACLEntryPrecedence
        Dim rzFoundProfile As ResourceAccessProfile

        Try
            ' Callers get a skeleton profile instead of Nothing whenever no profile is matched,
            ' and start from a granted level of eNone.
            rzMatchingProfile = ResourceAccessProfile.NewSkeleton()
            reUserAccessGranted = ge_AccessLevel.eNone
            ' The resource is upper-cased before matching and before it appears in messages;
            ' rstrClass is used exactly as given.
            rstrResourceToCheck = rstrResourceToCheck.ToUpper

            ' An unknown class is not an error for a probe but returns 8 for any real access
            ' request.
            If mzClasses.Exists(rstrClass) = False Then
                If reDesiredAccess = ge_AccessLevel.eNone Then
                    'If the Desired Access is NONE, that means they are only checking if they have a Profile for
                    ' this Class of Protected Resources.
                    reDesiredAccess = ge_AccessLevel.eNoAccess
                    reUserAccessGranted = ge_AccessLevel.eNoAccess
                    Return RC_SUCCESS
                End If

                rstrAccessMsg = "Invalid Class specified: " & rstrClass
                Return 8
            End If

            ' The class chooses the single profile that matches the resource; how patterns are
            ' ranked is left to ResourceAccessClass.
            rzFoundProfile = mzClasses(rstrClass).FindMatchingProfile(rstrResourceToCheck)
            If rzFoundProfile Is Nothing Then
                If reDesiredAccess = ge_AccessLevel.eNone Then
                    'If the Desired Access is NONE, that means they are only checking if they have a Profile for
                    ' this Class of Protected Resources.
                    reDesiredAccess = ge_AccessLevel.eUse
                    reUserAccessGranted = ge_AccessLevel.eUse
                    Return RC_SUCCESS
                End If

                rstrAccessMsg = "No Profile matches Class '" & rstrClass & "' and Resource '" & rstrResourceToCheck & "'"
                Return 8
            End If
            ' From here on, rzMatchingProfile reports the found profile, even when access is later
            ' denied.
            rzMatchingProfile = rzFoundProfile

            'Now that we have the Profile, work through the ACL List to see if we can find a match,
            ' taking into account security groups.

            reTopPrecedence = ACLEntryPrecedence.ePrecedence_None
            ' The loop keeps the best entry found so far in rzTopACLEntry together with its
            ' precedence. An entry whose precedence is below the best so far is skipped; each
            ' candidate then has to match the user before SetAccessAndPrecedence may take it. The
            ' label Check_Next_ACL serves as a continue for the loop.
            rzTopACLEntry = Nothing
            For Each rzACLEntry In rzFoundProfile.AccessList
                'If user belongs to the Group (or no group specified), and user/role in ACLEntry (or no user/role specified), AND the
                ' User is the Owner or assignee of the Content Item, apply this access level.

                reNewPrecedence = GetPrecedenceLevel(rzACLEntry)
                ' The test is >= so an entry of equal precedence can still win, on a higher access
                ' level, in SetAccessAndPrecedence.
                If reNewPrecedence >= reTopPrecedence Then
                    ' Entries whose group or user ID starts with "FLD" or "TYP" are matched
                    ' against values read from the content item's own fields rather than the
                    ' user's memberships; they are decided entirely by DoesUserHaveCIPrivileges
                    ' and never reach the membership test below.
                    If rzACLEntry.GroupObjectID.StartsWith("FLD") OrElse rzACLEntry.GroupObjectID.StartsWith("TYP") _
                        OrElse rzACLEntry.UserObjectID.StartsWith("FLD") OrElse rzACLEntry.UserObjectID.StartsWith("TYP") Then
                        'Note, the following can happen when an item is being checked in.  Upon update, the transaction is rolled
                        ' back and a second check is made so that the Task can be completed, if appropriate.
                        If DoesUserHaveCIPrivileges(rzUserCreds, rzACLEntry, rzCIUserFieldValues) = False Then
                            GoTo Check_Next_ACL
                        End If

                        SetAccessAndPrecedence(reNewPrecedence, reTopPrecedence, rzACLEntry, rzTopACLEntry)
                        GoTo Check_Next_ACL
                    End If

                    ' A user with no memberships can match only entries with no group whose user
                    ' ID equals the upper-cased user ID; an entry with neither group nor user
                    ' applies only to users holding at least one membership.
                    If rzUserCreds.GroupAndRoleCount = 0 Then
                        'User does not belong to any Groups.
                        If rzACLEntry.GroupObjectID = "" Then
                            If rzACLEntry.UserObjectID = rzUserCreds.UserObjectID.ToUpper Then
                                SetAccessAndPrecedence(reNewPrecedence, reTopPrecedence, rzACLEntry, rzTopACLEntry)
                            End If
                        End If
                    Else
                        ' Each membership is tried as a group/role pair: the entry's group must be
                        ' blank or that group, and its user must be blank, the user's own ID or
                        ' that membership's role. The same entry can pass on several pairs;
                        ' applying it again changes nothing.
                        For i As Integer = 1 To rzUserCreds.GroupAndRoleCount
                            If rzACLEntry.GroupObjectID = "" OrElse rzACLEntry.GroupObjectID = rzUserCreds.GetGroupObjectID(i) Then
                                If rzACLEntry.UserObjectID = "" OrElse rzACLEntry.UserObjectID = rzUserCreds.UserObjectID.ToUpper _
                                    OrElse rzACLEntry.UserObjectID = rzUserCreds.GetRoleObjectID(i).ToUpper Then
                                    SetAccessAndPrecedence(reNewPrecedence, reTopPrecedence, rzACLEntry, rzTopACLEntry)
                                End If
                            End If
                        Next
                    End If
                End If
Check_Next_ACL:
            Next

            ' With no matching entry the profile's UACC sets the granted level; otherwise the best
            ' entry's level is used and its text form is reported as the source.
            If rzTopACLEntry Is Nothing Then
                reUserAccessGranted = rzFoundProfile.UACC
                rstrGrantedBy = "UACC"
            Else
                reUserAccessGranted = rzTopACLEntry.AccessLevel
                rstrGrantedBy = rzTopACLEntry.ToString
            End If

            rstrAccessMsg = "Resource being checked: '" & rstrResourceToCheck & "'" & vbCrLf
            If reDesiredAccess = ge_AccessLevel.eNone Then
                'Used when the Calling Function does not want to specifiy the Desired Access, but wants
                ' to determind who is allowed to view a screen.
                reDesiredAccess = reUserAccessGranted
                rstrAccessMsg &= "Access Requested: '" & ge_AccessLevel.eNone.ToString & "'" & vbCrLf &
                    "User Access permitted: '" & reUserAccessGranted.ToString & "'" & vbCrLf &
                    "Access defined by Access List: '" & rstrGrantedBy & "'" & vbCrLf &
                    "Request Granted."
                Return RC_SUCCESS
            ElseIf reUserAccessGranted >= reDesiredAccess Then
                rstrAccessMsg &= "Access Requested: '" & reDesiredAccess.ToString & "'" & vbCrLf &
                    "User Access permitted: '" & reUserAccessGranted.ToString & "'" & vbCrLf &
                    "Access defined by Access List: '" & rstrGrantedBy & "'" & vbCrLf &
                    "Request Granted."
                Return RC_SUCCESS
            Else
                rstrAccessMsg &= "Access Requested: '" & reDesiredAccess.ToString & "'" & vbCrLf &
                    "User Access permitted: '" & reUserAccessGranted.ToString & "'" & vbCrLf &
                    "Access defined by Access List: '" & rstrGrantedBy & "'" & vbCrLf &
                    "Request Denied."
                Return 8
            End If

        Catch ex As Exception
            ' Any exception is recorded as CIS001 and its code returned, leaving the output
            ' parameters as set so far.
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Ranks an entry by what it names: a group alone, a group with a "ROL:" role, a group with
    ''' anything else, a "ROL:" role alone, anything else alone, or nothing. Entries whose user part
    ''' starts with "FLD" or "TYP" therefore rank as user or group-user entries. CheckAccess
    ''' compares these ranks numerically, so their order is set by ACLEntryPrecedence.
    ''' </summary>
    Private Function GetPrecedenceLevel(rzACLEntry As ResourceACLEntry) As ACLEntryPrecedence
        If rzACLEntry.GroupObjectID <> "" Then
            If rzACLEntry.UserObjectID = "" Then
                Return ACLEntryPrecedence.ePrecedence_Group
            ElseIf rzACLEntry.UserObjectID.StartsWith("ROL:") Then
                Return ACLEntryPrecedence.ePrecedence_GroupRole
            Else
                Return ACLEntryPrecedence.ePrecedence_GroupUser
            End If
        Else
            If rzACLEntry.UserObjectID = "" Then
                Return ACLEntryPrecedence.ePrecedence_None
            ElseIf rzACLEntry.UserObjectID.StartsWith("ROL:") Then
                Return ACLEntryPrecedence.ePrecedence_Role
            Else
                Return ACLEntryPrecedence.ePrecedence_User
            End If
        End If
    End Function
    ''' <summary>
    ''' Keeps the current best entry and precedence up to date through its ByRef parameters.
    ''' </summary>
    Private Sub SetAccessAndPrecedence(reNewPrecedence As ACLEntryPrecedence, ByRef reCurrentPrecedence As ACLEntryPrecedence, rzNewACLEntry As ResourceACLEntry, ByRef rzCurrentACLEntry As ResourceACLEntry)
        ' A strictly higher precedence always replaces the current entry, even when its access
        ' level is lower.
        If reNewPrecedence > reCurrentPrecedence Then
            rzCurrentACLEntry = rzNewACLEntry
            reCurrentPrecedence = reNewPrecedence
        ElseIf rzCurrentACLEntry Is Nothing OrElse rzNewACLEntry.AccessLevel > rzCurrentACLEntry.AccessLevel Then
            rzCurrentACLEntry = rzNewACLEntry
        End If
    End Sub

    ''' <summary>
    ''' Decides whether an entry that names a "FLD" or "TYP" ID applies, using rzCIUserFieldValues
    ''' keyed by that ID. The entry's group ID is the key when set, else its user ID. Without field
    ''' values, or with no value under that key, the entry never applies, which is the case for
    ''' every call GetBucketsThatCanBeRead and GetItemTypesThatCanBeRead make.
    ''' </summary>
    Public Function DoesUserHaveCIPrivileges(ByRef rzUserCreds As UserCredentials, ByRef rzACLEntry As ResourceACLEntry, ByRef rzCIUserFieldValues As StringCollection) As Boolean
        Dim rstrMemberID As String
        Dim rstrCIFieldValue As String
        Dim rstrCIGroupObjID As String
        Dim rstrCIUserObjID As String
        Dim rstrSplit() As String

        If rzCIUserFieldValues Is Nothing OrElse rzCIUserFieldValues.Count = 0 Then
            Return False
        End If

        If rzACLEntry.GroupObjectID <> "" Then
            rstrMemberID = rzACLEntry.GroupObjectID
        Else
            rstrMemberID = rzACLEntry.UserObjectID
        End If

        If rzCIUserFieldValues.Exists(rstrMemberID) = False Then
            Return False
        End If
        rstrCIFieldValue = rzCIUserFieldValues(rstrMemberID)

        'CIFields that contain users, always have just the userid.
        'CIFields that contain groups can be one of three format: 
        '  - GROUPOBJID or GROUPOBJID/GROUPOBJID
        '  - GROUPOBJID/USEROBJID
        '  - USEROBJID
        rstrCIGroupObjID = ""
        rstrCIUserObjID = ""
        ' A value starting with "GRP:" is split on "/": "GRP:A/USR:B" gives group "GRP:A" and user
        ' "USR:B", and "GRP:A/GRP:C" puts "GRP:C" in the user part. Any other value is taken whole
        ' as the user part.
        If rstrCIFieldValue.StartsWith("GRP:") Then
            rstrSplit = rstrCIFieldValue.Split(CChar("/"))
            rstrCIGroupObjID = rstrSplit(0)
            If rstrSplit.Length > 1 Then
                rstrCIUserObjID = rstrSplit(1)
            End If

        Else
            rstrCIUserObjID = rstrCIFieldValue
        End If

        ' When the entry has a user part, the user's object ID must equal the parsed user exactly;
        ' the comparison is case-sensitive and not upper-cased.
        If rzACLEntry.UserObjectID <> "" Then
            If rzUserCreds.UserObjectID <> rstrCIUserObjID Then
                Return False
            End If
        End If

        ' When the entry has a group part, the parsed group must be one of the user's groups. An
        ' entry with both parts must pass both tests, and a value with no group part fails this
        ' one.
        If rzACLEntry.GroupObjectID <> "" Then
            If rzUserCreds.IsThisOneOfMyGroups(rstrCIGroupObjID) = False Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Opens a session for a userid already authenticated elsewhere, without a password step. The
    ''' userid must be in the index, enabled and not External; each refusal records its error and
    ''' returns that code. On success it returns the session ID, the user and the user's privileges.
    ''' </summary>
    Public Function LogonAuthenticatedUser(rstrUserid As String, ByRef rstrSessionID As String, ByRef rzUser As User, ByRef rzPrivileges As MemberPrivileges, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUserSession As UserSession
        Dim rstrUserObjID As String
        Dim rzIndexedUser As User

        Try
            'We have just shown the Serpent's Tooth to the User.
            'Make sure the Userid has been registered with CIMERA.  If not, not access.  Then check active status.
            rstrUserObjID = rstrUserid.ToUpper
            ' The index lookup is by upper-cased userid, so a user created after Start can log on
            ' only once its AddUserToIndex update has been applied.
            If mzUseridIndex.Exists(rstrUserObjID) = False Then Return rzErr.AddError(CimeraServerError.CIS040(rstrUserid))
            rzIndexedUser = mzCache.Users(mzUseridIndex(rstrUserObjID))
            ' The disabled check comes before the External check, so a disabled External user gets
            ' CIS139 rather than CIS296.
            If rzIndexedUser.IsEnabled = False Then Return rzErr.AddError(CimeraServerError.CIS139(rzIndexedUser.Userid))

            'Cimera Access Level of EXTERNAL Users can only use CimeraWeb.
            'This can still be overridden by a Resource Access Session.
            If rzIndexedUser.AccessLevel = User.eAccessLevel.External Then Return rzErr.AddError(CimeraServerError.CIS296(rzIndexedUser))

            'We are OK with the Credentials.  Issue them a new session.
            rzUserSession = New UserSession(rzIndexedUser.ObjectID, True)
            ' The session is added before the user and privileges are read, so a later exception
            ' still leaves the new session in mzUserSessions.
            mzUserSessions.Add(rzUserSession)
            rstrSessionID = rzUserSession.SessionID
            rzUser = mzCache.Users(rzUserSession.UserObjectID)
            ' A user with no entry in the umbrella gets empty privileges rather than an error.
            If mzGroupMembershipsUmbrella.GroupMembers.Exists(rzUser.ObjectID) Then
                rzPrivileges = New MemberPrivileges(mzGroupMembershipsUmbrella.GroupMembers(rzUser.ObjectID).GroupMemberships)
            Else
                rzPrivileges = New MemberPrivileges()
            End If

            Return RC_SUCCESS

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Same checks as LogonAuthenticatedUser, but the session is created with False as its second
    ''' argument and the caller receives the session key encrypted instead of the user and
    ''' privileges.
    ''' </summary>
    Public Function Logon(rstrUserid As String, ByRef rstrSessionID As String, ByRef rstrEncryptedSessionKey As String, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUserSession As UserSession
        Dim rstrUserObjID As String
        Dim rzUser As User

        Try
            'Make sure the Userid has been registered with CIMERA.  If not, not access.  Then check active status.
            rstrUserObjID = rstrUserid.ToUpper
            If mzUseridIndex.Exists(rstrUserObjID) = False Then
                Return rzErr.AddError(CimeraServerError.CIS040(rstrUserid))
            End If
            rzUser = mzCache.Users(mzUseridIndex(rstrUserObjID))
            If rzUser.IsEnabled = False Then
                Return rzErr.AddError(CimeraServerError.CIS139(rstrUserid))
            End If

            'Cimera Access Level of EXTERNAL Users can only use CimeraWeb.
            'This can still be overridden by a Resource Access Session.
            If rzUser.AccessLevel = User.eAccessLevel.External Then Return rzErr.AddError(CimeraServerError.CIS296(rzUser))

            'We are OK with the Credentials.  Issue them a new session.
            rzUserSession = New UserSession(rzUser.ObjectID, False)
            mzUserSessions.Add(rzUserSession)
            rstrSessionID = rzUserSession.SessionID
            ' The text "objectID|sessionKey" is encrypted with the user's stored password key. A
            ' user with no password entry fails here, and the resulting exception is reported as
            ' CIS001 after the session has already been added.
            rstrEncryptedSessionKey = SecurityServices.Encrypt(rzUser.ObjectID & "|" & rzUserSession.SessionKey, mzPasswords(rzUser.ObjectID).Key)

            Return RC_SUCCESS
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Checks the key against the session and, when it matches, returns the user and privileges. A
    ''' failed key returns 12 without adding to rzErr.
    ''' </summary>
    Public Function Authenticate(rstrSessionID As String, rstrAuthenticationKey As String, ByRef rzUser As User, ByRef rzPrivileges As MemberPrivileges, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUserSession As UserSession

        Try
            ' The session is looked up without an Exists check; a missing ID ends in the Catch as
            ' CIS001.
            rzUserSession = mzUserSessions(rstrSessionID)

            If rzUserSession.Authenticate(rstrAuthenticationKey) = False Then
                Return 12
            End If
            rzUser = mzCache.Users(rzUserSession.UserObjectID)
            If mzGroupMembershipsUmbrella.GroupMembers.Exists(rzUser.ObjectID) Then
                rzPrivileges = New MemberPrivileges(mzGroupMembershipsUmbrella.GroupMembers(rzUser.ObjectID).GroupMemberships)
            Else
                rzPrivileges = New MemberPrivileges()
            End If

            Return RC_SUCCESS

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Opens a session without a password step and builds full credentials for the caller. Unlike
    ''' the public logon methods, it also accepts an object ID starting with "USR:" and has no
    ''' External check.
    ''' </summary>
    Friend Function InternalLogon(rstrUserid As String, ByRef rstrSessionID As String, ByRef rzUserCredentials As UserCredentials, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUserSession As UserSession
        Dim rstrUserObjID As String
        Dim rzUser As User

        Try
            'We are in the process of building a Session that will become a CimeraSystemUser
            rstrUserObjID = rstrUserid.ToUpper
            ' The upper-cased input is tested, so "usr:" and "USR:" both take the object-ID path
            ' here, unlike GetUser.
            If rstrUserObjID.StartsWith("USR:") Then
                If mzCache.Users.Exists(rstrUserObjID) = False Then Return rzErr.AddError(CimeraServerError.CIS040(rstrUserid))
                rzUser = mzCache.Users(rstrUserObjID)
            Else
                If mzUseridIndex.Exists(rstrUserObjID) = False Then Return rzErr.AddError(CimeraServerError.CIS040(rstrUserid))
                rzUser = mzCache.Users(mzUseridIndex(rstrUserObjID))
            End If
            If rzUser.IsEnabled = False Then Return rzErr.AddError(CimeraServerError.CIS139(rstrUserid))

            Dim rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes

            rzUserSession = New UserSession(rzUser.ObjectID, True)
            mzUserSessions.Add(rzUserSession)
            rstrSessionID = rzUserSession.SessionID
            ' Credentials read the current membership umbrella, and the bucket and item-type read
            ' lists are computed once here and attached to them.
            rzUserCredentials = New UserCredentials(rzUser.ObjectID, rzUser.Userid, mzGroupMembershipsUmbrella)
            rzReadPermittedBucketsAndItemTypes = Nothing
            GetReadPermittedBucketsAndItemTypes(rzUserCredentials, rzReadPermittedBucketsAndItemTypes, rzErr)
            rzUserCredentials.ReadPermittedBucketsAndItemTypes = rzReadPermittedBucketsAndItemTypes

            Return RC_SUCCESS

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function
    ''' <summary>
    ''' Verifies the token against its session before building credentials. A system-authenticated
    ''' token must come from the Windows user whose userid matches the session's user, compared
    ''' case-insensitively; any other token must be valid for the session key.
    ''' </summary>
    Public Function GetUserCredentials(ByRef rzSecurityToken As SecurityToken, ByRef rzUserCredentials As UserCredentials, ByRef rzErr As ErrorInfo) As Integer
        Dim rstrSessionID As String
        Dim rzSession As UserSession

        rstrSessionID = rzSecurityToken.SessionID
        If mzUserSessions.Exists(rstrSessionID) = False Then
            Return rzErr.AddError(CimeraServerError.CIS068(rzSecurityToken.SessionID))
        End If
        rzSession = mzUserSessions(rzSecurityToken.SessionID)
        If rzSecurityToken.IsSystemAuthenticated Then
            If GetCurrentUser.ToUpper <> mzCache.Users(rzSession.UserObjectID).Userid.ToUpper Then
                Return rzErr.AddError(CimeraServerError.CIS313(rzSecurityToken.SessionID, mzCache.Users(rzSession.UserObjectID).Userid, GetCurrentUser))
            End If
        Else
            If rzSecurityToken.IsValid(rzSession.SessionKey) = False Then
                Return rzErr.AddError(CimeraServerError.CIS069(rzSecurityToken.SessionID))
            End If
        End If

        ' Delegates to the string overload, which performs no checks of its own.
        Return GetUserCredentials(rzSecurityToken.SessionID, rzUserCredentials, rzErr)
    End Function

    ''' <summary>
    ''' Builds credentials for an existing session with no validation; callers outside this class
    ''' must verify the session first, as the token overload does. A missing session ID makes the
    ''' collection lookup fail.
    ''' </summary>
    Public Function GetUserCredentials(ByRef rstrSessionID As String, ByRef rzUserCredentials As UserCredentials, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUser As User
        Dim rzSession As UserSession

        rzSession = mzUserSessions(rstrSessionID)
        rzUser = GetUser(rzSession.UserObjectID)
        rzUserCredentials = New UserCredentials(rzUser.ObjectID, rzUser.Userid, mzGroupMembershipsUmbrella)
        Dim rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes = Nothing
        GetReadPermittedBucketsAndItemTypes(rzUserCredentials, rzReadPermittedBucketsAndItemTypes, rzErr)
        rzUserCredentials.ReadPermittedBucketsAndItemTypes = rzReadPermittedBucketsAndItemTypes
        Return RC_SUCCESS
    End Function

    ''' <summary>
    ''' Reads the Windows identity of the current WCF operation; outside a service operation
    ''' OperationContext.Current is Nothing and this throws.
    ''' </summary>
    Public Shared Function GetCurrentUser() As String
        Return SecurityServices.ExtractDomainAndUserFromDomainUser(System.ServiceModel.OperationContext.Current.ServiceSecurityContext.WindowsIdentity.Name).UserId
    End Function


    ''' <summary>
    ''' Computes the buckets and item types the user may read, with an all-permitted flag for each,
    ''' and packs them into one object. The codes returned by the two helpers are not checked.
    ''' </summary>
    Private Function GetReadPermittedBucketsAndItemTypes(rzUserCredentials As UserCredentials, ByRef rzReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes, ByRef rzErr As ErrorInfo) As Integer
        Dim rzReadPermittedBucketIDs As KeyList
        Dim rblnAllBuckets As Boolean
        Dim rzReadPermittedItemTypeIDs As KeyList
        Dim rblnAllItemTypes As Boolean

        rzReadPermittedBucketIDs = New KeyList
        GetBucketsThatCanBeRead(rzUserCredentials, rzReadPermittedBucketIDs, rblnAllBuckets, rzErr)
        rzReadPermittedItemTypeIDs = New KeyList
        GetItemTypesThatCanBeRead(rzUserCredentials, rzReadPermittedItemTypeIDs, rblnAllItemTypes, rzErr)
        rzReadPermittedBucketsAndItemTypes = New ReadPermittedBucketsAndItemTypes(rzReadPermittedBucketIDs, rblnAllBuckets, rzReadPermittedItemTypeIDs, rblnAllItemTypes)
        Return RC_SUCCESS
    End Function

    ''' <summary>
    ''' Admin and system users get every bucket key with the flag True. For others each bucket is
    ''' checked for eUse on the BUCKETS class; the flag starts True and any single denial clears it,
    ''' so it also stays True when the cache holds no buckets.
    ''' </summary>
    Private Function GetBucketsThatCanBeRead(rzUserCreds As UserCredentials, ByRef rzBucketIDs As KeyList, ByRef rblnAllBuckets As Boolean, ByRef rzErr As ErrorInfo) As Integer

        rzBucketIDs = New KeyList
        rblnAllBuckets = True
        If GetUser(rzUserCreds.UserObjectID).IsAdminUser OrElse GetUser(rzUserCreds.UserObjectID).IsSystemUser Then
            rzBucketIDs.Add(mzCache.Buckets.KeyList)
            rblnAllBuckets = True
            Return RC_SUCCESS
        End If

        For Each rzBucket As Bucket In mzCache.Buckets
            ' Literals passed to ByRef parameters are copied, so the levels, profile and message
            ' CheckAccess writes back are discarded; only the return code is used.
            If CheckAccess(rzUserCreds, Nothing, ResourceAccessProfile.BUCKETS, rzBucket.ObjectID, ge_AccessLevel.eUse, ge_AccessLevel.eNone, Nothing, Nothing, rzErr) = RC_SUCCESS Then
                rzBucketIDs.Add(rzBucket.ObjectID)
            Else
                rblnAllBuckets = False
            End If
        Next

        Return RC_SUCCESS
    End Function

    Private Function GetItemTypesThatCanBeRead(rzUserCreds As UserCredentials, ByRef rzItemTypeIDs As KeyList, ByRef rblnAllItemTypes As Boolean, ByRef rzErr As ErrorInfo) As Integer

        rzItemTypeIDs = New KeyList
        rblnAllItemTypes = True
        If GetUser(rzUserCreds.UserObjectID).IsAdminUser OrElse GetUser(rzUserCreds.UserObjectID).IsSystemUser Then
            rzItemTypeIDs.Add(mzCache.CITypes.KeyList)
            rblnAllItemTypes = True
            Return RC_SUCCESS
        End If

        ' Only item types in the normal, task or versioned categories are checked; each is tested
        ' on the ITEMS class with the resource name ObjectID & ".**".
        For Each rzItemType As ItemType In mzCache.CITypes.GetItemTypesByCategory(ItemTypes.ItemTypeCategoryFlags.eNormal Or ItemTypes.ItemTypeCategoryFlags.eTask Or ItemTypes.ItemTypeCategoryFlags.eVersioned, Nothing, mzCache)
            If CheckAccess(rzUserCreds, Nothing, ResourceAccessProfile.ITEMS, rzItemType.ObjectID & ".**", ge_AccessLevel.eUse, ge_AccessLevel.eNone, Nothing, Nothing, rzErr) = RC_SUCCESS Then
                rzItemTypeIDs.Add(rzItemType.ObjectID)
            Else
                rblnAllItemTypes = False
            End If
        Next

        Return RC_SUCCESS
    End Function

    ''' <summary>
    ''' Decrypts data sent under the token's session key. The session lookup sits outside the Try,
    ''' so a missing session throws to the caller rather than returning CIS081.
    ''' </summary>
    Public Function DecryptData(ByRef rzSecurityToken As SecurityToken, rstrEncryptedData As String, ByRef rstrData As String, ByRef rzErr As ErrorInfo) As Integer
        Dim rstrSessionKey As String

        rstrSessionKey = mzUserSessions(rzSecurityToken.SessionID).SessionKey
        Try
            rstrData = SecurityServices.Decrypt(rstrEncryptedData, rstrSessionKey)
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS081(ex))
        End Try

        Return RC_SUCCESS
    End Function

    Public ReadOnly Property Classes() As ResourceAccessClassCollection
        Get
            Return mzClasses
        End Get
    End Property
#End Region

#Region "Set Password"

    ''' <summary>
    ''' Sets a user's password from a request encrypted with the caller's session key. A supplied
    ''' current password must match the stored key and differ from the new one; the new password
    ''' must be 1 to 20 characters. The new key is written to the database, and mzPasswords changes
    ''' only through the queued SetPassword update.
    ''' </summary>
    Public Function SetPassword(rzUserCreds As UserCredentials, rstrSessionID As String, rzDataManager As CimeraDataManager,
                                    rzPasswordRequest As ServerRequest_SetPassword, rzErr As ErrorInfo) As Integer
        Dim rstrUserObjID As String
        Dim rstrCurrentPassword As String
        Dim rstrNewPassword As String
        Dim rstrSessionKey As String
        Dim rzUser As User
        Dim rzActivity As Activity
        Dim rzPassword As Password
        Dim rintRC As Integer

        Try
            rstrUserObjID = ""
            rstrCurrentPassword = ""
            rstrNewPassword = ""
            rstrSessionKey = mzUserSessions(rstrSessionID).SessionKey
            Try
                ' A decryption failure is reported as CIS081; the user ID and both passwords come
                ' only from the decrypted request.
                rzPasswordRequest.GetDecryptedData(rstrUserObjID, rstrCurrentPassword, rstrNewPassword, rstrSessionKey)
            Catch ex As Exception
                Return rzErr.AddError(CimeraServerError.CIS081(ex))
            End Try

            'Get the Userid indicated in the Request.
            If mzCache.Exists(rstrUserObjID) = False Then
                Return rzErr.AddError(CimeraServerError.CIS083(rstrUserObjID))
            End If
            rzUser = mzCache.Users(rstrUserObjID)

            ' A blank current password skips both the match test and the same-password test.
            If rstrCurrentPassword <> "" Then
                If mzPasswords(rzUser.ObjectID).Key <> SecurityServices.GetKeyFromPassword(rstrCurrentPassword) Then
                    Return rzErr.AddError(CimeraServerError.CIS084())
                End If
                If rstrCurrentPassword = rstrNewPassword Then
                    Return rzErr.AddError(CimeraServerError.CIS085())
                End If

            End If

            ' Length is counted in characters: 20 passes, 21 or an empty string is refused with
            ' CIS281.
            If rstrNewPassword = "" OrElse rstrNewPassword.Length > 20 Then
                Return rzErr.AddError(CimeraServerError.CIS281("New Password", "Either not supplied or greater than 20 characters"))
            End If

            rzActivity = Nothing
            ' When the target is another user and no current password is given, the caller must be
            ' an administrator, and only then is an activity built and later logged.
            If rstrUserObjID <> rzUserCreds.UserObjectID Then
                'Administrator is setting a user's password.  Check security privileges.
                If rstrCurrentPassword = "" Then
                    If GetUser(rzUserCreds.UserObjectID).IsAdministrator = False Then
                        Return rzErr.AddError(CimeraServerError.CIS082(rzUser.Userid))
                    End If
                    rzActivity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, Activity.ActivityType.eActivity_SetPassword, Nothing)
                    rzActivity.SetPrimaryObject(rzUser.ObjectID, rzUser.ToString)
                End If
            End If

            ' Only the key derived from the new password is stored, never the password itself.
            rzPassword = New Password(rstrUserObjID, SecurityServices.GetKeyFromPassword(rstrNewPassword))
            rintRC = PasswordControl.SetUserPassword(rzDataManager.DBAccessor, rzPassword, False, rzActivity, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If

            If rzActivity Is Nothing = False Then
                rintRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, rzActivity, rzErr)
                If rintRC > RC_NON_CRITICAL_ERROR Then
                    Return rintRC
                End If
            End If
            ' Queued rather than applied, so Logon keeps using the old key until
            ' ProcessPendingRAMUpdates runs.
            rzDataManager.AddRAMAction(New PendingRamUpdate_SetPassword(rzPassword))

            Return rzErr.AddError(CimeraServerError.CIS087())

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

#End Region

#Region "Member Privileges and Groups"

    ''' <summary>
    ''' Copies the member's memberships into a new MemberPrivileges; a member with no umbrella entry
    ''' throws and is reported as CIS001.
    ''' </summary>
    Public Function GetMemberPrivileges(ByRef rzUserCreds As UserCredentials, rstrMemberID As String, ByRef rzMemberPrivileges As MemberPrivileges, ByRef rzErr As ErrorInfo) As Integer

        Try
            rzMemberPrivileges = New MemberPrivileges(mzGroupMembershipsUmbrella.GroupMembers(rstrMemberID).GroupMemberships)

            Return RC_SUCCESS

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try


    End Function

    Public Function GetGroupsAndUserMembers(rzUserCreds As UserCredentials, ByRef rzGroupsAndMembers As GroupMemberListCollection, ByRef rzErr As ErrorInfo) As Integer

        Try
            rzGroupsAndMembers = mzGroupMembershipsUmbrella.GetGroupsAndUserMembers(mzCache)

            Return RC_SUCCESS

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try


    End Function

    ''' <summary>
    ''' Returns the groups present in the original memberships but absent from the updated ones,
    ''' each listed once. For example, original memberships on G1, G1 and G2 and updated ones on G2
    ''' and G3 give just G1.
    ''' </summary>
    Private Function GetGroupsUserRemovedFrom(rzOriginalMemberPrivileges As MemberPrivileges, rzUpdatedMemberPrivileges As MemberPrivileges) As Strings
        Dim rzGroupRemovedFrom As New Strings
        Dim rzOriginalGroupMembership As GroupMembership
        Dim rzNewGroupMembership As GroupMembership

        'Determine if user is being removed from any Group, which the new user list will have to fully remove.
        For Each rzOriginalGroupMembership In rzOriginalMemberPrivileges.GroupMemberships
            ' The Contains test keeps a group with several role memberships from being listed
            ' twice.
            If rzGroupRemovedFrom.Contains(rzOriginalGroupMembership.GroupObjectID) = False Then
                rzGroupRemovedFrom.Add(rzOriginalGroupMembership.GroupObjectID)
            End If
        Next

        'Remove any Groups mentioned in GroupMemberships, as these were not being removed from
        For Each rzNewGroupMembership In rzUpdatedMemberPrivileges.GroupMemberships
            ' A group still present in the updated list, under any role, is not a removal.
            If rzGroupRemovedFrom.Contains(rzNewGroupMembership.GroupObjectID) Then
                rzGroupRemovedFrom.Remove(rzNewGroupMembership.GroupObjectID)
            End If
        Next

        Return rzGroupRemovedFrom
    End Function

#End Region

#Region "Validate Security Cache Objects"

    ''' <summary>
    ''' Refuses a membership change that takes a user out of a group while that group/user pair is
    ''' still the owner or assignee of any content item. Each such group adds a CIS141 error naming
    ''' it, and the method returns rzErr.RC.
    ''' </summary>
    Private Function ValidateMemberPrivilegesUpdate(rzUser As User, rzOriginalMemberPrivileges As MemberPrivileges, rzUpdatedMemberPrivileges As MemberPrivileges, ByRef rzErr As ErrorInfo) As Integer
        Dim rzGroupRemovedFrom As New Strings
        Dim rzGroupReferences As Strings
        Dim rintRC As Integer
        Dim rstrGroup As String

        ' Only removed groups are checked; memberships that are added or whose roles change are
        ' not.
        rzGroupRemovedFrom = GetGroupsUserRemovedFrom(rzOriginalMemberPrivileges, rzUpdatedMemberPrivileges)
        If rzGroupRemovedFrom.Count > 0 Then
            'If user is being removed, make sure no Items are being removed from or are the Owner or Assignee of.
            rzGroupReferences = Nothing
            rintRC = FindOwnedAssignedCIs(rzGroupRemovedFrom, rzUser.ObjectID, rzGroupReferences, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If
            ' FindOwnedAssignedCIs removes from rzGroupRemovedFrom each group it reports, so that
            ' list is not used again after the call.
            If rzGroupReferences.Count > 0 Then
                For Each rstrGroup In rzGroupReferences
                    rzErr.AddError(CimeraServerError.CIS141(rzUser.Userid, mzCache.Groups(rstrGroup).Name))
                Next
                Return rzErr.RC
            End If
        End If

        Return RC_SUCCESS
    End Function

    ''' <summary>
    ''' Runs the type-specific delete check for a user, group or role; a system object is refused
    ''' first with CIS214, and other object types pass.
    ''' </summary>
    Private Function ValidateSecurityCacheObjectDelete(rzCacheObjectToDelete As CacheObject, ByRef rzDataManager As CimeraDataManager, ByRef rzErr As ErrorInfo) As Integer
        Dim rintRC As Integer

        If CacheBase.IsSystem(rzCacheObjectToDelete.ObjectID) Then
            rzErr.AddError(CimeraServerError.CIS214(rzCacheObjectToDelete.CacheType, rzCacheObjectToDelete.CacheObjectName, rzCacheObjectToDelete.ObjectID))
            Return rzErr.RC
        End If

        If TypeOf rzCacheObjectToDelete Is User Then
            rintRC = ValidateUserDelete(DirectCast(rzCacheObjectToDelete, User), rzDataManager, rzErr)
            If rintRC > 0 Then
                Return rintRC
            End If
        ElseIf TypeOf rzCacheObjectToDelete Is Group Then
            rintRC = ValidateGroupDelete(DirectCast(rzCacheObjectToDelete, Group), rzDataManager, False, rzErr)
            If rintRC > 0 Then
                Return rintRC
            End If
        ElseIf TypeOf rzCacheObjectToDelete Is Role Then
            rintRC = ValidateRoleDelete(DirectCast(rzCacheObjectToDelete, Role), rzDataManager, rzErr)
            If rintRC > 0 Then
                Return rintRC
            End If
        End If

        Return RC_SUCCESS
    End Function

    ''' <summary>
    ''' The only create check for a user is the initial password length: 1 to 20 characters.
    ''' </summary>
    Private Function ValidateUserCreate(ByRef rzUser As User, ByRef rstrInitialPswd As String, ByRef rzErr As ErrorInfo) As Integer

        If rstrInitialPswd = "" OrElse rstrInitialPswd.Length > 20 Then
            Return rzErr.AddError(CimeraServerError.CIS281("Password", "Either not supplied or greater than 20 characters"))
        End If

        Return RC_SUCCESS

    End Function

    ''' <summary>
    ''' Accepts any user update; UpdateSecurityCacheObject still combines this result with
    ''' ValidateMemberPrivilegesUpdate.
    ''' </summary>
    Private Function ValidateUserUpdate(rzUpdatedUser As User, rzOriginalUser As User, rzDataManager As CimeraDataManager, rzErr As ErrorInfo) As Integer


        Return RC_SUCCESS

    End Function

    Private Function ValidateUserDelete(ByRef rzUser As User, ByRef rzDataManager As CimeraDataManager, ByRef rzErr As ErrorInfo) As Integer
        If mzUserSessions.IsUserSignedOn(rzUser.ObjectID) = True Then
            Return rzErr.AddError(CimeraServerError.CIS132(rzUser.Userid))
        End If

        Return RC_SUCCESS

    End Function

    ''' <summary>
    ''' Accepts any new group.
    ''' </summary>
    Private Function ValidateGroupCreate(rzGroup As Group, rzDataManager As CimeraDataManager, rzErr As ErrorInfo) As Integer


        Return RC_SUCCESS

    End Function

    ''' <summary>
    ''' Turning the workflow flag off runs the group delete checks with rblnOnlyDisablingWorkflow
    ''' True, which leaves out the check for items using queries on the group.
    ''' </summary>
    Private Function ValidateGroupUpdate(rzUpdatedGroup As Group, rzOriginalGroup As Group, rzDataManager As CimeraDataManager, rzErr As ErrorInfo) As Integer


        Dim rintRC As Integer = 0
        'Check if disabling Workflow Ind. This only allowed if no Design Assignments or field-assignments to Group.
        If rzOriginalGroup.IsWorkflow AndAlso rzUpdatedGroup.IsWorkflow = False Then
            rintRC = ValidateGroupDelete(rzOriginalGroup, rzDataManager, True, rzErr)
        End If


        Return rintRC

    End Function

    ''' <summary>
    ''' Runs the checks shared by deleting a group and turning off its workflow flag, returning at
    ''' the first failing stage: default values in item types and links, publishable items, then
    ''' items owned or assigned by the group, and for a full delete also items whose queries use it.
    ''' </summary>
    Private Function ValidateGroupDelete(ByRef rzGroup As Group, ByRef rzDataManager As CimeraDataManager, rblnOnlyDisablingWorkflow As Boolean, ByRef rzErr As ErrorInfo) As Integer
        Dim rintRC As Integer
        Dim rzPublishableItems As PublishableItemCollection
        Dim rzLOResults As LiveObjects

        'Find Item Types with default value referencing this Group
        For Each rzSourceItemType As ItemType In mzCache.CITypes.RawItemTypes
            ' Field rules come from the raw item type, while field names for messages come from
            ' the cached item type with the same ObjectID.
            Dim rzDestinationItemType As ItemType = mzCache.CITypes(rzSourceItemType.ObjectID)
            ' Math.Max keeps the worst code while every item type, versioned rule set and link is
            ' still checked, so all offending fields are reported before returning.
            rintRC = Math.Max(rintRC, CheckDefaultValuesNotReferencingGroup(String.Format("Item Type '{0}'", rzSourceItemType.Name), rzSourceItemType.CIFieldRules, rzDestinationItemType.CIFields, rzGroup, rzErr))
            If rzSourceItemType.IsVersionable Then
                rintRC = Math.Max(rintRC, CheckDefaultValuesNotReferencingGroup(String.Format("Item Type '{0}' version", rzSourceItemType.Name), rzSourceItemType.CIVFieldRules, rzDestinationItemType.CIVFields, rzGroup, rzErr))
            End If
        Next

        'Find Links with default value referencing this Group
        For Each rzLink As Link In mzCache.Links
            rintRC = Math.Max(rintRC, CheckDefaultValuesNotReferencingGroup(String.Format("Link '{0}'", rzLink.Name), rzLink.FieldRules, rzLink.Fields, rzGroup, rzErr))
        Next

        If rintRC > RC_NON_CRITICAL_ERROR Then
            Return rintRC
        End If

        'Check if any Publishable Item Fields reference the Group.  If so, can not disable workflow ind.
        rzPublishableItems = Nothing
        ' Only action and broadcast publishable items are searched; any match refuses with CIS229
        ' listing them.
        rintRC = PublishableItemControl.FindItemsReferencingGroup(rzDataManager.DBAccessor, PublishableItemTypeFlags.eAction Or PublishableItemTypeFlags.eBroadcast, rzGroup.ObjectID, rzPublishableItems, rzErr)
        If rintRC > 0 Then
            Return rintRC
        End If
        If rzPublishableItems.Count > 0 Then
            Return rzErr.AddError(CimeraServerError.CIS229(rzGroup.Name, rzPublishableItems))
        End If

        'Check if any Field-Assignments to this Group
        ' If so, can not delete Group or disable workflow ind.
        rzLOResults = Nothing
        ' rzLOResults is filled by the query; any owned or assigned item refuses with CIS213 and
        ' the count.
        rintRC = GetAllItemsAssignedOrOwnedByGroup(rzGroup.ObjectID, rzDataManager, rzLOResults, rzErr)
        If rintRC > 0 Then
            Return rintRC
        End If
        If rzLOResults.Count > 0 Then
            Return rzErr.AddError(CimeraServerError.CIS213(rzGroup.Name, rzLOResults.Count))
        End If

        'Find other Notes, Comments and Graphs that use Queries pointing to this group.
        If rblnOnlyDisablingWorkflow = False Then
            ' The same rzLOResults variable is reused here, and GetAllItemsUsedByGroup resets it
            ' before querying.
            rintRC = GetAllItemsUsedByGroup(rzGroup.ObjectID, rzDataManager, rzLOResults, rzErr)
            If rintRC > 0 Then
                Return rintRC
            End If
            If rzLOResults.Count > 0 Then
                Return rzErr.AddError(CimeraServerError.CIS284(rzGroup.Name, rzLOResults.Count))
            End If
        End If

        Return RC_SUCCESS

    End Function

    ''' <summary>
    ''' Adds a CIS293 error for each rule whose default value contains the group's object ID,
    ''' ignoring case, and returns the code of the last error added, or 0 when none matched.
    ''' </summary>
    Private Function CheckDefaultValuesNotReferencingGroup(rstrTypeOrLinkName As String, ByVal rzRules As FieldRuleCollection, ByVal rzFieldDefs As FieldDefCollection, ByVal rzGroup As Group, ByVal rzErr As ErrorInfo) As Integer

        Dim rintRC As Integer = 0

        For Each rzFieldRule As FieldRule In rzRules
            If rzFieldRule.DefaultValue.Contains(rzGroup.ObjectID, StringComparison.OrdinalIgnoreCase) Then
                rintRC = rzErr.AddError(CimeraServerError.CIS293(rzGroup.Name, rstrTypeOrLinkName, rzFieldDefs(rzFieldRule.FieldID).Name))
            End If
        Next

        Return rintRC

    End Function

    'Get all Items with a CIASSIGNEE OR CIOWNER field containing the GroupObjID.
    Private Function GetAllItemsAssignedOrOwnedByGroup(rstrGroupID As String, rzDataManager As CimeraDataManager, ByRef rzLOResults As LiveObjects, rzErr As ErrorInfo) As Integer
        Dim rzQCondOwner As QueryCondition
        Dim rzQCondAssignee As QueryCondition
        Dim rzCIQuery As CIQuery

        ' Finds content items whose owner or assignee field names the group, either on its own
        ' ("groupID/") or paired with a member ID starting with "USR:" through the % in the second
        ' value.
        rzQCondOwner = New QueryCondition("FLD:O$CIOWNER", QueryCondition.QueryOperator.eINLIKE)
        rzQCondAssignee = New QueryCondition("FLD:O$CIASSIGNEE", QueryCondition.QueryOperator.eINLIKE)

        rzQCondOwner.AddValue(rstrGroupID & "/")
        rzQCondOwner.AddValue(rstrGroupID & "/USR:%")

        rzQCondAssignee.AddValue(rstrGroupID & "/")
        rzQCondAssignee.AddValue(rstrGroupID & "/USR:%")

        ' The two conditions are joined with QueryOR, so an item matching either field is
        ' returned.
        rzCIQuery = New CIQuery(CIObject.CIObjectType.eContentItem, ge_CIDetail.eFullDetail, ge_CIDetail.eFullDetail, ge_CIDetail.eSummary, New QueryOR(New QueryBlock() {rzQCondOwner, rzQCondAssignee}), False, False, Nothing, False)
        If CIControl.Query(rzDataManager.DBAccessor, rzCIQuery, rzLOResults, Nothing, Nothing, Nothing, rzErr) > 0 Then
            Return rzErr.RC
        End If

        Return RC_SUCCESS
    End Function

    'Get all Items that are being used currently by the Group or a User in the Group.
    Private Function GetAllItemsUsedByGroup(rstrGroupID As String, ByRef rzDataManager As CimeraDataManager, ByRef rzLOResults As LiveObjects, ByRef rzErr As ErrorInfo) As Integer
        Dim rzCIQuery As CIQuery

        ' Resetting the results first means a caller can read Count even when no query is built.
        rzLOResults = New LiveObjects
        ' A Nothing query means there is nothing to search for this group, and the method returns
        ' success with empty results.
        rzCIQuery = GroupCollection.BuildQuery_GroupsAnyUserField(mzCache, New KeyList(rstrGroupID), "")
        If rzCIQuery Is Nothing Then
            Return RC_SUCCESS
        End If
        If CIControl.Query(rzDataManager.DBAccessor, rzCIQuery, rzLOResults, Nothing, Nothing, Nothing, rzErr) > 0 Then
            Return rzErr.RC
        End If

        Return RC_SUCCESS

    End Function

    'Get all Items that are being used by Group Members.
    Private Function GetAllItemsAssignedToMemberGroups(rzUserGroups As MemberGroupPairCollection, ByRef rzDataManager As CimeraDataManager, ByRef rzLOResults As LiveObjects, ByRef rzObjectBucket As LiveObjects, ByRef rzErr As ErrorInfo) As Integer
        Dim rzQCondAssignee As QueryCondition
        Dim rzCIQuery As CIQuery

        ' Builds one assignee condition holding a "groupID/memberID" value for each pair whose
        ' member ID starts with "USR:"; pairs with any other member are left out.
        rzQCondAssignee = New QueryCondition("FLD:O$CIASSIGNEE", QueryCondition.QueryOperator.eINLIKE)

        For Each rzUserGroup As MemberGroupPair In rzUserGroups
            If rzUserGroup.MemberID.StartsWith("USR:") = True Then
                rzQCondAssignee.AddValue(rzUserGroup.GroupID & "/" & rzUserGroup.MemberID)
            End If
        Next

        ' With an object bucket the query asks for full detail and fills the bucket as well;
        ' without one, as from ValidateRoleDelete, it asks only for summary detail.
        If rzObjectBucket Is Nothing = False Then
            rzCIQuery = New CIQuery(CIObject.CIObjectType.eContentItem, ge_CIDetail.eFullDetail, ge_CIDetail.eFullDetail, ge_CIDetail.eSummary, rzQCondAssignee, False, False, Nothing, False)
        Else
            rzCIQuery = New CIQuery(CIObject.CIObjectType.eContentItem, ge_CIDetail.eSummary, ge_CIDetail.eSummary, ge_CIDetail.eNone, rzQCondAssignee, False, False, Nothing, False)
        End If

        If CIControl.Query(rzDataManager.DBAccessor, rzCIQuery, rzLOResults, rzObjectBucket, Nothing, Nothing, rzErr) > 0 Then
            Return rzErr.RC
        End If

        Return RC_SUCCESS
    End Function


    ''' <summary>
    ''' Accepts any new role.
    ''' </summary>
    Private Function ValidateRoleCreate(rzRole As Role, rzDataManager As CimeraDataManager, rzErr As ErrorInfo) As Integer


        Return RC_SUCCESS

    End Function

    ''' <summary>
    ''' Accepts any role update.
    ''' </summary>
    Private Function ValidateRoleUpdate(rzUpdatedRole As Role, rzOriginalRole As Role, rzDataManager As CimeraDataManager, rzErr As ErrorInfo) As Integer

        Return RC_SUCCESS

    End Function

    ''' <summary>
    ''' Refuses a role delete when any user whose only role on a group is this one is still the
    ''' assignee of content items through that group. Each such user adds a CIS227 error listing up
    ''' to 10 resolved items and the total count; the method then returns rzErr.RC.
    ''' </summary>
    Private Function ValidateRoleDelete(ByRef rzRole As Role, ByRef rzDataManager As CimeraDataManager, ByRef rzErr As ErrorInfo) As Integer
        Dim rzMemberGroupsWithRoleAsOnlyRole As MemberGroupPairCollection
        Dim rzLOResults As LiveObjects
        Dim rzGroupRole As MemberGroupPair
        Dim rzUser As User
        Dim rzGroup As Group
        Dim rzUserGroups As MemberGroupPairCollection
        Dim rzObjectSpecs As Strings

        ' Only users whose single role on the group is this role are checked, because deleting the
        ' role ends their membership in that group.
        rzMemberGroupsWithRoleAsOnlyRole = GetMemberGroupsWhereOnlyOneRole(rzRole.ObjectID, True)

        For Each rzGroupRole In rzMemberGroupsWithRoleAsOnlyRole
            'Check if user's privileges with role they are being removed from, removes them from being an assignee of fields.
            rzLOResults = Nothing
            ' Each pair is queried on its own, so every error can name its user and group.
            rzUserGroups = New MemberGroupPairCollection(rzGroupRole)
            If GetAllItemsAssignedToMemberGroups(rzUserGroups, rzDataManager, rzLOResults, Nothing, rzErr) > 0 Then
                Return rzErr.RC
            End If
            If rzLOResults.Count > 0 Then
                rzUser = mzCache.Users(rzGroupRole.MemberID)
                rzGroup = mzCache.Groups(rzGroupRole.GroupID)
                rzObjectSpecs = New Strings
                ' For 25 assigned items only the first 10 are resolved into the message, while the
                ' count passed is 25.
                For i As Integer = 1 To Math.Min(rzLOResults.Count, 10)
                    rzObjectSpecs.Add(mzCache.ResolveObjectReferences(CType(rzLOResults.GetLiveObject(i), ObjectSpec).ToString))
                Next
                rzErr.AddError(CimeraServerError.CIS227(rzUser, rzGroup, rzRole, rzObjectSpecs, rzLOResults.Count))
            End If
        Next
        ' Returns rzErr.RC rather than a local code, so errors already in rzErr before this call
        ' also block the delete.
        Return rzErr.RC

    End Function

    'Return MemberGroupPairs where the Member/User only has the specified role within the the group.
    Private Function GetMemberGroupsWhereOnlyOneRole(rstrRoleID As String, rblnMemberMustBeAUser As Boolean) As MemberGroupPairCollection
        ' GetMembersUsingARole already limits pairs to this role, so a Roles count of 1 on the
        ' pair's group means this role is the member's only role there.
        Dim rzOnlyOneRoleCollection As New MemberGroupPairCollection
        Dim rzMemberWithRole As MemberGroupPairCollection
        Dim rzMemberGroup As MemberGroupPair

        rzMemberWithRole = GetMembersUsingARole(rstrRoleID)
        For Each rzMemberGroup In rzMemberWithRole
            ' With rblnMemberMustBeAUser False every member is kept, groups included.
            If rzMemberGroup.MemberID.StartsWith("USR:") OrElse rblnMemberMustBeAUser = False Then
                If mzGroupMembershipsUmbrella.GroupMembers(rzMemberGroup.MemberID).GroupMemberships(rzMemberGroup.GroupID).Roles.Count = 1 Then
                    rzOnlyOneRoleCollection.Add(rzMemberGroup)
                End If
            End If
        Next

        Return rzOnlyOneRoleCollection
    End Function

#End Region

#Region "Disable, Enable, and Delete Users, Groups and Roles"

    ''' <summary>
    ''' Disables another user. The caller must be an administrator, the user must exist and be
    ''' enabled, and no content item may be owned or assigned through any of the user's group/user
    ''' pairs. The disabled copy is written through the data manager, the activity is logged, and
    ''' any sessions of the user are ended.
    ''' </summary>
    Public Function DisableUser(rzUserCreds As UserCredentials, rstrSessionID As String, rzDataManager As CimeraDataManager, ByRef rstrUserObjID As String, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUser As User
        Dim rintRC As Integer
        Dim rzMemberPrivileges As MemberPrivileges
        Dim rzGroupIDs As Strings
        Dim rzReferencedGroups As Strings
        Dim rzActivity As Activity
        Dim rzNewUser As User

        Try
            If GetUser(rzUserCreds.UserObjectID).IsAdministrator = False Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If

            If mzCache.Exists(rstrUserObjID) = False Then
                Return rzErr.AddError(CimeraServerError.CIS003(rstrUserObjID, rzDataManager.DBAccessor.DbInfo))
            End If
            rzUser = mzCache.Users(rstrUserObjID)
            If rzUser.IsEnabled = False Then
                Return rzErr.AddError(CimeraServerError.CIS136(rzUser.Userid))
            End If

            ' The user's memberships are read from the umbrella by object ID.
            rzMemberPrivileges = New MemberPrivileges(mzGroupMembershipsUmbrella.GroupMembers(rstrUserObjID).GroupMemberships)

            If rzMemberPrivileges.GroupMemberships.Count > 0 Then
                'If the user is an assignee on any content items which the Owner's Group, as a whole, they are a member of, do not allow the user to be disabled.
                'If a user will be removed from a group and that group owns a field, do not allow disableing/deleting user.
                rzGroupIDs = New Strings
                ' Every group the user belongs to is checked, since disabling affects all of the
                ' user's memberships.
                For Each rzGroupMembership As GroupMembership In rzMemberPrivileges.GroupMemberships
                    rzGroupIDs.Add(rzGroupMembership.GroupObjectID)
                Next
                rzReferencedGroups = Nothing
                ' Any owned or assigned item through one of these pairs refuses with CIS140.
                rintRC = FindOwnedAssignedCIs(rzGroupIDs, rstrUserObjID, rzReferencedGroups, rzErr)
                If rintRC > RC_NON_CRITICAL_ERROR Then
                    Return rintRC
                ElseIf rzReferencedGroups.Count > 0 Then
                    Return rzErr.AddError(CimeraServerError.CIS140(rzUser.Userid))
                End If
            End If

            rzActivity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, Activity.ActivityType.eDisableUser, New ReasonInfo)
            rzActivity.SetPrimaryObject(rzUser.ObjectID, rzUser.ToString)

            ' IsEnabled is changed on the object returned by Clone, and that object is what
            ' UpdateCacheObject receives.
            rzNewUser = rzUser.Clone
            rzNewUser.IsEnabled = False

            rintRC = rzDataManager.UpdateCacheObject(rzNewUser, rzActivity, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If

            rintRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, rzActivity, rzErr)
            ' When a session was ended, CIS134 is added to rzErr, yet the method still returns
            ' RC_SUCCESS.
            If mzUserSessions.ForceUserOff(rzNewUser.ObjectID) = True Then
                rzErr.AddError(CimeraServerError.CIS134(rzNewUser.Userid))
            End If

            Return RC_SUCCESS

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Enables a disabled user; only the administrator check, existence and the current disabled
    ''' state are tested, then the updated object and activity are written.
    ''' </summary>
    Public Function EnableUser(rzUserCreds As UserCredentials, rstrSessionID As String, rzDataManager As CimeraDataManager, ByRef rstrUserObjID As String, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUser As User
        Dim rintRC As Integer
        Dim rzActivity As Activity
        Dim rzNewUser As User

        Try
            If GetUser(rzUserCreds.UserObjectID).IsAdministrator = False Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If

            If mzCache.Exists(rstrUserObjID) = False Then
                Return rzErr.AddError(CimeraServerError.CIS003(rstrUserObjID, rzDataManager.DBAccessor.DbInfo))
            End If
            rzUser = mzCache.Users(rstrUserObjID)
            If rzUser.IsEnabled Then
                Return rzErr.AddError(CimeraServerError.CIS137(rzUser.Userid))
            End If

            rzActivity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, Activity.ActivityType.eEnableUser, New ReasonInfo)
            rzActivity.SetPrimaryObject(rzUser.ObjectID, rzUser.ToString)

            rzNewUser = rzUser.Clone
            rzNewUser.IsEnabled = True

            rintRC = rzDataManager.UpdateCacheObject(rzNewUser, rzActivity, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If

            rintRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, rzActivity, rzErr)

            Return RC_SUCCESS

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Finds which of the listed groups own or are assigned any content item as an exact
    ''' "groupID/userID" pair with this user. Matched groups are moved from rzGroupList, which is
    ''' the caller's list, into rzReferencedGroups.
    ''' </summary>
    Private Function FindOwnedAssignedCIs(ByRef rzGroupList As Strings, ByVal rstrUserObjID As String, ByRef rzReferencedGroups As Strings, ByRef rzErr As ErrorInfo) As Integer
        Dim rzCIQuery As CIQuery
        Dim rzDBAccessor As DBAccessor
        Dim rzLOResults As LiveObjects = Nothing
        Dim rintRC As Integer
        Dim rzQCondOwner As QueryCondition
        Dim rzQCondAssignee As QueryCondition

        ' One exact value per group is added to each condition; unlike
        ' GetAllItemsAssignedOrOwnedByGroup, no wildcard is used.
        rzQCondOwner = New QueryCondition("FLD:O$CIOWNER", QueryCondition.QueryOperator.eINLIKE)
        rzQCondAssignee = New QueryCondition("FLD:O$CIASSIGNEE", QueryCondition.QueryOperator.eINLIKE)
        For Each rstrGroupObjID As String In rzGroupList
            rzQCondOwner.AddValue(rstrGroupObjID & "/" & rstrUserObjID)
            rzQCondAssignee.AddValue(rstrGroupObjID & "/" & rstrUserObjID)
        Next

        rzCIQuery = New CIQuery(CIObject.CIObjectType.eContentItem, ge_CIDetail.eSequenceNumber, ge_CIDetail.eSequenceNumber, ge_CIDetail.eNone, New QueryOR(New QueryBlock() {rzQCondOwner, rzQCondAssignee}), True, False, Nothing, False)
        ' Uses its own DBAccessor on the main database in Update mode rather than the caller's
        ' data manager, and disconnects it once the query is done.
        rzDBAccessor = New DBAccessor(mzCimeraDb.MainDb, DBAccessor.ConnectionMode.Update)
        rintRC = CIControl.Query(rzDBAccessor, rzCIQuery, rzLOResults, Nothing, Nothing, Nothing, rzErr)
        If rintRC > RC_NON_CRITICAL_ERROR Then
            Return rintRC
        End If
        rintRC = rzDBAccessor.Disconnect(rzErr)
        rzDBAccessor = Nothing
        If rintRC > RC_NON_CRITICAL_ERROR Then
            Return rintRC
        End If

        ' rzReferencedGroups is always replaced with a new list, even when nothing matches.
        rzReferencedGroups = New Strings
        ' The loop stops once every group has been found or every item has been looked at. For
        ' groups G1 and G2 and a first item with assignee "G1/U" and owner "G2/U", both groups
        ' move across and the loop ends after one pass.
        While rzGroupList.Count > 0 AndAlso rzLOResults.Count > 0
            Dim rzCIObject As CIObject = rzLOResults.GetCIObject(1)
            If rzCIObject.Fields.Exists("FLD:O$CIASSIGNEE") Then
                ' Only the part before the first "/" is compared with the list; removing a group
                ' once found keeps it from being reported twice.
                Dim rstrGroupObjID As String = rzCIObject.Fields("FLD:O$CIASSIGNEE").Value.Split("/"c)(0)
                If rstrGroupObjID <> "" AndAlso rzGroupList.Contains(rstrGroupObjID) Then
                    rzReferencedGroups.Add(rstrGroupObjID)
                    rzGroupList.Remove(rstrGroupObjID)
                End If
            End If
            If rzCIObject.Fields.Exists("FLD:O$CIOWNER") Then
                Dim rstrGroupObjID As String = rzCIObject.Fields("FLD:O$CIOWNER").Value.Split("/"c)(0)
                If rstrGroupObjID <> "" AndAlso rzGroupList.Contains(rstrGroupObjID) Then
                    rzReferencedGroups.Add(rstrGroupObjID)
                    rzGroupList.Remove(rstrGroupObjID)
                End If
            End If
            ' Each pass looks at item 1 and then removes it, so the results are used up as the
            ' loop runs.
            rzLOResults.Remove(1)
        End While

        Return RC_SUCCESS

    End Function

#End Region

#Region "Create and Update Security Cache Objects"

    ''' <summary>
    ''' Creates a user, group or role with the memberships sent for a new user or group, and for a
    ''' user the initial password, which travels encrypted with the caller's session key. All
    ''' database steps run first; the in-memory state changes only through the pending RAM updates
    ''' queued at the end.
    ''' </summary>
    Public Function CreateSecurityCacheObject(rzUserCreds As UserCredentials, rstrSessionID As String, rzDataManager As CimeraDataManager, ByRef rzRequest As ServerRequest_CreateSecurityCacheObject, ByRef rzErr As ErrorInfo) As Integer
        Dim rzCacheObject As CacheObject
        Dim rzUser As User
        Dim rstrInitialPassword As String = ""
        Dim rzPassword As Password = Nothing
        Dim rzActivity As Activity
        Dim rintRC As Integer

        Try
            ' Only administrators may create users, groups or roles.
            rzUser = GetUser(rzUserCreds.UserObjectID)
            If rzUser.IsAdministrator = False Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If

            rzCacheObject = rzRequest.NewCacheObject
            ' Validation errors are collected in rzErr rather than returned, so rzErr.RC is tested
            ' right after.
            rzCacheObject.CacheValidation(mzCache, rzUser, rzErr)
            If rzErr.RC > RC_NON_CRITICAL_ERROR Then
                Return rzErr.RC
            End If

            If TypeOf rzCacheObject Is User Then
                Try
                    ' The initial password arrives encrypted with the caller's session key; a
                    ' decryption failure is reported as CIS081.
                    rstrInitialPassword = rzRequest.GetDecryptedInitialPassword(mzUserSessions(rstrSessionID).SessionKey)
                Catch ex As Exception
                    Return rzErr.AddError(CimeraServerError.CIS081(ex))
                End Try
                rintRC = ValidateUserCreate(DirectCast(rzCacheObject, User), rstrInitialPassword, rzErr)
            ElseIf TypeOf rzCacheObject Is Group Then
                rintRC = ValidateGroupCreate(DirectCast(rzCacheObject, Group), rzDataManager, rzErr)
            ElseIf TypeOf rzCacheObject Is Role Then
                rintRC = ValidateRoleCreate(DirectCast(rzCacheObject, Role), rzDataManager, rzErr)
            End If
            ' rintRC stays 0 when the object is none of the three types, so such objects pass this
            ' step.
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If

            rzActivity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, Activity.GetActivityType(Activity.ActivityMode.eCreate, rzCacheObject), New ReasonInfo)

            ' The object ID is given here, so the password and memberships are written after it.
            rintRC = rzDataManager.CreateCacheObject(rzCacheObject, rzUser, rzActivity, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If
            rzActivity.SetPrimaryObject(rzCacheObject.ObjectID, rzCacheObject.ToString)

            ' Only the key derived from the initial password is stored; the password and
            ' membership writes run only after CreateCacheObject succeeds.
            If TypeOf rzCacheObject Is User Then
                rzPassword = New Password(rzCacheObject.ObjectID, SecurityServices.GetKeyFromPassword(rstrInitialPassword))
                rintRC = PasswordControl.SetUserPassword(rzDataManager.DBAccessor, rzPassword, True, Nothing, rzErr)
                If rintRC > RC_NON_CRITICAL_ERROR Then
                    Return rintRC
                End If
            End If

            ' Only users and groups are members of groups.
            If rzRequest.NewMemberPrivileges Is Nothing = False AndAlso TypeOf rzCacheObject Is Role = False Then
                rintRC = GroupMembershipControl.CreateGroupMemberships(rzDataManager.DBAccessor, mzCache, rzActivity, rzRequest.NewMemberPrivileges.GroupMemberships, rzCacheObject, rzErr)
                If rintRC > RC_NON_CRITICAL_ERROR Then
                    Return rintRC
                End If
            End If

            ' Pending RAM updates are queued only after every database step has succeeded, so a
            ' failure leaves the in-memory index, passwords and memberships unchanged.
            rintRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, rzActivity, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If

            If TypeOf rzCacheObject Is User Then
                rzDataManager.AddRAMAction(New PendingRamUpdate_AddUserToIndex(rzCacheObject.ObjectID, DirectCast(rzCacheObject, User).Userid))
                ' rzPassword is set only for users, which is why this update is queued only in the
                ' user branch.
                rzDataManager.AddRAMAction(New PendingRamUpdate_SetPassword(rzPassword))
            End If
            If rzRequest.NewMemberPrivileges Is Nothing = False AndAlso TypeOf rzCacheObject Is Role = False Then
                rzDataManager.AddRAMAction(New PendingRamUpdate_AddGroupMemberships(rzCacheObject.ObjectID, rzRequest.NewMemberPrivileges.GroupMemberships))
            End If

            Return RC_SUCCESS

        Catch ex As RAMIntegrityException
            Throw
        Catch ex As CacheIntegrityException
            Throw
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Updates a user, group or role, and the memberships sent with a user or group update. An
    ''' administrator may change anything; other users only their own user, and only in what
    ''' User.IsAdministrativelyChanged leaves out. The in-memory memberships and userid index change
    ''' only through the pending RAM updates queued at the end.
    ''' </summary>
    Public Function UpdateSecurityCacheObject(rzUserCreds As UserCredentials, rstrSessionID As String, rzDataManager As CimeraDataManager, ByRef rzRequest As ServerRequest_UpdateSecurityCacheObject, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUpdatedCacheObject As CacheObject
        Dim rzOriginalCacheObject As CacheObject
        Dim rzOriginalMemberPrivileges As MemberPrivileges
        Dim rzUpdatedMemberPrivileges As MemberPrivileges = Nothing
        Dim rblnObjectChanged As Boolean
        Dim rzActivity As Activity
        Dim rintRC As Integer

        Try
            ' The object must already be in the cache; the cached copy is the original used for
            ' the level, change and permission checks.
            rzUpdatedCacheObject = rzRequest.UpdatedCacheObject
            If mzCache.Exists(rzUpdatedCacheObject.ObjectID) = False Then
                Return rzErr.AddError(CimeraServerError.CIS003(rzUpdatedCacheObject.ObjectID, rzDataManager.DBAccessor.DbInfo))
            End If
            rzOriginalCacheObject = mzCache.GetCachedObject(rzUpdatedCacheObject.ObjectID)

            ' A role update carries no memberships; they then stay as they are.
            If TypeOf rzRequest Is ServerRequest_UpdateUser Then
                ' User and group requests may carry new memberships; any other request leaves
                ' rzUpdatedMemberPrivileges as Nothing.
                rzUpdatedMemberPrivileges = DirectCast(rzRequest, ServerRequest_UpdateUser).UpdatedUserPrivs
            ElseIf TypeOf rzRequest Is ServerRequest_UpdateGroup Then
                rzUpdatedMemberPrivileges = DirectCast(rzRequest, ServerRequest_UpdateGroup).UpdatedGroupPrivs
            End If
            ' An object with no umbrella entry, such as a role, starts from empty privileges.
            If mzGroupMembershipsUmbrella.GroupMembers.Exists(rzUpdatedCacheObject.ObjectID) Then
                rzOriginalMemberPrivileges = New MemberPrivileges(mzGroupMembershipsUmbrella.GroupMembers(rzUpdatedCacheObject.ObjectID).GroupMemberships)
            Else
                rzOriginalMemberPrivileges = New MemberPrivileges()
            End If
            ' With no new memberships sent, the updated and original privileges are the same
            ' object, so the membership change tests below see no change.
            If rzUpdatedMemberPrivileges Is Nothing Then rzUpdatedMemberPrivileges = rzOriginalMemberPrivileges

            ' A caller who is not an administrator passes only when updating their own user and
            ' IsAdministrativelyChanged reports no change it forbids.
            If GetUser(rzUserCreds.UserObjectID).IsAdministrator = False Then
                If rzUpdatedCacheObject.ObjectID <> rzUserCreds.UserObjectID OrElse TypeOf rzUpdatedCacheObject Is User = False _
                    OrElse DirectCast(rzUpdatedCacheObject, User).IsAdministrativelyChanged(DirectCast(rzOriginalCacheObject, User), rzOriginalMemberPrivileges, rzUpdatedMemberPrivileges) Then
                    Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
                End If
            End If

            ' A copy read before a later update is refused, and so is a request that changes nothing.
            If rzOriginalCacheObject.CacheUpdateLevel <> rzUpdatedCacheObject.CacheUpdateLevel Then
                Return rzErr.AddError(CimeraServerError.CIS100(rzOriginalCacheObject.ObjectID))
            End If
            ' The object change is remembered, so an update that changes only memberships skips
            ' UpdateCacheObject.
            rblnObjectChanged = rzUpdatedCacheObject.IsChanged(rzOriginalCacheObject)
            If rblnObjectChanged = False AndAlso rzOriginalMemberPrivileges.IsChanged(rzUpdatedMemberPrivileges) = False Then
                Return rzErr.AddError(CimeraServerError.CIS129(rzOriginalCacheObject.CacheType, rzOriginalCacheObject.CacheObjectName))
            End If

            ' CacheValidation is called with the caller as the acting user, and its errors are
            ' read from rzErr.RC.
            rzUpdatedCacheObject.CacheValidation(mzCache, GetUser(rzUserCreds.UserObjectID), rzErr)
            If rzErr.RC > RC_NON_CRITICAL_ERROR Then
                Return rzErr.RC
            End If
            If TypeOf rzUpdatedCacheObject Is User Then
                ' Math.Max evaluates both calls, so user update errors and membership-removal
                ' errors are both recorded before returning.
                rintRC = Math.Max(ValidateUserUpdate(DirectCast(rzUpdatedCacheObject, User), DirectCast(rzOriginalCacheObject, User), rzDataManager, rzErr),
                                  ValidateMemberPrivilegesUpdate(DirectCast(rzUpdatedCacheObject, User), rzOriginalMemberPrivileges, rzUpdatedMemberPrivileges, rzErr))
            ElseIf TypeOf rzUpdatedCacheObject Is Group Then
                rintRC = ValidateGroupUpdate(DirectCast(rzUpdatedCacheObject, Group), DirectCast(rzOriginalCacheObject, Group), rzDataManager, rzErr)
            ElseIf TypeOf rzUpdatedCacheObject Is Role Then
                rintRC = ValidateRoleUpdate(DirectCast(rzUpdatedCacheObject, Role), DirectCast(rzOriginalCacheObject, Role), rzDataManager, rzErr)
            End If
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If

            rzActivity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, Activity.GetActivityType(Activity.ActivityMode.eUpdate, rzUpdatedCacheObject), New ReasonInfo)
            rzActivity.SetPrimaryObject(rzUpdatedCacheObject.ObjectID, rzOriginalCacheObject.ToString)

            If rblnObjectChanged Then
                rintRC = rzDataManager.UpdateCacheObject(rzUpdatedCacheObject, rzActivity, rzErr)
                If rintRC > RC_NON_CRITICAL_ERROR Then
                    Return rintRC
                End If
            End If

            ' The membership update runs on every accepted update, including one where only the
            ' object changed.
            rintRC = GroupMembershipControl.UpdateGroupMemberships(rzDataManager.DBAccessor, mzCache, rzActivity, rzOriginalMemberPrivileges.GroupMemberships, rzUpdatedMemberPrivileges.GroupMemberships, rzUpdatedCacheObject, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If

            rintRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, rzActivity, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If

            ' A changed userid moves the index entry, which is removed by the old upper-cased userid.
            If TypeOf rzUpdatedCacheObject Is User AndAlso DirectCast(rzUpdatedCacheObject, User).Userid <> DirectCast(rzOriginalCacheObject, User).Userid Then
                ' Removing first matters when only the case of the userid changes: "bob" to "Bob"
                ' removes "BOB" and then adds "BOB", whereas the reverse order would end by
                ' removing the key just added.
                rzDataManager.AddRAMAction(New PendingRamUpdate_RemoveUserFromIndex(DirectCast(rzOriginalCacheObject, User).Userid.ToUpper))
                rzDataManager.AddRAMAction(New PendingRamUpdate_AddUserToIndex(rzUpdatedCacheObject.ObjectID, DirectCast(rzUpdatedCacheObject, User).Userid))
            End If
            ' Memberships in memory are replaced only when they changed, and only after the
            ' database steps have all succeeded.
            If rzOriginalMemberPrivileges.IsChanged(rzUpdatedMemberPrivileges) Then
                rzDataManager.AddRAMAction(New PendingRamUpdate_UpdateGroupMemberships(rzUpdatedCacheObject.ObjectID, rzUpdatedMemberPrivileges.GroupMemberships))
            End If

            Return RC_SUCCESS

        Catch ex As RAMIntegrityException
            Throw
        Catch ex As CacheIntegrityException
            Throw
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

#End Region

#Region "Delete Security Cache Object"

    ''' <summary>
    ''' Deletes a user, group or role. The caller must be an administrator and the object must pass
    ''' ValidateSecurityCacheObjectDelete. Memberships, role-on-group memberships, role uses and the
    ''' user's password are deleted in that order before the object itself, and then the activity is
    ''' logged. In-memory memberships, index and passwords change only through the pending RAM
    ''' updates queued at the end.
    ''' </summary>
    Public Function DeleteSecurityCacheObject(rzUserCreds As UserCredentials, rstrSessionID As String, rzDataManager As CimeraDataManager, ByRef rzRequest As ServerRequest_DeleteSecurityCacheObject, ByRef rzErr As ErrorInfo) As Integer
        Dim rzCacheObject As CacheObject
        Dim rintRC As Integer
        Dim rblnIsUser As Boolean = False
        Dim rblnIsGroup As Boolean = False
        Dim rblnIsRole As Boolean = False
        Dim rzMemberPrivileges As MemberPrivileges = Nothing

        Try
            If GetUser(rzUserCreds.UserObjectID).IsAdministrator = False Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If

            If mzCache.Exists(rzRequest.CacheObjectID) = False Then
                rzErr.AddError(CimeraServerError.CIS003(rzRequest.CacheObjectID, rzDataManager.DBAccessor.DbInfo))
                Return rzErr.RC
            End If

            ' The three type flags are set once so each later step can test the kind of object.
            rzCacheObject = mzCache.GetCachedObject(rzRequest.CacheObjectID)
            If TypeOf rzCacheObject Is User Then
                rblnIsUser = True
            End If
            If TypeOf rzCacheObject Is Group Then
                rblnIsGroup = True
            End If
            If TypeOf rzCacheObject Is Role Then
                rblnIsRole = True
            End If

            If rblnIsUser OrElse rblnIsGroup Then
                'Needed to separate these queries out, as they create queries that could go into a
                ' deadlock condition if called together.
                rzMemberPrivileges = New MemberPrivileges(mzGroupMembershipsUmbrella.GroupMembers(rzCacheObject.ObjectID).GroupMemberships)
            End If

            ' Validation runs after the memberships are captured; any code above zero stops the
            ' delete before any database change.
            rintRC = ValidateSecurityCacheObjectDelete(rzCacheObject, rzDataManager, rzErr)
            If rintRC > 0 Then
                Return rintRC
            End If

            Dim rzActivity As New Activity(rstrSessionID, rzUserCreds.UserObjectID, Activity.GetActivityType(Activity.ActivityMode.eDelete, rzCacheObject), New ReasonInfo)
            rzActivity.SetPrimaryObject(rzCacheObject.ObjectID, rzCacheObject.ToString)

            ' The memberships captured before validation are the ones deleted.
            If rblnIsUser OrElse rblnIsGroup Then
                rintRC = GroupMembershipControl.DeleteGroupMemberships(rzDataManager.DBAccessor, mzCache, rzActivity, rzMemberPrivileges.GroupMemberships, rzCacheObject, rzErr)
                If rintRC > RC_NON_CRITICAL_ERROR Then
                    Return rintRC
                End If
            End If

            If rblnIsGroup Then
                'Delete Group Memberships where a Member has Role assigned on Group.
                rintRC = GroupMembershipControl.DeleteAllMembershipsWhereMembersHaveARoleOnGroup(rzCacheObject.ObjectID, rzDataManager.DBAccessor, rzActivity, mzGroupMembershipsUmbrella, mzCache, rzErr)
                If rintRC > RC_NON_CRITICAL_ERROR Then
                    Return rintRC
                End If
            End If

            ' For a role, every membership that uses it is deleted, and the call receives this
            ' manager.
            If rblnIsRole Then
                rintRC = GroupMembershipControl.DeleteGroupMembershipsUsingRole(DirectCast(rzCacheObject, Role), rzDataManager.DBAccessor, mzCache, Me, rzActivity, rzErr)
                If rintRC > RC_NON_CRITICAL_ERROR Then
                    Return rintRC
                End If
            End If

            'This does not remove any references within the SecurityCache itself. i.e. Not from GroupMemberships to the Groups and Roles that were deleted.
            If rblnIsUser Then
                rintRC = PasswordControl.DeleteUserPassword(rzDataManager.DBAccessor, rzCacheObject.ObjectID, rzErr)
                If rintRC > RC_NON_CRITICAL_ERROR Then
                    Return rintRC
                End If
            End If

            ' The cache object is deleted only after all dependent rows are gone.
            rintRC = rzDataManager.DeleteCacheObject(rzCacheObject, rzActivity, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If

            rintRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, rzActivity, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If

            ' A user needs three updates: the index entry by upper-cased userid, the member entry
            ' and the password entry.
            If rblnIsUser Then
                rzDataManager.AddRAMAction(New PendingRamUpdate_RemoveUserFromIndex(DirectCast(rzCacheObject, User).Userid.ToUpper))
                rzDataManager.AddRAMAction(New PendingRamUpdate_DeleteGroupMemberships(rzCacheObject.ObjectID))
                rzDataManager.AddRAMAction(New PendingRamUpdate_RemovePassword(rzCacheObject.ObjectID))
            End If
            ' Groups and roles both queue DeleteGroupMemberships by object ID; RemoveIfPresent
            ' lets this pass when the ID has no umbrella entry.
            If rblnIsGroup Then
                rzDataManager.AddRAMAction(New PendingRamUpdate_DeleteGroupMemberships(rzCacheObject.ObjectID))
            End If
            If rblnIsRole Then
                rzDataManager.AddRAMAction(New PendingRamUpdate_DeleteGroupMemberships(rzCacheObject.ObjectID))
            End If

            Return RC_SUCCESS

        Catch ex As RAMIntegrityException
            Throw
        Catch ex As CacheIntegrityException
            Throw
        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

#End Region

#Region "Resource Access Profiles"

    ''' <summary>
    ''' Administrators only; returns a new collection of the stored profiles from GetProfiles.
    ''' </summary>
    Public Function GetSecProfiles(rzUserCreds As UserCredentials, rzDataManager As CimeraDataManager, ByRef rzProfiles As ResourceAccessProfileCollection, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUser As User

        Try
            rzUser = GetUser(rzUserCreds.UserObjectID)
            If rzUser.IsAdministrator = False Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If

            rzProfiles = GetProfiles

            Return RC_SUCCESS

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Administrators only; looks the profile up by ObjectID in mzProfiles and returns the stored
    ''' object.
    ''' </summary>
    Public Function GetSecProfile(rzUserCreds As UserCredentials, rzDataManager As CimeraDataManager, ByRef rstrProfileObjID As String, ByRef rzProfile As ResourceAccessProfile, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUser As User

        Try
            rzUser = GetUser(rzUserCreds.UserObjectID)
            If rzUser.IsAdministrator = False Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If

            If mzProfiles.Exists(rstrProfileObjID) = False Then
                Return rzErr.AddError(CimeraServerError.CIS003(rstrProfileObjID, rzDataManager.DBAccessor.DbInfo))
            End If
            rzProfile = mzProfiles(rstrProfileObjID)

            Return RC_SUCCESS

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Creates a profile after the administrator check, a class name of 1 to 30 characters, a
    ''' profile name of 1 to 100 characters and a duplicate check. Both name checks add their errors
    ''' before rzErr.RC is tested, so a caller can see both. The profile reaches mzProfiles and its
    ''' class only through the queued AddProfile update.
    ''' </summary>
    Public Function CreateProfile(rzUserCreds As UserCredentials, rstrSessionID As String, rzDataManager As CimeraDataManager, ByRef rzNewProfile As ResourceAccessProfile, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUser As User
        Dim rintRC As Integer
        Dim rzActivity As Activity

        Try
            rzUser = GetUser(rzUserCreds.UserObjectID)
            If rzUser.IsAdministrator = False Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If

            If rzNewProfile.ClassName = "" OrElse rzNewProfile.ClassName.Length > 30 Then
                rzErr.AddError(CimeraServerError.CIS281("Class Name", "Either not supplied or greater than 30 characters"))
            End If
            If rzNewProfile.ProfileName = "" OrElse rzNewProfile.ProfileName.Length > 100 Then
                rzErr.AddError(CimeraServerError.CIS281("Profile Name", "Either not supplied or greater than 100 characters"))
            End If
            If rzErr.RC > RC_NON_CRITICAL_ERROR Then
                Return rzErr.RC
            End If

            ' Duplicates are found by exact, case-sensitive equality of both class name and
            ' profile name among the loaded profiles.
            For Each rzProfile As ResourceAccessProfile In mzProfiles
                If rzProfile.ClassName = rzNewProfile.ClassName AndAlso rzProfile.ProfileName = rzNewProfile.ProfileName Then
                    Return rzErr.AddError(CimeraServerError.CIS172(rzNewProfile.ClassName, rzNewProfile.ProfileName))
                End If
            Next

            rzActivity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, Activity.ActivityType.eAddProfile, New ReasonInfo)
            rintRC = ProfileControl.CreateProfile(rzUserCreds, mzCache, rzDataManager.DBAccessor, rzActivity, rzNewProfile, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If
            ' The activity's primary object is set from rzNewProfile after
            ' ProfileControl.CreateProfile has run.
            rzActivity.SetPrimaryObject(rzNewProfile.ObjectID, rzNewProfile.ToString)

            rintRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, rzActivity, rzErr)
            rzDataManager.AddRAMAction(New PendingRamUpdate_AddProfile(rzNewProfile))

            Return RC_SUCCESS

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Updates a profile after the administrator check, a matching update level, a real change, the
    ''' name length limits and a duplicate check. In memory the original is removed and the updated
    ''' profile added, through two queued updates applied in that order.
    ''' </summary>
    Public Function UpdateProfile(rzUserCreds As UserCredentials, rstrSessionID As String, rzDataManager As CimeraDataManager, ByRef rzUpdatedProfile As ResourceAccessProfile, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUser As User
        Dim rzOrgProfile As ResourceAccessProfile
        Dim rintRC As Integer
        Dim rzActivity As Activity

        Try
            rzUser = GetUser(rzUserCreds.UserObjectID)
            If rzUser.IsAdministrator = False Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If

            If mzProfiles.Exists(rzUpdatedProfile.ObjectID) = False Then
                Return rzErr.AddError(CimeraServerError.CIS003(rzUpdatedProfile.ObjectID, rzDataManager.DBAccessor.DbInfo))
            End If
            rzOrgProfile = mzProfiles(rzUpdatedProfile.ObjectID)

            ' A copy read before a later update of the same profile is refused with CIS100.
            If rzOrgProfile.UpdateLevel <> rzUpdatedProfile.UpdateLevel Then
                Return rzErr.AddError(CimeraServerError.CIS100(rzOrgProfile.ObjectID))
            End If

            If rzUpdatedProfile.IsChanged(rzOrgProfile) = False Then
                Return rzErr.AddError(CimeraServerError.CIS099())
            End If

            If rzUpdatedProfile.ClassName = "" OrElse rzUpdatedProfile.ClassName.Length > 30 Then
                rzErr.AddError(CimeraServerError.CIS281("Class Name", "Either not supplied or greater than 30 characters"))
            End If
            If rzUpdatedProfile.ProfileName = "" OrElse rzUpdatedProfile.ProfileName.Length > 100 Then
                rzErr.AddError(CimeraServerError.CIS281("Profile Name", "Either not supplied or greater than 100 characters"))
            End If
            If rzErr.RC > RC_NON_CRITICAL_ERROR Then
                Return rzErr.RC
            End If

            ' The duplicate scan runs only when the class or profile name changes, so the profile
            ' never collides with its own stored entry.
            If rzUpdatedProfile.ClassName <> rzOrgProfile.ClassName OrElse rzUpdatedProfile.ProfileName <> rzOrgProfile.ProfileName Then
                For Each rzProfile As ResourceAccessProfile In mzProfiles
                    If rzProfile.ClassName = rzUpdatedProfile.ClassName AndAlso rzProfile.ProfileName = rzUpdatedProfile.ProfileName Then
                        Return rzErr.AddError(CimeraServerError.CIS172(rzUpdatedProfile.ClassName, rzUpdatedProfile.ProfileName))
                    End If
                Next
            End If

            rzActivity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, Activity.ActivityType.eUpdateProfile, New ReasonInfo)
            rzActivity.SetPrimaryObject(rzUpdatedProfile.ObjectID, rzUpdatedProfile.ToString)

            rintRC = ProfileControl.UpdateProfile(rzUserCreds, mzCache, rzDataManager.DBAccessor, rzActivity, rzOrgProfile, rzUpdatedProfile, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If

            rintRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, rzActivity, rzErr)
            ' The original is removed rather than the updated profile, because removal uses its
            ' ObjectID, ClassName and ProfileName; when the class changes, this clears the old
            ' class's entry before AddProfile files the profile under the new one.
            rzDataManager.AddRAMAction(New PendingRamUpdate_RemoveProfile(rzOrgProfile))
            rzDataManager.AddRAMAction(New PendingRamUpdate_AddProfile(rzUpdatedProfile))

            Return RC_SUCCESS

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function

    ''' <summary>
    ''' Deletes a profile by ObjectID after the administrator check and the reserved-prefix check;
    ''' the in-memory removal happens through the queued RemoveProfile update.
    ''' </summary>
    Public Function DeleteProfile(rzUserCreds As UserCredentials, rstrSessionID As String, rzDataManager As CimeraDataManager, ByRef rstrProfileObjID As String, ByRef rzErr As ErrorInfo) As Integer
        Dim rzUser As User
        Dim rzProfile As ResourceAccessProfile
        Dim rintRC As Integer
        Dim rzActivity As Activity

        Try
            rzUser = GetUser(rzUserCreds.UserObjectID)
            If rzUser.IsAdministrator = False Then
                Return rzErr.AddError(CimeraServerError.CIS091(rzUserCreds.Userid))
            End If

            ' The prefix test upper-cases the ID first, so "pro:$" is refused as well.
            If rstrProfileObjID.ToUpper.StartsWith("PRO:$") Then
                'Not allowed to manually override this.  It must be done within code.
                Return rzErr.AddError(CimeraServerError.CIS298(rstrProfileObjID))
            End If

            If mzProfiles.Exists(rstrProfileObjID) = False Then
                Return rzErr.AddError(CimeraServerError.CIS003(rstrProfileObjID, rzDataManager.DBAccessor.DbInfo))
            End If
            rzProfile = mzProfiles(rstrProfileObjID)

            rzActivity = New Activity(rstrSessionID, rzUserCreds.UserObjectID, Activity.ActivityType.eDeleteProfile, New ReasonInfo)
            rzActivity.SetPrimaryObject(rzProfile.ObjectID, rzProfile.ToString)

            rintRC = ProfileControl.DeleteProfile(rzUserCreds, mzCache, rzDataManager.DBAccessor, rzActivity, rzProfile, rzErr)
            If rintRC > RC_NON_CRITICAL_ERROR Then
                Return rintRC
            End If

            rintRC = TransactionLogControl.WriteActivity(rzDataManager.DBAccessor, rzActivity, rzErr)
            ' The stored profile object is queued, so the private DeleteProfile sees the class and
            ' name it was filed under.
            rzDataManager.AddRAMAction(New PendingRamUpdate_RemoveProfile(rzProfile))

            Return RC_SUCCESS

        Catch ex As Exception
            Return rzErr.AddError(CimeraServerError.CIS001(ex))
        End Try

    End Function


#End Region

End Class
