''' <summary>
''' How much of an item a query reads. The levels are ordered (code compares them with &lt; and
''' &gt;=), so names that mean the same level share its value. Stored as its integer value.
''' </summary>
Public Enum ge_CIDetail
    ' Nothing of the item beyond its id
    None = 0
    eNone = None
    NoData = None
    [Nothing] = None
    UNDEFINED = None
    dm_DefaultNone = None
    ID = None
    ObjectID = None
    NumbersOnly = None
    eSequenceNumber = None

    ' The object spec only: an object is made, so it is counted
    Attributes = 1
    eObjectSpec = Attributes
    SpecOnly = Attributes
    dm_DefaultAttached = Attributes
    NoDetail = Attributes

    ' The item with its system fields
    Summary = 2
    eSummary = Summary
    Primary = Summary
    SummaryView = Summary
    SummaryAndAuditInfo = Summary
    Status_CreateDt_CreateBy = Summary
    CIName = Summary
    AllAttributes = Summary

    ' Plus the user fields (the most a version query may ask of its stem)
    Fields = 3
    Full = Fields
    AllFields = Fields
    CUSTOM_FIELDS = Fields
    CUSTOM_FIELDS_AND_ELEMENTS = Fields
    eUserData = Fields
    Details = Fields

    ' Plus the list links
    ePartialLinks = 4
    SummaryAndListLinks = ePartialLinks

    ' Plus all link sets
    eFullLinks = 5
    Links = eFullLinks
    CILinks = eFullLinks
    LinkSets = eFullLinks
    LinkSets_ValidLinks = eFullLinks
    CIVersions = eFullLinks

    ' Everything: the item with all its link sets, which is what the link reader fills for Everything
    Complete = eFullLinks
    Completed = Complete
    CompleteWithLinks = Complete
    eFullDetail = Complete
    Everything = Complete
End Enum

''' <summary>
''' How much of a link a link query reads.
''' </summary>
Public Enum ge_CILinkDetail
    NumbersOnly = 0
    ObjectID = NumbersOnly
    BackLinkOnly = 1
    eUserData = 2
    Everything = 3
End Enum

''' <summary>
''' Access levels, ordered from least to most (code compares them with &lt;, &gt; and &gt;=).
''' Names that mean the same level share its value. Stored as its integer value.
''' </summary>
Public Enum ge_AccessLevel
    Undefined = -1

    None = 0
    eNone = None
    NoAccess = None
    eNoAccess = None
    Deny = None

    Execute = 1

    Read = 2
    [ReadOnly] = Read
    View = Read
    Viewer = Read

    ReadOnlyOverride = 3

    Use = 4
    eUse = Use

    Update = 5
    ReadWrite = Update
    Modify = Update
    AllowEdit = Update

    Create = 6
    ADD = Create
    CreateCI = Create

    Delete = 7
    ReadWriteDelete = Delete

    Promote = 8

    FullControl = 9
    AccessControl = FullControl

    Administrator = 10
    DevelFull = Administrator
End Enum

''' <summary>
''' The kind of object a field, form or valid-link setting belongs to: an item (stem), a version
''' or a link.
''' </summary>
Public Enum ge_BasicObjectType
    CI = 0
    CIStem = CI
    NonVersionable = CI
    CIVersionItem = CI

    CIV = 1
    CIVersion = CIV
    Version = CIV
    CIVersionFieldsItem = CIV

    LINK = 2
End Enum

Public Enum ge_TriState
    eFalse = 0
    eTrue = 1
    eUndecided = 2
End Enum

''' <summary>
''' Where a form section or display item asks to go among its siblings. Stored as its integer
''' value.
''' </summary>
Public Enum PreferredPositionEnum
    Inherit = 0
    Top = 1
    Middle = 2
    Bottom = 3
End Enum

''' <summary>
''' Whether a form section or display item goes before or after the siblings that ask for the
''' same position. Stored as its integer value.
''' </summary>
Public Enum PositionNegotiationEnum
    Inherit = 0
    Before = 1
    After = 2
End Enum

''' <summary>
''' Status of a background service (scheduler, messaging, indexing, reporting).
''' </summary>
Public Enum CimeraServiceStatus
    Stopped = 0
    ECSS_Stopped = Stopped
    Preparing = 1
    Starting = 2
    Started = 3
    Running = Started
    ECSS_Started = Started
    Stopping = 4
End Enum

''' <summary>
''' The kind of object an object id names, taken from the prefix before its first colon.
''' </summary>
Public Enum CimeraObjectType
    UnDefinedObjectType = 0
    CI
    CIStem
    VersionableCI
    ItemType
    LifeCycle
    Status
    Link
    ValidLink
    User
    Group
    Role
    UserQuery
    Dashboard
    PublishingGroup
    Publisher
    Field
    FormSection
    Bucket
    ScheduledJob
    SecurityProfile
    ExternalDataSource
    OLK
End Enum

''' <summary>
''' Portable column data types. The schema files name them (parsed by name), and the database
''' code uses the older names, which are aliases of the same types.
''' </summary>
Public Enum DBDataType
    [char] = 1
    CharFixed = [char]

    varchar = 2
    CharVariable = varchar
    AnsiString = varchar

    nvarchar = 3
    [String] = nvarchar
    UnicodeString255 = nvarchar
    ' The schema read from a database gives MemoVariable for a wide text column with a length
    MemoVariable = nvarchar

    LongText = 4
    Text = LongText
    MemoFixed = LongText

    Int8 = 5
    Logical = Int8
    [Boolean] = Int8

    Int16 = 6
    Integer16 = Int16

    Int32 = 7
    [Integer] = Int32

    Int64 = 8
    Integer64 = Int64

    Auto = 9
    AutoNumber = Auto

    Float = 10
    [Double] = Float

    [Date] = 11

    DateTime = 12
End Enum
