''' <summary>
''' Keeps in-memory collections of metadata objects (buckets, item types, links, valid links,
''' lifecycles, statuses, users, groups, roles) and routes adds, removals, existence checks and
''' lookups to the right collection by the four-character prefix of an object ID, such as "BKT:" or
''' "USR:". The constructor only stores the database handle, so the collection fields and the cache
''' level must be filled in by a subclass before any routing method is used. On top of this routing
''' it turns object references, including slash-separated paths, into display text, and resolves IDs
''' to objects. Shared helpers classify IDs by prefix and supply descriptive text for each kind of
''' object.
''' </summary>
Public MustInherit Class CacheBase
    ''' <summary>
    ''' Exposed read-only through CacheLevel; nothing in this class assigns it, so it stays 0 unless
    ''' a subclass sets it.
    ''' </summary>
    Protected mintCurrentCacheLevel As Integer
    ''' <summary>
    ''' One collection per cached kind. Each is reached by its ID prefix in AddCacheObject,
    ''' RemoveCacheObject, Exists and GetCachedObject, and is exposed read-only by the matching
    ''' property below.
    ''' </summary>
    Protected mzCachedBuckets As BucketCollection
    Protected mzCachedTypes As ItemTypes
    Protected mzCachedLinks As LinkCollection
    Protected mzCachedValidLinks As ValidLinkCollection
    Protected mzCachedLifeCycles As LifeCycleCollection
    Protected mzCachedStatuses As StatusCollection
    Protected mzCachedGroups As GroupCollection
    Protected mzCachedUsers As UserCollection
    Protected mzCachedRoles As RoleCollection
    ''' <summary>
    ''' Assigned once in the constructor and only read afterwards, through the CimeraDb property.
    ''' </summary>
    Protected mzCimeraDb As CimeraDb

    Public Sub New(ByVal rzCimeraDb As CimeraDb)
        mzCimeraDb = rzCimeraDb
    End Sub

    Public ReadOnly Property CimeraDb() As CimeraDb
        Get
            Return mzCimeraDb
        End Get
    End Property

    ''' <summary>
    ''' Dispatches on the runtime type of the object, not its ID. Cases are tested in order and the
    ''' first TypeOf that matches wins, so an object whose class derives from a listed type lands in
    ''' the first matching collection. An object of any unlisted type matches no case and is
    ''' silently dropped. When rblnReplace is True, AddReplace is used; otherwise plain Add is used,
    ''' and how Add treats a duplicate is decided by the collection.
    ''' </summary>
    Protected Sub AddCacheObject(ByVal rzCacheObject As CacheObject, ByVal rblnReplace As Boolean)
        Select Case True
            Case TypeOf rzCacheObject Is Bucket
                If rblnReplace Then
                    mzCachedBuckets.AddReplace(CType(rzCacheObject, Bucket))
                Else
                    mzCachedBuckets.Add(CType(rzCacheObject, Bucket))
                End If
            ' Item types ignore rblnReplace and always go through AddReplace.
            Case TypeOf rzCacheObject Is ItemType
                mzCachedTypes.AddReplace(CType(rzCacheObject, ItemType))
            Case TypeOf rzCacheObject Is Link
                If rblnReplace Then
                    mzCachedLinks.AddReplace(CType(rzCacheObject, Link))
                Else
                    mzCachedLinks.Add(CType(rzCacheObject, Link))
                End If
            Case TypeOf rzCacheObject Is ValidLink
                If rblnReplace Then
                    mzCachedValidLinks.AddReplace(CType(rzCacheObject, ValidLink))
                Else
                    mzCachedValidLinks.Add(CType(rzCacheObject, ValidLink))
                End If
            Case TypeOf rzCacheObject Is LifeCycle
                If rblnReplace Then
                    mzCachedLifeCycles.AddReplace(CType(rzCacheObject, LifeCycle))
                Else
                    mzCachedLifeCycles.Add(CType(rzCacheObject, LifeCycle))
                End If
            Case TypeOf rzCacheObject Is Status
                If rblnReplace Then
                    mzCachedStatuses.AddReplace(CType(rzCacheObject, Status))
                Else
                    mzCachedStatuses.Add(CType(rzCacheObject, Status))
                End If
            Case TypeOf rzCacheObject Is User
                If rblnReplace Then
                    mzCachedUsers.AddReplace(CType(rzCacheObject, User))
                Else
                    mzCachedUsers.Add(CType(rzCacheObject, User))
                End If
            Case TypeOf rzCacheObject Is Group
                If rblnReplace Then
                    mzCachedGroups.AddReplace(CType(rzCacheObject, Group))
                Else
                    mzCachedGroups.Add(CType(rzCacheObject, Group))
                End If
            Case TypeOf rzCacheObject Is Role
                If rblnReplace Then
                    mzCachedRoles.AddReplace(CType(rzCacheObject, Role))
                Else
                    mzCachedRoles.Add(CType(rzCacheObject, Role))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The prefix is compared exactly as given, with no upper-casing, unlike Exists and
    ''' GetCachedObject. A lower-case ID such as "bkt:..." therefore matches no case and nothing is
    ''' removed. IDs with unknown prefixes, including "FLD:" and "TAB:", are also ignored without
    ''' error.
    ''' </summary>
    Protected Sub RemoveCacheObject(ByVal rstrCacheObjID As String)

        Select Case Left(rstrCacheObjID, 4) 'type is found in first 4 characters of the object ID
            Case "BKT:"
                mzCachedBuckets.Remove(rstrCacheObjID)
            Case "TYP:"
                mzCachedTypes.Remove(rstrCacheObjID)
            Case "LNK:"
                mzCachedLinks.Remove(rstrCacheObjID)
            Case "VLK:"
                mzCachedValidLinks.Remove(rstrCacheObjID)
            Case "LCY:"
                mzCachedLifeCycles.Remove(rstrCacheObjID)
            Case "STA:"
                mzCachedStatuses.Remove(rstrCacheObjID)
            Case "USR:"
                mzCachedUsers.Remove(rstrCacheObjID)
            Case "GRP:"
                mzCachedGroups.Remove(rstrCacheObjID)
            Case "ROL:"
                mzCachedRoles.Remove(rstrCacheObjID)
        End Select

    End Sub

    ''' <summary>
    ''' The prefix is upper-cased only to choose the collection; the full ID is passed on unchanged,
    ''' so the collection decides whether the rest matches regardless of case. An unknown prefix
    ''' yields False instead of an exception. A string shorter than four characters cannot match any
    ''' case, because Left returns the whole string.
    ''' </summary>
    Public Function Exists(ByVal rstrObjID As String) As Boolean

        Select Case Left(rstrObjID, 4).ToUpper() 'type is found in first 4 characters of the object ID
            Case "BKT:"
                Exists = mzCachedBuckets.Exists(rstrObjID)
            Case "TYP:"
                Exists = mzCachedTypes.Exists(rstrObjID)
            Case "LNK:"
                Exists = mzCachedLinks.Exists(rstrObjID)
            Case "VLK:"
                Exists = mzCachedValidLinks.Exists(rstrObjID)
            Case "LCY:"
                Exists = mzCachedLifeCycles.Exists(rstrObjID)
            Case "STA:"
                Exists = mzCachedStatuses.Exists(rstrObjID)
            Case "USR:"
                Exists = mzCachedUsers.Exists(rstrObjID)
            Case "GRP:"
                Exists = mzCachedGroups.Exists(rstrObjID)
            Case "ROL:"
                Exists = mzCachedRoles.Exists(rstrObjID)
            Case Else
                Exists = False
        End Select

    End Function

    ''' <summary>
    ''' Also covers "FLD:" and "TAB:", which this cache does not store. An unknown prefix falls
    ''' through the Select and returns an empty string, so callers can treat "" as "not a recognised
    ''' kind".
    ''' </summary>
    Public Shared Function MetaDataObjectIDTypeDisplayName(ByVal rstrObjID As String) As String

        Select Case Left(rstrObjID, 4).ToUpper() 'type is found in first 4 characters of the object ID
            Case "TYP:"
                Return "Item Type"
            Case "BKT:"
                Return "Bucket"
            Case "LNK:"
                Return "Link"
            Case "VLK:"
                Return "Valid Link"
            Case "LCY:"
                Return "Lifecycle"
            Case "STA:"
                Return "Status"
            Case "GRP:"
                Return "Group"
            Case "USR:"
                Return "User"
            Case "ROL:"
                Return "Role"
            Case "FLD:"
                Return "Field"
            Case "TAB:"
                Return "Section"
        End Select

        Return ""

    End Function
    ''' <summary>
    ''' Delegates entirely to CimeraObject; no prefix test is done here.
    ''' </summary>
    Public Shared Function IsSystem(ByVal rstrObjID As String) As Boolean
        Return CimeraObject.IsCimeraSystemObjectId(rstrObjID)
    End Function
    ''' <summary>
    ''' These Is* helpers use a case-sensitive StartsWith on the full ID, unlike the upper-cased
    ''' prefix match in Exists. They throw if the ID is Nothing, because StartsWith is called on it.
    ''' </summary>
    Public Shared Function IsUser(ByVal rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("USR:")
    End Function
    Public Shared Function IsGroup(ByVal rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("GRP:")
    End Function
    Public Shared Function IsRole(ByVal rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("ROL:")
    End Function
    Public Shared Function IsBucket(ByVal rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("BKT:")
    End Function
    Public Shared Function IsStatus(ByVal rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("STA:")
    End Function
    Public Shared Function IsLifeCycle(ByVal rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("LCY:")
    End Function
    Public Shared Function IsLink(ByVal rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("LNK:")
    End Function
    Public Shared Function IsValidLink(ByVal rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("VLK:")
    End Function
    Public Shared Function IsItemType(ByVal rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("TYP:")
    End Function
    Public Shared Function IsField(ByVal rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("FLD:")
    End Function
    Public Shared Function IsCustomAction(ByVal rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("@CA:")
    End Function
    Public Shared Function IsSection(ByVal rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("TAB:")
    End Function

    ''' <summary>
    ''' Each collection property returns the field assigned by the subclass, which is Nothing until
    ''' the subclass fills it.
    ''' </summary>
    Public ReadOnly Property Users() As UserCollection
        Get
            Return mzCachedUsers
        End Get
    End Property
    ''' <summary>
    ''' The shared *Description properties return fixed explanatory text about each metadata kind;
    ''' they do not depend on any cache state.
    ''' </summary>
    Public Shared ReadOnly Property UserDescription() As String
        Get
            Return "Each person who needs to use Cimera, have Items assigned to them or owned by them needs to be allocated a Userid."
        End Get
    End Property

    Public ReadOnly Property Groups() As GroupCollection
        Get
            Return mzCachedGroups
        End Get
    End Property
    Public Shared ReadOnly Property GroupDescription() As String
        Get
            Return "A Group is a collection of Users. It allows security rules to be set for related Users and Items to be assigned/owned by, say, a team or department as opposed to an individual."
        End Get
    End Property

    Public ReadOnly Property Roles() As RoleCollection
        Get
            Return mzCachedRoles
        End Get
    End Property
    Public Shared ReadOnly Property RoleDescription() As String
        Get
            Return "When a User is put in a Group he is assigned a Role on that Group. This models the situation where, within a team, different people have a different functions and therefore need different security requirements. For example, with Group ""MyDepartment"" the person assigned the Roles ""Manager"" or ""Administrator"" may have more security privileges than the person with the Role of ""User"""
        End Get
    End Property

    Public ReadOnly Property Buckets() As BucketCollection
        Get
            Return mzCachedBuckets
        End Get
    End Property
    Public Shared ReadOnly Property BucketDescription() As String
        Get
            Return "Buckets are used to logically group together related Items. A Bucket is defined to contain Item Types.  It is then possible to create Items, of these Types, within this Bucket. An Item Type must belong to at least one Bucket, there is no maximum limit. When an Item is created with an Item Type that is in multiple Buckets then it must be specified which of the possible Buckets this particular Item is to be in."
        End Get
    End Property

    Public ReadOnly Property Statuses() As StatusCollection
        Get
            Return mzCachedStatuses
        End Get
    End Property
    Public Shared ReadOnly Property StatusDescription() As String
        Get
            Return "Every Item has a Status which specifies where the Item is in its Lifecycle. "
        End Get
    End Property

    Public ReadOnly Property LifeCycles() As LifeCycleCollection
        Get
            Return mzCachedLifeCycles
        End Get
    End Property
    Public Shared ReadOnly Property LifeCycleDescription() As String
        Get
            Return "A Lifecycle is a series of States through which an Item can be promoted during its life. It has an Initial Status, which it is given when created, and a list of Transitions, which are pairs of 'from' and 'to' statuses which define the valid paths through the Lifecycle."
        End Get
    End Property

    Public ReadOnly Property Links() As LinkCollection
        Get
            Return mzCachedLinks
        End Get
    End Property
    Public Shared ReadOnly Property LinkDescription() As String
        Get
            Return "A Link is used to create a relationship between two Items/Versions. A Link contains the descriptive text displayed on the Link in both the forward and backward direction (e.g If A is 'the parent of' B, then, in reverse, B 'is the child of' A). A Link can also contain Fields in the same way that an Item Type does. These allow the recording of information about the Link - i.e. not about the parent, nor about the child, but about the Link between them.  The Valid Link then defines which Item Types the Link is valid for."
        End Get
    End Property

    Public ReadOnly Property ValidLinks() As ValidLinkCollection
        Get
            Return mzCachedValidLinks
        End Get
    End Property
    Public Shared ReadOnly Property ValidLinkDescription() As String
        Get
            Return "Valid Links are used to determine the valid relationships between items of particular types. The relationships have two descriptions which are relevant depending on from which end they are viewed, these are managed in Cimera as a Link. However determining which types of relationships (Links) are valid between which types of item (Item Types) is accomplished by the Valid Link."
        End Get
    End Property

    Public ReadOnly Property CITypes() As ItemTypes
        Get
            Return mzCachedTypes
        End Get
    End Property
    Public Shared ReadOnly Property CITypeDescription() As String
        Get
            Return "Item Types are the most important part of the Cimera metadata configuration. They define which types of items can be created, what they are called, which fields they have and what kind of fields they are (dates, numeric, text etc), validation rules for the fields, default values, how the screen that displays them is presented and many other parameters."
        End Get
    End Property

    ''' <summary>
    ''' Reports mintCurrentCacheLevel, which the subclass is responsible for setting.
    ''' </summary>
    Public ReadOnly Property CacheLevel() As Integer
        Get
            Return mintCurrentCacheLevel
        End Get
    End Property

    ''' <summary>
    ''' Resolves the item type, then uses its LifeCycleObjectId to find the lifecycle, and lets the
    ''' lifecycle decide which transitions are allowed from the current status. A missing type or
    ''' lifecycle is not caught here, so whatever the collection lookup does on a missing key
    ''' reaches the caller.
    ''' </summary>
    Public Function GetValidTransitions(ByVal rstrTypeId As String, ByVal rstrCurrentStatusId As String, ByVal rblnElevatedAdminMode As Boolean) As LifeCycleTransitionCollection
        Dim rzItemtype As ItemType = CITypes.Item(rstrTypeId)
        Dim rzLifecycle As LifeCycle = LifeCycles(rzItemtype.LifeCycleObjectId)
        Return rzLifecycle.GetValidTransitions(rstrCurrentStatusId, rblnElevatedAdminMode)
    End Function


    ''' <summary>
    ''' Like Exists, this upper-cases only the prefix to pick the collection. An unknown prefix,
    ''' including "FLD:" and "TAB:", throws KeyNotFoundException carrying this cache's type and the
    ''' ID; the ToString overloads rely on that exception type to fall back to the raw text.
    ''' </summary>
    Public Function GetCachedObject(ByVal rstrObjID As String) As CacheObject
        Select Case Left(rstrObjID, 4).ToUpper
            Case "BKT:"
                Return mzCachedBuckets(rstrObjID)
            Case "TYP:"
                Return mzCachedTypes.Item(rstrObjID)
            Case "LNK:"
                Return mzCachedLinks(rstrObjID)
            Case "VLK:"
                Return mzCachedValidLinks(rstrObjID)
            Case "LCY:"
                Return mzCachedLifeCycles(rstrObjID)
            Case "STA:"
                Return mzCachedStatuses(rstrObjID)
            Case "GRP:"
                Return mzCachedGroups(rstrObjID)
            Case "USR:"
                Return mzCachedUsers(rstrObjID)
            Case "ROL:"
                Return mzCachedRoles(rstrObjID)
            Case Else
                Throw New KeyNotFoundException(Me.GetType(), rstrObjID)
        End Select
    End Function

    ''' <summary>
    ''' Passes this cache to ReferenceResolver so that it can look objects up here while building
    ''' display text.
    ''' </summary>
    Public Function ResolveObjectReferences(ByVal rstrStringToResolve As String) As String
        Return ReferenceResolver.ResolveObjectSpecForDisplay(rstrStringToResolve, Me)
    End Function

    ''' <summary>
    ''' Overload taking a reference string, not an override of Object.ToString. Any
    ''' KeyNotFoundException raised while resolving makes it return the original, untrimmed input,
    ''' so an unresolvable reference is shown as-is instead of failing. For example, "grp:a/usr:%/"
    ''' becomes "GRP:A/USR:%", splits into two segments, and yields the group's ToString text
    ''' followed by " / Any User".
    ''' </summary>
    Public Function ToString(ByVal rstrObjRef As String) As String
        Try
            Dim strs() As String
            ' Trailing slashes are dropped so that "X/" is handled as a single segment.
            ' Upper-casing is needed because the "USR:", "TYP:", "FLD:" and "%" comparisons below
            ' are case-sensitive; the upper-cased IDs are also what gets passed to the lookups.
            Dim strObjRef As String = rstrObjRef.TrimEnd("/").ToUpper
            If strObjRef = "" Then
                ' A reference made only of slashes, or an empty one, is returned unchanged.
                Return rstrObjRef
            End If
            strs = strObjRef.Split("/")
            If strs.Length = 1 Then
                ' Users are displayed by DisplayName; every other kind uses the object's own
                ' ToString.
                If strObjRef.StartsWith("USR:") Then
                    Return CType(GetCachedObject(strObjRef), User).DisplayName
                Else
                    Return GetCachedObject(strObjRef).ToString
                End If
            Else
                ' A type/field path is shown as "type name / field name". The field is looked up
                ' first in the type's CIFields, then in its CIVFields. Only the first two segments
                ' are used, so anything after the field segment is ignored in this branch.
                If strs(0).StartsWith("TYP:") AndAlso strs(1).StartsWith("FLD:") Then
                    Dim rzType As ItemType = CITypes.Item(strs(0))
                    If rzType.CIFields.Exists(strs(1)) Then
                        Return rzType.Name & " / " & rzType.CIFields(strs(1)).Name
                    ElseIf rzType.CIVFields.Exists(strs(1)) Then
                        Return rzType.Name & " / " & rzType.CIVFields(strs(1)).Name
                    Else
                        ' Raised here so the outer Catch turns an unknown field into the raw
                        ' reference.
                        Throw New KeyNotFoundException(GetType(FieldDefCollection), strs(1))
                    End If
                Else
                    ' Has one slot per segment. Slots for empty segments, which come from doubled
                    ' slashes, stay Nothing; String.Join treats those as empty text, so "A//B"
                    ' gives "a /  / b"-style output.
                    Dim resultStrs(strs.Length - 1) As String
                    For i = 0 To strs.Length - 1
                        If strs(i) = "" Then
                            Continue For
                        Else
                            Select Case strs(i)
                                ' These exact segments are mapped to fixed labels instead of being
                                ' looked up, since no cached object carries those IDs.
                                Case "GRP:%"
                                    resultStrs(i) = "Any Group"
                                Case "USR:%"
                                    resultStrs(i) = "Any User"
                                Case Else
                                    If strs(i).StartsWith("USR:") Then
                                        resultStrs(i) = CType(GetCachedObject(strs(i)), User).DisplayName
                                    Else
                                        resultStrs(i) = GetCachedObject(strs(i)).ToString
                                    End If
                            End Select
                        End If
                    Next
                    Return String.Join(" / ", resultStrs)
                End If
            End If
        Catch ex As KeyNotFoundException
            Return rstrObjRef
        End Try
    End Function

    ''' <summary>
    ''' Converts each reference with the single-string overload and keeps the input order. Each
    ''' element falls back to its raw text on its own, so one bad reference does not affect the
    ''' others.
    ''' </summary>
    Public Function ToString(ByVal rzObjRefs As KeyList) As Strings
        Dim rzStrs As New Strings
        For Each rstrObjRef As String In rzObjRefs
            rzStrs.Add(ToString(rstrObjRef))
        Next
        Return rzStrs
    End Function

    ''' <summary>
    ''' Unlike ToString, this resolves to objects and throws on unknown prefixes instead of
    ''' returning the input. The prefix is taken as the text before the first colon and is compared
    ''' case-sensitively, with no upper-casing.
    ''' </summary>
    Public Function GetCimeraObject(ByVal rstrObjID As String, ByVal rzObjectSpecs As ObjectSpecs) As CimeraObject
        Dim s = rstrObjID.TrimEnd("/")
        ' A path is resolved segment by segment through recursion, and the segment texts are
        ' combined into a synthetic ObjectSpec. For example, "BKT:1/STA:2/" is trimmed to
        ' "BKT:1/STA:2", builds "<bucket text> / <status text> / ", and returns an Undefined-type
        ' ObjectSpec whose ID is the original untrimmed string. An empty segment, as in "A//B",
        ' recurses with "" and throws ArgumentException.
        If s.IndexOf("/") >= 0 Then
            Dim rzStrs() As String = s.Split("/")
            Dim s2 As String = ""
            For Each rstrStr As String In rzStrs
                s2 &= (GetCimeraObject(rstrStr, rzObjectSpecs).ToString & " / ")
            Next
            ' Removes the final " / " (three characters) left by the loop. At least two segments
            ' exist at this point, so s2 is always long enough to trim.
            s2 = s2.Substring(0, s2.Length - 3)
            Return New ObjectSpec(rstrObjID, CIObject.CIObjectType.Undefined, s2, "", "", "")
        End If


        ' An ID with no colon splits to a single element, the whole ID, which normally falls to
        ' Case Else.
        Dim idsplit = s.Split(":")
        Select Case idsplit(0)
            Case "BKT"
                Return Buckets(s)
            Case "TYP"
                Return CITypes.Item(s)
            Case "STA"
                Return Statuses(s)
            Case "LNK"
                Return Links(s)
            Case "VLK"
                Return ValidLinks(s)
            Case "LCY"
                Return LifeCycles(s)
            Case "USR"
                Return Users(s)
            Case "GRP"
                Return Groups(s)
            Case "ROL"
                Return Roles(s)
            ' These kinds are read from the ObjectSpecs supplied by the caller instead of the
            ' cache, so that argument only has to be non-Nothing when such an ID, or a path
            ' containing one, is given.
            Case "CI", "CIS", "CIV", "OLK" 'These are handled via the GetObjectSpec function
                Return rzObjectSpecs(s)
            Case Else
                Throw New ArgumentException("Invalid argument value: " & rstrObjID, "rstrObjID")
        End Select
    End Function

    ''' <summary>
    ''' Accepts only the object-spec kinds, matched case-sensitively on the text before the first
    ''' colon. Every other prefix, including the cached metadata kinds, throws ArgumentException
    ''' naming the accepted prefixes.
    ''' </summary>
    Public Shared Function GetObjectSpec(ByVal rstrObjID As String, ByVal rzObjectSpecs As ObjectSpecs) As ObjectSpec

        Dim idsplit = rstrObjID.Split(":")
        Select Case idsplit(0)
            Case "CI", "CIS", "CIV", "OLK"
                Return rzObjectSpecs(rstrObjID)
            Case Else
                Throw New ArgumentException("Invalid argument value: '" & rstrObjID & "'. Must begin CI:, CIS:, CIV: or OLK:", "rstrObjId")
        End Select
    End Function
End Class
