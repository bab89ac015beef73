Imports ZalvaRen.Cimera.Common.SerializationUtilities

Public Class FormSectionCollection
    Inherits XMLSerializableKeyedCollectionBase

#Region "New"
    Public Sub New()
        ' do nothing
    End Sub

    ''' <summary>
    ''' Create a FormSectionCollection and adds the FormSections of each of the rCollections
    ''' </summary>
    ''' <param name="rCollections"></param>
    Public Sub New(rCollections As List(Of FormSectionCollection))
        ' Sections are added in list order, collection by collection. A Nothing list throws
        ' when enumerated.
        For Each o In rCollections
            Me.Add(o)
        Next
    End Sub

    Public Function Clone() As FormSectionCollection
        ' Cloning round-trips through serialization. The copy's members are rebuilt through
        ' NewMember, not shared with this collection.
        Return New FormSectionCollection(Me.SerializeObject)
    End Function

    Public Sub New(rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    Public Sub New(rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject)
    End Sub

#End Region

#Region "Overridden Methods"
    ''' <summary>
    ''' The base class calls this for each serialized member while loading, so every member is a
    ''' FormSection and the typed Item casts below hold.
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        Me.Add(New FormSection(rzSO))
    End Sub

    Protected Overrides Sub NewMember(ByVal rzXMLSerializedObject As XMLSerializedObject)
        Me.Add(New FormSection(rzXMLSerializedObject))
    End Sub

#End Region

#Region "Add"
    Public Overloads Sub Add(rzFormSection As FormSection)
        ' Members are keyed by section ID, which is also what Item(String) and Exists look up.
        Me.AddItem(rzFormSection, rzFormSection.ID)
    End Sub

    Public Overloads Sub Add(rCollection As FormSectionCollection)
        For Each o As FormSection In rCollection
            Me.Add(o)
        Next
    End Sub

    Public Sub AddReplace(rzFormSection As FormSection)
        Me.AddReplaceItem(rzFormSection, rzFormSection.ID)
    End Sub

    Public Sub AddAfter(rzFormSection As FormSection, rintIndex As Integer)
        Me.AddItemAfter(rzFormSection, rzFormSection.ID, rintIndex)
    End Sub

#End Region

#Region "Item"
    ''' <summary>
    ''' Shadows gives typed access by position or ID. The casts rely on every member having been
    ''' added as a FormSection.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal rintIndex As Integer) As FormSection
        Get
            Return DirectCast(MyBase.Item(rintIndex), FormSection)
        End Get
    End Property

    Default Public Shadows ReadOnly Property Item(ByVal rstrObjID As String) As FormSection
        Get
            Return DirectCast(MyBase.Item(rstrObjID), FormSection)
        End Get
    End Property
#End Region

#Region "Exclude"

    ''' <summary>
    ''' Exclude sections that have HideFromLists = Yes (and all sections with FormDisplayItem.HideFromLists set to InheritFromField)
    ''' (since FieldDef.HideFromLists not yet supported - once it is, be sure to use it!).
    ''' </summary>
    ''' <returns></returns>
    Public Function ExcludeHideFromList() As FormSectionCollection
        ' decided to copy since never have understood if this was same set of objects, or a copy... the shared object of 
        ' these can get out of whack in some cases.
        Dim rzNewCollection As New FormSectionCollection
        ' Only sections with HideFromLists exactly No are kept. Yes and InheritFromField are
        ' both dropped. The result is a new collection, and this one is left unchanged.
        For Each o As FormSection In Me
            If o.HideFromLists = FormDisplayItem.InheritableBoolean.No Then
                rzNewCollection.Add(o)
            End If
        Next
        Return rzNewCollection
    End Function

    Public Function ExcludeHideFromDisplayItem(rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldValues As FieldDataCollection) As FormSectionCollection
        ' decided to copy since never have understood if this was same set of objects, or a copy... the shared object of 
        ' these can get out of whack in some cases.
        Dim rzNewCollection As New FormSectionCollection
        For Each o As FormSection In Me
            ' Whether a section is hidden is decided per call from the given evaluator, field
            ' defs and values, so the result can differ between calls on the same collection.
            If Not o.IsHideFromForm(rzEvaluator, rzFieldDefs, rzFieldValues) Then
                rzNewCollection.Add(o)
            End If
        Next
        Return rzNewCollection
    End Function

#End Region

#Region "Find"
    Public Function Find(ByVal rPosition As PreferredPositionEnum) As FormSectionCollection
        ' An empty collection is returned, never Nothing, when no section matches.
        Dim rzFormSectionCollection As New FormSectionCollection

        ' find all FormSection by PreferredPositionEnum
        For Each rzFormSection As FormSection In Me
            If rzFormSection.GetPreferredPosition = rPosition Then
                rzFormSectionCollection.Add(rzFormSection)
            End If
        Next

        Return rzFormSectionCollection
    End Function

    Public Function Find(ByVal rPosition As PreferredPositionEnum, ByVal rPositionNegotiation As PositionNegotiationEnum) As FormSectionCollection
        Dim rzFormSectionCollection As New FormSectionCollection

        ' find all FormSection by PreferredPositionEnum and PositionNegotiationEnum
        For Each rzFormSection As FormSection In Me
            ' A section must match both the position and the negotiation to be included.
            If rzFormSection.GetPreferredPosition = rPosition AndAlso rzFormSection.GetPositionNegotiation = rPositionNegotiation Then
                rzFormSectionCollection.Add(rzFormSection)
            End If
        Next

        Return rzFormSectionCollection
    End Function

    ''' <summary>
    ''' The first collection wins when both hold the ID. Either collection may be Nothing.
    ''' Nothing is returned only when neither holds the ID.
    ''' </summary>
    Public Shared Function GetFormSection(ByVal rzFormSection1 As FormSectionCollection, ByVal rzFormSection2 As FormSectionCollection, ByVal rstrSectionID As String) As FormSection
        If rzFormSection1 IsNot Nothing AndAlso rzFormSection1.Exists(rstrSectionID) Then
            Return rzFormSection1(rstrSectionID)
        ElseIf rzFormSection2 IsNot Nothing AndAlso rzFormSection2.Exists(rstrSectionID) Then
            Return rzFormSection2(rstrSectionID)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetFormSectionHostingField(ByVal rzDisplayItems As FormDisplayItemCollection, ByVal rstrFieldID As String) As FormSection
        Return GetFormSectionHostingField(Me, rzDisplayItems, rstrFieldID)
    End Function

    ''' <summary>
    ''' Find Section hosting the FormItem
    ''' </summary>
    ''' <param name="rzFormSections"></param>
    ''' <param name="rzDisplayItems"></param>
    ''' <param name="rstrFieldID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFormSectionHostingField(ByVal rzFormSections As FormSectionCollection, ByVal rzDisplayItems As FormDisplayItemCollection, ByVal rstrFieldID As String) As FormSection
        ' A field with no display item gets a new skeleton section built from its ID, not
        ' Nothing, so callers always receive a section.
        If Not rzDisplayItems.Exists(rstrFieldID) Then Return FormSection.NewSkeleton(rstrFieldID)

        Dim rstrSectionID As String = rzDisplayItems.Item(rstrFieldID).SectionID
        Return rzFormSections.Item(rstrSectionID)
    End Function

#End Region

#Region "Cache Validation"

    ''' <summary>
    ''' validates Cacheable properties mostly
    ''' that SectionId is unique amongst all Types at each ancestor/decendent - inherited required field
    ''' </summary>
    ''' <param name="rzCache"></param>
    ''' <param name="rzRawFormSections">
    ''' The formSections whose properties have not yet been Built - this is so that they can be 
    ''' enumerated and their associated raw FieldDefs (also part of the FormItem) can be Cache Validated
    ''' </param>
    ''' <param name="rzBuiltFieldDefs">The fully resolved infhereted fieldDefs (after applying any types overrides)</param>
    ''' <param name="reCIVersionLink"></param>
    ''' <param name="rzLinkBeingValidated">Link being validated</param>
    ''' <param name="rzCacheMsgs">Cache messages (errors, warnings, informationals) to add to</param>
    ''' <remarks></remarks>
    Public Overloads Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzRawFormSections As FormSectionCollection, ByVal rzBuiltFieldDefs As FieldDefCollection, ByVal reCIVersionLink As ge_BasicObjectType, ByVal rzItemTypeBeingValidated As ItemType, ByVal rzLinkBeingValidated As Link, ByVal rzCacheMsgs As CacheValidationMessages)
        ' Uniqueness checks are skipped for types whose ObjectID starts with "TYP:$" and links
        ' whose ObjectID starts with "LNK:$". The field checks after the loop still run for
        ' every section.
        If ((reCIVersionLink = ge_BasicObjectType.CI OrElse reCIVersionLink = ge_BasicObjectType.CIV) AndAlso Not rzItemTypeBeingValidated.ObjectID.StartsWith("TYP:$")) OrElse _
                (reCIVersionLink = ge_BasicObjectType.LINK AndAlso Not rzLinkBeingValidated.ObjectID.StartsWith("LNK:$")) Then

            Dim rzTypesToValidateAgainst As New KeyList

            If rzItemTypeBeingValidated IsNot Nothing Then
                Dim rzAncestors As KeyList = rzCache.CITypes.GetAncestors(rzItemTypeBeingValidated.GetParentTypeObjectIds)
                ' This is a copy, so removing the top types below leaves rzAncestors whole for
                ' the full list built afterwards.
                Dim rzImmediateParents As New KeyList(rzAncestors)

                ' tye-in change made to just do value of CacheType object First - code coped from Type.PopulateArray
                rzImmediateParents.RemoveIfPresent("TYP:$ROOT")       ' Remove Top items
                rzImmediateParents.RemoveIfPresent("TYP:$NONVER") ' $NONVER doesn't have any properties - so just display what its children have (as though they had inherited from it)
                rzImmediateParents.RemoveIfPresent("TYP:$VER") ' $VER doesn't have any properties - so just display what its children have (as though they had inherited from it)
                rzImmediateParents.AddIfNotPresent(rzItemTypeBeingValidated.ObjectID)   ' Include self and others on same level

                ' because Item Types are branched - it's got to check against all the parents at each level as well as all decendents from the parents 
                ' choosen for validation (since their name will apply here as well - Type, parent at the 3rd, 2nd, or at same as Type being validated, or
                ' child of the Type being validated, or children from other Types at the same level as the Type being validated
                Dim rzDescendents As KeyList = rzCache.CITypes.GetDescendents(rzImmediateParents)
                ' The full set is ancestors (top types included), the type itself, then
                ' descendants. AddIfNotPresent keeps a type that appears in more than one
                ' group from being listed twice.
                rzTypesToValidateAgainst.Add(rzAncestors)
                rzTypesToValidateAgainst.AddIfNotPresent(rzItemTypeBeingValidated.ObjectID)
                rzTypesToValidateAgainst.AddIfNotPresent(rzDescendents)

            Else
                ' A link is checked only against its own ObjectID.
                rzTypesToValidateAgainst = New KeyList(rzLinkBeingValidated.ObjectID)
            End If

            ' Uniqueness is checked on the raw sections passed in, not on this collection.
            For Each rzFormSection As FormSection In rzRawFormSections

                Select Case reCIVersionLink
                    Case ge_BasicObjectType.CI

                        Dim rzItemType As ItemType = rzCache.CITypes.GetItemTypeUsingSectionId(rzFormSection.ID, rzTypesToValidateAgainst)

                        If rzItemType IsNot Nothing Then
                            rzCacheMsgs.AddError("SectionID '" & rzFormSection.ID & "' is already being used by an Item or Stem's Form Section on Type '" & rzItemType.Name & "'. SectionID must be unique across all Items")
                        End If

                    Case ge_BasicObjectType.CIV

                        Dim rzItemTypeVersion As ItemType = rzCache.CITypes.GetItemTypeVersionUsingSectionId(rzFormSection.ID, rzTypesToValidateAgainst)

                        If rzItemTypeVersion IsNot Nothing Then
                            rzCacheMsgs.AddError("SectionID '" & rzFormSection.ID & "' is already being used by a Version's Form Section on Type '" & rzItemTypeVersion.Name & "'. SectionID must be unique across all Versions")
                        End If
                    Case ge_BasicObjectType.LINK

                        Dim rzLink As Link = rzCache.Links.GetLinkUsingSectionId(rzFormSection.ID, rzTypesToValidateAgainst)

                        If rzLink IsNot Nothing Then
                            rzCacheMsgs.AddError("SectionID '" & rzFormSection.ID & "' is already being used by a Link's Form Section on Link '" & rzLink.Name & "'. SectionID must be unique across all Links")
                        End If
                End Select

            Next
        End If

        ' that all fieldIds referenced exist in passed rzBuiltFieldDef's
        For Each rzFormSection As FormSection In Me
            rzFormSection.CacheValidation(rzCache, Me, rzBuiltFieldDefs, rzCacheMsgs)
        Next

    End Sub

#End Region

    Public Function FindByName(ByVal rstrSectionName As String) As FormSection
        For Each rzSection As FormSection In Me
            ' Matching ignores case, and only the argument is trimmed, so a stored name with
            ' spaces at either end never matches. The first match in collection order is
            ' returned.
            If rzSection.Name.ToUpper = rstrSectionName.Trim.ToUpper Then
                Return rzSection
            End If
        Next

        Return Nothing
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Nothing and other types return False, because TypeOf Nothing is False.
        If Not TypeOf obj Is FormSectionCollection Then
            Return False
        Else
            Return Me.Equals(DirectCast(obj, FormSectionCollection))
        End If
    End Function

    Public Overloads Function Equals(other As FormSectionCollection) As Boolean

        Return Me.Equals(DirectCast(other, SerializableKeyedCollectionBase), True)
    End Function

End Class
