' Implements an ordered collection keyed by strings. mzValues maps each normalised key to its
' item, while mzKeys holds the same keys in order. Lookups go through the hashtable; positions,
' sorting and enumeration go through the key list. Every add, insert, move and remove updates both
' structures together, which keeps Count (taken from the hashtable) equal to the number of keys.
' Positions given by callers are 1-based and converted to the 0-based key list, and the move
' operations are built from Remove followed by AddItem or Insert. Three exception types report
' duplicate or missing keys along with the collection's type name.
Imports System.Collections
Imports System.Collections.Generic

''' <summary>
''' Throws of KeyNotFoundException in this file resolve to this class, because a type in the
''' containing namespace takes precedence over the imported System.Collections.Generic one.
''' </summary>
Public Class KeyNotFoundException : Inherits Exception

  Sub New(ByVal rzCollectionType As Type, ByVal rstrKey As String)
    MyBase.New("Collection type '" & rzCollectionType.Name & "'  , Key value '" & rstrKey & "'")
  End Sub

End Class

Public Class XMLKeyNotFoundException : Inherits Exception

  Sub New(ByVal rzCollectionType As Type, ByVal rxmlNode As System.Xml.XmlNode, ByVal rstrKey As String)
    ' The message spans several lines, with one tab-indented line each for the collection type,
    ' the node's full XML and the key.
    MyBase.New(vbCrLf & vbTab & "Collection type:'" & rzCollectionType.Name & "'" & vbCrLf & vbTab & "Node:'" & rxmlNode.OuterXml & "'" & vbCrLf & vbTab & "Key:'" & rstrKey & "'")
  End Sub

End Class

Public Class KeyAlreadyExistsException : Inherits Exception

  Sub New(ByVal rzCollectionType As Type, ByVal rstrKey As String)
    MyBase.New("Collection type '" & rzCollectionType.Name & "', Key value '" & rstrKey & "'")
  End Sub

End Class

Public MustInherit Class KeyedCollectionBase

#Region "Enum"
  ''' <summary>
  ''' This value chooses how SortByKey compares keys.
  ''' </summary>
  Public Enum ge_CollectionKeyType
    eCollectionString = 1
    eCollectionNumeric = 2
    eCollectionDate = 3
  End Enum
#End Region

#Region "Variables"
  ''' <summary>
  ''' Holds the keys in order, as stored after ToUpperIfNotNull. mzValues holds the same keys, so
  ''' the two must always change together.
  ''' </summary>
  Protected mzKeys As New Strings
  Protected mzValues As New Hashtable
#End Region

#Region "Construction & Initialization"
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Keys and items are read through the source's 1-based Key and indexer and added in the same
  ''' order. The keys are not normalised again, since they come already stored in a collection. The
  ''' For bound is evaluated once, before lintCount starts being reused as the counter.
  ''' </summary>
  Protected Sub New(ByVal roCopyFrom As KeyedCollectionBase)
    Me.New()

    Dim lintCount As Integer
    Dim lstrKey As String

    lintCount = roCopyFrom.Count
    If lintCount > 0 Then
      With roCopyFrom
        For lintCount = 1 To lintCount
          lstrKey = .Key(lintCount)
          mzValues.Add(lstrKey, roCopyFrom(lintCount))
          mzKeys.Add(lstrKey)
        Next
      End With
    End If
  End Sub

  Public Overridable Sub Swap(ByVal rintIndex1 As Integer, _
        ByVal rintIndex2 As Integer)
    ' Only mzKeys changes order, and values are still found by key. The indexes are 1-based, so
    ' Swap(1, 3) exchanges the first and third keys.
    mzKeys.Swap(rintIndex1 - 1, rintIndex2 - 1)
  End Sub
#End Region

#Region "Add Functions"
  Protected Overridable Sub AddItem(ByVal roItem As Object, _
        ByVal rstrKey As String)

    Dim lstrKey As String

    ' The normalised key is stored, but the exception reports the key exactly as the caller gave
    ' it.
    lstrKey = rstrKey.ToUpperIfNotNull()
    If mzValues.ContainsKey(lstrKey) Then
      Throw New KeyAlreadyExistsException(Me.GetType, rstrKey)
    Else
      mzValues.Add(lstrKey, roItem)
      mzKeys.Add(lstrKey)
    End If
  End Sub

  Protected Overridable Sub Insert(ByVal roItem As Object, _
        ByVal rstrKey As String, _
        ByVal rintIndex As Integer)
    Dim lstrKey As String
    lstrKey = rstrKey.ToUpperIfNotNull()

    If mzValues.ContainsKey(lstrKey) Then
      Throw New KeyAlreadyExistsException(Me.GetType, rstrKey)
    Else
      mzValues.Add(lstrKey, roItem)
      ' rintIndex is a 0-based position in the key list, so 0 places the key first.
      mzKeys.Insert(rintIndex, lstrKey)
    End If
  End Sub


  Public Sub MoveToStartIfExists(ByVal rstrKey As String)
    Dim lstrKey As String
    lstrKey = rstrKey.ToUpperIfNotNull()
    If mzValues.ContainsKey(lstrKey) Then
      ' The original key is passed on, and MoveToStart normalises it again.
      MoveToStart(rstrKey)
    End If
  End Sub

  Public Overridable Sub MoveToStart(ByVal rstrKey As String)
    Dim lstrKey As String
    lstrKey = rstrKey.ToUpperIfNotNull()
    If mzValues.ContainsKey(lstrKey) Then
      Dim lo As Object
      lo = mzValues.Item(lstrKey)

      ' Removing and then re-inserting at 0 goes through the overridable AddItemAfter, so a
      ' derived override of the add path also runs when an item is moved.
      Me.Remove(lstrKey)
      Me.AddItemAfter(lo, lstrKey, 0)
    Else
      Throw New KeyNotFoundException(Me.GetType, lstrKey)
    End If
  End Sub

  Public Sub MoveToEndIfExists(ByVal rstrKey As String)
    Dim lstrKey As String
    lstrKey = rstrKey.ToUpperIfNotNull()
    If mzValues.ContainsKey(lstrKey) Then
      MoveToEnd(rstrKey)
    End If
  End Sub

  Public Overridable Sub MoveToEnd(ByVal rstrKey As String)
    Dim lstrKey As String
    lstrKey = rstrKey.ToUpperIfNotNull()
    If mzValues.ContainsKey(lstrKey) Then
      Dim lo As Object
      lo = mzValues.Item(lstrKey)

      Me.Remove(lstrKey)
      Me.AddItem(lo, lstrKey)
    Else
      Throw New KeyNotFoundException(Me.GetType, lstrKey)
    End If
  End Sub

  Public Sub MoveToAfterItemIfExists(ByVal rstrKey As String, ByVal rintAddAfterPosition As Integer)
    Dim lstrKey As String
    lstrKey = rstrKey.ToUpperIfNotNull()
    If mzValues.ContainsKey(lstrKey) Then
      MoveToAfterItem(rstrKey, rintAddAfterPosition)
    End If
  End Sub

  Public Sub MoveToAfterItem(ByVal rstrKey As String, ByVal rintAddAfterPosition As Integer)
    Dim lstrKey As String
    lstrKey = rstrKey.ToUpperIfNotNull()
    If mzValues.ContainsKey(lstrKey) Then
      ' For example, with Count 5 and position 3, the key is removed first and reinserted at
      ' 0-based index 3 of the remaining four, which makes it fourth. A position of 5 or more
      ' moves it to the end instead.
      If Me.Count <= rintAddAfterPosition Then
        Me.MoveToEnd(rstrKey)
      Else
        Dim lo As Object
        lo = mzValues.Item(lstrKey)

        Me.Remove(rstrKey)
        Me.AddItemAfter(lo, rstrKey, rintAddAfterPosition)
      End If
    Else
      Throw New KeyNotFoundException(Me.GetType, lstrKey)
    End If
  End Sub


  Protected Overridable Sub AddReplaceItem(ByVal roItem As Object, _
        ByVal rstrKey As String)
    Dim lstrKey As String

    lstrKey = rstrKey.ToUpperIfNotNull()
    If mzValues.ContainsKey(lstrKey) Then
      ' An existing key keeps its place in the order, and only a new key is appended.
      mzValues(lstrKey) = roItem
    Else
      mzKeys.Add(lstrKey)
      mzValues.Add(lstrKey, roItem)
    End If
  End Sub

  Protected Overridable Sub AddItemToStart(ByVal roItem As Object, _
        ByVal rstrKey As String)

    ' The start means 0-based insert index 0.
    Me.AddItemAfter(roItem, rstrKey, 0)
  End Sub

  Protected Overridable Sub AddItemAfter(ByVal roItem As Object, _
          ByVal rstrKey As String, _
          ByVal rintIndex As Integer)

    Me.Insert(roItem, rstrKey, rintIndex)
  End Sub

  Public Sub SortByKey(Optional ByVal reType As ge_CollectionKeyType = ge_CollectionKeyType.eCollectionNumeric, Optional ByVal rblnDescending As Boolean = False)
    Dim lintStepSize As Integer

    Dim lintCount As Integer
    Dim lintIndex As Integer
    Dim lblnSwapped As Boolean
    Dim lblnSort As Boolean
    Dim lstrTemp As String
    Dim lstrV1 As String
    Dim lstrV2 As String

    lintCount = mzKeys.Count

    ' This is a gap sort over the keys. Convert.ToInt32 rounds halves to the even neighbour, so 7
    ' keys give gaps of 4, 2 and 1, and the step after 1 is 0 (from 0.5), which ends the loop. A
    ' collection of 0 or 1 keys starts at gap 0 and is left unchanged.
    lintStepSize = Convert.ToInt32(lintCount / 2)

    Do While lintStepSize > 0
      lblnSwapped = True

      ' At each gap, passes repeat until one completes without a swap.
      Do While lblnSwapped
        lblnSwapped = False
        For lintIndex = 0 To lintCount - 1 - lintStepSize
          lblnSort = False

          Select Case reType
            Case ge_CollectionKeyType.eCollectionString
              ' Xor with rblnDescending inverts the test, so in descending order a swap happens
              ' whenever the first key is not greater.
              If mzKeys(lintIndex) > mzKeys(lintIndex + lintStepSize) Xor rblnDescending Then
                lblnSort = True
              End If
            Case ge_CollectionKeyType.eCollectionDate
              If CDate(mzKeys(lintIndex)) > CDate(mzKeys(lintIndex + lintStepSize)) Xor rblnDescending Then
                lblnSort = True
              End If
            Case ge_CollectionKeyType.eCollectionNumeric
              lstrV1 = mzKeys(lintIndex)
              lstrV2 = mzKeys(lintIndex + lintStepSize)
              ' Numeric ordering is left to CompareStrings_Is_A_gt_B, working on the raw key
              ' strings.
              If GeneralCimeraFunctions.CompareStrings_Is_A_gt_B(lstrV1, lstrV2) Xor rblnDescending Then
                lblnSort = True
              End If
          End Select

          If lblnSort Then
            ' Only key positions are exchanged, and items remain reachable through mzValues.
            lstrTemp = mzKeys(lintIndex)
            mzKeys(lintIndex) = mzKeys(lintIndex + lintStepSize)
            mzKeys(lintIndex + lintStepSize) = lstrTemp
            lblnSwapped = True
          End If
        Next lintIndex

      Loop
      lintStepSize = Convert.ToInt32(lintStepSize / 2)
    Loop

  End Sub
#End Region

#Region "Remove Items"
  ''' <summary>
  ''' The index is 1-based, so Key(1) is the first key.
  ''' </summary>
  Public Function Key(ByVal rintIndex As Integer) As String
    ' no bounds checking for performance.
    Return mzKeys(rintIndex - 1)
  End Function

  Public ReadOnly Property Keys() As Strings
    Get
      ' Returns the live internal list, not a copy, so changes made through it reach this
      ' collection. RemoveAll replaces the list, which leaves any earlier reference holding the
      ' old keys.
      Return mzKeys
    End Get
  End Property

  Public ReadOnly Property KeyList() As KeyList
    Get
      Return New KeyList(mzKeys)
    End Get
  End Property

  Public Sub Remove(ByVal rintIndex As Integer)
    ' The key is read before RemoveAt, because removing first would shift the list.
    Me.mzValues.Remove(Me.mzKeys(rintIndex - 1))
    mzKeys.RemoveAt(rintIndex - 1)
  End Sub

  Public Sub Remove(ByVal rzKeys As KeyList)
    Dim lstrKey As String
    For Each lstrKey In rzKeys
      Remove(lstrKey)
    Next
  End Sub

  Public Sub Remove(ByVal rstrKey As String)
    Dim lstrKey As String
    lstrKey = rstrKey.ToUpperIfNotNull()
    If Not mzValues.ContainsKey(lstrKey) Then
      ' Unlike AddItem, this exception carries the normalised key.
      Throw New KeyNotFoundException(Me.GetType, lstrKey)
    Else
      mzKeys.Remove(lstrKey)
      mzValues.Remove(lstrKey)
    End If
  End Sub

  Public Sub RemoveAll()
    ' New objects are created rather than clearing the old ones, so enumerators and Keys
    ' references obtained earlier keep the old contents.
    mzKeys = New Strings
    mzValues = New Hashtable
  End Sub

  Public Sub RemoveIfExists(ByVal rzKeys As KeyList)
    Dim lstrKey As String
    For Each lstrKey In rzKeys
      RemoveIfExists(lstrKey)
    Next
  End Sub

  Public Sub RemoveIfExists(ByVal rstrKey As String)
    ' Exists returns False for Nothing, so a Nothing key is skipped here instead of reaching
    ' Remove.
    If Me.Exists(rstrKey) Then
      Me.Remove(rstrKey)
    End If
  End Sub

  Public Function Exists(ByVal rstrKey As String) As Boolean
    Dim lstrKey As String
    ' A Nothing key returns False here before ToUpper is called; an empty key is looked up.
    If rstrKey Is Nothing Then Return False
    lstrKey = rstrKey.ToUpperIfNotNull()
    Return mzValues.Contains(lstrKey)
  End Function

#End Region

#Region "Properties"
  ' Get Function access to list
  Protected ReadOnly Property GetItem(ByVal rintIndex As Integer) As Object
    Get
      Dim lstrKey As String
      ' The index is 1-based, so GetItem(1) is the item of the first key.
      lstrKey = mzKeys(rintIndex - 1)
      Return mzValues(lstrKey)
    End Get
  End Property

  Protected ReadOnly Property GetItem(ByVal rstrKey As String) As Object
    Get
      Dim lstrKey As String
      lstrKey = rstrKey.ToUpperIfNotNull()
      If Not mzValues.ContainsKey(lstrKey) Then
        Throw New KeyNotFoundException(Me.GetType, rstrKey)
      Else
        Return mzValues(lstrKey)
      End If
    End Get
  End Property

  ''' <summary>
  ''' The default property: the same items as GetItem, by 1-based index or by key.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As Object
    Get
      Return GetItem(rintIndex)
    End Get
  End Property

  Default Public ReadOnly Property Item(ByVal rstrKey As String) As Object
    Get
      Return GetItem(rstrKey)
    End Get
  End Property

  Public ReadOnly Property Count() As Integer
    Get
      ' Count comes from the hashtable and equals mzKeys.Count as long as both are changed
      ' together.
      Return mzValues.Count
    End Get
  End Property

#End Region

#Region "Enumerator Class & Function"

  Public Function GetEnumerator() As IEnumerator
    ' Enumerates items, not keys, in key-list order, using the key list and hashtable that are
    ' current at this call.
    Return New KeyedCollectionBaseEnumerator(mzKeys, mzValues)
  End Function

  Private Class KeyedCollectionBaseEnumerator
    Implements IEnumerator
    Dim mzKeys As Strings
    Dim mzHashtable As Hashtable
    Dim mzArrayEnumerator As IEnumerator

    Public Sub New(ByVal rzKeys As Strings, ByVal rzHashTable As Hashtable)
      mzKeys = rzKeys
      mzHashtable = rzHashTable
      mzArrayEnumerator = mzKeys.GetEnumerator
    End Sub

    Public ReadOnly Property Current() As Object _
    Implements IEnumerator.Current
      Get
        ' Current looks up the item for the key at the array enumerator's position.
        Return mzHashtable.Item(mzArrayEnumerator.Current)
      End Get
    End Property

    Public Function MoveNext() As Boolean _
        Implements IEnumerator.MoveNext
      Return mzArrayEnumerator.MoveNext
    End Function

    Public Sub Reset() _
        Implements IEnumerator.Reset
      mzArrayEnumerator.Reset()
    End Sub

  End Class

#End Region

End Class
