''' <summary>
''' Dashboard is a publishable item holding an ordered DashboardElementList. Each operation handles
''' the common item data through the base class and the element data through the list. Change
''' detection and update auditing cast the original to Dashboard, so both need a Dashboard as input.
''' The SerializedObject constructor reads the elements from nested slot 0 and the XML constructor
''' reads them from the "Elements" node, so both must keep matching what SerializeObject and
''' XMLSerializeObject write.
''' </summary>
Public Class Dashboard
    Inherits PublishableItem

    'Maps to column OCIV2_OBJECTS.Properties
    Private mzElements As DashboardElementList

    ''' <summary>
    ''' Passes publishing options made of empty strings and Nothing, and starts with an empty
    ''' element list.
    ''' </summary>
    Public Sub New()
        'dashboards cannot be released as they are owned by a user
        MyBase.New(New PublishingOptions("", "", "", "", Nothing))

        mzElements = New DashboardElementList()
    End Sub

    ''' <summary>
    ''' The caller's list instance becomes this dashboard's element list, so later changes made
    ''' through either reference are seen by both.
    ''' </summary>
    Public Sub New(ByVal rzPublishingOptions As PublishingOptions, ByVal rzElements As DashboardElementList)
        MyBase.New(rzPublishingOptions)

        mzElements = rzElements
    End Sub

    ''' <summary>
    ''' Every dashboard returns the same fixed key, "DSH".
    ''' </summary>
    Public Overrides ReadOnly Property ItemKey() As String
        Get
            Return "DSH"
        End Get
    End Property

    Public ReadOnly Property Elements() As DashboardElementList
        Get
            Return mzElements
        End Get
    End Property

    Public Overrides Function IsChanged(ByVal rzOriginalDashboard As PublishableItem) As Boolean

        If MyBase.IsChanged(rzOriginalDashboard) Then
            'yes something here on this parent class has changed
            Return True
        End If

        ' CType throws an InvalidCastException when the original is some other kind of publishable
        ' item.
        Dim zOriginalDashboard As Dashboard = CType(rzOriginalDashboard, Dashboard)

        ' Comparing counts first lets the loop below index the original list by position without
        ' running past its end.
        If zOriginalDashboard.Elements.Count <> Me.Elements.Count Then
            Return True
        End If

        'iterate each element to see if it changed
        For index As Integer = 0 To Me.Elements.Count - 1
            ' Elements are compared by position, so a reordering counts as a change: [A,B] against
            ' [B,A] returns True. The update audit matches elements by query and view instead, so
            ' a pure reorder gives no element actions.
            If Me.Elements(index).IsChanged(zOriginalDashboard.Elements(index)) Then
                Return True
            End If
        Next

        Return False

    End Function

    'For object serialization
    Public Sub New(ByVal rzSO As SerializedObject)
        ' The element list is the first and only nested object, because SerializeObject passes
        ' only mzElements after the base part.
        MyBase.New(rzSO.SerializedBaseClass)

        mzElements = New DashboardElementList(rzSO.GetSO(0))
    End Sub

    Public Overrides Function SerializeObject() As SerializedObject
        Return New SerializedObject(Me.GetType.Name, MyBase.SerializeObject(), mzElements)
    End Function

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject.SerializedBaseClass)

        ' The node name "Elements" must match the one written in XMLSerializeObject.
        mzElements = New DashboardElementList(rzXMLSerializedObject.GetSerializedObject("Elements"))

    End Sub

    Public Overrides Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As Xml.XmlNode
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, MyBase.XMLSerializeObject(rzXMLSerializer), _
                                                rzXMLSerializer.CreateNode("Elements", CType(mzElements, ICimeraSerializableXML)))
    End Function


    ''' <summary>
    ''' Base-class create actions come first, followed by one create action for each element.
    ''' </summary>
    Public Overrides Function GetAuditDetailsForCreate(ByVal rzCache As CacheBase) As FieldActionsList

        Dim zFieldActions As New FieldActionsList()

        zFieldActions.Add(MyBase.GetAuditDetailsForCreate(rzCache))
        zFieldActions.Add(mzElements.GetAuditDetailsForCreate(rzCache))
        Return zFieldActions

    End Function

    Public Overrides Function GetAuditDetailsForDelete(ByVal rzCache As CacheBase) As FieldActionsList

        Dim zFieldActions As New FieldActionsList()

        zFieldActions.Add(MyBase.GetAuditDetailsForDelete(rzCache))
        zFieldActions.Add(mzElements.GetAuditDetailsForDelete(rzCache))

        Return zFieldActions
    End Function

    Public Overrides Function GetAuditDetailsForUpdate(ByVal rzCache As CacheBase, ByVal rzPublishableItem As PublishableItem) As FieldActionsList

        ' The original must be a Dashboard. Its element list is handed to the list-level diff
        ' below.
        Dim zOriginalDashboard As Dashboard = CType(rzPublishableItem, Dashboard)

        Dim zFieldActions As New FieldActionsList()

        zFieldActions.Add(MyBase.GetAuditDetailsForUpdate(rzCache, zOriginalDashboard))
        ' This diff matches elements by query id and view, not by position.
        zFieldActions.Add(mzElements.GetAuditDetailsForUpdate(rzCache, zOriginalDashboard.Elements))

        Return zFieldActions

    End Function

End Class
