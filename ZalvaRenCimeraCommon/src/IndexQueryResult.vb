' Index query results are modelled here as a typed list of results. Each result is either an item
' or a link and carries a hit number, an object ID and a list of field matches. A field match is
' either a plain one holding fragment text or an attachment one holding its own list of attachment
' matches. Each class writes itself to a SerializedObject as a class name, an optional base-class
' part and an ordered array of values. The matching constructor reads the same positions back, so
' the two must keep the same order. When a list is rebuilt, its NewMember override picks which
' class to construct from each member's stored class name.
Option Explicit On
Option Strict On

<Serializable()> _
Public Class IndexQueryResultList
  Inherits SerializableTypedArrayList

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.New(info, context)
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    MyBase.New(rzSO)
  End Sub

  ''' <summary>
  ''' Rebuilds one member from its stored class name. That name is the runtime type name written by
  ''' the subclass SerializeObject, so renaming either result class changes what gets matched here.
  ''' A class name matching neither case adds nothing to the list.
  ''' </summary>
  Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
    Select Case rzSO.ClassName
      Case GetType(IndexQueryResult_Item).Name
        Me.Add(New IndexQueryResult_Item(rzSO))
      Case GetType(IndexQueryResult_Link).Name
        Me.Add(New IndexQueryResult_Link(rzSO))
    End Select
  End Sub

  ''' <summary>
  ''' Shadows the base Add so callers can only pass IndexQueryResult instances, which keeps the cast
  ''' in the Item property valid.
  ''' </summary>
  Public Overloads Sub Add(ByVal rzQueryResult As IndexQueryResult)
    MyBase.Add(rzQueryResult)
  End Sub

  Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As IndexQueryResult
    Get
      Return CType(MyBase.Item(rintIndex), IndexQueryResult)
    End Get
  End Property

  ''' <summary>
  ''' Scans the list in order and returns the first result whose ObjectID equals the argument, or
  ''' Nothing when none does or the list is empty. Duplicate IDs after the first are never returned.
  ''' </summary>
  Public Function GetIndexQueryResult(ByVal rstrObjID As String) As IndexQueryResult
    For Each lzIndexQueryResult As IndexQueryResult In Me
      If lzIndexQueryResult.ObjectID = rstrObjID Then
        Return lzIndexQueryResult
      End If
    Next
    Return Nothing
  End Function

End Class

''' <summary>
''' Serves only as a base: concrete results are IndexQueryResult_Item or IndexQueryResult_Link, and
''' each of them serializes this part as its base class.
''' </summary>
Public MustInherit Class IndexQueryResult
  Implements ICimeraSerializable

  Private mintHit As Integer
  Private mstrObjID As String
  Private mzFieldMatches As IndexQueryFieldMatchList

  Public Sub New(ByVal rintHit As Integer, ByVal rstrObjID As String)
    mintHit = rintHit
    mstrObjID = rstrObjID
    ' The field match list starts empty, and callers fill it through FieldMatches.
    mzFieldMatches = New IndexQueryFieldMatchList
  End Sub

  ''' <summary>
  ''' Reached only through a subclass, which passes its SerializedBaseClass part. Position 0 holds
  ''' the object ID, 1 the hit number as text, and 2 the nested field match list.
  ''' </summary>
  Protected Sub New(ByVal rzSO As SerializedObject)
    mstrObjID = rzSO.GetString(0)
    mintHit = CInt(rzSO.GetString(1))
    mzFieldMatches = New IndexQueryFieldMatchList(rzSO.GetSO(2))
  End Sub

  Public Overridable Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
    ' Uses a fixed class name and no base part, because this object is only ever stored as the
    ' base part inside a subclass's SerializedObject.
    Return New SerializedObject("IndexQueryResult", Nothing, New Object() {mstrObjID, mintHit, mzFieldMatches})
  End Function

  Public ReadOnly Property ObjectID() As String
    Get
      Return mstrObjID
    End Get
  End Property

  Public ReadOnly Property HitNumber() As Integer
    Get
      Return mintHit
    End Get
  End Property

  Public ReadOnly Property FieldMatches() As IndexQueryFieldMatchList
    Get
      Return mzFieldMatches
    End Get
  End Property

End Class

Public Class IndexQueryResult_Item
  Inherits IndexQueryResult

  Private mstrTypeObjid As String
  ''' <summary>
  ''' ObjectSpec and Path are public fields that no constructor sets except the deserializing one.
  ''' Path starts empty and ObjectSpec starts as Nothing until a caller assigns it.
  ''' </summary>
  Public ObjectSpec As String
  Public Path As String = ""

  Public Sub New(ByVal rintHit As Integer, ByVal rstrItemObjID As String, ByVal rstrItemTypeObjID As String)
    MyBase.New(rintHit, rstrItemObjID)
    mstrTypeObjid = rstrItemTypeObjID
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    ' SerializedBaseClass is the part produced by MyBase.SerializeObject, so the base fields are
    ' restored before the three item values at positions 0 to 2.
    MyBase.New(rzSO.SerializedBaseClass)
    mstrTypeObjid = rzSO.GetString(0)
    ObjectSpec = rzSO.GetString(1)
    Path = rzSO.GetString(2)
  End Sub

  Public Overrides Function SerializeObject() As SerializedObject
    Return New SerializedObject(Me.GetType.Name, MyBase.SerializeObject, New Object() {mstrTypeObjid, ObjectSpec, Path})
  End Function

  Public ReadOnly Property ItemType() As String
    Get
      Return mstrTypeObjid
    End Get
  End Property

End Class

Public Class IndexQueryResult_Link
  Inherits IndexQueryResult

  Private mstrSourceObjID As String
  Private mstrSourceObjSpec As String
  Private mstrTargetObjID As String
  Private mstrTargetObjSpec As String
  Private mstrValidLinkKey As String

  ''' <summary>
  ''' The source and target specs are not taken here. They stay Nothing until set through
  ''' SourceItemObjectSpec and TargetItemObjectSpec, and are serialized with whatever value they
  ''' hold at that time.
  ''' </summary>
  Public Sub New(ByVal rintHit As Integer, ByVal rstrLinkID As String, ByVal rstrSourceObjID As String, ByVal rstrTargetObjID As String, rstrValidLinkKey As String)
    MyBase.New(rintHit, rstrLinkID)
    mstrSourceObjID = rstrSourceObjID
    mstrTargetObjID = rstrTargetObjID
    mstrValidLinkKey = rstrValidLinkKey
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    MyBase.New(rzSO.SerializedBaseClass)
    mstrSourceObjID = rzSO.GetString(0)
    mstrSourceObjSpec = rzSO.GetString(1)
    mstrTargetObjID = rzSO.GetString(2)
    mstrTargetObjSpec = rzSO.GetString(3)
    mstrValidLinkKey = rzSO.GetString(4)
  End Sub

  Public Overrides Function SerializeObject() As SerializedObject
    ' The five values are written in the same order the constructor above reads them: source ID,
    ' source spec, target ID, target spec, valid link key.
    Return New SerializedObject(Me.GetType.Name, MyBase.SerializeObject, New Object() {mstrSourceObjID, mstrSourceObjSpec, mstrTargetObjID, mstrTargetObjSpec, mstrValidLinkKey})
  End Function

  Public ReadOnly Property SourceItemObjectID() As String
    Get
      Return mstrSourceObjID
    End Get
  End Property

  Public ReadOnly Property TargetItemObjectID() As String
    Get
      Return mstrTargetObjID
    End Get
  End Property

  Public ReadOnly Property ValidLinkKey() As String
    Get
      Return mstrValidLinkKey
    End Get
  End Property


  Public Property SourceItemObjectSpec() As String
    Get
      Return mstrSourceObjSpec
    End Get
    Set(ByVal value As String)
      mstrSourceObjSpec = value
    End Set
  End Property

  Public Property TargetItemObjectSpec() As String
    Get
      Return mstrTargetObjSpec
    End Get
    Set(ByVal value As String)
      mstrTargetObjSpec = value
    End Set
  End Property

End Class

Public Class IndexQueryFieldMatchList
  Inherits SerializableTypedArrayList

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.New(info, context)
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    MyBase.New(rzSO)
  End Sub

  ''' <summary>
  ''' Works like the dispatch in IndexQueryResultList.NewMember: the stored class name selects the
  ''' field match subclass, and an unmatched name is skipped.
  ''' </summary>
  Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
    Select Case rzSO.ClassName
      Case GetType(IndexQueryFieldMatchNonAttachment).Name
        Me.Add(New IndexQueryFieldMatchNonAttachment(rzSO))
      Case GetType(IndexQueryFieldMatchAttachment).Name
        Me.Add(New IndexQueryFieldMatchAttachment(rzSO))
    End Select
  End Sub

  Public Overloads Sub Add(ByVal rzFieldMatch As IndexQueryFieldMatch)
    MyBase.Add(rzFieldMatch)
  End Sub

  Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As IndexQueryFieldMatch
    Get
      Return CType(MyBase.Item(rintIndex), IndexQueryFieldMatch)
    End Get
  End Property

End Class

''' <summary>
''' Acts as the base for the two field match kinds. Only the field ID lives here and is serialized
''' as the subclass's base part.
''' </summary>
Public MustInherit Class IndexQueryFieldMatch
  Implements ICimeraSerializable

  Private mstrFieldID As String

  Public Sub New(ByVal rstrFieldID As String)
    mstrFieldID = rstrFieldID
  End Sub

  Protected Sub New(ByVal rzSO As SerializedObject)
    mstrFieldID = rzSO.GetString(0)
  End Sub

  Public Overridable Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
    Return New SerializedObject("IndexQueryFieldMatch", Nothing, New Object() {mstrFieldID})
  End Function

  Public ReadOnly Property FieldID() As String
    Get
      Return mstrFieldID
    End Get
  End Property

End Class

Public Class IndexQueryFieldMatchNonAttachment
  Inherits IndexQueryFieldMatch

  Private mstrFragments As String

  Public Sub New(ByVal rstrFieldID As String, ByVal rstrFragments As String)
    MyBase.New(rstrFieldID)
    mstrFragments = rstrFragments
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    ' Restores the field ID from the base part, then reads the fragment text from position 0 of
    ' this object's own values.
    MyBase.New(rzSO.SerializedBaseClass)
    mstrFragments = rzSO.GetString(0)
  End Sub

  Public Overrides Function SerializeObject() As SerializedObject
    Return New SerializedObject(Me.GetType.Name, MyBase.SerializeObject, New Object() {mstrFragments})
  End Function

  Public ReadOnly Property Fragments() As String
    Get
      Return mstrFragments
    End Get
  End Property

End Class

Public Class IndexQueryFieldMatchAttachment
  Inherits IndexQueryFieldMatch

  Private mzAttachmentMatches As IndexQueryAttachmentMatchList

  Public Sub New(ByVal rstrFieldID As String)
    MyBase.New(rstrFieldID)
    ' The attachment match list starts empty, and entries are added through Matches.
    mzAttachmentMatches = New IndexQueryAttachmentMatchList
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    MyBase.New(rzSO.SerializedBaseClass)
    ' Position 0 holds the nested attachment match list, which rebuilds its own members.
    mzAttachmentMatches = New IndexQueryAttachmentMatchList(rzSO.GetSO(0))
  End Sub

  Public Overrides Function SerializeObject() As SerializedObject
    Return New SerializedObject(Me.GetType.Name, MyBase.SerializeObject, New Object() {mzAttachmentMatches})
  End Function

  Public ReadOnly Property Matches() As IndexQueryAttachmentMatchList
    Get
      Return mzAttachmentMatches
    End Get
  End Property

End Class

Public Class IndexQueryAttachmentMatchList
  Inherits SerializableTypedArrayList

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.New(info, context)
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    MyBase.New(rzSO)
  End Sub

  ''' <summary>
  ''' This list holds a single member type, so every stored member is built as an
  ''' IndexQueryAttachmentMatch without checking its class name.
  ''' </summary>
  Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
    Me.Add(New IndexQueryAttachmentMatch(rzSO))
  End Sub

  Public Overloads Sub Add(ByVal rzAttachmentMatch As IndexQueryAttachmentMatch)
    MyBase.Add(rzAttachmentMatch)
  End Sub

  Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As IndexQueryAttachmentMatch
    Get
      Return CType(MyBase.Item(rintIndex), IndexQueryAttachmentMatch)
    End Get
  End Property

End Class

Public Class IndexQueryAttachmentMatch
  Implements ICimeraSerializable

  Private mstrAttachmentName As String
  Private mstrDisplayName As String
  Private mstrILMID As String
  Private mstrFragments As String

  Public Sub New(ByVal rstrAttachmentName As String, ByVal rstrDisplayName As String, ByVal rstrILMID As String, ByVal rstrFragments As String)
    mstrAttachmentName = rstrAttachmentName
    mstrDisplayName = rstrDisplayName
    mstrILMID = rstrILMID
    ' Only this constructor applies RemoveControlChars. The deserializing constructor below stores
    ' the fragment text exactly as it was read.
    mstrFragments = rstrFragments.RemoveControlChars
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    mstrAttachmentName = rzSO.GetString(0)
    mstrDisplayName = rzSO.GetString(1)
    mstrILMID = rzSO.GetString(2)
    mstrFragments = rzSO.GetString(3)
  End Sub

  ''' <summary>
  ''' Writes the runtime type name and no base part, since this class has no serializable base. The
  ''' four values follow the order read by the constructor above.
  ''' </summary>
  Public Overridable Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
    Return New SerializedObject(Me.GetType.Name, Nothing, New Object() {mstrAttachmentName, mstrDisplayName, mstrILMID, mstrFragments})
  End Function

  Public ReadOnly Property AttachmentName() As String
    Get
      Return mstrAttachmentName
    End Get
  End Property

  Public ReadOnly Property DisplayName() As String
    Get
      ' Falls back to the attachment name when no display name was given. In Visual Basic a
      ' Nothing string also compares equal to "", so a missing display name falls back as well.
      If mstrDisplayName = "" Then
        Return mstrAttachmentName
      Else
        Return mstrDisplayName
      End If
    End Get
  End Property

  Public ReadOnly Property ILMID() As String
    Get
      Return mstrILMID
    End Get
  End Property

  Public ReadOnly Property Fragments() As String
    Get
      Return mstrFragments
    End Get
  End Property

End Class
