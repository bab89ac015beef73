''' <summary>
''' One dashboard element: a query shown in a given view, with a height, a width and an expand-width
''' flag. It compares itself field by field, round-trips through a positional SerializedObject and a
''' name-keyed XML node, and describes itself to the audit trail as one summary string.
''' SerializeObject and its matching constructor share the slot order 0 to 5, so any change to one
''' must be made to the other. All audit actions use the field name "Elements", and each change to
''' an element is recorded as a removal and an addition of these summaries.
''' </summary>
Public Class DashboardElement
    Implements ICimeraSerializableXML

    ''' <summary>
    ''' Together with View, this is the identity that DashboardElementList uses to find elements and
    ''' to reject duplicates.
    ''' </summary>
    Public QueryObjId As String
    Public Title As String
    Public View As UserQuery.ViewType

    Public Height As Integer
    Public Width As Integer
    ''' <summary>
    ''' Stays False when an XML node has no ExpandWidth entry.
    ''' </summary>
    Public ExpandWidth As Boolean = False

    Public Sub New(ByVal rstrQueryObjId As String, ByVal rstrTitle As String, ByVal reView As UserQuery.ViewType, ByVal rintHeight As Integer, ByVal rintWidth As Integer, ByVal rblnExpandWidth As Boolean)
        MyBase.New()

        QueryObjId = rstrQueryObjId
        Title = rstrTitle
        View = reView
        Height = rintHeight
        Width = rintWidth
        '15.0.0.13862
        ExpandWidth = rblnExpandWidth
    End Sub

    ''' <summary>
    ''' Checks all six fields in turn and returns True at the first difference. VB string &lt;&gt;
    ''' treats Nothing and "" as equal, so a Title changing between those two is not a change.
    ''' </summary>
    Public Function IsChanged(rzOriginalElement As DashboardElement) As Boolean

        If Me.QueryObjId <> rzOriginalElement.QueryObjId Then
            Return True
        ElseIf Me.Title <> rzOriginalElement.Title Then
            Return True
        ElseIf Me.View <> rzOriginalElement.View Then
            Return True
        ElseIf Me.Height <> rzOriginalElement.Height Then
            Return True
        ElseIf Me.Width <> rzOriginalElement.Width Then
            Return True
        ElseIf Me.ExpandWidth <> rzOriginalElement.ExpandWidth Then
            Return True
        End If

        Return False
    End Function

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New()

        QueryObjId = rzSO.GetString(0)
        Title = rzSO.GetString(1)
        ' View arrives as the numeric text written by SerializeObject. For example, "2" becomes
        ' the enum member whose value is 2.
        View = CType(rzSO.GetString(2), UserQuery.ViewType)
        Height = rzSO.GetInt(3)
        Width = rzSO.GetInt(4)
        '15.0.0.13862
        ExpandWidth = rzSO.GetBool(5)
    End Sub

    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        ' Slot order must match the SerializedObject constructor. View is stored as its integer
        ' text, and ExpandWidth as "True" or "False", which GetBool reads back.
        Return New SerializedObject(Me.GetType.Name, Nothing, QueryObjId, Title, CStr(CInt(View)), Height, Width, CStr(ExpandWidth))
    End Function

    Public Sub New(rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New()

        ' XML entries are found by node name. This node is named "QueryObjectId", not the field
        ' name QueryObjId.
        QueryObjId = rzXMLSerializedObject.GetValue("QueryObjectId")
        Title = rzXMLSerializedObject.GetValue("Title")
        View = CType(CInt(rzXMLSerializedObject.GetValue("View")), UserQuery.ViewType)
        Height = CInt(rzXMLSerializedObject.GetValue("Height"))
        Width = CInt(rzXMLSerializedObject.GetValue("Width"))

        'Expand Width was introduced in Dashboards but can be applied to any query in the navbar or a query on a form

        If rzXMLSerializedObject.Exists("ExpandWidth") Then
            ' CBool accepts the "True"/"False" text that XMLSerializeObject writes.
            ExpandWidth = CBool(rzXMLSerializedObject.GetValue("ExpandWidth"))
        End If

    End Sub

    Public Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, _
                                                rzXMLSerializer.CreateNode("QueryObjectId", QueryObjId), _
                                                rzXMLSerializer.CreateNode("Title", Title), _
                                                rzXMLSerializer.CreateNode("View", CStr(CInt(View))), _
                                                rzXMLSerializer.CreateNode("Height", CStr(Height)), _
                                                rzXMLSerializer.CreateNode("Width", CStr(Width)), _
                                                rzXMLSerializer.CreateNode("ExpandWidth", CStr(ExpandWidth)))
    End Function

    ''' <summary>
    ''' A create action has an empty old value and the summary as its new value. An example summary
    ''' is Query=Q1,Title='Open',View=&lt;view description&gt;,Height=5,Width=5,ExpandWidth=False.
    ''' </summary>
    Public Function GetAuditDetailsForCreate(ByVal rzCache As CacheBase) As FieldActionsList

        Dim zFieldActions As New FieldActionsList()

        'Create action is a add to the list CreateAction | Fieldname: <QueryObjectID> | Value: Title='Open Work Orders',Height=5,Width=5
        zFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, "Elements", "", "Query=" & QueryObjId & ",Title='" & Title & "',View=" & View.GetDescription() & ",Height=" & Height & ",Width=" & Width & ",ExpandWidth=" & ExpandWidth))

        Return zFieldActions

    End Function

    ''' <summary>
    ''' The mirror of the create action: the summary is the old value and the new value is empty.
    ''' </summary>
    Public Function GetAuditDetailsForDelete(ByVal rzCache As CacheBase) As FieldActionsList
        Dim zFieldActions As New FieldActionsList()

        'Remove action is a remove to the list CreateAction | Fieldname: <QueryObjectID> | OldValue: Title='Open Work Orders',Height=5,Width=5
        zFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, "Elements", "Query=" & QueryObjId & ",Title='" & Title & "',View=" & View.GetDescription() & ",Height=" & Height & ",Width=" & Width & ",ExpandWidth=" & ExpandWidth, ""))

        Return zFieldActions
    End Function

    ''' <summary>
    ''' An update is not recorded field by field. It becomes two actions: a removal of the
    ''' original's summary, then an addition of the current summary.
    ''' </summary>
    Public Function GetAuditDetailsForUpdate(ByVal rzCache As CacheBase, ByVal rzOriginalElement As DashboardElement) As FieldActionsList
        Dim zFieldActions As New FieldActionsList()

        'update being removed then added to the collection
        zFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, "Elements", "Query=" & rzOriginalElement.QueryObjId & ",Title='" & rzOriginalElement.Title & "',View=" & rzOriginalElement.View.GetDescription() & ",Height=" & rzOriginalElement.Height & ",Width=" & rzOriginalElement.Width & ",ExpandWidth=" & rzOriginalElement.ExpandWidth, ""))
        ' The second action uses this element's current values. Together with the removal above,
        ' it reads as a replacement in the Elements field.
        zFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eDelta, "Elements", "", "Query=" & QueryObjId & ",Title='" & Title & "',View=" & View.GetDescription() & ",Height=" & Height & ",Width=" & Width & ",ExpandWidth=" & ExpandWidth))

        Return zFieldActions
    End Function
End Class
