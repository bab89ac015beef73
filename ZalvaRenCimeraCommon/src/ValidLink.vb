''' <summary>
''' Represents a valid link (previously called link) that is permitted between Items (CIs, Processes or Controls). These are modelled on a UML model (with Items being Classes in the UML model and Valid Links being associations 
''' in the UML model).
''' Valid Links are defined in terms of Parts, a Forward Part and a Backward PArt. The forward part has a forward Description and the backwards part has a backwards description. The Name of the valid link is effectively the 
''' Forward description (of course, the Backward is also generally part of the Name for better explainability but not always).
''' </summary>
<Serializable()>
Public Class ValidLink
    Inherits CacheObject
    Implements IEquatable(Of ValidLink)

    ''' <summary>
    ''' Defines a permitted association between item types, built from two parts: Part1 is the
    ''' forward source and Part2 the forward target. A link can be built four ways: from constructor
    ''' arguments, from a positional SerializedObject (also reached through the .NET serialization
    ''' constructor), or from XML. For each way, the link type decides how the parts are filled: a
    ''' NonDirectional link shares one part instance for both sides, and an InterType link uses two
    ''' skeleton parts. The link maps a Direction to its source part, target part and link text,
    ''' validates itself and its parts against a cache, and supplies audit field lists.
    ''' cConvertDirection parses a direction by member name, so "F", "Forward" and "Reverse" all
    ''' parse, and an unknown name makes Enum.Parse throw ArgumentException.
    ''' </summary>
    Public Shared Function cConvertDirection(rstrDirection As String) As ValidLink.Direction
        Return [Enum].Parse(GetType(ValidLink.Direction), rstrDirection)
    End Function

    ''' <summary>
    ''' Several aliases share a value: Bidirectional and AnyToAny are 0 like Standard, SetParent and
    ''' OneToOne are 3 like Owner, OneToAny is 1 and Class_Interface is 2. Every Select Case and
    ''' comparison on Type therefore treats an alias exactly like its base member.
    ''' </summary>
    Public Enum LinkType As Integer
        ' Aliases are ordered so that ToString still returns the original member names under Mono.
        Bidirectional = Standard
        AnyToAny = Standard
        Standard = 0
        NonDirectional = 1
        InterType = 2
        SetParent = Owner
        Owner = 3
        OneToAny = NonDirectional
        Class_Interface = InterType
        OneToOne = Owner
        CopyRelatedItem = 4
        Reference = 5
    End Enum


#Region "Object Properties"
    ''' <summary>
    ''' ValidateObjectId checks ObjectIDs against this prefix, and the XML constructor drops the
    ''' first four characters of the ObjectID when it derives a default Name.
    ''' </summary>
    Public Const OBJECTID_PREFIX As String = "VLK"
    Public Name As String
    Public Description As String
    ''' <summary>
    ''' Stored upper-cased by the argument and XML constructors; LinkDescription and
    ''' ValidateLinkObjectId look it up in rzCache.Links.
    ''' </summary>
    Public LinkObjectID As String           'Two Items linked has to be other than Control linked to Link, use this to define what Link technology to use
    Public Type As LinkType

    'Just used for Non-Directional Link type - set at Link level regardless of which Part is actually non-directional.
    Public cIsNonDirectional As Boolean  'To define the link as nod directional - just used for exceptions to the rule - Most Valid Links are not 2 way.
    'Just used for Inter Type Link type
    Public MultipleLinks As Boolean          'Set to true to allow multiple links of this Link Type (Note: only applicable for InterType Link Types)
    Public cIsInterType As Boolean
    ''' <summary>
    ''' For InterType links, CacheValidation rejects eNull here, and
    ''' ValidateTargetCI_ValidTypeCriteria requires the target's ObjType to equal it.
    ''' </summary>
    Public InterTypeObjType As CIObject.CIObjectType
    ''' <summary>
    ''' Stored upper-cased; when not empty, ValidateMatchingField requires the "FLD:" prefix.
    ''' </summary>
    Public MatchingField As String
    ''' <summary>
    ''' For NonDirectional links, mzPart1 and mzPart2 point to the same instance, so a change made
    ''' through Part2 also shows through Part1.
    ''' </summary>
    Private mzPart1 As ValidLinkPart
    Private mzPart2 As ValidLinkPart
    Public Overrides Function GetObjectIdPrefix() As String
        Return OBJECTID_PREFIX
    End Function

    ''' <summary>
    ''' rstrLinkObjID and rstrMatchingFieldObjID must not be Nothing, because ToUpper is called on
    ''' both. The Select ignores rzPart2 for NonDirectional links and ignores both part arguments
    ''' for InterType links.
    ''' </summary>
    Public Sub New(ByVal rstrObjID As String,
                   ByVal rstrName As String,
                   ByVal rstrDesc As String,
                   ByVal rstrLinkObjID As String,
                   ByVal reType As LinkType,
                   ByVal rblnMultipleLinks As Boolean,
                   ByVal reInterObjType As CIObject.CIObjectType,
                   ByVal rstrMatchingFieldObjID As String,
                   ByVal rzPart1 As ValidLinkPart,
                   ByVal rzPart2 As ValidLinkPart,
                   ByVal rintLastCacheUpdateLevel As Integer)
        MyBase.New(rstrObjID, rintLastCacheUpdateLevel)
        Name = rstrName
        Description = rstrDesc
        LinkObjectID = rstrLinkObjID.ToUpper
        Type = reType
        MultipleLinks = rblnMultipleLinks
        InterTypeObjType = reInterObjType
        MatchingField = rstrMatchingFieldObjID.ToUpper
        Select Case Type
            Case LinkType.Standard, LinkType.Owner
                mzPart1 = rzPart1
                mzPart2 = rzPart2
            Case LinkType.NonDirectional
                mzPart1 = rzPart1
                mzPart2 = rzPart1
            Case LinkType.InterType
                mzPart1 = ValidLinkPart.NewSkeleton
                mzPart2 = ValidLinkPart.NewSkeleton
        End Select
    End Sub

    'Serialize /  Deserialize Handled and required for the CacheHandler object to handle sending objects between the Client and Server
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                    ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Used by .NET serialization: the whole object comes in as one "BASE" string, which is
        ' wrapped in a SerializedObject and read by the positional constructor below.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub
    ''' <summary>
    ''' Reads fields by position, and the positions must match the array order in SerializeObject: 0
    ''' ObjID, 1 CacheUpdateLevel, 2 Name, 3 Desc, 4 LinkObjID, 5 Type, 6 MultipleLinks, 7
    ''' InterObjType, 8 MatchingField, 9 Part1, 10 Part2.
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO.GetString(0), Convert.ToInt32(rzSO.GetString(1)))
        Name = rzSO.GetString(2)
        Description = rzSO.GetString(3)
        LinkObjectID = rzSO.GetString(4)
        Type = CInt(rzSO.GetString(5))
        MultipleLinks = CBool(rzSO.GetString(6))
        ' The stored text is the enum's numeric value, converted through CType back to
        ' CIObjectType.
        InterTypeObjType = CType(rzSO.GetString(7), CIObject.CIObjectType)
        MatchingField = rzSO.GetString(8)
        mzPart1 = New ValidLinkPart(rzSO.GetSO(9))
        ' Position 10 is still written for NonDirectional links but is not read here, so the
        ' shared Part1/Part2 instance from the argument constructor comes back after a round trip.
        If Type = LinkType.NonDirectional Then
            mzPart2 = mzPart1
        Else
            mzPart2 = New ValidLinkPart(rzSO.GetSO(10))
        End If
    End Sub

    ''' <summary>
    ''' The array order is the positional contract read by the SerializedObject constructor;
    ''' inserting or reordering an element means changing both places.
    ''' </summary>
    Public Overrides Function SerializeObject() As SerializedObject
        Return New SerializedObject(Me.GetType.Name, Nothing,
                                    New Object() {mstrObjID, CacheUpdateLevel, Name, Description, LinkObjectID, Type, MultipleLinks, InterTypeObjType, MatchingField,
                                     mzPart1, mzPart2})
    End Function

    'XML Serialization of the Valid Link
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        ' Rebuilds a link from the XML layout described above XMLSerializeObject and also accepts
        ' older documents that have no Type element.
        MyBase.New(rzXMLSerializedObject.GetValue("ObjID"), Convert.ToInt32(rzXMLSerializedObject.GetValue("CacheUpdateLevel")))
        Name = rzXMLSerializedObject.GetValue("Name", "")
        ' When no Name element exists, the name comes from the ObjectID after its first four
        ' characters, lower-cased, with "@" removed and "_" turned into spaces; for example
        ' "OWNS_PART" there becomes "owns part".
        Name = rzXMLSerializedObject.GetValue("Name", ObjectID.Substring(4).ToLower.Replace("@", "").Replace("_", " "))
        Description = rzXMLSerializedObject.GetValue("Desc", "")
        LinkObjectID = rzXMLSerializedObject.GetValue("LinkObjID").ToUpper

        'Handle data migrations - if a type is provided, use it, otherwise go through some switches to define it.
        If rzXMLSerializedObject.Exists("Type") Then
            Type = rzXMLSerializedObject.GetValue("Type")
        Else
            Dim blnNonDirectional As Boolean = False
            If rzXMLSerializedObject.Exists("NonDirectional") Then
                blnNonDirectional = rzXMLSerializedObject.GetValue("NonDirectional")
            End If
            If blnNonDirectional Then
                Type = LinkType.NonDirectional
            Else
                'Type was not provided, deduce it
                If rzXMLSerializedObject.GetValue("InterType") Then
                    Type = LinkType.InterType
                Else
                    Type = LinkType.Standard
                End If
            End If
        End If

        MultipleLinks = rzXMLSerializedObject.GetValue("MultipleLinks")
        InterTypeObjType = rzXMLSerializedObject.GetValue("InterObjType")
        MatchingField = rzXMLSerializedObject.GetValue("MatchingFieldObjID").ToUpper
        ' For InterType links, any Part1/Part2 nodes are ignored and skeletons are used. For
        ' NonDirectional links only Part1 is read, which matches the writer omitting Part2.
        Select Case Type
            Case LinkType.Standard, LinkType.Owner
                mzPart1 = New ValidLinkPart(rzXMLSerializedObject.GetSerializedObject("Part1"))
                mzPart2 = New ValidLinkPart(rzXMLSerializedObject.GetSerializedObject("Part2"))
            Case LinkType.NonDirectional
                mzPart1 = New ValidLinkPart(rzXMLSerializedObject.GetSerializedObject("Part1"))
                mzPart2 = mzPart1
            Case LinkType.InterType
                mzPart1 = ValidLinkPart.NewSkeleton
                mzPart2 = ValidLinkPart.NewSkeleton
        End Select
    End Sub
    '
    ' <ValidLink>
    '   <ObjID/>
    '   <Name/>
    '   <Desc/>
    '   <LinkObjID/>
    '   <Type/>
    '   <MultipleLinks/>
    '   <InterObjType/>
    '   <MatchingFieldObjID/>
    '   <Part1/>
    '   <Part2/>              (not written for NonDirectional links)
    '   <CacheUpdateLevel/>
    ' </ValidLink>
    Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
        ' Type and InterObjType are written as integer strings, which the XML constructor reads
        ' back. The two branches differ only in whether Part2 is written.
        If Type = LinkType.NonDirectional Then
            Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing,
                                                    {rzXMLSerializer.CreateNode("ObjID", mstrObjID),
                                                     rzXMLSerializer.CreateNode("Name", Name),
                                                     rzXMLSerializer.CreateNode("Desc", Description),
                                                     rzXMLSerializer.CreateNode("LinkObjID", LinkObjectID),
                                                     rzXMLSerializer.CreateNode("Type", CStr(CInt(Type))),
                                                     rzXMLSerializer.CreateNode("MultipleLinks", CStr(MultipleLinks)),
                                                     rzXMLSerializer.CreateNode("InterObjType", CStr(CInt(InterTypeObjType))),
                                                     rzXMLSerializer.CreateNode("MatchingFieldObjID", MatchingField),
                                                     rzXMLSerializer.CreateNode("Part1", mzPart1),
                                                     rzXMLSerializer.CreateNode("CacheUpdateLevel", CStr(CacheUpdateLevel))})
        Else
            Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing,
                                                    {rzXMLSerializer.CreateNode("ObjID", mstrObjID),
                                                     rzXMLSerializer.CreateNode("Name", Name),
                                                     rzXMLSerializer.CreateNode("Desc", Description),
                                                     rzXMLSerializer.CreateNode("LinkObjID", LinkObjectID),
                                                     rzXMLSerializer.CreateNode("Type", CStr(CInt(Type))),
                                                     rzXMLSerializer.CreateNode("MultipleLinks", CStr(MultipleLinks)),
                                                     rzXMLSerializer.CreateNode("InterObjType", CStr(CInt(InterTypeObjType))),
                                                     rzXMLSerializer.CreateNode("MatchingFieldObjID", MatchingField),
                                                     rzXMLSerializer.CreateNode("Part1", mzPart1),
                                                     rzXMLSerializer.CreateNode("Part2", mzPart2),
                                                     rzXMLSerializer.CreateNode("CacheUpdateLevel", CStr(CacheUpdateLevel))})
        End If
    End Function

    ''' <summary>
    ''' Round-trips through SerializeObject, so the copy keeps the same ObjectID and
    ''' CacheUpdateLevel and the Equals check holds against the original.
    ''' </summary>
    Public Function Clone() As ValidLink
        Return New ValidLink(Me.SerializeObject)
    End Function

    ''' <summary>
    ''' Produces a new, unsaved link with an empty ObjectID and CacheUpdateLevel 0, using clones of
    ''' both parts. The constructor then keeps only Part1's clone for NonDirectional links and
    ''' replaces both with skeletons for InterType links.
    ''' </summary>
    Public Function CreateClone() As ValidLink
        Return New ValidLink("", Name, Description, LinkObjectID, Type, MultipleLinks, InterTypeObjType, MatchingField, Part1.Clone, Part2.Clone, 0)
    End Function

#End Region

#Region "Object Methods"

    Public Function GetAllTypeIDsPart1() As KeyList
        Return Part1.ValidLinkTypes.GetAllItemTypeIDs()
    End Function

    ''' <summary>
    ''' Same as the overload above, but passes reCIVersionLink to GetAllItemTypeIDs so the part's
    ''' criteria return only the IDs matching that basic object type.
    ''' </summary>
    Public Function GetAllTypeIDsPart1(ByVal reCIVersionLink As ge_BasicObjectType) As KeyList
        Return Part1.ValidLinkTypes.GetAllItemTypeIDs(reCIVersionLink)
    End Function

    Public Function GetAllTypeIDsPart2() As KeyList
        Return Part2.ValidLinkTypes.GetAllItemTypeIDs()
    End Function

    Public Function GetAllTypeIDsPart2(ByVal reCIVersionLink As ge_BasicObjectType) As KeyList
        Return Part2.ValidLinkTypes.GetAllItemTypeIDs(reCIVersionLink)
    End Function

    Public Function GetAllTypeIDsParts1and2() As KeyList
        ' Part1 IDs come first, then Part2 IDs not already present. For NonDirectional this equals
        ' Part1's list.
        Dim zKL As KeyList = GetAllTypeIDsPart1()
        ' Example: if Part1 gives {A, B} and Part2 gives {B, C}, the result is {A, B, C}. The list
        ' returned for Part1 is extended in place.
        For Each strCITypeID As String In GetAllTypeIDsPart2()
            If Not zKL.Contains(strCITypeID) Then
                zKL.Add(strCITypeID)
            End If
        Next
        Return zKL
    End Function

    Public Function GetAllTypeKeysPart1() As List(Of ItemTypeKey)
        Return Part1.ValidLinkTypes.GetAllItemTypeKeys()
    End Function

    Public Function GetAllTypeKeysPart2() As List(Of ItemTypeKey)
        Return Part2.ValidLinkTypes.GetAllItemTypeKeys()
    End Function

    ''' <summary>
    ''' Same merge as GetAllTypeIDsParts1and2 but on ItemTypeKey values; duplicates are detected
    ''' through List.Contains and therefore through ItemTypeKey's equality.
    ''' </summary>
    Public Function GetAllTypeKeysParts1And2() As List(Of ItemTypeKey)
        Dim zKeys As List(Of ItemTypeKey) = Part1.ValidLinkTypes.GetAllItemTypeKeys()
        For Each zKey As ItemTypeKey In Part2.ValidLinkTypes.GetAllItemTypeKeys()
            If Not zKeys.Contains(zKey) Then
                zKeys.Add(zKey)
            End If
        Next
        Return zKeys
    End Function

    'Overridden functions for CacheObject
    Public Overrides Function CacheType() As String
        Return "Valid Link"
    End Function

    ''' <summary>
    ''' The cache shows the link by its Name rather than its ObjectID.
    ''' </summary>
    Public Overrides Function CacheObjectName() As String
        Return Name
    End Function

    ''' <summary>
    ''' Each entry is (change type, field label, old value, new value); on create the old values are
    ''' empty. The parts are not part of the audit.
    ''' </summary>
    Public Overrides Function GetAuditDetailsForCreate(rzCache As CacheBase) As FieldActionsList
        Return New FieldActionsList From {
            {FieldAction.FieldChangeType.eNormal, "ObjectID", "", ObjectID},
            {FieldAction.FieldChangeType.eNormal, "Name", "", Name},
            {FieldAction.FieldChangeType.eNormal, "Type", "", Type.ToString},
            {FieldAction.FieldChangeType.eNormal, "Description", "", Description},
            {FieldAction.FieldChangeType.eNormal, "Link", "", LinkObjectID},
            {FieldAction.FieldChangeType.eNormal, "Multiple Links", "", MultipleLinks.ToString},
            {FieldAction.FieldChangeType.eNormal, "InterTypeObjectType", "", InterTypeObjType.ToString},
            {FieldAction.FieldChangeType.eNormal, "Matching Field", "", MatchingField}
        }
    End Function

    ''' <summary>
    ''' Mirror of the create list: old values hold the current fields and new values are empty.
    ''' </summary>
    Public Overrides Function GetAuditDetailsForDelete(rzCache As CacheBase) As FieldActionsList
        Return New FieldActionsList From {
            {FieldAction.FieldChangeType.eNormal, "ObjectID", ObjectID, ""},
            {FieldAction.FieldChangeType.eNormal, "Name", Name, ""},
            {FieldAction.FieldChangeType.eNormal, "Type", Type.ToString, ""},
            {FieldAction.FieldChangeType.eNormal, "Description", Description, ""},
            {FieldAction.FieldChangeType.eNormal, "Link", LinkObjectID, ""},
            {FieldAction.FieldChangeType.eNormal, "Multiple Links", MultipleLinks.ToString, ""},
            {FieldAction.FieldChangeType.eNormal, "InterTypeObjectType", InterTypeObjType.ToString, ""},
            {FieldAction.FieldChangeType.eNormal, "Matching Field", MatchingField, ""}
        }
    End Function

    Public Overrides Function GetAuditDetailsForUpdate(rzCache As CacheBase, rzOriginalObject As CacheObject) As FieldActionsList
        ' The implicit conversion throws InvalidCastException if the original object is not a
        ' ValidLink.
        Dim zOriginalLink As ValidLink = rzOriginalObject
        Return New FieldActionsList From {
            {FieldAction.FieldChangeType.eNormal, "ObjectID", zOriginalLink.ObjectID, ObjectID},
            {FieldAction.FieldChangeType.eNormal, "Name", zOriginalLink.Name, Name},
            {FieldAction.FieldChangeType.eNormal, "Type", zOriginalLink.Type.ToString, Type.ToString},
            {FieldAction.FieldChangeType.eNormal, "Description", zOriginalLink.Description, Description},
            {FieldAction.FieldChangeType.eNormal, "Link", zOriginalLink.LinkObjectID, LinkObjectID},
            {FieldAction.FieldChangeType.eNormal, "Multiple Links", zOriginalLink.MultipleLinks.ToString, MultipleLinks.ToString},
            {FieldAction.FieldChangeType.eNormal, "InterTypeObjectType", zOriginalLink.InterTypeObjType.ToString, InterTypeObjType.ToString},
            {FieldAction.FieldChangeType.eNormal, "Matching Field", zOriginalLink.MatchingField, MatchingField}
        }
    End Function

    'Validation of the object against the cache
    Public Overrides Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
        ' Collects every problem into rzCacheMsgs instead of stopping at the first one, so a
        ' single pass reports all errors and warnings.
        Dim strResult As String
        strResult = ValidateObjectId(ObjectID)
        If strResult <> "" Then rzCacheMsgs.AddError(strResult)
        strResult = ValidateName(Name)
        If strResult <> "" Then rzCacheMsgs.AddError(strResult)
        If Not IsNameUnique(rzCache) Then rzCacheMsgs.AddError("Name must be unique. There is another Valid Link with the name '" & Name & "'")
        strResult = ValidateDescription(Description)
        If strResult <> "" Then rzCacheMsgs.AddError(strResult)
        strResult = ValidateLinkObjectId(LinkObjectID, rzCache)
        If strResult <> "" Then rzCacheMsgs.AddError(strResult)

        'Valid Link Type and parts logic
        If Type = LinkType.Owner Then
            ' An owned child must link to exactly one owner, so Part2 must allow exactly one link
            ' (min 1, max 1).
            If Part2.MinLinks <> 1 OrElse Part2.MaxLinks <> 1 Then
                rzCacheMsgs.AddError("Owned Child (Part2) min and max links must be set to 1")
            End If
            If Not Part2.ListLink Then
                rzCacheMsgs.AddError("Owned Child (Part2) must have List Link set")
            End If
            '1. Owning Parent (Part1) Item Types cannot be Supplemental types
            For Each zType As ValidTypeCriteria In Part1.ValidLinkTypes
                ' Every Part1 criterion's CITypeID is looked up directly in rzCache.CITypes.
                If rzCache.CITypes.Item(zType.CITypeID).Category = ItemType.CategoryType.Supplemental Then
                    rzCacheMsgs.AddError("Owning item Type must inherit from Root (cannot be a Supplemental type). Type '" & rzCache.CITypes.Item(zType.CITypeID).Name _
                                         & "' does not inherit from Root")
                End If
            Next
            '2. Owned Child (Part2) Item Types can only be owned by a single Owner Valid Link
            For Each zType As ValidTypeCriteria In Part2.ValidLinkTypes
                ' Checks the descendants of each Part2 type as well. An error is raised only when
                ' FindOwningParentValidLinkForItemType returns a different link, so finding this
                ' same link is accepted.
                Dim zKL As KeyList = rzCache.CITypes.GetDescendents(zType.CITypeID)

                For Each strCITypeID As String In zKL
                    Dim zOwnerValidLink As ValidLink = rzCache.ValidLinks.FindOwningParentValidLinkForItemType(strCITypeID, rzCache)
                    If Not zOwnerValidLink Is Nothing Then
                        If zOwnerValidLink.ObjectID <> ObjectID Then
                            rzCacheMsgs.AddError("Item Types can only be owned by a single Owner Item Type. Item Type '" & rzCache.CITypes.Item(strCITypeID).Name _
                                                 & "' is already owned (defined in Valid Link '" & zOwnerValidLink.Name & "')")
                        End If
                    End If
                Next
            Next

        End If
        If Type = LinkType.InterType Then
            ' InterType links take their target object type from InterTypeObjType, so eNull leaves
            ' no usable target.
            If InterTypeObjType = CIObject.CIObjectType.eNull Then
                rzCacheMsgs.AddError("Valid Link is set to be 'InterType' but the Inter Type Object ID has not been set")
            End If
            strResult = ValidateMatchingField(MatchingField)
            If strResult <> "" Then rzCacheMsgs.AddError(strResult)
        End If

        ' InterType links use skeleton parts, so they are exempt from the empty-criteria warnings
        ' and from part validation.
        If Type = LinkType.Standard OrElse Type = LinkType.Owner OrElse Type = LinkType.NonDirectional Then
            If Part1.ValidLinkTypes.Count = 0 Then rzCacheMsgs.AddWarning("No Item Types (Valid Type Criteria) have been added to Part 1 of the Valid Link.")
        End If

        If Type = LinkType.Standard OrElse Type = LinkType.Owner Then
            If Part2.ValidLinkTypes.Count = 0 Then rzCacheMsgs.AddWarning("No Item Types (Valid Type Criteria) have been added to Part 2 of the Valid Link.")
        End If

        'Valid Link Parts logic
        If Type = LinkType.Standard OrElse Type = LinkType.Owner OrElse Type = LinkType.NonDirectional Then Part1.CacheValidation(rzCache, rzCacheMsgs)
        If Type = LinkType.Standard OrElse Type = LinkType.Owner Then Part2.CacheValidation(rzCache, rzCacheMsgs)
    End Sub

    'Object specific functions
    Public Shared Function ValidateObjectId(ByVal rstrObjId As String) As String
        Return CacheObject.ValidateObjectId(rstrObjId, OBJECTID_PREFIX)
    End Function

    ''' <summary>
    ''' An empty field is allowed. For example, "FLD:X" returns "", while "X" returns the format
    ''' message.
    ''' </summary>
    Public Shared Function ValidateMatchingField(rstrMatchingField As String) As String
        If rstrMatchingField = "" Then Return ""
        If Not rstrMatchingField.StartsWith("FLD:") Then
            Return "Valid Link InterType Matching Field '" & rstrMatchingField & "' has invalid format; must start with 'FLD:'"
        End If
        Return ""
    End Function

    Public Shared Function ValidateLinkObjectId(ByVal rstrLinkObjId As String, ByVal rzCache As CacheBase) As String
        If Not rzCache.Links.Exists(rstrLinkObjId) Then Return "Invalid LinkObjectID specified: '" & rstrLinkObjId & "'"
        Return ""
    End Function

    ''' <summary>
    ''' The comparison ignores case and skips the link with rstrObjId, so renaming "Owns" to "OWNS"
    ''' on the same link passes, but the same name on another link fails.
    ''' </summary>
    Public Shared Function IsNameUnique(ByVal rstrName As String, ByVal rstrObjId As String, ByVal rzCache As CacheBase) As Boolean
        For Each zValidLink As ValidLink In rzCache.ValidLinks
            If zValidLink.ObjectID <> rstrObjId AndAlso zValidLink.Name.ToUpper = rstrName.ToUpper Then Return False
        Next
        Return True
    End Function

    Public Function IsNameUnique(ByVal rzCache As CacheBase) As Boolean
        Return ValidLink.IsNameUnique(Me.Name, Me.ObjectID, rzCache)
    End Function

    'Properties
    Public ReadOnly Property Part1 As ValidLinkPart
        Get
            Return mzPart1
        End Get
    End Property

    Public ReadOnly Property Part2 As ValidLinkPart
        Get
            Return mzPart2
        End Get
    End Property

    ''' <summary>
    ''' This is the default property, so link(dir) returns the source side. F (also Forward) and N
    ''' (also Within) give Part1, and R (also Backward, Reverse, Out) gives Part2. Delivery, or any
    ''' other value, throws ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property SourcePart(ByVal reDir As Direction) As ValidLinkPart
        Get
            Select Case reDir
                Case Direction.F, Direction.N
                    Return mzPart1

                Case Direction.R
                    Return mzPart2

                Case Else
                    Throw New ArgumentOutOfRangeException("reDir")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' This is the opposite side of SourcePart. For N, both source and target are Part1, which for
    ''' NonDirectional links is also Part2.
    ''' </summary>
    Public ReadOnly Property TargetPart(ByVal reDir As Direction) As ValidLinkPart
        Get
            Select Case reDir
                Case Direction.F
                    Return mzPart2

                Case Direction.R, Direction.N
                    Return mzPart1

                Case Else
                    Throw New ArgumentOutOfRangeException("reDir")
            End Select
        End Get
    End Property


    Public Function ToString_NameAndObjectID() As String
        Return Name & " (" & ObjectID & ")"
    End Function

    ''' <summary>
    ''' Uses the Links entry named by LinkObjectID: F and N give ForwardText, and R gives
    ''' BackwardText.
    ''' </summary>
    Public ReadOnly Property LinkDescription(ByVal reDir As Direction, ByVal rzCache As CacheBase) As String
        Get
            Select Case reDir
                Case Direction.F, Direction.N
                    Return rzCache.Links(LinkObjectID).ForwardText

                Case Direction.R
                    Return rzCache.Links(LinkObjectID).BackwardText

                Case Else
                    Throw New ArgumentOutOfRangeException("reDir")
            End Select
        End Get
    End Property

    Private Const ValidLinkViewPrefix As String = "LK_"
    ''' <summary>
    ''' The reporting table name depends only on the ObjectID, and the view name on "LK_" plus Name.
    ''' Renaming a link changes its view name but not its table name.
    ''' </summary>
    Public ReadOnly Property ReportingDbTableName As String
        Get
            Return ObjectID.ToValidSqlObjectName
        End Get
    End Property
    Public ReadOnly Property ReportingDbViewName As String
        Get
            Return (ValidLinkViewPrefix & Name).ToValidSqlObjectName
        End Get
    End Property

    ''' <summary>
    ''' Any object that is not a ValidLink, including Nothing, is unequal; ValidLink arguments go to
    ''' the typed overload.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is ValidLink Then
            Return Equals(DirectCast(obj, ValidLink))
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Compares every stored field with ordinary, case-sensitive string comparison, and then
    ''' compares both parts through ValidLinkPart.Equals. Name is compared exactly here, while
    ''' IsNameUnique ignores case.
    ''' </summary>
    Public Overloads Function Equals(other As ValidLink) As Boolean Implements IEquatable(Of ValidLink).Equals
        If other Is Nothing Then Return False
        If Name <> other.Name Then Return False
        If Type <> other.Type Then Return False
        If ObjectID <> other.ObjectID Then Return False
        If Description <> other.Description Then Return False
        If LinkObjectID <> other.LinkObjectID Then Return False
        If MultipleLinks <> other.MultipleLinks Then Return False
        If InterTypeObjType <> other.InterTypeObjType Then Return False
        If MatchingField <> other.MatchingField Then Return False
        If Not Part1.Equals(other.Part1) Then Return False
        If Not Part2.Equals(other.Part2) Then Return False
        Return True
    End Function

#End Region

#Region "Child Objects"

    ''' <summary>
    ''' Each alias shares a base value: Forward is 0 like F, Backward, Reverse and Out are 1 like R,
    ''' and Within is 2 like N. Delivery (3) is not handled by SourcePart, TargetPart or
    ''' LinkDescription, which throw for it.
    ''' </summary>
    Public Enum Direction As Integer
        ' Aliases are ordered so that ToString still returns the original member names under Mono.
        Forward = F
        <ComponentModel.Description("Forwards")> F = 0
        Backward = R
        Reverse = R
        <ComponentModel.Description("Backwards")> R = 1
        <ComponentModel.Description("NonDirectional")> N = 2
        Out = R
        Within = N
        Delivery = 3
    End Enum


#End Region

    ''' <summary>
    ''' Checks the target item against the target part of the valid link in the given direction:
    ''' for an InterType link the target must have the link's object type and the source's item
    ''' type (CIM258); otherwise one of the part's type criteria must cover the target's object
    ''' type and item type or an ancestor of it (CIM260), and, where that criterion lists statuses,
    ''' a target that has a status must be in one of them (CIM051).
    ''' </summary>
    Public Shared Function ValidateTargetCI_ValidTypeCriteria(ByVal rzCache As CacheBase, ByVal rzSourceCI As CIObject, ByVal rzTargetCI As CIObject, ByVal rzValidLink As ValidLink, ByVal reDirection As Direction, ByVal rzErr As ErrorInfo) As Integer
        ' Returns the value given by rzErr.AddError when a check fails, and 0 when the target
        ' passes. InterType links skip the criteria and status checks entirely.
        If rzValidLink.Type = LinkType.InterType Then
            If rzTargetCI.ObjType <> rzValidLink.InterTypeObjType OrElse rzTargetCI.CIType <> rzSourceCI.CIType Then
                Return rzErr.AddError(CimeraError.CIM258(rzCache.CITypes(rzTargetCI.CIType).Name, rzValidLink.ToString))
            End If
            Return 0
        End If

        ' Passes the target type's ancestors so that a criterion set on a parent type also accepts
        ' the target.
        Dim lzValidTypeCriteria As ValidTypeCriteria = rzValidLink.TargetPart(reDirection).ValidLinkTypes.GetTypeCriteria(rzTargetCI.ObjType, rzCache.CITypes.GetAncestors(rzTargetCI.CIType))
        If lzValidTypeCriteria Is Nothing Then
            Return rzErr.AddError(CimeraError.CIM260(rzCache.CITypes(rzTargetCI.CIType).Name, rzTargetCI.ObjType, rzValidLink.ToString))
        End If

        ' A criterion with an empty status list accepts any status, and a target without a status
        ' skips the check.
        If rzTargetCI.HasStatus AndAlso lzValidTypeCriteria.ValidStatusList.Count > 0 Then
            Dim lstrStatusID As String
            ' The status is read from CIVersion when the target is one; otherwise the target is
            ' treated as a NonVersionableCI.
            If TypeOf rzTargetCI Is CIVersion Then
                lstrStatusID = CType(rzTargetCI, CIVersion).CIStatus
            Else
                lstrStatusID = CType(rzTargetCI, NonVersionableCI).CIStatus
            End If
            If Not lzValidTypeCriteria.ValidStatusList.Contains(lstrStatusID) Then
                Return rzErr.AddError(CimeraError.CIM051(rzCache.ResolveObjectReferences(rzTargetCI.ToString), rzCache.ToString(lstrStatusID), rzValidLink.ToString, reDirection.ToString, rzCache.ToString(lzValidTypeCriteria.ValidStatusList).ToString(", ")))
            End If
        End If

        Return 0
    End Function
End Class
