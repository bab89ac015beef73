' Represents a link from a source object to a target object through a valid link and direction,
' holding each value, including its own ID, as a field in one FieldDataCollection beside a
' separate link-detail value. The main constructor builds the seven system fields with read
' access. The other constructors rebuild a link from a SerializedObject, so SerializeObject and
' the SerializedObject constructor must agree on where the detail and the fields sit. Typed
' properties parse the stored field text back into IDs, a direction, a key and local dates.
' IsDuplicate compares links by key and target and, where asked, by their user field data.
#Region " Imports "

Imports System.Runtime.Serialization
Imports ZalvaRen.Cimera.Common.GeneralCimeraFunctions

#End Region

<Serializable()>
Public Class CILink
  Inherits LiveObject
  Implements IAccessFields

#Region " Resources "

#Region " Public Constants "

  ''' <summary>
  ''' Matches the seven fields the main constructor adds, from the object ID to the updated time.
  ''' </summary>
  Public Const SystemFieldCount As Integer = 7

#End Region

#Region " Private Variables "

  ''' <summary>
  ''' Kept outside the field collection. SerializeObject writes it next to the fields, and the
  ''' SerializedObject constructor reads it back first.
  ''' </summary>
  Private meLinkDetail As ge_CILinkDetail

  ''' <summary>
  ''' Holds every link value, keyed by field ID. The properties below read it by the same IDs, so an
  ''' ID changed in the constructor must change in all of them.
  ''' </summary>
  Private mzFields As FieldDataCollection

#End Region

#Region " Delegates "
#End Region

#Region " Events "
#End Region
#End Region

#Region " Code "

#Region " Constructors/Destructors "

  Public Sub New(ByVal rstrObjID As String, ByVal reLinkDetail As ge_CILinkDetail, ByVal rzValidLinkKey As ValidLinkKey, ByVal rstrSourceObjID As String, ByVal rstrTargetObjID As String, ByVal rstrCreated As String, ByVal rstrUpdated As String)
    MyBase.New()

    meLinkDetail = reLinkDetail

    mzFields = New FieldDataCollection()

    ' An empty ID gets a new upper-case GUID, so each link has a key when a LiveObjects collection
    ' stores it by ObjectID.
    If rstrObjID = "" Then rstrObjID = Guid.NewGuid.ToString.ToUpper

    ' Object, source and target IDs are stored upper-case, so the exact string comparison of
    ' targets in IsDuplicate does not depend on the caller's case.
    mzFields.Add(New FieldData("FLD:A$LKOBJID", rstrObjID.ToUpper, ge_AccessLevel.Read, Nothing))
    mzFields.Add(New FieldData("FLD:A$LKSOURCEOBJID", rstrSourceObjID.ToUpper, ge_AccessLevel.Read, Nothing))
    mzFields.Add(New FieldData("FLD:A$LKTARGETOBJID", rstrTargetObjID.ToUpper, ge_AccessLevel.Read, Nothing))
    mzFields.Add(New FieldData("FLD:O$LKVALIDLINK", rzValidLinkKey.Id, ge_AccessLevel.Read, Nothing))
    ' The direction is stored as its enum name so that the Direction property can parse it back.
    mzFields.Add(New FieldData("FLD:A$LKDIR", rzValidLinkKey.Direction.ToString, ge_AccessLevel.Read, Nothing))
    ' Created and updated times are stored as given, neither upper-cased nor checked.
    mzFields.Add(New FieldData("FLD:A$LKCREATED", rstrCreated, ge_AccessLevel.Read, Nothing))
    mzFields.Add(New FieldData("FLD:A$LKUPDATED", rstrUpdated, ge_AccessLevel.Read, Nothing))

  End Sub
  ''' <summary>
  ''' A new link (with a new ID) of the same valid link, direction, target and link data as
  ''' rzLinkToCopy, from rstrSourceObjID.
  ''' </summary>
  Public Sub New(ByVal rzLinkToCopy As CILink, ByVal rstrSourceObjID As String)
    ' A serialize-and-rebuild round trip gives a new field collection carrying the copied link's
    ' valid link, direction, target, user fields and times; only the ID and the source are
    ' replaced afterwards.
    Me.New(rzLinkToCopy.SerializeObject)
    mzFields("FLD:A$LKOBJID").SetOriginalValue(Guid.NewGuid.ToString.ToUpper)
    mzFields("FLD:A$LKSOURCEOBJID").SetOriginalValue(rstrSourceObjID.ToUpper)
  End Sub

  Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    ' The whole link is read from one string stored under "BASE" and rebuilt through the
    ' SerializedObject constructor.
    Me.New(New SerializedObject(info.GetString("BASE")))
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)

    ' The detail and the field collection are read by position, so their order here must match the
    ' order in which SerializeObject passes them.
    meLinkDetail = rzSO.GetString(0)

    mzFields = New FieldDataCollection(rzSO.GetSO(1))

  End Sub

#End Region

#Region " Public Interface "

#Region " Public Properties "

  Public Overrides Function SerializeObject() As SerializedObject
    ' The class name passed here is what LiveObjects.NewMember matches against
    ' GetType(CILink).Name to rebuild the member as a CILink.
    Return New SerializedObject(Me.GetType.Name, Nothing, meLinkDetail, mzFields)
  End Function

  Public ReadOnly Property CILinkDetail As ge_CILinkDetail
    Get
      Return meLinkDetail
    End Get
  End Property

  Public Overrides ReadOnly Property ObjectID() As String
    Get
      ' This is also the key under which LiveObjects stores the link.
      Return mzFields("FLD:A$LKOBJID").Value
    End Get
  End Property

  Public ReadOnly Property ValidLinkObjectID() As String
    Get
      Return mzFields("FLD:O$LKVALIDLINK").Value
    End Get
  End Property

  Public ReadOnly Property Direction As ValidLink.Direction
    Get
      ' Parses the enum name written by the constructor; Enum.Parse throws if the field holds
      ' empty or unknown text.
      Return DirectCast([Enum].Parse(GetType(ValidLink.Direction), mzFields("FLD:A$LKDIR").Value), ValidLink.Direction)
    End Get
  End Property

  Public ReadOnly Property ValidLinkKey As ValidLinkKey
    Get
      ' Built again from the stored ID and direction on each read, so each call returns a new key
      ' object.
      Return New ValidLinkKey(ValidLinkObjectID, Direction)
    End Get
  End Property

  Public Property SourceObjectID() As String
    Get
      Return mzFields("FLD:A$LKSOURCEOBJID").Value
    End Get
    Set(ByVal Value As String)
      ' Only fills an empty source: once a source ID is set, later assignments are ignored without
      ' error, and the value is stored as given rather than upper-cased as the constructors do.
      If mzFields("FLD:A$LKSOURCEOBJID").Value = "" Then mzFields("FLD:A$LKSOURCEOBJID").Value = Value
    End Set
  End Property

  Public ReadOnly Property TargetObjectID() As String
    Get
      Return mzFields("FLD:A$LKTARGETOBJID").Value
    End Get
  End Property

  Public ReadOnly Property Created As Date
    Get
      ' Parses the stored text and converts it to local time; UpdatedCDT returns the same stored
      ' value without that conversion.
      Return New CimeraDateTime(mzFields("FLD:A$LKCREATED").Value).ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal)
    End Get
  End Property

  Public ReadOnly Property Updated As Date
    Get
      Return New CimeraDateTime(mzFields("FLD:A$LKUPDATED").Value).ToDateAndTime(CimeraDateTime.TimeZoneMode.eLocal)
    End Get
  End Property

  Public ReadOnly Property UpdatedCDT() As CimeraDateTime
    Get
      Return New CimeraDateTime(mzFields("FLD:A$LKUPDATED").Value)
    End Get
  End Property

  Public Overloads Overrides ReadOnly Property Fields As FieldDataCollection Implements IAccessFields.Fields
    Get
      ' Returns the one collection built by the constructor, as the base property's remark
      ' requires.
      Return mzFields
    End Get
  End Property

#End Region

#Region " Public Functions "

  Public Overrides Function ToString() As String
    ' Example: source A, target B and valid link V give "Item1=A,Item2=B,Valid Link=V:" followed
    ' by the direction.
    Return "Item1=" & SourceObjectID & ",Item2=" & TargetObjectID & ",Valid Link=" & ValidLinkObjectID & ":" & Direction
  End Function

  Public Function Clone() As CILink
    ' Unlike the copying constructor, a clone keeps the same object ID and source.
    Return New CILink(SerializeObject)
  End Function

  ''' <summary>
  ''' True when a field value of the link has a pending change.
  ''' </summary>
  Public Function IsChanged() As Boolean
    Return mzFields.IsChanged
  End Function

  ''' <summary>
  ''' Another link of the same valid link, direction and target is a duplicate. Where links to the
  ''' same target are allowed, it is a duplicate only if its link data is the same as well.
  ''' </summary>
  Public Function IsDuplicate(ByVal rzOtherLink As CILink, ByVal rblnSameTargetAllowed As Boolean) As Boolean
    ' Keys are compared as text and targets as exact strings. Source IDs are never compared, so
    ' links from different sources can still count as duplicates.
    If ValidLinkKey.ToString <> rzOtherLink.ValidLinkKey.ToString OrElse TargetObjectID <> rzOtherLink.TargetObjectID Then Return False
    If Not rblnSameTargetAllowed Then Return True
    ' Where the same target is allowed, the serialized user fields of the two links must be equal
    ' as strings.
    Return mzFields.SerializeUserFields = rzOtherLink.Fields.SerializeUserFields
  End Function

  ''' <summary>
  ''' A new link not yet stored: its created and updated times are set when it is written.
  ''' </summary>
  Public Sub New(ByVal rstrObjID As String, ByVal reLinkDetail As ge_CILinkDetail, ByVal rzValidLinkKey As ValidLinkKey, ByVal rstrSourceObjID As String, ByVal rstrTargetObjID As String)
    ' Passes empty created and updated times to the main constructor.
    Me.New(rstrObjID, reLinkDetail, rzValidLinkKey, rstrSourceObjID, rstrTargetObjID, "", "")
  End Sub

#End Region

#End Region

#End Region

End Class
