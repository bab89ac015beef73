''' <summary>
''' A saved query a user can publish: its CQL text, the symbolics (user-filled parameters) the
''' text refers to as [NAME], and the view it opens in.
''' </summary>
Public Class UserQuery
    Inherits PublishableItem

    ''' <summary>
    ''' Stored as its integer value.
    ''' </summary>
    Public Enum ViewType
        ''' <summary>
        ''' The enum's integer values are what serialization writes and reads, so renumbering Grid
        ''' or Chart would make stored queries open in the other view.
        ''' </summary>
        Grid = 0
        Chart = 1
    End Enum

    Private mstrCQL As String
    Private mzSymbolics As QuerySymbolicCollection
    Private meView As ViewType

    ''' <summary>
    ''' The symbolics collection is kept as passed in, so later changes to it show through
    ''' Symbolics.
    ''' </summary>
    Public Sub New(ByVal rzPublishingOptions As PublishingOptions, ByVal rstrCQL As String, ByVal rzSymbolics As QuerySymbolicCollection, ByVal reView As ViewType)
        MyBase.New(rzPublishingOptions)
        mstrCQL = rstrCQL
        mzSymbolics = rzSymbolics
        meView = reView
    End Sub

    Public Overrides ReadOnly Property ItemKey() As String
        Get
            ' This fixed key is the same for every UserQuery, whatever its CQL or view.
            Return "QRY"
        End Get
    End Property

    Public ReadOnly Property CQL() As String
        Get
            Return mstrCQL
        End Get
    End Property

    Public ReadOnly Property Symbolics() As QuerySymbolicCollection
        Get
            Return mzSymbolics
        End Get
    End Property

    Public ReadOnly Property View() As ViewType
        Get
            Return meView
        End Get
    End Property

    ''' <summary>
    ''' Names written as [NAME] in the CQL that are neither declared symbolics, built-in ones
    ''' (MYNAME, MYUSERID, HOMEGROUP) nor date or date-time symbolics. Bracketed text holding
    ''' anything but letters, digits and "_" is a plain value, not a symbolic.
    ''' </summary>
    Public Function FindMissingSymbolics() As KeyList
        Dim zMissing As New KeyList
        ' Spaces inside the brackets are allowed and dropped, so "[ REGION ]" gives the name
        ' "REGION". "[A-B]" does not match because the hyphen is not a word character.
        For Each zMatch As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(mstrCQL, "\[\s*(\w+)\s*\]")
            Dim strName As String = zMatch.Groups(1).Value
            ' A name is reported only when all three lookups reject it. The declared symbolics are
            ' searched first, then reserved names, then date or date-time references.
            If Not mzSymbolics.Exists(strName) AndAlso Not QuerySymbolic.IsReservedSymbolicName(strName) _
                AndAlso Not DateTimeReferenceResolver.IsADateOrDateTimeSymbolicReference(strName) Then
                ' A name used several times in the CQL is added once.
                zMissing.AddIfNotPresent(strName)
            End If
        Next
        Return zMissing
    End Function

    Public Overrides Function IsChanged(ByVal rzOriginalItem As PublishableItem) As Boolean
        ' Base-class differences settle the answer without comparing the query's own fields.
        If MyBase.IsChanged(rzOriginalItem) Then Return True

        ' The original must be a UserQuery, or the cast throws.
        Dim zOriginalQuery As UserQuery = CType(rzOriginalItem, UserQuery)
        ' The CQL text comparison is exact and case-sensitive. Symbolic differences are judged by
        ' the collection's own IsChanged.
        Return zOriginalQuery.CQL <> mstrCQL OrElse zOriginalQuery.View <> meView OrElse mzSymbolics.IsChanged(zOriginalQuery.Symbolics)
    End Function

#Region " Serialization "

    ''' <summary>
    ''' Positions 0 to 2 must match the argument order in SerializeObject.
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO.SerializedBaseClass)
        mstrCQL = rzSO.GetString(0)
        ' The view was written as the text of its integer, e.g. Chart as "1", and is read back
        ' here as an integer.
        meView = CType(rzSO.GetInt(1), ViewType)
        ' Slot 2 holds the nested serialized symbolics collection, which is rebuilt into a new
        ' collection object.
        mzSymbolics = New QuerySymbolicCollection(rzSO.GetSO(2))
    End Sub

    Public Overrides Function SerializeObject() As SerializedObject
        ' The CQL, view and symbolics arguments fill slots 0, 1 and 2, in the order the
        ' SerializedObject constructor reads them.
        Return New SerializedObject(Me.GetType.Name, MyBase.SerializeObject(), mstrCQL, CStr(CInt(meView)), mzSymbolics)
    End Function

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject.SerializedBaseClass)
        mstrCQL = rzXMLSerializedObject.GetValue("CQL")
        ' The XML "View" node holds integer text such as "0", which CInt turns back into Grid.
        meView = CType(CInt(rzXMLSerializedObject.GetValue("View")), ViewType)
        mzSymbolics = New QuerySymbolicCollection(rzXMLSerializedObject.GetSerializedObject("Symbolics"))
    End Sub

    Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As Xml.XmlNode
        Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, MyBase.XMLSerializeObject(rzXMLSerializer),
                                                rzXMLSerializer.CreateNode("CQL", mstrCQL),
                                                rzXMLSerializer.CreateNode("View", CStr(CInt(meView))),
                                                rzXMLSerializer.CreateNode("Symbolics", mzSymbolics))
    End Function

#End Region

#Region " Audit "

    ''' <summary>
    ''' Base-class audit entries come first, then the CQL, then the symbolics' own entries.
    ''' </summary>
    Public Overrides Function GetAuditDetailsForCreate(ByVal rzCache As CacheBase) As FieldActionsList
        Dim zFieldActions As New FieldActionsList()
        zFieldActions.Add(MyBase.GetAuditDetailsForCreate(rzCache))
        ' On create, the CQL is recorded as changing from "" to its text.
        zFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "CQL", "", mstrCQL))
        zFieldActions.Add(mzSymbolics.GetAuditDetailsForCreate(rzCache))
        Return zFieldActions
    End Function

    Public Overrides Function GetAuditDetailsForDelete(ByVal rzCache As CacheBase) As FieldActionsList
        Dim zFieldActions As New FieldActionsList()
        zFieldActions.Add(MyBase.GetAuditDetailsForDelete(rzCache))
        ' On delete, the entry runs the other way: from the text to "".
        zFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "CQL", mstrCQL, ""))
        zFieldActions.Add(mzSymbolics.GetAuditDetailsForDelete(rzCache))
        Return zFieldActions
    End Function

    Public Overrides Function GetAuditDetailsForUpdate(ByVal rzCache As CacheBase, ByVal rzPublishableItem As PublishableItem) As FieldActionsList
        Dim zOriginalQuery As UserQuery = CType(rzPublishableItem, UserQuery)
        Dim zFieldActions As New FieldActionsList()
        zFieldActions.Add(MyBase.GetAuditDetailsForUpdate(rzCache, zOriginalQuery))
        ' A CQL entry is added only when the text differs. The symbolics are always passed to
        ' their own update audit, which compares them against the original's collection.
        If zOriginalQuery.CQL <> mstrCQL Then zFieldActions.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "CQL", zOriginalQuery.CQL, mstrCQL))
        zFieldActions.Add(mzSymbolics.GetAuditDetailsForUpdate(rzCache, zOriginalQuery.Symbolics))
        Return zFieldActions
    End Function

#End Region

End Class
