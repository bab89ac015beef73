Option Explicit On
Option Strict On

''' <summary>
''' This is the collection that contains CacheObjects (used for cache related objects in the database).
''' </summary>
<Serializable()> Public Class CacheObjectCollection
   Inherits SerializableKeyedCollectionBase

   Public Sub New()
      MyBase.New()
   End Sub

   Public Sub New(rzCacheObjects As CacheObjectCollection)
      MyBase.New(rzCacheObjects)
   End Sub

   Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
   End Sub

   Public Sub New(rzSO As SerializedObject)
      MyBase.New(rzSO)
   End Sub

   ''' <summary>
   ''' Builds one member from its serialized form, chosen by the stored class name. Every
   ''' concrete cache type must be listed here as well as in CacheObjects and CacheObject; an
   ''' unlisted name throws and the whole load fails.
   ''' </summary>
   Protected Overrides Sub NewMember(rzSO As SerializedObject)
      Select Case rzSO.ClassName
         Case GetType(LifeCycle).Name
            Me.Add(New LifeCycle(rzSO))
         Case GetType(Status).Name
            Me.Add(New Status(rzSO))
         Case GetType(Bucket).Name
            Me.Add(New Bucket(rzSO))
         Case GetType(ItemType).Name
            Me.Add(New ItemType(rzSO))
         Case GetType(ValidLink).Name
            Me.Add(New ValidLink(rzSO))
         Case GetType(Link).Name
            Me.Add(New Link(rzSO))
         Case GetType(Group).Name
            Me.Add(New Group(rzSO))
         Case GetType(User).Name
            Me.Add(New User(rzSO))
         Case GetType(Role).Name
            Me.Add(New Role(rzSO))
         Case Else
            Throw New ArgumentException("Invalid Type '" & rzSO.ClassName & "' found when deserializing collection", "rzSO")
      End Select
   End Sub

   ''' <summary>
   ''' Adds an cache object to the dictionary.
   ''' </summary>
   ''' <param name="rzCacheObject">The cache object.</param>
   Public Overloads Sub Add(rzCacheObject As CacheObject)
      ' The key is ObjectID, which CacheObject stores upper-cased, so "ab:x1" and "AB:X1" share
      ' one key.
      AddItem(rzCacheObject, rzCacheObject.ObjectID)
   End Sub
   ''' <summary>
   ''' Adds the system object if it is not already presented in the collection.
   ''' </summary>
   ''' <param name="rzCimeraObject">The cimera object.</param>
   Public Sub AddIfNotPresent(rzCimeraObject As CimeraObject)
      ' Only the ID is compared. An existing entry with the same ID is kept even if its
      ' contents differ.
      If Not Exists(rzCimeraObject.ObjectID) Then
         AddItem(rzCimeraObject, rzCimeraObject.ObjectID)
      End If
   End Sub
   ''' <summary>
   ''' Adds the database object if it doesn't already exist.  If it exists, replaces it.
   ''' </summary>
   ''' <param name="rzCimeraObject">The rz database object.</param>
   Public Sub AddOrUpdate(rzCimeraObject As CimeraObject)
      ' The ID is read once so the removal and the re-add use the same key.
      Dim strObjID As String = rzCimeraObject.ObjectID
      If Exists(strObjID) Then
         Remove(strObjID)
      End If
      AddItem(rzCimeraObject, strObjID)
   End Sub

   ''' <summary>
   ''' Returns cache object based BusObject ID value
   ''' </summary>
   ''' <param name="rstrObjID">Object ID of the BusObject</param>
   ''' <returns>CacheObject</returns>
   Default Public Shadows ReadOnly Property GetCacheObject(rstrObjID As String) As CacheObject
      Get
         ' AddIfNotPresent and AddOrUpdate accept any CimeraObject, so an entry need not be a
         ' CacheObject. In that case this cast throws InvalidCastException.
         Return CType(MyBase.Item(rstrObjID), CacheObject)
      End Get
   End Property

   ''' <summary>
   ''' Returns cache object by index
   ''' </summary>
   ''' <param name="rintIndex"></param>
   ''' <returns>CacheObject</returns>
   Default Public Shadows ReadOnly Property GetCacheObject(rintIndex As Integer) As CacheObject
      Get
         Return CType(MyBase.Item(rintIndex), CacheObject)
      End Get
   End Property

   ''' <summary>
   ''' These typed accessors do not filter by type. CType throws InvalidCastException when the
   ''' entry at that key or index is a different cache type.
   ''' </summary>
   Public ReadOnly Property GetCIType(rstrObjID As String) As ItemType
      Get
         Return CType(MyBase.Item(rstrObjID), ItemType)
      End Get
   End Property

   Public ReadOnly Property GetCIType(rintIndex As Integer) As ItemType
      Get
         Return CType(MyBase.Item(rintIndex), ItemType)
      End Get
   End Property

   Public ReadOnly Property GetLifeCycle(rstrObjID As String) As LifeCycle
      Get
         Return CType(MyBase.Item(rstrObjID), LifeCycle)
      End Get
   End Property


   Public ReadOnly Property GetLifeCycle(rintIndex As Integer) As LifeCycle
      Get
         Return CType(MyBase.Item(rintIndex), LifeCycle)
      End Get
   End Property

   Public ReadOnly Property GetLink(rstrObjID As String) As Link
      Get
         Return CType(MyBase.Item(rstrObjID), Link)
      End Get
   End Property

   Public ReadOnly Property GetLink(rintIndex As Integer) As Link
      Get
         Return CType(MyBase.Item(rintIndex), Link)
      End Get
   End Property

   Public ReadOnly Property GetValidLink(rstrObjID As String) As ValidLink
      Get
         Return CType(MyBase.Item(rstrObjID), ValidLink)
      End Get
   End Property

   Public ReadOnly Property GetValidLink(rintIndex As Integer) As ValidLink
      Get
         Return CType(MyBase.Item(rintIndex), ValidLink)
      End Get
   End Property

End Class
