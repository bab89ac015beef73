Imports System.Runtime.Serialization

''' <summary>
''' List counterpart of SerializableKeyedCollectionBase. No keys exist, and the saved order is the
''' list order.
''' </summary>
<Serializable()>
Public MustInherit Class SerializableTypedArrayList
    Inherits TypedArrayList
    Implements ISerializable
    Implements ICimeraSerializable
    Implements IEquatable(Of SerializableTypedArrayList)

    '// ==============================================================================================================
    '// INITIALIZATION
    '// ==============================================================================================================

#Region "INITIALIZATION"

    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Called once per saved child, in order, during base construction. The derived class's own
    ''' field initializers have not run yet.
    ''' </summary>
    Protected MustOverride Overloads Sub NewMember(ByVal rzSO As SerializedObject)

    ''' <summary>
    ''' Declares a constructor required to allow the Collections list to implement the ISerializable interface
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' The "BASE" string must be the one GetObjectData wrote. It is reloaded through the text
        ' format.
        Me.New(New SerializedObject(info.GetString("BASE")))
    End Sub

    ''' <summary>
    ''' Declares a method required to allow the Collections list to implement the ISerializable interface
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("BASE", Me.SerializeObject.ToString, GetType(String))
    End Sub

    ''' <summary>
    ''' Instantiates a new SerializableTypedArrayList object.
    ''' </summary>
    Public Sub New(ByVal rzSO As SerializedObject)

        Me.New()

        'if empty object
        If rzSO.Count = 0 Then Exit Sub

        ' Children are read by index, so the rebuilt list keeps its saved order.
        For c As Integer = 0 To rzSO.Count - 1
            NewMember(rzSO.GetSO(c))
        Next
    End Sub
#End Region

#Region "CONVERSION"

    ''' <summary>
    ''' Serializes the object for saving.
    ''' </summary>
    Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
        Dim _rzSO As New SerializedObject(Me.GetType.Name, Nothing)

        ' For Each casts every element to ICimeraSerializable. An element that does not implement
        ' it throws InvalidCastException.
        For Each _rzISerializable As ICimeraSerializable In Me
            _rzSO.Add(_rzISerializable)
        Next

        Return _rzSO
    End Function

#End Region

#Region "OVERRIDES"

    ''' <summary>
    ''' Returns true if two SerializableTypedArrayList objects are equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' TryCast gives Nothing for any other type, which counts as not equal.
        Return Equals(TryCast(obj, SerializableTypedArrayList))
    End Function

    ''' <summary>
    ''' Returns a hash code built from the serialized text of the items, regardless of their order.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Dim _hash As Integer = Count
        For Each _item As ICimeraSerializable In Me
            _hash = _hash Xor _item.SerializeObject.ToString.GetHashCode
        Next
        Return _hash
    End Function

    ''' <summary>
    ''' Returns true if two SerializableTypedArrayList objects are equal.
    ''' </summary>
    Public Overloads Function Equals(other As SerializableTypedArrayList) As Boolean Implements IEquatable(Of SerializableTypedArrayList).Equals
        ' if the passed object is null, then it is not this object
        If other Is Nothing Then Return False

        ' if the serialized objects don't have the same number of items
        ' then it is not this object
        If Count <> other.Count Then Return False

        ' don't care about order to make sure that all items are equal
        ' put all serialized objects together for comparison sake...order doesn't matter
        Dim _thisList As New List(Of String)
        ' Items are compared by serialized text, regardless of position.
        For Each _item As ICimeraSerializable In Me
            _thisList.Add(_item.SerializeObject.ToString)
        Next

        ' loop through other serialized object items, removing from the list.
        ' if other item not in this list, then the objects do not match
        For Each _item As ICimeraSerializable In other
            Dim _itemString As String = _item.SerializeObject.ToString
            If Not _thisList.Contains(_itemString) Then Return False
            ' Remove drops only one occurrence, so duplicates must occur equally often. [A,A,B]
            ' against [A,B,B] is not equal.
            _thisList.Remove(_itemString)
        Next

        ' if the loop above matches every item then this list is empty 
        ' else there are some different items
        Return _thisList.Count = 0
    End Function

    ''' <summary>
    ''' Returns true if two SerializableTypedArrayList objects are equal.
    ''' Option to check the order of the items in the serializable object list (true = check order, false = don't check order)
    ''' if true, then the list is compared item by item
    ''' if false, then this calls the other Equals(SerializableTypedArrayList)
    ''' </summary>
    Public Overloads Function Equals(other As SerializableTypedArrayList, checkOrder As Boolean) As Boolean
        ' if the passed object is null, then it is not this object
        If other Is Nothing Then Return False

        ' if the serialized objects don't have the same number of items
        ' then it is not this object
        Dim _intCount As Integer = Count
        If _intCount <> other.Count Then Return False

        ' if not checking order, then just compare list
        If Not checkOrder Then Return Equals(other)

        ' Positional comparison: element c of each list must serialize to identical text.
        For c As Integer = 0 To _intCount - 1
            If DirectCast(Me.Item(c), ICimeraSerializable).SerializeObject.ToString <> DirectCast(other.Item(c), ICimeraSerializable).SerializeObject.ToString Then Return False
        Next

        Return True
    End Function

#End Region

End Class
