' A typed list of DashboardElement that refuses two entries with the same query id and view. It
' rebuilds members from both serialized forms and produces audit actions for the list. The create
' and delete audits simply gather each element's own actions. The update audit matches original
' and current elements by query id plus view, and records removals, changes and additions. Because
' query and view form the identity, changing either one on an element is reported as a delete plus
' a create, not an update.
Imports System.Runtime.Serialization

<Serializable()> Public Class DashboardElementList
    Inherits XMLSerializableTypedArrayList

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject)
    End Sub

    ''' <summary>
    ''' The element is added through the checked Add below, so stored data holding a duplicate query
    ''' and view raises DashboardDuplicateElementException.
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        Add(New DashboardElement(rzSO))
    End Sub

    Protected Overrides Sub NewMember(ByVal rzXMLSerializedObject As XMLSerializedObject)
        Add(New DashboardElement(rzXMLSerializedObject))
    End Sub

    ''' <summary>
    ''' The duplicate check runs before anything is inserted, so a rejected element leaves the list
    ''' unchanged.
    ''' </summary>
    Public Overloads Sub Insert(index As Integer, rzElement As DashboardElement)
        'check for duplicate elements -can't display the same query and view twice
        If FindElement(rzElement.QueryObjId, rzElement.View) IsNot Nothing Then
            Throw New DashboardDuplicateElementException(rzElement.QueryObjId, rzElement.View)
        End If

        MyBase.Insert(index, rzElement)
    End Sub

    Public Overloads Sub Add(rzElement As DashboardElement)
        'check for duplicate elements -can't display the same query and view twice
        If FindElement(rzElement.QueryObjId, rzElement.View) IsNot Nothing Then
            Throw New DashboardDuplicateElementException(rzElement.QueryObjId, rzElement.View)
        End If

        MyBase.Add(rzElement)
    End Sub

    ''' <summary>
    ''' Casts each stored item to DashboardElement. Any other type stored in the base list would
    ''' make the cast throw.
    ''' </summary>
    Default Public Shadows ReadOnly Property Item(ByVal rintIndex As Integer) As DashboardElement
        Get
            Return CType(MyBase.Item(rintIndex), DashboardElement)
        End Get
    End Property

    ''' <summary>
    ''' A linear scan that returns the first element matching both query id and view, or Nothing
    ''' when none matches.
    ''' </summary>
    Public Function FindElement(ByVal rstrQueryObjId As String, ByVal reView As UserQuery.ViewType) As DashboardElement
        For Each zElement As DashboardElement In Me
            If zElement.QueryObjId = rstrQueryObjId AndAlso zElement.View = reView Then
                Return zElement
            End If
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' The result holds each element's create action in list order. An empty list gives an empty
    ''' result.
    ''' </summary>
    Public Function GetAuditDetailsForCreate(rzCache As CacheBase) As FieldActionsList

        Dim zFieldActions As New FieldActionsList()

        For Each zElement As DashboardElement In Me
            zFieldActions.Add(zElement.GetAuditDetailsForCreate(rzCache))
        Next

        Return zFieldActions

    End Function

    Public Function GetAuditDetailsForDelete(ByVal rzCache As CacheBase) As FieldActionsList

        Dim zFieldActions As New FieldActionsList()
        For Each zElement As DashboardElement In Me
            zFieldActions.Add(zElement.GetAuditDetailsForDelete(rzCache))
        Next

        Return zFieldActions

    End Function

    ''' <summary>
    ''' The first pass walks the original elements and looks each one up in the current list.
    ''' </summary>
    Public Function GetAuditDetailsForUpdate(ByVal rzCache As CacheBase, ByVal rzOriginalElements As DashboardElementList) As FieldActionsList

        Dim zFieldActions As New FieldActionsList()
        For Each zElement As DashboardElement In rzOriginalElements
            Dim zChangedElement As DashboardElement = FindElement(zElement.QueryObjId, zElement.View)

            If zChangedElement Is Nothing Then
                'the object has been removed.  Record as a remove
                zFieldActions.Add(zElement.GetAuditDetailsForDelete(rzCache))

            ElseIf zChangedElement.IsChanged(zElement) Then
                ' The element exists in both lists but has a different title, size or flag, so it
                ' adds a removal and an addition.
                zFieldActions.Add(zChangedElement.GetAuditDetailsForUpdate(rzCache, zElement))

            End If
        Next

        'next find all new elements
        For Each zElement As DashboardElement In Me
            ' The second pass records current elements that are missing from the original. For
            ' example, original {(Q1,Grid),(Q2,Chart)} and current {(Q1,Grid) with a new title,
            ' (Q3,Grid)} give an update for Q1, a delete for Q2 and a create for Q3.
            If rzOriginalElements.FindElement(zElement.QueryObjId, zElement.View) Is Nothing Then
                zFieldActions.Add(zElement.GetAuditDetailsForCreate(rzCache))
            End If
        Next

        Return zFieldActions
    End Function

End Class
