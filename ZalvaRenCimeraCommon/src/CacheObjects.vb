Option Explicit On
Option Strict On

Imports System.Runtime.Serialization
Imports System.Security.Permissions

<Serializable()>
Public Class CacheObjects

   Implements ISerializable, ICimeraSerializable

   Public ReadOnly Property List As List(Of CacheObject)

   Public Sub New()
      _List = New List(Of CacheObject)
   End Sub

   ''' <summary>
   ''' Keeps the caller's list itself rather than a copy, so later changes through either reference
   ''' are seen by both.
   ''' </summary>
   Public Sub New(rCacheObjectList As List(Of CacheObject))
      _List = rCacheObjectList
   End Sub

   Default Public ReadOnly Property Item(rintIndex As Integer) As CacheObject
      Get
         Return List.Item(rintIndex)
      End Get
   End Property

   Public ReadOnly Property Count As Integer
      Get
         Return List.Count
      End Get
   End Property

   ''' <summary>
   ''' Counts from 1 to Count, unlike Item, which counts from 0.
   ''' </summary>
   Public Function GetCacheObject(rintIndex As Integer) As CacheObject
      ' GetCacheObject(1) returns List(0) and GetCacheObject(Count) returns the last item; 0 maps
      ' to index -1, and List throws ArgumentOutOfRangeException.
      Return List.Item(rintIndex - 1)
   End Function

   Public Sub Add(rCacheObject As CacheObject)
      List.Add(rCacheObject)
   End Sub

   Public Sub Remove(rCacheObject As CacheObject)
      List.Remove(rCacheObject)
   End Sub

   Public Sub RemoveAt(index As Integer)
      List.RemoveAt(index)
   End Sub

   Public Sub Insert(index As Integer, rCacheObject As CacheObject)
      List.Insert(index, rCacheObject)
   End Sub

   ''' <summary>
   '''   De-Serialize the given object
   ''' </summary>
   Public Sub New(info As SerializationInfo, context As StreamingContext)
      ' Needs the "BASE" entry that GetObjectData writes; the string is parsed and the work is
      ' passed to the SerializedObject constructor.
      Me.New(New SerializedObject(info.GetString("BASE")))
   End Sub

   ''' <summary>
   '''   Serialize the object's data
   ''' </summary>
   Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
      info.AddValue("BASE", SerializeObject.ToString, GetType(String))
   End Sub


   Public Sub New(rzSO As SerializedObject)

      Me.New()

      If rzSO.Count() <> 0 Then
         For i As Integer = 0 To rzSO.Count() - 1
            Dim zChildSO As SerializedObject = rzSO.GetSO(i)
            ' Each child is matched on its short type name, covering the same nine types as
            ' CacheObject.DeXMLSerializeCacheObject. Any other name stops deserialization with
            ' ArgumentException.
            Select Case zChildSO.ClassName
               Case GetType(LifeCycle).Name
                  Add(New LifeCycle(zChildSO))
               Case GetType(Status).Name
                  Add(New Status(zChildSO))
               Case GetType(Bucket).Name
                  Add(New Bucket(zChildSO))
               Case GetType(ItemType).Name
                  Add(New ItemType(zChildSO))
               Case GetType(ValidLink).Name
                  Add(New ValidLink(zChildSO))
               Case GetType(Link).Name
                  Add(New Link(zChildSO))
               Case GetType(Group).Name
                  Add(New Group(zChildSO))
               Case GetType(User).Name
                  Add(New User(zChildSO))
               Case GetType(Role).Name
                  Add(New Role(zChildSO))
               Case Else
                  Throw New ArgumentException("Invalid Type '" & zChildSO.ClassName & "' found when deserializing collection", "rzSO")
            End Select

         Next
      End If
   End Sub

   Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
      ' The container is named after the runtime type, so a derived class serializes under its own
      ' name, and each object is added as a child in list order.
      Dim rzSO As New SerializedObject(Me.GetType().Name, Nothing)
      For Each rzCacheObject As CacheObject In List
         rzSO.Add(rzCacheObject)
      Next
      Return rzSO
   End Function

End Class
