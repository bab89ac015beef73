' Keeps FieldDef objects in a keyed collection, each stored under its ID, and builds members from
' serialized or XML forms through the NewMember overrides. Two collections can be merged with the
' first taking precedence, and Clone builds a new collection from this one's SerializedObject
' form. Filtered views return new collections holding the same FieldDef objects, selected by field
' type. Lookups go by ID or by case-insensitive name. Cache validation first checks field IDs
' against other item types or links and then validates each field of this collection.
Option Strict On
Option Explicit On
Option Infer Off

Public Class FieldDefCollection
  Inherits XMLSerializableKeyedCollectionBase


    Public Sub New()
        MyBase.new()
    End Sub
    ''' <summary>
    ''' The first collection's members are added before the second's, so where both hold the same ID
    ''' the first one's definition is kept and the second one's is skipped.
    ''' </summary>
    Public Sub New(ByVal rFieldDefs1 As FieldDefCollection, ByVal rFieldDefs2 As FieldDefCollection)
        Me.New()
        Dim rzFieldDef1, rzFieldDef2 As FieldDef

        For Each rzFieldDef1 In rFieldDefs1
            Me.Add(rzFieldDef1)
        Next

        For Each rzFieldDef2 In rFieldDefs2
            If Not Me.Exists(rzFieldDef2.ID) Then
                'Duplicate names are possible so we need to test by ID first
                Me.Add(rzFieldDef2)
            End If
        Next
    End Sub
    Public Function Clone() As FieldDefCollection
        Clone = New FieldDefCollection(Me.SerializeObject)
    End Function
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject)
    End Sub
  Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
    ' Turns one serialized member into a FieldDef and adds it under its ID.
    Me.Add(New FieldDef(rzSO))
  End Sub
  Protected Overrides Sub NewMember(ByVal rzXMLSerializedObject As XMLSerializedObject)
    Me.Add(New FieldDef(rzXMLSerializedObject))
  End Sub
  ' Adds FieldDef Object to Collection, create a key based on ID field.
  Public Sub Add(ByVal rzField As FieldDef)
      MyBase.AddItem(rzField, rzField.ID)
    End Sub
    Public Sub Add(ByVal rzFields As FieldDefCollection)
        Dim rzField As FieldDef
        ' Adds each member under its ID through AddItem, the same as the single-item Add.
        For Each rzField In rzFields
            Me.AddItem(rzField, rzField.ID)
        Next
    End Sub
    Public Sub AddReplace(ByVal rzField As FieldDef)
        ' Keyed by ID like Add, but goes through AddReplaceItem.
        MyBase.AddReplaceItem(rzField, rzField.ID)
    End Sub
    Public Sub AddAfter(ByVal rzField As FieldDef, ByVal rintIndex As Integer)
        MyBase.AddItemAfter(rzField, rzField.ID, rintIndex)
    End Sub
    ' Access Property returns reference to an FieldDef Object selected by position in Collection
  Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As FieldDef
    Get
      Item = CType(MyBase.Item(rintIndex), FieldDef)
    End Get
  End Property

  ' Access Property returns reference to an FieldDef Object selected by an object's ID
  Default Public ReadOnly Property Item(ByVal rstrObjID As String) As FieldDef
    Get
      Item = CType(MyBase.Item(rstrObjID), FieldDef)
    End Get
  End Property

    Public ReadOnly Property FieldObjIDs() As KeyList
        Get
            Dim i As Integer
            Dim rzAns As New KeyList

            ' Indices run from 1 to Count, so Item(Integer) is 1-based here; the list holds the
            ' IDs in collection order.
            For i = 1 To Me.Count
                rzAns.Add(Me.Item(i).ID)
            Next

            FieldObjIDs = rzAns

        End Get
    End Property
    Public ReadOnly Property Group_GroupUser_GroupOptUser_Fields() As FieldDefCollection
        Get
            Dim rzAns As New FieldDefCollection
            For Each rzFld As FieldDef In Me
                ' Keeps fields of type Group, Group_User and Group_OptUser; the result holds the
                ' same FieldDef objects, not copies.
                If rzFld.Type = FieldDef.FieldType.Group OrElse _
                        rzFld.Type = FieldDef.FieldType.Group_User OrElse _
                        rzFld.Type = FieldDef.FieldType.Group_OptUser Then
                    rzAns.Add(rzFld)
                End If
            Next
            Return rzAns
        End Get
    End Property
    Public ReadOnly Property Group_GroupUser_GroupOptUser_User_Fields() As FieldDefCollection
        Get
            Dim rzAns As New FieldDefCollection
            For Each rzFld As FieldDef In Me
                ' The same filter as Group_GroupUser_GroupOptUser_Fields, with User fields
                ' included.
                If rzFld.Type = FieldDef.FieldType.Group OrElse _
                        rzFld.Type = FieldDef.FieldType.Group_User OrElse _
                        rzFld.Type = FieldDef.FieldType.Group_OptUser OrElse _
                        rzFld.Type = FieldDef.FieldType.User Then
                    rzAns.Add(rzFld)
                End If
            Next
            Return rzAns
        End Get
    End Property
    Public Sub CacheValidation(ByVal rzCache As CacheBase, rzRawFieldDefs As FieldDefCollection, ByVal reCIVersionLink As ge_BasicObjectType, ByVal rzItemTypeBeingValidated As ItemType, ByVal rzLinkBeingValidated As Link, ByVal rzCacheMsgs As CacheValidationMessages)
        Dim rzField As FieldDef
        ' The first pass walks rzRawFieldDefs, not this collection, and asks the cache whether
        ' another item type or link already uses each ID; the KeyList holds the object being
        ' validated so that it is excluded. CI checks item fields, CIV checks version fields and
        ' LINK checks link fields, while other values skip the check. A hit adds an error, and
        ' validation carries on.
        For Each rzField In rzRawFieldDefs
            Select Case reCIVersionLink
                Case ge_BasicObjectType.CI
                    ' Only the CI and CIV branches use rzItemTypeBeingValidated, and only LINK
                    ' uses rzLinkBeingValidated, so the unused argument is never dereferenced.
                    Dim rzItemType As ItemType = rzCache.CITypes.GetItemTypeUsingFieldDefId(rzField.ID, New KeyList(rzItemTypeBeingValidated.ObjectID))
                    If rzItemType IsNot Nothing Then
                        rzCacheMsgs.AddError("FieldID """ & rzField.ID & """ is already being used by an Item Field on Type """ & rzItemType.Name & """. ID must be unique across all Items")
                    End If
                Case ge_BasicObjectType.CIV
                    Dim rzItemTypeVersion As ItemType = rzCache.CITypes.GetItemTypeVersionUsingFieldDefId(rzField.ID, New KeyList(rzItemTypeBeingValidated.ObjectID))
                    If rzItemTypeVersion IsNot Nothing Then
                        rzCacheMsgs.AddError("FieldID """ & rzField.ID & """ is already being used by a Version Field on Type """ & rzItemTypeVersion.Name & """. ID must be unique across all Versions")
                    End If
                Case ge_BasicObjectType.LINK
                    Dim rzLink As Link = rzCache.Links.GetLinkUsingFieldDefId(rzField.ID, New KeyList(rzLinkBeingValidated.ObjectID))
                    If rzLink IsNot Nothing Then
                        rzCacheMsgs.AddError("FieldID """ & rzField.ID & """ is already being used by a Link Field on Link """ & rzLink.Name & """. ID must be unique across all Links")
                    End If
            End Select
        Next
        ' The second pass validates each field of this collection with the collection itself as
        ' context.
        For Each rzField In Me
            rzField.CacheValidation(Me, rzCache, reCIVersionLink, rzCacheMsgs)
        Next
    End Sub
    Public Shared Function GetFieldDef(ByVal rzFieldDefs1 As FieldDefCollection, ByVal rzFieldDefs2 As FieldDefCollection, ByVal rstrFieldID As String) As FieldDef
        ' The first collection takes precedence, and either argument may be Nothing; returns
        ' Nothing when neither holds the ID.
        If rzFieldDefs1 IsNot Nothing AndAlso rzFieldDefs1.Exists(rstrFieldID) Then
            Return rzFieldDefs1(rstrFieldID)
        ElseIf rzFieldDefs2 IsNot Nothing AndAlso rzFieldDefs2.Exists(rstrFieldID) Then
            Return rzFieldDefs2(rstrFieldID)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Finds the first ocurrence of a field definition in this collection
    ''' </summary>
    ''' <param name="rNameOrId">The name or id of the field definition</param>
    ''' <returns>The first field definition that matches the passed name or id. Nothing if there is no match.</returns>
    Public Function FindByNameOrId(ByVal rNameOrId As String) As FieldDef
        ' After trimming, a match on ID takes precedence over any match on name; a Nothing
        ' argument throws.
        rNameOrId = rNameOrId.Trim()

        If Me.Exists(rNameOrId) Then
            Return Me.Item(rNameOrId)
        Else
            Return Me.FindByName(rNameOrId)
        End If
    End Function

    ''' <summary>
    ''' Finds the first ocurrence of a field definition in this collection
    ''' </summary>
    ''' <param name="rName">The name of the field definition</param>
    ''' <returns>The first field with the passed name. Nothing if there is no match.</returns>
    Public Function FindByName(ByVal rName As String) As FieldDef
        rName = rName.Trim()

        For Each item As FieldDef In Me
            ' Names are compared ordinally and without case, and the first match in collection
            ' order wins when names repeat; the stored name is not trimmed before comparing.
            If item.Name.Equals(rName, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function
End Class
