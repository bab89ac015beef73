''' <summary>
''' A resolved data-load column. The Id is either a field id, for a field column, or a link
''' reference, for a link column.
''' </summary>
Public MustInherit Class DataloadCol
    Public Id As String

    Protected Sub New(rId As String)
        Me.Id = rId
    End Sub

    ''' <summary>
    ''' Builds and returns a column or link for the Data load.
    ''' Supports finding fields by Either name or id.  Finds links by key or display name.
    ''' </summary>
    ''' <param name="rColRef"></param>
    ''' <param name="rFields"></param>
    ''' <param name="rValidLinkKeys"></param>
    ''' <param name="rDisplayItems"></param>
    ''' <returns></returns>
    Public Shared Function GetDataCol(rColRef As String, rFields As FieldDefCollection, rValidLinkKeys As KeyList, Optional rDisplayItems As FormDisplayItemCollection = Nothing) As DataloadCol

        Dim strColRef As String = rColRef

        'check for direct directives
        Dim blnIgnoreMissingTarget As Boolean = False
        ' Directives are stripped in a fixed order, "~" and then "+". So "~+Owner" sets both
        ' flags, but "+~Owner" leaves "~" in the reference.
        If strColRef.StartsWith("~") Then
            'Tilde ignores missing target links rather than fail. Only used for indirect links
            blnIgnoreMissingTarget = True
            strColRef = strColRef.Substring(1)
        End If

        Dim blnDontSynch As Boolean = False
        If strColRef.StartsWith("+") Then
            '+ directive means don't synch the link. Only used for indirect links
            blnDontSynch = True
            strColRef = strColRef.Substring(1)
        End If

        'resolve name to id
        Dim strResolvedColRef As String = ResolveColumnRef(strColRef, rFields, rValidLinkKeys, rDisplayItems)

        'Determine if field or link
        If strResolvedColRef.StartsWith("FLD:", StringComparison.OrdinalIgnoreCase) Then
            '~ and + directives are not valid on fields
            If blnIgnoreMissingTarget OrElse blnDontSynch Then
                Throw New DataloadInvalidDataException("Directives ~ and + may not be used with fields")
            End If

            GetDataCol = New DataloadColField(strResolvedColRef)
        Else
            GetDataCol = New DataloadColLink(strResolvedColRef, blnIgnoreMissingTarget, blnDontSynch)
        End If

    End Function

    ''' <summary>
    ''' Given the input reference, work out the output reference. Possible cases:
    ''' VLK (exact key)
    ''' FLD id
    ''' OBJ type
    ''' VLK or WI or Property display name
    ''' Field display name
    ''' 
    ''' Allow references either by ID or by Name.
    ''' References by Name are case-insensitive
    ''' </summary>
    ''' <param name="rColRef"></param>
    ''' <param name="rValidLinkKeys"></param>
    ''' <param name="rDisplayItems"></param>
    ''' <returns></returns>
    Private Shared Function ResolveColumnRef(rColRef As String, rFields As FieldDefCollection, rValidLinkKeys As KeyList, rDisplayItems As FormDisplayItemCollection) As String
        ' An exact VLK is only accepted if it is present in rValidLinkKeys. The result is returned
        ' in upper case.
        If rColRef.StartsWith("VLK:", StringComparison.OrdinalIgnoreCase) AndAlso rValidLinkKeys.Contains(rColRef) Then
            'If we are passed a VLK then it is an exact role and site pairing.  Check for this first since roles are prefixed in indirect links.
            ResolveColumnRef = rColRef.ToUpper()
        Else
            'colRef is either
            ' - an exact field
            ' - an indirect link from a role/site to an object (roles/sites prefixed by the object type)
            ' - a WI or property link name
            ' - a field name
            '
            ' If it is an exact match for a field name (and not a role/site name - eg "Cable" = field name + property name) then assume that it is meant to be a field
            Dim zField As FieldDef = rFields.FindByNameOrId(rColRef)
            If zField IsNot Nothing Then
                ResolveColumnRef = zField.ID
            ElseIf rDisplayItems Is Nothing Then
                Throw New DataloadInvalidDataException(String.Format("No match found for reference '{0}'", rColRef))
            Else
                'not found, look for valid links or field names by searching VLK descriptions
                Dim matchingDisplayItems As KeyList = New KeyList
                For Each zDisplayItem As FormDisplayItem In rDisplayItems
                    ' Labels are compared ignoring case, and custom action items are skipped. More
                    ' than one match is an error; the first match is not picked.
                    If (Not zDisplayItem.DisplaysACustomAction() AndAlso rColRef.Equals(zDisplayItem.LabelText, StringComparison.OrdinalIgnoreCase)) Then
                        matchingDisplayItems.Add(zDisplayItem.ObjectID)
                    End If
                Next

                Select Case matchingDisplayItems.Count
                    Case 0
                        Throw New DataloadInvalidDataException(String.Format("No match found for reference '{0}'", rColRef))

                    Case 1
                        ResolveColumnRef = matchingDisplayItems(0)

                    Case Else
                        Throw New DataloadInvalidDataException(String.Format("Multiple matches for reference '{0}' found. Be more specific", rColRef))

                End Select
            End If
        End If

    End Function

End Class

Public Class DataloadColField
    Inherits DataloadCol

    Public Property DefaultValue As DataloadRowValueField

    Public Sub New(rId As String, Optional rDefaultValue As DataloadRowValueField = Nothing)
        MyBase.New(rId)

        Me.DefaultValue = rDefaultValue
    End Sub

    ''' <summary>
    ''' Returns "" when no default value is set.
    ''' </summary>
    Public Function GetDefaultValue() As String
        If Me.DefaultValue Is Nothing Then
            Return ""
        End If

        Return Me.DefaultValue.Value
    End Function

    Public Overrides Function ToString() As String
        If Me.DefaultValue Is Nothing Then
            Return String.Format("id: {0}", Me.Id)
        Else
            Return String.Format("Id: {0}, Default: {1}", Me.Id, Me.DefaultValue.Value)
        End If
    End Function
End Class

Public Class DataloadColLink
    Inherits DataloadCol

    Public Property IgnoreMissingTarget As Boolean = False
    Public Property DontSync As Boolean = False

    Public Sub New(rId As String, Optional rIgnoreMissingTarget As Boolean = False, Optional rDontSync As Boolean = False)
        MyBase.New(rId)

        Me.IgnoreMissingTarget = rIgnoreMissingTarget
        Me.DontSync = rDontSync
    End Sub

    Public Overrides Function ToString() As String
        ' The text shows the inverse of DontSync, so "Sync links: True" means DontSync is False.
        Return String.Format("Id: {0}, Ignore Missing Target: {1}, Sync links: {2} ",
                             Me.Id, Me.IgnoreMissingTarget.ToString(), (Not Me.DontSync).ToString())
    End Function
End Class
