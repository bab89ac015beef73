''' <summary>
''' A keyed collection of ItemType objects, keyed by each item's ObjectID, that also offers lookups
''' by name or id and conversions to name lists. Items are added through Add or AddReplace, which
''' pass the ObjectID as the key to the base AddItem or AddReplaceItem. On deserialization the base
''' calls NewMember for each SerializedObject, which builds an ItemType and adds it. Name lookups
''' compare each stored name, upper-cased, with the trimmed and upper-cased query, so case and
''' spaces around the query are ignored.
''' </summary>
<System.Serializable> _
Public Class ItemTypeCollection
  Inherits SerializableKeyedCollectionBase

#Region "Constructors"
  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.New(info, context)
  End Sub
#End Region

#Region "Deserialization Function"
  Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
    Me.Add(New ItemType(rzSO))
  End Sub
#End Region

#Region "Public Interface"
  Public Sub Add(ByVal rzItemType As ItemType)
    Me.AddItem(rzItemType, rzItemType.ObjectID)
  End Sub
  Public Sub AddReplace(ByVal rzItemType As ItemType)
    Me.AddReplaceItem(rzItemType, rzItemType.ObjectID)
  End Sub
  ''' <summary>
  ''' Returns the first match in collection order, or Nothing if no name matches; stored names are
  ''' not trimmed.
  ''' </summary>
  Public Function FindByName(ByVal rstrItemTypeName As String) As ItemType
    For Each rzItemType As ItemType In Me
      If rzItemType.Name.ToUpper = rstrItemTypeName.Trim.ToUpper Then Return rzItemType
    Next

    Return Nothing
  End Function
  ''' <summary>
  ''' For each item the id is tested before the name, so whichever item comes first in the
  ''' collection wins.
  ''' </summary>
  Public Function FindByNameOrId(ByVal rstrItemTypeNameOrId As String) As ItemType
    Dim strTest As String = rstrItemTypeNameOrId.Trim.ToUpper

    For Each rzItemType As ItemType In Me
      If rzItemType.ObjectID.ToUpper = strTest OrElse rzItemType.Name.ToUpper = strTest Then Return rzItemType
    Next

    Return Nothing
  End Function
  Public Function FindByNames(ByVal rstrItemTypeNames As String) As ItemTypeCollection
    Return Me.FindByNames(New Strings(rstrItemTypeNames))
  End Function
  ''' <summary>
  ''' Results follow the order of the input names, and a name listed twice adds the same ItemType
  ''' twice.
  ''' </summary>
  Public Function FindByNames(ByVal rzItemTypeNames As Strings) As ItemTypeCollection
    Dim rzResults As New ItemTypeCollection

    For Each rstrItemTypeName As String In rzItemTypeNames
      For Each rzItemType As ItemType In Me
        If rzItemType.Name.ToUpper = rstrItemTypeName.Trim.ToUpper Then
          rzResults.Add(rzItemType)
        End If
      Next
    Next

    Return rzResults
  End Function

  Public Function GetNames() As Strings
    Return Me.GetNames(Me.KeyList)
  End Function
  ''' <summary>
  ''' Each id is resolved through the string indexer, and names come back in the order of the given
  ''' ids.
  ''' </summary>
  Public Function GetNames(ByVal rzItemTypeIds As KeyList) As Strings
    Dim strlNames As New Strings

    For Each strItemTypeId As String In rzItemTypeIds
      strlNames.Add(Me.Item(strItemTypeId).Name)
    Next

    Return strlNames
  End Function
#End Region

#Region "Public Properties"
  Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As ItemType
    Get
      Return DirectCast(MyBase.Item(rintIndex), ItemType)
    End Get
  End Property

  Default Public ReadOnly Property Item(ByVal rstrObjID As String) As ItemType
    Get
      Return DirectCast(MyBase.Item(rstrObjID), ItemType)
    End Get
  End Property
#End Region

#Region "Overrides"
  ''' <summary>
  ''' Joins the names in collection order, with the format set by Strings.ToString.
  ''' </summary>
  Public Overrides Function ToString() As String
    Dim lzNames As New Strings

    For Each lzItemType As ItemType In Me
      lzNames.Add(lzItemType.Name)
    Next

    Return lzNames.ToString
  End Function
  Public Function ToList() As List(Of ItemType)
    Dim lstReturn As New List(Of ItemType)

    For Each rzItemType As ItemType In Me
      lstReturn.Add(rzItemType)
    Next

    Return lstReturn
  End Function
#End Region

End Class
