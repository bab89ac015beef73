''' <summary>
''' Each string is stored as a KeyValuePair so that its key is saved with it. The base saves values
''' only, and rebuilding relies on the pair to supply the key again.
''' </summary>
Public Class StringCollection
    Inherits XMLSerializableKeyedCollectionBase

#Region "INITIALIZATION"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Creates a new strings object from a serialized object
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub


    ''' <summary>
    ''' Instantiates a new object from an XML serialized object.
    ''' </summary>
    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject)
    End Sub

    ''' <summary>
    ''' Creates a new member object from the serialized object.  
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
        ' The key is read back from the pair, not from the collection's saved form.
        Me.Add(New KeyValuePair(rzSO))
    End Sub

    ''' <summary>
    ''' Creates a new member object from a XML serialized object
    ''' </summary>
    Protected Overrides Sub NewMember(ByVal rzXMLSerializedObject As XMLSerializedObject)
        Add(New KeyValuePair(rzXMLSerializedObject))
    End Sub

#End Region

#Region "FUNCTIONS"

    ''' <summary>
    ''' Add a string to the list
    ''' </summary>
    Public Overloads Sub Add(ByVal rstrString As String, ByVal rstrKey As String)
        Add(New KeyValuePair(rstrKey, rstrString))
    End Sub

    ''' <summary>
    ''' Add a KeyValuePair to the list
    ''' </summary>
    Public Overloads Sub Add(ByVal rzKeyValue As KeyValuePair)
        ' The cast selects the ICimeraSerializableXML overload of AddItem. The collection key is
        ' always the pair's own key, so both stay in step.
        AddItem(DirectCast(rzKeyValue, ICimeraSerializableXML), rzKeyValue.Key)
    End Sub

    ''' <summary>
    ''' Replaces an existing key or adds the string if the key is not used 
    ''' </summary>
    Public Overloads Sub AddReplace(ByVal rstrString As String, ByVal rstrKey As String)
        AddReplace(New KeyValuePair(rstrKey, rstrString))
    End Sub

    ''' <summary>
    ''' Replaces an existing key or adds the key if the key is not used 
    ''' </summary>
    Public Overloads Sub AddReplace(ByVal rzKeyValue As KeyValuePair)
        ' Replacement is keyed on the pair's own key for the same reason.
        AddReplaceItem(rzKeyValue, rzKeyValue.Key)
    End Sub

    ''' <summary>
    ''' Gets a String at the given index in the collection.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As String
        Get
            ' Every add path in this class stores a KeyValuePair. Any other item would make this
            ' DirectCast throw InvalidCastException.
            Dim _rzKSV As KeyValuePair = DirectCast(MyBase.Item(rintIndex), KeyValuePair)
            Return _rzKSV.Value
        End Get
    End Property

    ''' <summary>
    ''' Gets a String with the given object ID key in the collection.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal rstrObjID As String) As String
        Get
            Dim _rzKSV As KeyValuePair = DirectCast(MyBase.Item(rstrObjID), KeyValuePair)
            Return _rzKSV.Value
        End Get
    End Property

    ''' <summary>
    ''' Gets the KeyValue at the given index in the collection.
    ''' </summary>
    Public ReadOnly Property KeyValue(rintIndex As Integer) As KeyValuePair
        Get
            Return DirectCast(MyBase.Item(rintIndex), KeyValuePair)
        End Get
    End Property

    ''' <summary>
    ''' Returns a delimited list of the values in the collection
    ''' </summary>
    Public Function ToStringDelim(ByVal rstrDelimiter As String) As String
        ' The early return for an empty collection also keeps the Remove below from getting a
        ' negative start index.
        If Me.Count = 0 Then
            Return ""

        Else
            Dim _Builder As New System.Text.StringBuilder
            For Each _key As String In Me.Keys
                ' Values are appended in key order, each followed by the delimiter, without any
                ' escaping.
                _Builder.Append(Me.Item(_key) & rstrDelimiter)
            Next
            ' Drops the final delimiter. For example, values "a" and "b" with ", " give "a, b, "
            ' and then "a, b".
            _Builder.Remove(_Builder.Length - rstrDelimiter.Length, rstrDelimiter.Length)

            Return _Builder.ToString
        End If
    End Function

#End Region

End Class
