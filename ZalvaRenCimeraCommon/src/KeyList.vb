' Holds ordered string lists: Strings is an ArrayList of strings with splitting, joining,
' batching, comparison and serialization; KeyList narrows it to non-empty uppercase keys;
' KeyListArrayList holds a list of KeyLists. KeyList re-declares the Add, AddIfNotPresent,
' Contains, Insert and indexer members so strings are uppercased before Strings or ArrayList see
' them, and turns Strings results back into KeyLists with ToKeylist. Besides its items, Strings
' keeps one piece of state, a batch pointer that Batch_GetNext advances over successive calls.
' Serialization goes through SerializedObject: GetObjectData writes the serialized text under one
' key, and the matching constructor reads it back.
Imports System.Runtime.Serialization

''' <summary>
''' A list whose members are KeyLists; the constructors only forward to SerializableTypedArrayList.
''' </summary>
<System.Serializable()> Public Class KeyListArrayList
  Inherits SerializableTypedArrayList
#Region "Construction and deserialization"
  Public Sub New()
    ' Default instance constructor
    MyBase.New()
  End Sub

  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.New(info, context)
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    MyBase.New(rzSO)
  End Sub

#End Region
#Region "Public methods"

  ''' <summary>
  ''' Builds each loaded member through the KeyList(SerializedObject) constructor, which uppercases
  ''' every value and skips empty ones.
  ''' </summary>
  Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
    Me.Add(New KeyList(rzSO))
  End Sub
  Public Overloads Sub Add(ByVal rzKeylist As KeyList)
    MyBase.Add(rzKeylist)
  End Sub
  ''' <summary>
  ''' The string goes through the KeyList CSV constructor, so it is uppercased and split on commas:
  ''' "a,b" becomes one KeyList holding A and B, not a single key.
  ''' </summary>
  Public Overloads Sub Add(ByVal rstrSingleItemKeylist As String)
    MyBase.Add(New KeyList(rstrSingleItemKeylist))
  End Sub

  Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As KeyList
    Get
      Return CType(MyBase.Item(rintIndex), KeyList)
    End Get
  End Property

  Overloads Function ToString() As String
    Return ToString(",", ",")
  End Function
  ''' <summary>
  ''' Joins the keys of each KeyList with the first delimiter and the lists with the second; with
  ''' the default commas on both, {A,B} and {C} give "A,B,C", so the grouping is lost.
  ''' </summary>
  Overloads Function ToString(rstrKeyListDelimiter As String, rstrArrayDelimiter As String) As String
    Dim zStrings As New Strings
    For Each zKeyList As KeyList In Me
      zStrings.Add(zKeyList.ToString(rstrKeyListDelimiter))
    Next
    Return zStrings.ToString(rstrArrayDelimiter)
  End Function
#End Region
End Class

''' <summary>
''' Keys stored through the Add overloads are uppercase and non-empty, so Contains, which uppercases
''' its probe, finds keys without regard to case.
''' </summary>
<System.Serializable()> Public Class KeyList
  Inherits Strings

#Region "Construction and deserialization"
  Public Sub New()
    ' Default instance constructor
    MyBase.New()
  End Sub

  Sub New(ByVal rstrCSV As String)
    ' The whole text is uppercased before splitting and nothing is trimmed: " a,b" gives " A" and
    ' "B".
    Me.New(rstrCSV.ToUpperIfNotNull, False)
  End Sub

  Sub New(ByVal rstrCSV As String, ByVal rblnTrimSpaces As Boolean)
    Me.New(rstrCSV, ","c, rblnTrimSpaces)
  End Sub

  Public Sub New(ByVal rstrDelimitedList As String, ByVal rchrDelimiter As Char, ByVal rblnTrimSpaces As Boolean)
    Me.New()

    ' Splitting goes through KeyList.Add, so empty pieces are dropped: "a,,b" gives A and B.
    Me.Add(rstrDelimitedList, rchrDelimiter, rblnTrimSpaces)
  End Sub

  Public Sub New(ByVal rzStrings As Strings)
    Me.New()

    Me.Add(rzStrings)
  End Sub

  Public Overloads Function Clone() As KeyList
    ' The collection initializer calls Add(KeyList) with this list, so the copy is a new KeyList
    ' holding the same keys in the same order.
    Return New KeyList From {Me}
  End Function

  Public Sub New(ByVal rzSO As SerializedObject)
    ' Items are read by position and passed through KeyList.Add, so each is uppercased and empty
    ' values are skipped.
    If rzSO.Count <> 0 Then
      For lintItem As Integer = 0 To rzSO.Count - 1
        Me.Add(rzSO.GetString(lintItem).ToUpper)
      Next
    End If
  End Sub

  Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
    For Each lstrItem As String In rzXMLSerializedObject.GetValues
      Me.Add(lstrItem.ToUpper)
    Next
  End Sub

  ''' <summary>
  ''' Loading runs through the Strings serialization constructor, which uses the Strings Add, so
  ''' these items are stored as they were serialized and are not uppercased here.
  ''' </summary>
  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.New(info, context)
  End Sub

#End Region

#Region "Public methods"

  Public Overloads Sub Add(ByVal rstrKey As String)
    ' Both Nothing and "" fail this test in Visual Basic, so neither is stored; any other key is
    ' stored uppercased.
    If rstrKey <> "" Then
      MyBase.Add(rstrKey.ToUpper)
    End If
  End Sub

  Public Overloads Sub Add(ByVal rzKeys As KeyList)
    ' A Nothing list adds nothing; each key goes through Add(String), so empty keys are skipped.
    If Not (rzKeys Is Nothing) Then
      For Each lstrKey As String In rzKeys
        Me.Add(lstrKey)
      Next
    End If
  End Sub

  Public Overloads Sub Add(ByVal rzKeys As Strings)
    If Not (rzKeys Is Nothing) Then
      For Each lstrKey As String In rzKeys
        Me.Add(lstrKey)
      Next
    End If
  End Sub

  Public Overloads Sub Add(ByVal rzKeys As ArrayList)
    If Not (rzKeys Is Nothing) Then
      For Each lstrKey As String In rzKeys
        Me.Add(lstrKey)
      Next
    End If
  End Sub

  Public Overloads Sub Add(ByVal rstrKeys As String())
    If Not (rstrKeys Is Nothing) Then
      For Each lstrKey As String In rstrKeys
        Me.Add(lstrKey)
      Next
    End If
  End Sub
  Public Overloads Sub Add(ByVal rstrDelimitedList As String, ByVal rchrDelimiter As Char, ByVal rblnTrimSpaces As Boolean)
    ' Nothing returns at once; otherwise trimming happens before Add(String) tests for empty, so "
    ' , b" with trimming on yields only B.
    If rstrDelimitedList Is Nothing Then Return
    For Each lstrKey As String In rstrDelimitedList.Split(rchrDelimiter)
      If rblnTrimSpaces Then
        Me.Add(lstrKey.Trim)
      Else
        Me.Add(lstrKey)
      End If
    Next
  End Sub

  Public Overloads Sub AddIfNotPresent(ByVal rstrKey As String)
    If rstrKey <> "" Then
      ' Uppercasing first lets the base check, which compares exactly, match against the stored
      ' uppercase keys: adding "a" when A is present does nothing.
      MyBase.AddIfNotPresent(rstrKey.ToUpper)
    End If
  End Sub

  Public Overloads Sub AddIfNotPresent(ByVal rzKeys As KeyList)
    If Not (rzKeys Is Nothing) Then
      For Each lstrKey As String In rzKeys
        Me.AddIfNotPresent(lstrKey)
      Next
    End If
  End Sub

  Public Overloads Sub AddIfNotPresent(ByVal rzKeys As Strings)
    If Not (rzKeys Is Nothing) Then
      For Each lstrKey As String In rzKeys
        Me.AddIfNotPresent(lstrKey)
      Next
    End If
  End Sub

  Public Overloads Sub AddIfNotPresent(ByVal rstrKeys As String())
    If Not (rstrKeys Is Nothing) Then
      For Each lstrKey As String In rstrKeys
        Me.AddIfNotPresent(lstrKey)
      Next
    End If
  End Sub
  Public Overloads Sub AddIfNotPresent(ByVal rzKeys As ArrayList)
    If Not (rzKeys Is Nothing) Then
      For Each lstrKey As String In rzKeys
        Me.AddIfNotPresent(lstrKey)
      Next
    End If
  End Sub

  Public Overloads Sub AddIfNotPresent(ByVal rstrDelimitedList As String, ByVal rchrDelimiter As Char, ByVal rblnTrimSpaces As Boolean)
    ' Each piece is checked against the list as it grows, so a key repeated in the input is added
    ' once.
    For Each lstrKey As String In rstrDelimitedList.Split(rchrDelimiter)
      If rblnTrimSpaces Then
        Me.AddIfNotPresent(lstrKey.Trim)
      Else
        Me.AddIfNotPresent(lstrKey)
      End If
    Next
  End Sub

  Public Overloads Function GetSubset_StartsWith(ByVal rstrStartsWith As String) As KeyList
    ' The prefix is used as given against uppercase keys, so a lowercase prefix matches nothing;
    ' the subset is converted back into a KeyList.
    Return MyBase.GetSubset_StartsWith(rstrStartsWith).ToKeylist
  End Function

  Public Overloads Function GetRange(ByVal rintStartPos As Integer, ByVal rintRangeSize As Integer) As KeyList
    ' Range rules are those of Strings.GetRange; the slice is converted back into a KeyList.
    Return MyBase.GetRange(rintStartPos, rintRangeSize).ToKeylist
  End Function

  Public Overloads Function Contains(ByVal rstrKey As String) As Boolean
    ' The probe is uppercased, so "abc" finds the stored ABC.
    Return MyBase.Contains(rstrKey.ToUpperIfNotNull)
  End Function

  Public Overloads Function Contains(ByVal rzKeys As KeyList) As Boolean
    Return Me.Contains(rzKeys, Nothing)
  End Function

  ''' <summary>
  ''' Hands back the first key of rzKeys, in rzKeys' order, that is also in this list: this {A,B}
  ''' with rzKeys {C,B,A} returns True and "B"; with no match the key is "".
  ''' </summary>
  Public Overloads Function Contains(ByVal rzKeys As KeyList, ByRef rstrDuplicateKey As String) As Boolean
    rstrDuplicateKey = ""
    For Each lstrKey As String In rzKeys
      If Me.Contains(lstrKey) Then
        rstrDuplicateKey = lstrKey
        Return True
      End If
    Next
    Return False
  End Function

  Overloads Sub Insert(ByVal rintPos As Integer, ByVal rstrKey As String)
    ' Insert and the indexer setter uppercase the value but, unlike Add, do not skip empty
    ' strings.
    MyBase.Insert(rintPos, rstrKey.ToUpperIfNotNull)
  End Sub

  Default Public Overloads Property Item(ByVal rintIndex As Integer) As String
    Get
      Return MyBase.Item(rintIndex)
    End Get
    Set(value As String)
      MyBase.Item(rintIndex) = value.ToUpperIfNotNull
    End Set
  End Property

#End Region

#Region "Private methods"

#End Region

End Class

<System.Serializable()> Public Class Strings
  Inherits ArrayList
  Implements System.Runtime.Serialization.ISerializable,
             ICimeraSerializable, ICimeraSerializableXML,
             IEquatable(Of Strings)

#Region "Construction and Serialization"

  ''' <summary>
  ''' Creates an empty collection.
  ''' </summary>
  Sub New()
    MyBase.New
    ' The batch pointer starts at the first item.
    mintBatchPointer = 0
  End Sub


  Sub New(ByVal rstrCSV As String)
    ' Splits on commas without trimming and, through the chain below, drops empty pieces: "a,,b"
    ' gives "a" and "b".
    Me.New(rstrCSV, False)
  End Sub

  Sub New(ByVal rstrCSV As String, ByVal rblnTrimSpaces As Boolean)
    Me.New(rstrCSV, ","c, rblnTrimSpaces)
  End Sub

  Sub New(ByVal rzArrayList As ArrayList)
    Me.New

    Me.Add(rzArrayList)
  End Sub

  ''' <summary>
  ''' Creates a collection of strings from an array of Strings
  ''' </summary>
  ''' <param name="rstrString">Array of strings to be added to the collection</param>
  Sub New(ByVal rstrString() As String)
    Me.New

    Me.Add(rstrString)
  End Sub

  ''' <summary>
  ''' Creates a collection of strings from a list of delimited strings
  ''' </summary>
  Sub New(ByVal rstrDelimitedList As String, ByVal rstrSingleDelimiterChar As String, ByVal rblnTrimSpaces As Boolean)
    ' Both three-argument forms drop empty pieces by passing True for rblnIgnoreEmptyStrings.
    Me.New(rstrDelimitedList, rstrSingleDelimiterChar, rblnTrimSpaces, True)
  End Sub
  Sub New(ByVal rstrDelimitedList As String, ByVal rchrDelimiter As Char, ByVal rblnTrimSpaces As Boolean)
    Me.New(rstrDelimitedList, rchrDelimiter.ToString, rblnTrimSpaces, True)
  End Sub
  Sub New(ByVal rstrDelimitedList As String, ByVal rstrSingleDelimiterChar As String, ByVal rblnTrimSpaces As Boolean, ByVal rblnIgnoreEmptyStrings As Boolean)
    Me.New

    ' Nothing and "" give an empty collection. Trimming removes only space characters and runs
    ' before the empty test, so with trimming on and empties kept, "a, ,b" gives "a", "" and "b".
    If rstrDelimitedList <> "" Then
      For Each lstrString As String In Split(rstrDelimitedList, rstrSingleDelimiterChar)
        If rblnTrimSpaces = True Then
          lstrString = lstrString.Trim(" ")
        End If
        If lstrString <> "" OrElse rblnIgnoreEmptyStrings = False Then
          Me.Add(lstrString)
        End If
      Next
    End If
  End Sub

  Sub New(ByVal rstrDelimitedList As String, ByVal rchrDelimiters() As Char, ByVal rblnTrimSpaces As Boolean, ByVal rblnIgnoreEmptyStrings As Boolean)
    Me.New

    If rstrDelimitedList <> "" Then
      ' Works like the string-delimiter form, except that any one of the given characters splits
      ' the text.
      For Each lstrString As String In rstrDelimitedList.Split(rchrDelimiters)
        If rblnTrimSpaces = True Then
          lstrString = lstrString.Trim(" ")
        End If
        If lstrString <> "" OrElse rblnIgnoreEmptyStrings = False Then
          Me.Add(lstrString)
        End If
      Next
    End If
  End Sub
  Public Sub New(ByVal rzSerializedData As SerializedData)
    mintBatchPointer = 0

    For Each lstrString As String In rzSerializedData.Values
      Me.Add(lstrString)
    Next
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    mintBatchPointer = 0

    If rzSO.Count <> 0 Then
      For lintItem As Integer = 0 To rzSO.Count - 1
        Me.Add(rzSO.GetString(lintItem))
      Next
    End If
  End Sub

  Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
    mintBatchPointer = 0

    For Each lstrString As String In rzXMLSerializedObject.GetValues
      Me.Add(lstrString)
    Next
  End Sub
  Public Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
    ' The node is named after the runtime type, so a KeyList is written as KeyList.
    Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, Me)
  End Function

  ''' <summary>
  ''' Returns object data in a data only serialized object
  ''' </summary>
  Public Function SerializeData() As SerializedData
    Dim lzSerializedData As New SerializedData
    For Each lstrString As String In Me
      lzSerializedData.Values.Add(lstrString)
    Next
    Return lzSerializedData
  End Function

  Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
    ' The object is named after the runtime type and holds one entry per item, in list order.
    Dim lzSO As New SerializedObject(Me.GetType.Name, Nothing)
    For Each lstrString As String In Me
      lzSO.Add(lstrString)
    Next
    Return lzSO
  End Function

  ' This constructor is used when getting a serialized object from a remote source
  Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    ' Reads the text that GetObjectData wrote under "BASE" and rebuilds the items through the
    ' SerializedObject constructor, so both methods must use the same key.
    Me.New(New SerializedObject(info.GetString("BASE")))
  End Sub

  ' This routine is used when sending an object to a remote location
  Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements ISerializable.GetObjectData
    info.AddValue("BASE", Me.SerializeObject.ToString, GetType(System.String))
  End Sub

#End Region



#Region "Public Methods"

  Public Overloads Sub Add(ByVal rstrString As String)
    MyBase.Add(rstrString)
  End Sub
  Overloads Sub Add(ByVal rzStrings As Strings)
    If Not (rzStrings Is Nothing) Then
      For Each lstrString As String In rzStrings
        MyBase.Add(lstrString)
      Next
    End If
  End Sub

  Overloads Sub Add(ByVal rzArrayList As ArrayList)
    If Not (rzArrayList Is Nothing) Then
      For Each lstrString As String In rzArrayList
        MyBase.Add(lstrString)
      Next
    End If
  End Sub

  Overloads Sub Add(ByVal rstrString() As String)
    If Not (rstrString Is Nothing) Then
      For Each lstrString As String In rstrString
        MyBase.Add(lstrString)
      Next
    End If
  End Sub

  Overloads Sub Add(ByVal rstrDelimitedList As String, ByVal rchrDelimiter As Char, ByVal rblnTrimSpaces As Boolean)
    ' Goes through the Strings constructor, so empty pieces are dropped and only spaces are
    ' trimmed.
    Me.Add(New Strings(rstrDelimitedList, rchrDelimiter, rblnTrimSpaces))
  End Sub
  Overloads Sub Add(ByVal rstrDelimitedList As String, ByVal rstrSingleDelimiterChar As String, ByVal rblnTrimSpaces As Boolean)
    Me.Add(New Strings(rstrDelimitedList, rstrSingleDelimiterChar, rblnTrimSpaces))
  End Sub
  Public Overloads Sub AddIfNotPresent(ByVal rstrString As String)
    ' ArrayList.Contains compares exactly, so "a" and "A" count as different items.
    If Not MyBase.Contains(rstrString) Then
      MyBase.Add(rstrString)
    End If
  End Sub

  Overloads Sub AddIfNotPresent(ByVal rzStrings As Strings)
    If Not (rzStrings Is Nothing) Then
      ' Each item is checked against the list as it grows, so adding {a,a,b} to an empty list
      ' gives a and b.
      For Each lstrString As String In rzStrings
        AddIfNotPresent(lstrString)
      Next
    End If
  End Sub

  Overloads Sub AddIfNotPresent(ByVal rzArrayList As ArrayList)
    If Not (rzArrayList Is Nothing) Then
      For Each lstrString As String In rzArrayList
        AddIfNotPresent(lstrString)
      Next
    End If
  End Sub

  Overloads Sub AddIfNotPresent(ByVal rstrString() As String)
    If Not (rstrString Is Nothing) Then
      For Each lstrString As String In rstrString
        AddIfNotPresent(lstrString)
      Next
    End If
  End Sub

  Overloads Sub AddIfNotPresent(ByVal rstrDelimitedList As String, ByVal rchrDelimiter As Char, ByVal rblnTrimSpaces As Boolean)
    AddIfNotPresent(New Strings(rstrDelimitedList, rchrDelimiter, rblnTrimSpaces))
  End Sub

  Public Function Exists(ByVal rstrString As String) As Boolean
    Return MyBase.Contains(rstrString)
  End Function

  Public Overloads Sub Remove(ByVal rstrString As String)
    ' ArrayList.Remove drops only the first equal item and does nothing when there is none.
    MyBase.Remove(rstrString)
  End Sub

  Public Sub RemoveIfPresent(ByVal rstrString As String)
    If Exists(rstrString) Then
      MyBase.Remove(rstrString)
    End If
  End Sub

  Public Function GetSubset_StartsWith(ByVal rstrStartsWith As String) As Strings
    Dim lzStrings As New Strings
    For Each lstrString As String In Me
      ' StartsWith is case-sensitive here; an empty prefix matches every item.
      If lstrString.StartsWith(rstrStartsWith) Then
        lzStrings.Add(lstrString)
      End If
    Next
    Return lzStrings
  End Function

  Function ToUpper() As Strings
    Dim lzStrings As New Strings
    For Each lstrString As String In Me
      lzStrings.Add(lstrString.ToUpperIfNotNull)
    Next
    Return lzStrings
  End Function

  Sub TrimAllItems()
    For lintIndex As Integer = 0 To Me.Count - 1
      ' Trim removes all leading and trailing white space, while the splitting constructors trim
      ' only spaces.
      Me.Item(lintIndex) = Me.Item(lintIndex).Trim
    Next

  End Sub

  Sub TrimAllItemsStart()
    For lintIndex As Integer = 0 To Me.Count - 1
      Me.Item(lintIndex) = Me.Item(lintIndex).TrimStart()
    Next
  End Sub

  Sub TrimAllItemsEnd()
    For lintIndex As Integer = 0 To Me.Count - 1
      Me.Item(lintIndex) = Me.Item(lintIndex).TrimEnd()
    Next
  End Sub

  Overloads Function Clone() As Strings
    ' The collection initializer calls Add(Strings) with this list, giving a new list with the
    ' same items in the same order.
    Return New Strings From {Me}
  End Function

  Function ToList() As List(Of String)
    Dim lzList As New List(Of String)
    For Each lstrString As String In Me
      lzList.Add(lstrString)
    Next
    Return lzList
  End Function

  Function GetDuplicates() As List(Of String)
    ' Groups equal strings exactly and returns one copy of each value that occurs more than once,
    ' in first-seen order: {a,b,a,a} gives {a}.
    Return (From s In Me.ToList Group s By s Into g = Group Where g.Count > 1 Select g.First).ToList
  End Function


  Sub Swap(rintIndex1 As Integer, rintIndex2 As Integer)
    Dim str1 As String = Me.Item(rintIndex1)
    Me.Item(rintIndex1) = Me.Item(rintIndex2)
    Me.Item(rintIndex2) = str1
  End Sub

  Overloads Sub Insert(ByVal rintPos As Integer, ByVal rstrString As String)
    MyBase.Insert(rintPos, rstrString)
  End Sub

  Default Public Overloads Property Item(ByVal rintIndex As Integer) As String
    Get
      Return MyBase.Item(rintIndex)
    End Get
    Set(value As String)
      MyBase.Item(rintIndex) = value
    End Set
  End Property

  Public Sub Batch_ResetPointer()
    mintBatchPointer = 0
  End Sub

  Public Function GetRange(ByVal rintStartPos As Integer, ByVal rintRangeSize As Integer) As Strings
    Dim lzStrings As New Strings
    ' A start past the end, a negative start or a negative size gives an empty result instead of
    ' an exception, and an empty list always gives an empty result.
    If rintStartPos > Me.Count - 1 Then Return lzStrings
    If rintStartPos < 0 Then Return lzStrings
    If rintRangeSize < 0 Then Return lzStrings

    ' A size of zero means the rest of the list from the start position.
    If rintRangeSize = 0 Then rintRangeSize = Me.Count

    Dim lintRangeSize As Integer
    ' Clips the size to the items that are left: with 10 items, start 8 and size 5, 8+4 is past
    ' index 9, so the size becomes 10-8=2 and items 8 and 9 are returned.
    If rintStartPos + (rintRangeSize - 1) <= Me.Count - 1 Then
      lintRangeSize = rintRangeSize
    Else
      lintRangeSize = Me.Count - rintStartPos
    End If

    lzStrings.Add(MyBase.GetRange(rintStartPos, lintRangeSize))

    Return lzStrings
  End Function

  Public Function Batch_GetNext(ByVal rintBatchSize As Integer) As Strings
    Dim lzStrings As New Strings
    ' The pointer moves by the number of items actually returned, so with 5 items and size 2 the
    ' calls give items 0-1, 2-3, 4 and then empty batches; a size of 0 returns everything left.
    ' The pointer is a plain index and is not adjusted when items are added or removed between
    ' calls.
    lzStrings.Add(GetRange(mintBatchPointer, rintBatchSize))
    mintBatchPointer += lzStrings.Count
    Return lzStrings
  End Function

  ''' <summary>
  ''' The next batch in rzBatch; False once the list is used up.
  ''' </summary>
  Public Function Batch_GetNext(ByVal rintBatchSize As Integer, ByRef rzBatch As Strings) As Boolean
    rzBatch = Batch_GetNext(rintBatchSize)
    ' An empty batch means the pointer has reached the end, which lets a While loop over this call
    ' stop.
    Return rzBatch.Count > 0
  End Function

  ''' <summary>
  ''' Returns the number of strings already retrieved from the list by Batch_GetNext 
  ''' </summary>
  ReadOnly Property BatchPointer As Integer
    Get
      Return mintBatchPointer
    End Get
  End Property

  Overrides Function ToString() As String
    Return ToString(",")
  End Function

  ''' <summary>
  ''' Returns this class object as a single string delimited by the specified string.
  ''' </summary>
  ''' <param name="rstrDelimiter">The string to use as the delimiter.</param>
  Overloads Function ToString(ByVal rstrDelimiter As String) As String
    Return ToString("", rstrDelimiter)
  End Function

  Function ToStringDelim(ByVal rstrDelimiter As String) As String
    Return ToString(rstrDelimiter)
  End Function

  Overloads Function ToString(ByVal rstrWrapper As String, ByVal rstrDelimiter As String) As String
    ' An empty list returns "" at once, since there is no trailing delimiter to cut off.
    If Me.Count = 0 Then Return ""
    Dim lzSB As New System.Text.StringBuilder
    For Each lstrString As String In Me
      ' Each item is wrapped on both sides and followed by the delimiter, and the last delimiter
      ' is then removed, so {a,b} with "'" and "," gives 'a','b'.
      lzSB.Append(rstrWrapper & lstrString & rstrWrapper & rstrDelimiter)
    Next

    lzSB.Remove(lzSB.Length - rstrDelimiter.Length, rstrDelimiter.Length)

    Return lzSB.ToString
  End Function

  ''' <summary>
  ''' Returns this class as a single string delimited by a Carraige Return, Line Feed.
  ''' </summary>
  Function ToStringCRLF() As String
    Return ToString(ControlChars.CrLf)
  End Function
  Function ToStringCRLFTAB() As String
    ' The leading tab, together with the tab after each line break, indents every line, the first
    ' included.
    Return ControlChars.Tab & ToString(ControlChars.CrLf & ControlChars.Tab)
  End Function

  ''' <summary>
  ''' Converts a strings object to a keys object
  ''' </summary>
  Function ToKeylist() As KeyList
    Dim lzKeys As New KeyList
    For Each lstrString As String In Me
      ' Items pass through KeyList.Add, so empty strings are dropped and the key count can be
      ' lower than Count.
      lzKeys.Add(lstrString.ToUpperIfNotNull)
    Next
    Return lzKeys
  End Function

  ''' <summary>
  ''' Compares itself to the specified strigns list and returns the list difference
  ''' </summary>
  ''' <param name="rzCompareWithStrings">The Strings object to compare with</param>
  ''' <returns>A StringsListComparisonResults object</returns>
  Function Compare(ByVal rzCompareWithStrings As Strings) As StringsListComparisonResults
    Dim lzListA As Strings = Nothing
    Dim lzListB As Strings = Nothing
    ' Both lists are copied, so the removals below leave the callers' lists untouched.
    lzListA = Me.Clone
    lzListB = rzCompareWithStrings.Clone
    Dim lzDuplicates As New Strings
    ' Each item of the other list cancels one equal item in each copy, so repeats are matched one
    ' for one: this {a,b,b} against {b,c} leaves {a,b} in this copy, {c} in the other copy and {b}
    ' among the matches.
    For Each lstrString As String In rzCompareWithStrings
      If lzListA.Contains(lstrString) Then
        lzListA.Remove(lstrString)
        lzListB.Remove(lstrString)
        lzDuplicates.Add(lstrString)
      End If
    Next
    ' Passes, in this order, what remains of the other list, what remains of this list and the
    ' matched items.
    Return New StringsListComparisonResults(lzListB, lzListA, lzDuplicates)
  End Function

  Shared Function Compare(ByVal rzList1 As Strings, ByVal rzList2 As Strings) As StringsListComparisonResults
    ' A Nothing on either side is treated as an empty list.
    If rzList1 Is Nothing Then rzList1 = New Strings
    If rzList2 Is Nothing Then rzList2 = New Strings
    Return rzList1.Compare(rzList2)
  End Function

  Public Function ResolveItems(ByVal rzCache As CacheBase) As Strings
    Dim lzResolvedStrings As New Strings
    For Each lstrString As String In Me
      ' Each item is wrapped in carets before the cache resolves it; the results keep this list's
      ' order.
      lzResolvedStrings.Add(rzCache.ResolveObjectReferences("^" & lstrString & "^"))
    Next
    Return lzResolvedStrings
  End Function

  Public Sub SortDescending()
    ' Sorts with the default comparer, then reverses the list to get descending order.
    Me.Sort()
    Me.Reverse()
  End Sub

#End Region

#Region "Equality Testing"

  Public Overrides Function Equals(obj As Object) As Boolean
    ' Any Strings, a KeyList included, is compared by its items; objects of other types are never
    ' equal.
    If TypeOf obj IsNot Strings Then Return False

    Return Me.Equals(DirectCast(obj, Strings))
  End Function

  Public Overloads Function Equals(other As Strings) As Boolean Implements IEquatable(Of Strings).Equals
    If other Is Nothing Then Return False
    ' Compares as multisets, ignoring order but counting repeats: each item of other removes one
    ' equal item from a copy of this list, so {a,a,b} and {a,b,b} differ when the second b finds
    ' none left.
    If Me.Count <> other.Count Then Return False

    Dim lList1 As New List(Of String)
    For Each lStr1 In Me
      lList1.Add(lStr1)
    Next

    For Each lStr1 In other
      If lList1.Contains(lStr1) Then
        lList1.Remove(lStr1)
      Else
        Return False
      End If
    Next

    Return lList1.Count = 0
  End Function

  Public Overloads Function Equals(other As Strings, checkOrder As Boolean) As Boolean
    If other Is Nothing Then Return False

    ' Without checkOrder, this falls back to the order-insensitive comparison.
    If Not checkOrder Then Return Me.Equals(other)

    If Me.Count <> other.Count Then Return False
    For index As Integer = 0 To Me.Count - 1
      ' Positions are compared one by one with the Visual Basic string operator, under which
      ' Nothing and "" are equal.
      If Me(index) <> other(index) Then Return False
    Next

    Return True

  End Function

#End Region

#Region "Private Methods"

  ''' <summary>
  ''' Index of the next item Batch_GetNext will return; only the constructors and the batch methods
  ''' set it.
  ''' </summary>
  Dim mintBatchPointer As Integer

#End Region

  ''' <summary>
  ''' Compare with the results handed back one list each: items only in rzCompareWithStrings, items
  ''' only in this list, and the shared items.
  ''' </summary>
  Public Sub Compare(ByVal rzCompareWithStrings As Strings, ByRef rzAdditions As Strings, ByRef rzDeletions As Strings, ByRef rzMatches As Strings)
    ' Unpacks the three lists of the function form into the ByRef arguments.
    Dim lzResults As StringsListComparisonResults = Compare(rzCompareWithStrings)
    rzAdditions = lzResults.Additions
    rzDeletions = lzResults.Deletions
    rzMatches = lzResults.Matches
  End Sub

End Class
