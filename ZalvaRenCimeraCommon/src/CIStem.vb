' Models a CI stem as a keyed set of field entries plus a few plain values held outside that set:
' the detail level, the object spec string and the parent ID. CIStem can be built from stored
' values, from a type, bucket and name for a new item, or from a SerializedObject.
' NonVersionableCI extends it by appending file, assignee and status fields to the same
' collection, and it wraps the stem's serialized form as its base part. Every property reads or
' writes an entry by its "FLD:..." key, so the keys used in the constructors and in the accessors
' must match exactly. The link set collection exists only at eFullLinks detail or above, and
' serialization writes it only in that case.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic


<Serializable()> _
Public Class CIStem
    Inherits CIObject

    ''' <summary>
    ''' Detail level fixed at construction. At eFullLinks or above it decides both whether a link
    ''' set collection is created and whether SerializeObject writes one.
    ''' </summary>
    Protected meCIDetail As ge_CIDetail
    ''' <summary>
    ''' Parent object ID kept outside mzFields, so it changes only through SetCIParent and is not
    ''' one of the field entries.
    ''' </summary>
    Private mstrParentObjId As String = ""

    ''' <summary>
    ''' Loads a stem from stored values, giving each field its value directly. The object, bucket,
    ''' owner and type IDs are upper-cased so they are held in one case. Passing Nothing for any of
    ''' those four IDs makes ToUpper throw a NullReferenceException.
    ''' </summary>
    Public Sub New(ByVal rstrCIObjID As String, _
                   ByVal reCIDetail As ge_CIDetail, _
                   ByVal rstrCIUID As String, _
                   ByVal rstrCIBucketObjID As String, _
                   ByVal rstrCIName As String, _
                   ByVal rstrCIDescription As String, _
                   ByVal rstrCISerial As String, _
                   ByVal rstrCIVariant As String, _
                   ByVal rstrCICreated As String, _
                   ByVal rstrCIUpdated As String, _
                   ByVal rstrTypeObjID As String, _
                   ByVal rstrOwnerObjID As String, _
                   ByVal rstrParentObjID As String, _
                   ByVal rstrCIObjSpec As String)
        MyBase.New()

        meCIDetail = reCIDetail
        mstrCIObjSpec = rstrCIObjSpec
        mstrParentObjId = rstrParentObjID

        ' Object ID, created, updated and type get Read access. The other seven fields get Update
        ' access.
        mzFields = New FieldDataCollection
        mzFields.Add(New FieldData("FLD:A$CIOBJID", rstrCIObjID.ToUpper, ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIUID", rstrCIUID, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:O$CIBUCKET", rstrCIBucketObjID.ToUpper, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CINAME", rstrCIName, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIDESCRIPTION", rstrCIDescription, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CISERIAL", rstrCISerial, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIVARIANT", rstrCIVariant, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CICREATED", rstrCICreated, ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIUPDATED", rstrCIUpdated, ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:O$CIOWNER", rstrOwnerObjID.ToUpper, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:O$CITYPE", rstrTypeObjID.ToUpper, ge_AccessLevel.Read, Nothing))


        ' Below eFullLinks detail, mzLinkSetCollection stays unset. SerializeObject and the
        ' deserializing constructor both depend on this, because they then write or read only four
        ' items.
        If meCIDetail >= ge_CIDetail.eFullLinks Then
            mzLinkSetCollection = New LinkSetCollection
        End If
    End Sub

    ''' <summary>
    ''' Sets up a new stem that has no object ID yet, with every field value empty. The given
    ''' bucket, type and (when not empty) name are passed as the fourth FieldData argument instead
    ''' of as the value. Detail is fixed at eFullLinks, so a link set collection is always created.
    ''' </summary>
    Public Sub New(ByVal rstrTypeObjID As String, _
                   ByVal rstrBucketObjID As String, _
                   ByVal rstrName As String)
        MyBase.New()

        meCIDetail = ge_CIDetail.eFullLinks

        mzFields = New FieldDataCollection
        mzFields.Add(New FieldData("FLD:A$CIOBJID", "", ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIUID", "", ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:O$CIBUCKET", "", ge_AccessLevel.Update, rstrBucketObjID))
        ' An empty name leaves the name field at Update access with no fourth argument. A
        ' non-empty name such as "Pump" is passed as the fourth argument, and the field gets Read
        ' access instead.
        If rstrName = "" Then mzFields.Add(New FieldData("FLD:A$CINAME", "", ge_AccessLevel.Update, Nothing)) _
        Else mzFields.Add(New FieldData("FLD:A$CINAME", "", ge_AccessLevel.Read, rstrName))

        mzFields.Add(New FieldData("FLD:A$CIDESCRIPTION", "", ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CISERIAL", "", ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIVARIANT", "", ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CICREATED", "", ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIUPDATED", "", ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:O$CIOWNER", "", ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:O$CITYPE", "", ge_AccessLevel.Read, rstrTypeObjID))

        mzLinkSetCollection = New LinkSetCollection
    End Sub


#Region " Required ISerializable Region "
    ''' <summary>
    ''' Runtime serialization entry point. The whole object travels as one string under "BASE":
    ''' GetObjectData writes it, and it is parsed back into a SerializedObject here.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub
    Public Sub New(ByVal rzSO As SerializedObject)
        ' NOTE:  For effeciency there is no special Start End check or readback ability
        '        therefore if the the Deserialisation is not in accordance with the serialisation 
        '        you will get an error!

        MyBase.New()

        ' Item positions must match SerializeObject: 0 detail, 1 object spec, 2 parent, 3 fields,
        ' 4 link sets. The detail is stored as its number and converted back with CInt.
        meCIDetail = CInt(rzSO.GetString(0))
        mstrCIObjSpec = rzSO.GetString(1)
        mstrParentObjId = rzSO.GetString(2)

        mzFields = New FieldDataCollection(rzSO.GetSO(3))
        ' Item 4 is present only when the stem was written at eFullLinks detail or above;
        ' otherwise mzLinkSetCollection stays unset.
        If Not rzSO.IsNull(4) Then
            mzLinkSetCollection = New LinkSetCollection(rzSO.GetSO(4))
        End If
    End Sub
    ''' <summary>
    ''' Builds the positional item list that the SerializedObject constructor reads back, with no
    ''' base-class part (second argument Nothing). Any value added here needs the same index added
    ''' in the deserializing constructor. NonVersionableCI nests this result as its base part.
    ''' </summary>
    Public Overrides Function SerializeObject() As SerializedObject
        If meCIDetail >= ge_CIDetail.eFullLinks Then
            Return New SerializedObject(Me.GetType.Name, Nothing, New Object() {meCIDetail, mstrCIObjSpec, mstrParentObjId, mzFields, mzLinkSetCollection})
        Else
            Return New SerializedObject(Me.GetType.Name, Nothing, New Object() {meCIDetail, mstrCIObjSpec, mstrParentObjId, mzFields})
        End If
    End Function

    ''' <summary>
    ''' Stores the SerializedObject's string form under "BASE", the only key the SerializationInfo
    ''' constructor reads.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        info.AddValue("BASE", SerializeObject.ToString, GetType(System.String))
    End Sub
#End Region

    Public ReadOnly Property Detail() As ge_CIDetail
        Get
            Return meCIDetail
        End Get
    End Property
    Public ReadOnly Property CIParent() As String
        Get
            Return mstrParentObjId
        End Get
    End Property
    ''' <summary>
    ''' Changes the parent outside mzFields, so the change does not appear in any field entry's
    ''' IsChanged flag.
    ''' </summary>
    Public Sub SetCIParent(ByVal rstrParentId As String)
        mstrParentObjId = rstrParentId
    End Sub
    Public ReadOnly Property CIObjID() As String
        Get
            Return mzFields.Item("FLD:A$CIOBJID").Value
        End Get
    End Property
    ''' <summary>
    ''' Each property below reads or writes the Value of the field entry whose key matches. That key
    ''' must be one the constructors added.
    ''' </summary>
    Public Property CIUID() As String
        Get
            Return mzFields.Item("FLD:A$CIUID").Value
        End Get
        Set(ByVal value As String)
            mzFields.Item("FLD:A$CIUID").Value = value
        End Set
    End Property
    Public Property CIName() As String
        Get
            Return mzFields.Item("FLD:A$CINAME").Value
        End Get
        Set(ByVal value As String)
            mzFields.Item("FLD:A$CINAME").Value = value
        End Set
    End Property
    Public Property CIDescription() As String
        Get
            Return mzFields.Item("FLD:A$CIDESCRIPTION").Value
        End Get
        Set(ByVal value As String)
            mzFields.Item("FLD:A$CIDESCRIPTION").Value = value
        End Set
    End Property
    Public Property CISerial() As String
        Get
            Return mzFields.Item("FLD:A$CISERIAL").Value
        End Get
        Set(ByVal value As String)
            mzFields.Item("FLD:A$CISERIAL").Value = value
        End Set
    End Property
    Public Property CIVariant() As String
        Get
            Return mzFields.Item("FLD:A$CIVARIANT").Value
        End Get
        Set(ByVal value As String)
            mzFields.Item("FLD:A$CIVARIANT").Value = value
        End Set
    End Property
    ''' <summary>
    ''' Parses the stored created string through CimeraDateTime and converts it to local time.
    ''' Updated reads the updated field the same way, and UpdatedCDT returns it without the
    ''' conversion.
    ''' </summary>
    Public Overrides ReadOnly Property Created() As Date
        Get
            Return New CimeraDateTime(mzFields.Item("FLD:A$CICREATED").Value).ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal)
        End Get
    End Property
    Public Overrides ReadOnly Property Updated() As Date
        Get
            Return New CimeraDateTime(mzFields.Item("FLD:A$CIUPDATED").Value).ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal)
        End Get
    End Property
    Public Overrides ReadOnly Property UpdatedCDT() As CimeraDateTime
        Get
            Return New CimeraDateTime(mzFields.Item("FLD:A$CIUPDATED").Value)
        End Get
    End Property
    ''' <summary>
    ''' Type and bucket are read from field entries here, whereas CIVersion keeps them as plain
    ''' members.
    ''' </summary>
    Public Overrides ReadOnly Property CIType() As String 'getter
        Get
            Return mzFields.Item("FLD:O$CITYPE").Value
        End Get
    End Property
    Public Overrides ReadOnly Property CIBucket() As String 'getter
        Get
            Return mzFields.Item("FLD:O$CIBUCKET").Value
        End Get
    End Property
    Public Property CIOwner() As String
        Get
            Return mzFields.Item("FLD:O$CIOWNER").Value
        End Get
        Set(ByVal value As String)
            mzFields.Item("FLD:O$CIOWNER").Value = value
        End Set
    End Property
    ''' <summary>
    ''' The base stem reports VersionableCIStem. NonVersionableCI overrides this with its own type
    ''' and the "CI:" key prefix.
    ''' </summary>
    Public Overrides ReadOnly Property ObjType() As CIObject.CIObjectType 'getter
        Get
            Return CIObjectType.VersionableCIStem
        End Get
    End Property
    Public Overrides ReadOnly Property ObjIDKey() As String 'getter
        Get
            Return "CIS:"
        End Get
    End Property

    ''' <summary>
    ''' Returns the upper-cased object ID field. ToObjectSpec also passes it as its first argument.
    ''' </summary>
    Public Overrides ReadOnly Property ObjectID() As String 'getter
        Get
            Return Me.CIObjID
        End Get
    End Property
    ''' <summary>
    ''' Replaces the spec string that ToString returns. Like the parent, it lives outside mzFields.
    ''' </summary>
    Public Sub SetObjectSpec(ByVal rstrCIObjSpec As String)
        Me.mstrCIObjSpec = rstrCIObjSpec
    End Sub
    ''' <summary>
    ''' True when the type, name, variant or serial, the parts the uniqueness check compares, has
    ''' a pending change.
    ''' </summary>
    Public Function HaveCISpecComponentsBeenUpdated() As Boolean
        Return mzFields("FLD:O$CITYPE").IsChanged OrElse mzFields("FLD:A$CINAME").IsChanged OrElse
               mzFields("FLD:A$CIVARIANT").IsChanged OrElse mzFields("FLD:A$CISERIAL").IsChanged
    End Function
    ''' <summary>
    ''' Returns the stored object spec string, not a field value.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.mstrCIObjSpec
    End Function
    ''' <summary>
    ''' A stem passes an empty final argument; NonVersionableCI passes its status there instead.
    ''' </summary>
    Public Overrides Function ToObjectSpec() As ObjectSpec
        Return New ObjectSpec(Me.ObjectID, Me.ObjType, Me.ToString, Me.CIType, Me.CIBucket, "")
    End Function

End Class

''' <summary>
''' Stem variant that also carries file, assignee and status. These are field entries appended after
''' the eleven stem fields, so they are serialized inside the stem's field collection.
''' </summary>
<Serializable()> _
Public Class NonVersionableCI
    Inherits CIStem


    ''' <summary>
    ''' Runs the stem constructor first, which creates mzFields, then appends three fields at Update
    ''' access. Assignee and status IDs are upper-cased, so passing Nothing for either throws.
    ''' </summary>
    Public Sub New(ByVal rstrCIObjID As String, _
                   ByVal reCIDetail As ge_CIDetail, _
                   ByVal rstrCIUID As String, _
                   ByVal rstrCIBucketObjID As String, _
                   ByVal rstrCIName As String, _
                   ByVal rstrCIDescription As String, _
                   ByVal rstrCISerial As String, _
                   ByVal rstrCIVariant As String, _
                   ByVal rstrCICreated As String, _
                   ByVal rstrCIUpdated As String, _
                   ByVal rstrCIFile As String, _
                   ByVal rstrTypeObjID As String, _
                   ByVal rstrOwnerObjID As String, _
                   ByVal rstrParentObjID As String, _
                   ByVal rstrCIObjSpec As String, _
                   ByVal rstrAssigneeObjID As String, _
                   ByVal rstrStatusObjID As String)
        MyBase.New(rstrCIObjID, _
                   reCIDetail, _
                   rstrCIUID, _
                   rstrCIBucketObjID, _
                   rstrCIName, _
                   rstrCIDescription, _
                   rstrCISerial, _
                   rstrCIVariant, _
                   rstrCICreated, _
                   rstrCIUpdated, _
                   rstrTypeObjID, _
                   rstrOwnerObjID, _
                   rstrParentObjID, _
                   rstrCIObjSpec)

        mzFields.Add(New FieldData("FLD:A$CIFILE", rstrCIFile, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:O$CIASSIGNEE", rstrAssigneeObjID.ToUpper, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:O$CISTATUS", rstrStatusObjID.ToUpper, ge_AccessLevel.Update, Nothing))
    End Sub

    ''' <summary>
    ''' New-object form: the upper-cased status ID is passed as the fourth FieldData argument. The
    ''' type, bucket and name are handled by the stem constructor.
    ''' </summary>
    Public Sub New(ByVal rstrTypeObjID As String, _
                   ByVal rstrBucketObjID As String, _
                   ByVal rstrStatusObjID As String, _
                   ByVal rstrName As String)
        MyBase.New(rstrTypeObjID, rstrBucketObjID, rstrName)

        mzFields.Add(New FieldData("FLD:A$CIFILE", "", ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:O$CIASSIGNEE", "", ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:O$CISTATUS", "", ge_AccessLevel.Update, rstrStatusObjID.ToUpper))
    End Sub


#Region " Required ISerializable Region "
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub
    ''' <summary>
    ''' Only the nested base part is read, because the extra fields are already inside the stem's
    ''' field collection.
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO.SerializedBaseClass)
    End Sub
    ''' <summary>
    ''' Writes an empty item list of its own and nests the stem's SerializedObject as the base part.
    ''' The SerializedObject constructor above unwraps that base part.
    ''' </summary>
    Public Overrides Function SerializeObject() As SerializedObject
        Return New SerializedObject(Me.GetType.Name, MyBase.SerializeObject, New Object() {})
    End Function

    Public Overridable Overloads Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        info.AddValue("BASE", SerializeObject.ToString, GetType(System.String))
    End Sub
#End Region

    Public Property CIFile() As String
        Get
            Return mzFields.Item("FLD:A$CIFILE").Value
        End Get
        Set(ByVal value As String)
            mzFields.Item("FLD:A$CIFILE").Value = value
        End Set
    End Property

    Public Property CIAssignee() As String
        Get
            Return mzFields.Item("FLD:O$CIASSIGNEE").Value
        End Get
        Set(ByVal value As String)
            mzFields.Item("FLD:O$CIASSIGNEE").Value = value
        End Set
    End Property
    Public Property CIStatus() As String
        Get
            Return mzFields.Item("FLD:O$CISTATUS").Value
        End Get
        Set(ByVal value As String)
            mzFields.Item("FLD:O$CISTATUS").Value = value
        End Set
    End Property
    Public Overrides ReadOnly Property ObjType() As CIObject.CIObjectType
        Get
            Return CIObjectType.NonVersionableCI
        End Get
    End Property
    Public Overrides ReadOnly Property ObjIDKey() As String 'getter
        Get
            Return "CI:"
        End Get
    End Property
    ''' <summary>
    ''' Same spec as the stem, but with CIStatus as the final argument.
    ''' </summary>
    Public Overrides Function ToObjectSpec() As ObjectSpec
        Return New ObjectSpec(Me.ObjectID, Me.ObjType, Me.ToString, Me.CIType, Me.CIBucket, Me.CIStatus)
    End Function
End Class
