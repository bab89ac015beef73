#Region " Imports "

Imports ZalvaRen.Cimera.Common.GeneralCimeraFunctions
Imports System.Runtime.Serialization

#End Region

#Region " Resources "

<Serializable()>
Partial Public MustInherit Class LiveObject
  Inherits CimeraObject

#Region " Private Variables "
#End Region

#Region " Delegates "
#End Region

#Region " Events "
#End Region
#End Region

#Region " Code "

#Region " Constructors/Destructors "

  Protected Sub New()
    MyBase.New()
  End Sub


  Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    ' Always throws, so derived classes must provide their own serialization constructor.
    ' CILink's rebuilds from the "BASE" entry instead of calling this one.
    Throw New NotImplementedException("LiveObject::New(ByVal info As SerializationInfo, ByVal context As StreamingContext) called but should never be called")
  End Sub


#End Region

#Region " Public Interface "

#Region " Public Properties "
  ''' <summary>
  ''' How GetValue renders a value: raw, for display, or for export.
  ''' </summary>
  Public Enum Format
    DoNotFormatValue
    FormatValueForDisplay
    FormatValueForExport
  End Enum

  ''' <remarks>Inheritor should use New() to initialize it and always return the same object: not another one or NOTHING</remarks>
  Public Overridable ReadOnly Property Fields As FieldDataCollection
    Get
      ' The base returns a new empty collection on every call, so changes made to it are lost.
      ' Derived classes keep their own collection, as CILink does.
      Return New FieldDataCollection
    End Get
  End Property

  ''' <remarks>Inheritor should use New() to initialize it and always return the same object: not another one or NOTHING</remarks>
  Public Overridable ReadOnly Property LinkSets As LinkSetCollection
    Get
      ' Same as Fields: a fresh empty collection each time unless overridden.
      Return New LinkSetCollection
    End Get
  End Property

#End Region

#Region " Public Functions "

  Public Overloads Function GetValue(ByVal reValueFormatting As LiveObject.Format, ByVal rzCache As CacheBase, ByVal rzObjectBucket As ObjectSpecs, ByVal rstrFieldID As String) As String
    ' No format override, a length of 0 and no CRLF truncation are the defaults used by the
    ' short overloads.
    Return GetValueAndLinkTargets(reValueFormatting, rzCache, rzObjectBucket, rstrFieldID, "", 0, False).Value
  End Function

  Public Overloads Function GetValue(ByVal reValueFormatting As LiveObject.Format, ByVal rzCache As CacheBase, ByVal rzObjectBucket As ObjectSpecs, ByVal rstrFieldID As String, ByVal rstrFormatOverride As String, ByVal rintTruncateValueAtLength As Integer, ByVal rblnTruncateValueAtCRLF As Boolean) As String
    ' Only the value is returned; the link targets in the result are dropped.
    Return GetValue(rzCache, rzObjectBucket, rstrFieldID, reValueFormatting, rstrFormatOverride, rintTruncateValueAtLength, rblnTruncateValueAtCRLF).Value
  End Function

  Public Overloads Function GetValueAndLinkTargets(ByVal reValueFormatting As LiveObject.Format, ByVal rzCache As CacheBase, ByVal rzObjectBucket As ObjectSpecs, ByVal rstrFieldID As String) As GeneralCimeraFunctions.ValueAndLinkTargets
    Return GetValueAndLinkTargets(reValueFormatting, rzCache, rzObjectBucket, rstrFieldID, "", 0, False)
  End Function

  Public Overloads Function GetValueAndLinkTargets(ByVal reValueFormatting As LiveObject.Format, ByVal rzCache As CacheBase, ByVal rzObjectBucket As ObjectSpecs, ByVal rstrFieldID As String, ByVal rstrFormatOverride As String, ByVal rintTruncateValueAtLength As Integer, ByVal rblnTruncateValueAtCRLF As Boolean) As GeneralCimeraFunctions.ValueAndLinkTargets
    Return GetValue(rzCache, rzObjectBucket, rstrFieldID, reValueFormatting, rstrFormatOverride, rintTruncateValueAtLength, rblnTruncateValueAtCRLF)
  End Function

  ''' <summary>
  ''' For a valid link key, the items linked through that link set; otherwise the field's value.
  ''' An item's field is formatted by its display item on the item type's form (the version form
  ''' for a version); DoNotFormatValue, or a field with no display item, gives the stored value.
  ''' </summary>
  Private Overloads Function GetValue(ByVal rzCache As CacheBase, ByVal rzObjectBucket As ObjectSpecs, ByVal rstrFieldID As String, ByVal reValueFormatting As LiveObject.Format, ByVal rstrFormatOverride As String, ByVal rintTruncateValueAtLength As Integer, ByVal rblnTruncateValueAtCRLF As Boolean) As ValueAndLinkTargets
    ' An item read without its links (below links detail) has no link sets.
    If LinkSets IsNot Nothing AndAlso LinkSets.Exists(rstrFieldID) Then Return LinkSets(rstrFieldID).GetLinkedItemsList(rzCache, rzObjectBucket, rintTruncateValueAtLength)

    Dim lstrValue As String = ""
    If Fields.Exists(rstrFieldID) Then lstrValue = Fields(rstrFieldID).Value

    If reValueFormatting <> Format.DoNotFormatValue AndAlso TypeOf Me Is CIObject Then
      Dim lzCI As CIObject = CType(Me, CIObject)
      Dim lzItemType As ItemType = rzCache.CITypes(lzCI.CIType)
      Dim lzFieldDefs As FieldDefCollection = If(lzCI.ObjType = CIObject.CIObjectType.CIVersion, lzItemType.CIVFields, lzItemType.CIFields)
      Dim lzDisplayItems As FormDisplayItemCollection = If(lzCI.ObjType = CIObject.CIObjectType.CIVersion, lzItemType.CIVDisplayItems, lzItemType.CIDisplayItems)
      If lzFieldDefs.Exists(rstrFieldID) AndAlso lzDisplayItems.Exists(rstrFieldID) Then
        lstrValue = lzDisplayItems(rstrFieldID).GetFormattedString(lzFieldDefs(rstrFieldID).Type, lstrValue, rstrFormatOverride, rzCache, rintTruncateValueAtLength, rblnTruncateValueAtCRLF)
      End If
    End If

    Return New ValueAndLinkTargets With {.Value = lstrValue}
  End Function


#End Region

#End Region

End Class

#End Region
