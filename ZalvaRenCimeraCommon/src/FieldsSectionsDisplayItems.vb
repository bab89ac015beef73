''' <summary>
''' Holds field definitions, form sections and display items together so they travel as one value;
''' the empty constructor makes new collections, the other stores the given references unchanged.
''' </summary>
Public Class FieldsSectionsDisplayItems
  Public FieldDefs As FieldDefCollection
  Public Sections As FormSectionCollection
  Public DisplayItems As FormDisplayItemCollection

  Public Sub New()
    Me.FieldDefs = New FieldDefCollection()
    Me.Sections = New FormSectionCollection()
    Me.DisplayItems = New FormDisplayItemCollection()
  End Sub
  Public Sub New(ByVal rzFieldDefs As FieldDefCollection, ByVal rzSections As FormSectionCollection, ByVal rzDisplayItems As FormDisplayItemCollection)
    Me.FieldDefs = rzFieldDefs
    Me.Sections = rzSections
    Me.DisplayItems = rzDisplayItems
  End Sub
End Class
