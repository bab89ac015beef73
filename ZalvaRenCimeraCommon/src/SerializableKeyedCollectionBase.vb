''' <summary>
''' Keyed collection that saves and restores itself in the SerializedObject text format. Binary
''' serialization reuses that text under the single "BASE" entry, so both paths rebuild members
''' through NewMember.
''' </summary>
<Serializable()>
Public MustInherit Class SerializableKeyedCollectionBase
    Inherits KeyedCollectionBase
    Implements Runtime.Serialization.ISerializable
    Implements ICimeraSerializable
    Implements IEquatable(Of SerializableKeyedCollectionBase)

    '// ===============================================================================================================================
    '// INITIALIZATION
    '// ===============================================================================================================================

#Region "INITIALIZATION"
    ''' <summary>
    ''' Called once per saved child, in saved order, and must add the rebuilt item with its key. It
    ''' runs inside the base constructor, before the derived class's own field initializers have
    ''' run.
    ''' </summary>
    Protected MustOverride Sub NewMember(ByVal rzSO As SerializedObject)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copy constructor for typed SerializableObjectLists.
    ''' </summary>
    Public Sub New(ByVal rzObjects As SerializableKeyedCollectionBase)

        ''Initialize this object as a shallow copy of the passed object
        MyBase.New(rzObjects)
    End Sub

    ''' <summary>
    ''' Adds an item to the list after first verifying that it is not already in the collection
    ''' </summary>
    Protected Overloads Sub AddItem(ByVal rzSerializableObject As ICimeraSerializable, ByVal rstrKey As String)
        ' Items must implement ICimeraSerializable because Equals casts every item to that
        ' interface.
        MyBase.AddItem(rzSerializableObject, rstrKey)
    End Sub

    ''' <summary>
    ''' Replaces an existing item in the list or adds the item if the index is not used 
    ''' </summary>
    Protected Overloads Sub AddReplaceItem(ByVal rzSerializableObject As ICimeraSerializable, ByVal rstrKey As String)
        MyBase.AddReplaceItem(rzSerializableObject, rstrKey)
    End Sub

    ''' <summary>
    ''' Adds an item into the list after a specified location. String based method call.
    ''' </summary>
    Protected Overloads Sub AddItemAfter(ByVal rzSerializableObject As ICimeraSerializable, ByVal rstrKey As String, ByVal rintIndex As Integer)
        MyBase.AddItemAfter(rzSerializableObject, rstrKey, rintIndex)
    End Sub

    ''' <summary>
    ''' Declares a constructor required to allow the Collections list to implement the ISerializable interface
    ''' </summary>
    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        ' The "BASE" string must be the one GetObjectData wrote. It is parsed back into a
        ' SerializedObject and goes through the same NewMember path as text loading.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    ''' <summary>
    ''' Declares a method required to allow the Collections list to implement the ISerializable interface
    ''' </summary>
    Public Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        ' The key name "BASE" must match the deserialization constructors of this class and its
        ' subclasses.
        info.AddValue("BASE", Me.SerializeObject.ToString, GetType(String))
    End Sub

    ''' <summary>
    ''' Instantiates a new object from a serialized object.
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)

        Me.New()

        'if empty object
        If rzSO.Count = 0 Then Exit Sub

        ' Only values are saved, not keys, so NewMember must recover each key from the rebuilt
        ' item itself.
        For c As Integer = 0 To rzSO.Count - 1
            NewMember(rzSO.GetSO(c))
        Next
    End Sub
#End Region

    '// ===============================================================================================================================
    '// CONVERSION
    '// ===============================================================================================================================

#Region "CONVERSION"

    ''' <summary>
    ''' Serializes the object for saving.
    ''' </summary>
    Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        ' The label is the short type name, without namespace.
        Dim _rzSO As New SerializedObject(Me.GetType.Name, Nothing)

        'DEV NOTE: The key and value are retreived through this method to ensure that the correct key/value pair
        'is being placed in the serialized object.
        For Each _str As String In mzKeys
            ' Values are written in key order, and the keys themselves are not written. An item
            ' whose key is not part of its own serialized form loses that key on reload.
            _rzSO.Add(mzValues.Item(_str))
        Next

        Return _rzSO
    End Function
#End Region

#Region "OVERRIDES"

    ''' <summary>
    ''' Returns true if two SerializableKeyedCollectionBase objects are equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' TryCast gives Nothing for any other type, which the typed overload treats as not equal.
        Return Equals(TryCast(obj, SerializableKeyedCollectionBase))
    End Function

    ''' <summary>
    ''' Returns true if two SerializableKeyedCollectionBase objects are equal.
    ''' </summary>
    Public Overloads Function Equals(other As SerializableKeyedCollectionBase) As Boolean Implements IEquatable(Of SerializableKeyedCollectionBase).Equals
        ' if the passed object is null, then it is not this object
        If other Is Nothing Then Return False

        ' if the serialized objects don't have the same number of items
        ' then it is not this object
        ' A count mismatch is a quick exit before any item is serialized.
        If Count <> other.Count Then Return False

        ' don't care about order to make sure that all items are equal
        ' put all serialized objects together for comparison sake...order doesn't matter
        Dim _thisList As New List(Of String)
        ' Items are compared by their serialized text, so two items match only when that text is
        ' identical. Keys play no part here.
        For Each _item As ICimeraSerializable In Me
            _thisList.Add(_item.SerializeObject.ToString)
        Next

        ' loop through other serialized object items, removing from the list.
        ' if other item not in this list, then the objects do not match
        For Each _item As ICimeraSerializable In other
            Dim _itemString As String = _item.SerializeObject.ToString
            If Not _thisList.Contains(_itemString) Then Return False
            ' Remove drops only the first occurrence, so duplicates must appear equally often on
            ' both sides. {A,A,B} against {A,B,B} fails at the second B.
            _thisList.Remove(_itemString)
        Next

        ' if the loop above matches every item then this list is empty 
        ' else there are some different items
        Return _thisList.Count = 0
    End Function

    ''' <summary>
    ''' Returns true if two SerializableKeyedCollectionBase objects are equal.
    ''' Option to check the order of the items in the serializable object list (true = check order, false = don't check order)
    ''' if true, then the list is compared item by item
    ''' if false, then this calls the other Equals(SerializableKeyedCollectionBase)
    ''' </summary>
    Public Overloads Function Equals(other As SerializableKeyedCollectionBase, checkOrder As Boolean) As Boolean
        ' if the passed object is null, then it is not this object
        If other Is Nothing Then Return False

        ' if the serialized objects don't have the same number of items
        ' then it is not this object
        ' When checkOrder is False this overload compares items only, the same as Equals(other).
        ' When it is True, keys are compared as well.
        If Count <> other.Count Then Return False

        ' if not checking order, then just compare list
        If Not checkOrder Then Return Equals(other)

        'compare each pairs key
        For _int As Integer = 0 To Keys.Count - 1

            ' compare keys
            If Keys.Item(_int) <> other.Keys(_int) Then Return False

            ' compare objects
            If DirectCast(Me(Keys.Item(_int)), ICimeraSerializable).SerializeObject.ToString <> DirectCast(other(other.Keys.Item(_int)), ICimeraSerializable).SerializeObject.ToString Then Return False

        Next
        ' Every position matched on both key and serialized item.
        Return True

    End Function
#End Region

    ''' <summary>
    ''' Positional access under the name older collection classes use; 1-based like Item.
    ''' </summary>
    Protected ReadOnly Property List(ByVal rintIndex As Integer) As Object
        Get
            Return GetItem(rintIndex)
        End Get
    End Property

End Class
