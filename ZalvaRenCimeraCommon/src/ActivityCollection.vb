''' <summary>A collection of Cimera <see cref="Activity">Activities</see></summary>
<Serializable()> Public Class ActivityCollection
    Inherits SerializableKeyedCollectionBase

	''' <summary>Instantiates a new empty collection of Cimera <see cref="Activity">Activities</see></summary>
	Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' 	Constructor required by the serialization engine - do not use this directly 
	''' </summary>
	''' <param name="info">Serialization Information - see ISerializable documentation</param>
	''' <param name="context">Serialization Context - see ISerializable documentation></param>
	''' <remarks>See ISerializable documentation for explanation the parameters of this class</remarks>
	Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
  ByVal context As System.Runtime.Serialization.StreamingContext)

		MyBase.New(info, context)

	End Sub

	''' <summary>
	''' 	Instantiates a Cimera <see cref="Activity">Activity</see> object.
	''' </summary>
	''' <param name="rzSO">A SerializedObject created by the SerializeObject method
	''' </param>
	Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
		' Called once for each member stored in a SerializedObject; going through Add keys each
		' rebuilt Activity by its own ID.
		Add(New Activity(rzSO))
	End Sub


	''' <summary>
	'''  Instantiates a new Cimera <see cref="Activity">Activity</see> Collection.
	''' </summary>
	''' <param name="rzSO">A SerializedObject created by the SerializeObject method</param>
	Public Sub New(ByVal rzSO As SerializedObject)
		MyBase.New(rzSO)
	End Sub

	''' <summary>
	'''	Adds the input Cimera <see cref="Activity">Activity</see> in this collection.
	''' </summary>
	''' <param name="rzActivity">The Activity to be added to the collection.</param>
	Public Sub Add(ByVal rzActivity As Activity)
		' The key is the Activity's ID, so the string indexer finds an Activity by that ID.
		AddItem(rzActivity, rzActivity.ID)
	End Sub

	''' <summary>Retrieves the Activity at a specified index.</summary>
	Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As Activity
		Get
			' DirectCast raises InvalidCastException if the stored member is not an Activity; Add
			' and NewMember here store only Activity objects.
			Item = DirectCast(MyBase.Item(rintIndex), Activity)
		End Get
	End Property

	''' <summary>Retrieves the Activity with the specified Object ID.</summary>
	Default Public ReadOnly Property Item(ByVal rstrObjID As String) As Activity
		Get
			' Looks up by the key given in Add, which is the Activity's ID, not its
			' PrimaryObjectID.
			Item = DirectCast(MyBase.Item(rstrObjID), Activity)
		End Get
	End Property

End Class
