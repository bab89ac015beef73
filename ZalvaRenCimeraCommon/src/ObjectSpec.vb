''' <summary>
''' Identifies a Cimera Object
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class ObjectSpec
  Inherits LiveObject
  Private mstrObjId As String = "" 'Uses the form CI:object number or CIV:object number or SDO:schema version number.object name
  Private meObjType As CIObject.CIObjectType = CIObject.CIObjectType.Undefined
  Private mstrObjSpec As String = ""
  Private mstrType As String = ""
  Private mstrBucket As String = ""
  Private mstrStatus As String = ""

  ''' <summary>
  ''' Constructor (preferred as contains more explicit and detailed information to construct object spec)
  ''' </summary>
  ''' <param name="rstrObjId">Object ID</param>
  ''' <param name="reObjType">Object type</param>
  ''' <param name="rstrCiObjSpec">CI object spec (Required even for a CIV object spec)</param>
  ''' <param name="rstrCivObjSpec">CIV object spec (if a CIV object spec, else "")</param>
  ''' <param name="rstrTypeId"></param>
  ''' <param name="rstrBucketId"></param>
  ''' <param name="rstrStatus"></param>
  ''' <remarks></remarks>
  Public Sub New(ByVal rstrObjId As String, ByVal reObjType As CIObject.CIObjectType, ByVal rstrCiObjSpec As String, ByVal rstrCivObjSpec As String, ByVal rstrTypeId As String, ByVal rstrBucketId As String, ByVal rstrStatus As String)
    ' The ID is stored upper-cased, so ObjectID always returns upper case whatever the caller
    ' passed in.
    mstrObjId = rstrObjId.ToUpper
    meObjType = reObjType
    ' With no CIV spec, the spec is just the trimmed CI spec. Otherwise both parts are joined
    ' with a dash, e.g. " ABC " and "2" give "ABC-2".
    If rstrCivObjSpec = "" Then
      mstrObjSpec = rstrCiObjSpec.Trim
    Else
      mstrObjSpec = rstrCiObjSpec.Trim & "-" & rstrCivObjSpec.Trim
    End If
    mstrType = rstrTypeId
    mstrBucket = rstrBucketId
    mstrStatus = rstrStatus
  End Sub

  ''' <summary>
  ''' Alternative constructor using the Object ID without a Class Version Number (in which case the constructor does not know the object type
  ''' </summary>
  ''' <param name="rstrObjId">Object ID</param>
  ''' <param name="rstrCiObjSpec">CI object spec (Required even for a CIV object spec)</param>
  ''' <param name="rstrCivObjSpec">CIV object spec (if a CIV object spec, else "")</param>
  ''' <param name="rstrTypeId"></param>
  ''' <param name="rstrBucketId"></param>
  ''' <param name="rstrStatus"></param>
  ''' <remarks></remarks>
  Public Sub New(ByVal rstrObjId As String, ByVal rstrCiObjSpec As String, ByVal rstrCivObjSpec As String, ByVal rstrTypeId As String, ByVal rstrBucketId As String, ByVal rstrStatus As String)
    ' This chains with Undefined and then sets the type from the text before the first colon of
    ' the ID. Any prefix other than CI, CIV or CIS leaves the type Undefined.
    Me.New(rstrObjId, CIObject.CIObjectType.Undefined, rstrCiObjSpec, rstrCivObjSpec, rstrTypeId, rstrBucketId, rstrStatus)
    Select Case mstrObjId.Split(":")(0)
      Case "CI" 'Non-Versionable CI
        meObjType = CIObject.CIObjectType.NonVersionableCI
      Case "CIV" 'CI Version
        meObjType = CIObject.CIObjectType.CIVersion
      Case "CIS" 'Versionable CI stem
        meObjType = CIObject.CIObjectType.VersionableCIStem
    End Select
  End Sub


  ''' <summary>
  ''' Constructor - objectSpec for a CIS version omitting the CIV (e.g. in the UI)
  ''' </summary>
  ''' <param name="rstrObjId">Object ID</param>
  ''' <param name="reObjType">Object Type</param>
  ''' <param name="rstrObjSpec">Object Spec</param>
  ''' <param name="rstrTypeId"></param>
  ''' <param name="rstrBucketId"></param>
  ''' <param name="rstrStatus"></param>
  ''' <remarks></remarks>
  Public Sub New(ByVal rstrObjId As String, ByVal reObjType As CIObject.CIObjectType, ByVal rstrObjSpec As String, ByVal rstrTypeId As String, ByVal rstrBucketId As String, ByVal rstrStatus As String)
    ' An empty CIV spec makes the stored spec exactly the trimmed text given, with no dash
    ' suffix.
    Me.New(rstrObjId, reObjType, rstrObjSpec, "", rstrTypeId, rstrBucketId, rstrStatus)
  End Sub

  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    ' Deserialization reads the whole object from the single "BASE" string and rebuilds it
    ' through the SerializedObject constructor.
    Me.New(New SerializedObject(info.GetString("BASE")))
  End Sub

  ''' <summary>
  ''' The slot order must match SerializeObject: 0 ID, 1 type as Integer, 2 spec, 3 type ID, 4
  ''' bucket, 5 status. Reordering either side breaks objects already serialized.
  ''' </summary>
  Public Sub New(ByVal rzSO As SerializedObject)
    mstrObjId = rzSO.GetString(0)
    meObjType = CType(rzSO.GetInt(1), CIObject.CIObjectType)
    mstrObjSpec = rzSO.GetString(2)
    mstrType = rzSO.GetString(3)
    mstrBucket = rzSO.GetString(4)
    mstrStatus = rzSO.GetString(5)
  End Sub

  Public Overrides Function SerializeObject() As SerializedObject
    ' The type is written as its Integer value and read back with CType. Keep this value list in
    ' step with the SerializedObject constructor.
    Return New SerializedObject(Me.GetType.Name, Nothing, mstrObjId, CInt(meObjType), mstrObjSpec, mstrType, mstrBucket, mstrStatus)
  End Function

  Public Overrides ReadOnly Property ObjectID As String
    Get
      Return mstrObjId
    End Get
  End Property

  Public ReadOnly Property ObjType() As CIObject.CIObjectType
    Get
      Return meObjType
    End Get
  End Property

  Public ReadOnly Property CIType() As String
    Get
      Return mstrType
    End Get
  End Property

  Public ReadOnly Property Bucket() As String
    Get
      Return mstrBucket
    End Get
  End Property

  Public ReadOnly Property Status() As String
    Get
      Return mstrStatus
    End Get
  End Property

  Public Overrides Function ToString() As String
    ' This returns the combined spec (for example "ABC-2"), not the object ID.
    Return mstrObjSpec
  End Function

  Public Function ToSimpleObjectSpec() As SimpleObjectSpec
    Return New SimpleObjectSpec(mstrObjId, mstrObjSpec)
  End Function
End Class
