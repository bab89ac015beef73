' Abstract base for item objects built on LiveObject that carry field data and link sets. Concrete
' subclasses supply the type, bucket, timestamp and identity properties. The base owns the two
' collections behind Fields and LinkSets, and uses them to report pending edits (IsChanged) and to
' promote them after a save (ApplyChanges). Shared helpers classify an object ID by its prefix
' ("CI:", "CIV:" or "CIS:"), and Clone rebuilds a copy from the serialized form.
Imports System.ComponentModel

<Serializable()>
Public MustInherit Class CIObject
    Inherits LiveObject
    Implements IAccessFields, IAccessLinkSets


#Region "fields and properties"

    ''' <summary>
    ''' IsChanged and ApplyChanges call into this without a Nothing check, so subclasses must set it
    ''' first. The link-set collection below is optional by contrast, and is skipped when Nothing.
    ''' </summary>
    Protected mzFields As FieldDataCollection  ' Fields directly on that object version
    Protected mzLinkSetCollection As LinkSetCollection ' LinkSet Collection directly on that object version

    ' Live Object Properties
    Public MustOverride ReadOnly Property CIType() As String
    Public MustOverride ReadOnly Property CIBucket() As String

    ' Versionable Object Properties
    Public MustOverride ReadOnly Property Created() As Date
    Public MustOverride ReadOnly Property Updated As Date
    Public MustOverride ReadOnly Property UpdatedCDT As CimeraDateTime
    Public MustOverride ReadOnly Property ObjType() As CIObjectType

    ' LiveObject Functions
    Public Overrides ReadOnly Property Fields As FieldDataCollection Implements IAccessFields.Fields
        Get
            Return mzFields
        End Get
    End Property
    Public Overrides ReadOnly Property LinkSets As LinkSetCollection Implements IAccessLinkSets.LinkSets
        Get
            Return mzLinkSetCollection
        End Get
    End Property
    Public MustOverride ReadOnly Property ObjIDKey() As String


    Protected mstrCIObjSpec As String = ""
    Public MustOverride Function ToObjectSpec() As ObjectSpec

    ''' <summary>
    ''' Always throws, so a concrete subclass that does not override it fails on its first ToString
    ''' call.
    ''' </summary>
    Public Overrides Function ToString() As String
        Throw New NotImplementedException("CIObject::ToString - This method should never be called (should always be overridden)")
    End Function


    ''' <summary>
    ''' The base values 1, 2 and 4 are separate bits, so CI works out to 3 (item or stem) and
    ''' AnyObject to 7 (all three). Every other member is an alias sharing one of these values.
    ''' Turning a value back into a name therefore gives no fixed alias, so compare values, not
    ''' names.
    ''' </summary>
    <Flags()>
    Public Enum CIObjectType
        <Description("Undefined")> Undefined = 0
        <Description("Non-versionable Item")> NonVersionableCI = 1
        <Description("Item Stem")> VersionableCIStem = 2
        <Description("Non-Versionable Item OR Stem")> CI = NonVersionableCI + VersionableCIStem
        <Description("Item Version")> CIVersion = 4

        ' Versions are different from standard CIs 
        ' Overlap with other OBC type not possible: use flag attributes.
        <Description("Undefined")> eNull = Undefined
        <Description("Non-versionable Item")> NVCI = NonVersionableCI
        <Description("Non-versionable Item")> ciNonVersionable = NonVersionableCI
        <Description("Non-versionable Item")> CIItem = NonVersionableCI
        <Description("Non-versionable Item")> CIIId = NonVersionableCI
        <Description("Non-versionable Item")> Stem = NonVersionableCI
        <Description("Item Stem")> CIS = VersionableCIStem
        <Description("Item Stem")> CIStem = VersionableCIStem
        <Description("Item Stem")> ciVersionable = VersionableCIStem
        <Description("Item Stem")> NonVersionStem = VersionableCIStem
        <Description("Item Stem")> CISharedItemSet = VersionableCIStem
        <Description("Item Stem")> CIIVersion = VersionableCIStem
        <Description("Item Version")> CIV = CIVersion
        <Description("Item Version")> Version = CIVersion
        <Description("Non-Versionable Item OR Stem")> StemOrBase = CI
        <Description("Non-Versionable Item OR Stem")> CIUniqueID = CI
        AnyObject = NonVersionableCI Or VersionableCIStem Or CIVersion
        CIView = AnyObject
        Item = AnyObject
        eContentItem = AnyObject
        <Description("Non-Versionable Item OR Stem")> VersionableCIHistorical = CI
    End Enum

    Public ReadOnly Property HasStatus As Boolean
        Get
            ' Uses exact equality, so only the single values 4 and 1 qualify. A combined value
            ' such as CI (3) or AnyObject (7) returns False even though it contains those bits.
            Return ObjType = CIObjectType.CIVersion OrElse ObjType = CIObjectType.NonVersionableCI
        End Get
    End Property

#End Region

#Region "Constructors"


    ' Copy Constructor
    Public Function Clone() As CIObject
        ' The first matching TypeOf wins, so a further-derived class is rebuilt as whichever of
        ' the three types it inherits from. An object of none of them throws
        ' ArgumentOutOfRangeException.
        Select Case True
            Case TypeOf Me Is NonVersionableCI : Return New NonVersionableCI(Me.SerializeObject)
            Case TypeOf Me Is CIStem : Return New CIStem(Me.SerializeObject)
            Case TypeOf Me Is CIVersion : Return New CIVersion(Me.SerializeObject)
            Case Else : Throw New ArgumentOutOfRangeException("Source object is of invalid type: " & Me.GetType.Name)
        End Select
    End Function

#End Region

    ''' <summary>
    ''' True when a field has a pending new value or a link was added, updated or deleted.
    ''' </summary>
    Public Function IsChanged() As Boolean
        ' A Nothing link-set collection counts as unchanged, so an object without links reports
        ' changes from its fields alone.
        Return mzFields.IsChanged OrElse (mzLinkSetCollection IsNot Nothing AndAlso mzLinkSetCollection.IsChanged)
    End Function

    ''' <summary>
    ''' Once the changes are saved, the new field values and link changes become the current ones.
    ''' </summary>
    Public Sub ApplyChanges()
        mzFields.ApplyChanges()
        If mzLinkSetCollection IsNot Nothing Then mzLinkSetCollection.ApplyChanges()
    End Sub

    ''' <summary>
    ''' The prefix checks are case-sensitive, and a Nothing ID throws rather than returning False.
    ''' </summary>
    Public Shared Function IsCI(ByVal rstrObjID As String) As Boolean
        Return IsNonversionableCI(rstrObjID) OrElse IsVersion(rstrObjID) OrElse IsStem(rstrObjID)
    End Function
    Public Shared Function IsNonversionableCI(rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("CI:")
    End Function
    Public Shared Function IsVersion(rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("CIV:")
    End Function
    Public Shared Function IsStem(rstrObjID As String) As Boolean
        Return rstrObjID.StartsWith("CIS:")
    End Function

    ''' <summary>
    ''' For example, "CIV:42" yields CIVersion: it fails the "CI:" test because its third character
    ''' is V, not a colon. An ID with none of the three prefixes yields Undefined.
    ''' </summary>
    Public Shared Function GetCIObjType(rstrObjID As String) As CIObjectType
        Select Case True
            Case rstrObjID.StartsWith("CI:") : Return CIObjectType.NonVersionableCI
            Case rstrObjID.StartsWith("CIV:") : Return CIObjectType.CIVersion
            Case rstrObjID.StartsWith("CIS:") : Return CIObjectType.VersionableCIStem
            Case Else : Return CIObjectType.Undefined
        End Select
    End Function

    ''' <summary>
    ''' Sets no state here, so both collections stay Nothing unless a subclass fills them.
    ''' </summary>
    Public Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        ' called when deserializing
    End Sub

    Public Sub New()
    End Sub

End Class
