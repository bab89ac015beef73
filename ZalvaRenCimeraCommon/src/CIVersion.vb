' Models a CI version that belongs to a stem. The stem's object ID is copied into a read-access
' field, and the stem's spec string is kept next to the version's own spec; ToString joins the two
' with VERSION_DELIMITER. Type and bucket are plain members rather than field entries, while name,
' description, file, assignee, status and timestamps live in mzFields under "FLD:..." keys.
' Construction, serialization and the link set rule follow the stem pattern: link sets exist, and
' are written, only at eFullLinks detail or above. GetNextVersionName is a standalone helper that
' derives the next version name from the current one.
Imports System.Math
Imports System.Xml.Serialization
Imports System.Text
Imports System.Runtime.Serialization
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic


<Serializable()> _
Public Class CIVersion
    Inherits CIObject

    ''' <summary>
    ''' Separates the stem spec from the version spec in ToString; for example, "X" and "B" give
    ''' "X-B".
    ''' </summary>
    Public Const VERSION_DELIMITER As String = "-"

    Protected meVersionDetail As ge_CIDetail
    ''' <summary>
    ''' Type and bucket are kept out of mzFields, so they have no field access level and are set
    ''' only by the constructors and deserialization.
    ''' </summary>
    Protected mstrCITypeObjID As String = ""
    Protected mstrCIBucketObjID As String = ""
    Protected mstrCIVObjSpec As String = ""

    ''' <summary>
    ''' Loads a stored version. The stem's ObjectID and string form are copied from the given
    ''' ObjectSpec at this point. Type, object, assignee and status IDs are upper-cased, but the
    ''' bucket is kept as given.
    ''' </summary>
    Public Sub New(ByVal rstrCIObjID As String, _
                   ByVal reVersionDetail As ge_CIDetail, _
                   ByVal rstrCIFile As String, _
                   ByVal rzCIStemSpec As ObjectSpec, _
                   ByVal rstrCIVObjSpec As String, _
                   ByVal rstrCITypeObjID As String, _
                   ByVal rstrCIBucketObjID As String, _
                   ByVal rstrCIVersionName As String, _
                   ByVal rstrCIVersionDescription As String, _
                   ByVal rstrCIVersionCreated As String, _
                   ByVal rstrCIVersionUpdated As String, _
                   ByVal rstrAssigneeObjID As String, _
                   ByVal rstrStatusObjID As String)
        MyBase.New()

        meVersionDetail = reVersionDetail
        mstrCITypeObjID = rstrCITypeObjID.ToUpper
        mstrCIObjSpec = rzCIStemSpec.ToString
        mstrCIVObjSpec = rstrCIVObjSpec
        mstrCIBucketObjID = rstrCIBucketObjID

        mzFields = New FieldDataCollection
        mzFields.Add(New FieldData("FLD:A$CIVCIID", rzCIStemSpec.ObjectID, ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIOBJID", rstrCIObjID.ToUpper, ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIFILE", rstrCIFile, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIVERSIONNAME", rstrCIVersionName, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIVERSIONDESCRIPTION", rstrCIVersionDescription, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIVERSIONCREATED", rstrCIVersionCreated, ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIVERSIONUPDATED", rstrCIVersionUpdated, ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:O$CIASSIGNEE", rstrAssigneeObjID.ToUpper, ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:O$CISTATUS", rstrStatusObjID.ToUpper, ge_AccessLevel.Update, Nothing))

        If meVersionDetail >= ge_CIDetail.eFullLinks Then
            mzLinkSetCollection = New LinkSetCollection
        End If
    End Sub
    ''' <summary>
    ''' Sets up a new version with no object ID yet. The version name and status are passed as the
    ''' fourth FieldData argument, and the version spec starts empty. Detail is fixed at eFullLinks,
    ''' so a link set collection is always created.
    ''' </summary>
    Public Sub New(ByVal rzCIStemObjSpec As ObjectSpec, _
                   ByVal rstrTypeObjID As String, _
                   ByVal rstrStatusObjID As String, _
                   ByVal rstrVersion As String)
        MyBase.New()

        meVersionDetail = ge_CIDetail.eFullLinks
        mstrCITypeObjID = rstrTypeObjID.ToUpper
        mstrCIObjSpec = rzCIStemObjSpec.ToString
        mstrCIVObjSpec = ""

        mzFields = New FieldDataCollection
        mzFields.Add(New FieldData("FLD:A$CIVCIID", rzCIStemObjSpec.ObjectID, ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIOBJID", "", ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIFILE", "", ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIVERSIONNAME", "", ge_AccessLevel.Update, rstrVersion))
        mzFields.Add(New FieldData("FLD:A$CIVERSIONDESCRIPTION", "", ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIVERSIONCREATED", "", ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:A$CIVERSIONUPDATED", "", ge_AccessLevel.Read, Nothing))
        mzFields.Add(New FieldData("FLD:O$CIASSIGNEE", "", ge_AccessLevel.Update, Nothing))
        mzFields.Add(New FieldData("FLD:O$CISTATUS", "", ge_AccessLevel.Update, rstrStatusObjID.ToUpper))

        mzLinkSetCollection = New LinkSetCollection
    End Sub


#Region " Required ISerializable Region "
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub
    Public Sub New(ByVal rzSO As SerializedObject)
        ' NOTE:  For effeciency there is no special Start End check or readback ability
        '        therefore if the the Deserialisation is not in accordance with the serialisation 
        '        you will get an error!

        MyBase.New()

        ' Positions must match SerializeObject: 0 detail, 1 type, 2 bucket, 3 stem spec, 4 version
        ' spec, 5 fields, 6 link sets.
        meVersionDetail = CInt(rzSO.GetString(0))
        mstrCITypeObjID = rzSO.GetString(1)
        mstrCIBucketObjID = rzSO.GetString(2)
        mstrCIObjSpec = rzSO.GetString(3)
        mstrCIVObjSpec = rzSO.GetString(4)

        mzFields = New FieldDataCollection(rzSO.GetSO(5))

        ' Item 6 exists only when the version was written at eFullLinks detail or above.
        If Not rzSO.IsNull(6) Then
            mzLinkSetCollection = New LinkSetCollection(rzSO.GetSO(6))
        End If
    End Sub
    ''' <summary>
    ''' Writes seven items at eFullLinks or above and six otherwise. The deserializing constructor
    ''' detects the difference through IsNull(6).
    ''' </summary>
    Public Overrides Function SerializeObject() As SerializedObject
        If meVersionDetail >= ge_CIDetail.eFullLinks Then
            Return New SerializedObject(Me.GetType.Name, Nothing, New Object() {meVersionDetail, mstrCITypeObjID, mstrCIBucketObjID, mstrCIObjSpec, mstrCIVObjSpec, mzFields, mzLinkSetCollection})
        Else
            Return New SerializedObject(Me.GetType.Name, Nothing, New Object() {meVersionDetail, mstrCITypeObjID, mstrCIBucketObjID, mstrCIObjSpec, mstrCIVObjSpec, mzFields})
        End If
    End Function

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        info.AddValue("BASE", SerializeObject.ToString, GetType(System.String))
    End Sub
#End Region
    Public ReadOnly Property Detail() As ge_CIDetail
        Get
            Return meVersionDetail
        End Get
    End Property

    Public ReadOnly Property CIObjID() As String
        Get
            Return mzFields.Item("FLD:A$CIOBJID").Value
        End Get
    End Property
    ''' <summary>
    ''' Holds the owning stem's object ID, taken from the stem spec at construction.
    ''' </summary>
    Public Property CIStem() As String
        Get
            Return mzFields.Item("FLD:A$CIVCIID").Value
        End Get
        Set(ByVal value As String)
            mzFields.Item("FLD:A$CIVCIID").Value = value
        End Set
    End Property
    Public Property CIVersionName() As String
        Get
            Return mzFields.Item("FLD:A$CIVERSIONNAME").Value
        End Get
        Set(ByVal value As String)
            mzFields.Item("FLD:A$CIVERSIONNAME").Value = value
        End Set
    End Property
    Public Property CIVersionDescription() As String
        Get
            Return mzFields.Item("FLD:A$CIVERSIONDESCRIPTION").Value
        End Get
        Set(ByVal value As String)
            mzFields.Item("FLD:A$CIVERSIONDESCRIPTION").Value = value
        End Set
    End Property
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
    ''' <summary>
    ''' Timestamps are stored as strings and parsed through CimeraDateTime on each read. Created and
    ''' Updated convert to local time; UpdatedCDT does not.
    ''' </summary>
    Public Overrides ReadOnly Property Created() As Date
        Get
            Return New CimeraDateTime(mzFields.Item("FLD:A$CIVERSIONCREATED").Value).ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal)
        End Get
    End Property

    Public Overrides ReadOnly Property Updated() As Date
        Get
            Return New CimeraDateTime(mzFields.Item("FLD:A$CIVERSIONUPDATED").Value).ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal)
        End Get
    End Property
    Public Overrides ReadOnly Property UpdatedCDT() As CimeraDateTime
        Get
            Return New CimeraDateTime(mzFields.Item("FLD:A$CIVERSIONUPDATED").Value)
        End Get
    End Property

    Public Overrides ReadOnly Property CIType() As String
        Get
            Return Me.mstrCITypeObjID
        End Get
    End Property
    Public Overrides ReadOnly Property CIBucket() As String
        Get
            Return Me.mstrCIBucketObjID
        End Get
    End Property
    Public Overrides ReadOnly Property ObjType() As CIObject.CIObjectType
        Get
            Return CIObjectType.CIVersion
        End Get
    End Property
    Public Overrides ReadOnly Property ObjIDKey() As String 'getter
        Get
            Return "CIV:"
        End Get
    End Property
    Public Overrides ReadOnly Property ObjectID() As String 'getter
        Get
            Return Me.CIObjID
        End Get
    End Property

    ''' <summary>
    ''' Derives the next version name. A trailing run of digits is incremented as a number: "v12"
    ''' gives "v13" and "3" gives "4", and leading zeros are lost, so "v007" gives "v8". A trailing
    ''' letter from A to Y, in either case, steps to the next letter, so "1a" gives "1b". Anything
    ''' else, such as "Z" or a digit run too large for Int64, gets "a" appended, so "Z" gives "Za".
    ''' </summary>
    Public Shared Function GetNextVersionName(ByVal rstrCurrentVersion As String) As String
        ' Default result. It is used for any trailing character outside digits and A to Y, and it
        ' is returned when the number overflows.
        Dim strNextVersion As String = rstrCurrentVersion & "a"
        Dim sLastCharacter As String

        Dim lngVersionLength As Integer = rstrCurrentVersion.Length
        ' If the last character is a digit, increment the trailing number
        sLastCharacter = rstrCurrentVersion.Substring(lngVersionLength - 1)
        If IsNumeric(sLastCharacter) = True Then
            Try
                Dim i As Integer = rstrCurrentVersion.Length - 1
                ' Walks back from the end to the last non-digit. i ends at -1 when the whole name
                ' is digits.
                While i >= 0
                    If Not IsNumeric(rstrCurrentVersion(i)) Then Exit While
                    i -= 1
                End While

                If i < 0 Then
                    ' A digit string too large for Int64 makes Convert.ToInt64 throw an
                    ' OverflowException, which the catch below turns into the appended-"a" result.
                    Return CStr(Convert.ToInt64(rstrCurrentVersion) + 1)
                Else
                    Dim lngNumericPartOfVersion As Int64 = Convert.ToInt64(rstrCurrentVersion.Substring(i + 1))
                    strNextVersion = rstrCurrentVersion.Substring(0, i + 1) & CStr(lngNumericPartOfVersion + 1)
                End If
            Catch ex As OverflowException
                Return strNextVersion
            End Try
        ElseIf UCase(sLastCharacter) >= "A" AndAlso UCase(sLastCharacter) <= "Y" Then
            ' A single-letter name is replaced outright; for example, "A" gives "B".
            If lngVersionLength = 1 Then
                strNextVersion = Chr(Asc(sLastCharacter) + 1)
            Else
                strNextVersion = rstrCurrentVersion.Substring(0, lngVersionLength - 1) & Chr(Asc(sLastCharacter) + 1)
            End If
        End If

        Return strNextVersion
    End Function

    Public Sub SetStemObjectSpec(ByVal rstrCIObjSpec As String)
        Me.mstrCIObjSpec = rstrCIObjSpec
    End Sub
    Public Sub SetVersionObjectSpec(ByVal rstrCIVObjSpec As String)
        Me.mstrCIVObjSpec = rstrCIVObjSpec
    End Sub

    ''' <summary>
    ''' With an empty version spec, as left by the new-object constructor, the result ends in the
    ''' delimiter.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.mstrCIObjSpec & VERSION_DELIMITER & Me.mstrCIVObjSpec
    End Function


    Public Overrides Function ToObjectSpec() As ObjectSpec
        Return New ObjectSpec(Me.ObjectID, Me.ObjType, Me.ToString, Me.CIType, Me.CIBucket, Me.CIStatus)
    End Function

End Class
