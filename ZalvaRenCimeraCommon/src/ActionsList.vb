''' <summary>List containing <see cref="Action">Actions</see>.</summary>
<Serializable()> Public Class ActionsList
	Inherits SerializableTypedArrayList

	''' <summary>
	'''   Instantiates a new empty list that can store <see cref="Action">Actions</see>.
	''' </summary>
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
	'''   Instantiates a list that can store <see cref="Action">Actions</see> based on a serialized source.
	''' </summary>
	''' <param name="rzSO">A <see cref="SerializedObject">SerializedObject</see> created by this classes SerializeObject method.</param>
	Public Sub New(ByVal rzSO As SerializedObject)
		' The base constructor calls NewMember once for each serialized Action.
		MyBase.New(rzSO)
	End Sub

	''' <summary>
	'''   Instantiates a new <see cref="Action">Action</see> within this list.
	''' </summary>
	''' <param name="rzSO">A <see cref="SerializedObject">SerializedObject</see> created by the <see cref="Action.SerializeObject">Action's SerializeObject</see> method.</param>
	Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
		' Rebuilds each member as an Action so the typed indexer can cast it.
		Add(New Action(rzSO))
	End Sub


	''' <summary>
	'''   Adds a instantiated <see cref="Action">Action</see> to this list.
	''' </summary>
	''' <param name="rzAction">The <see cref="Action">Action</see> to be added.</param>
	Public Overloads Sub Add(ByVal rzAction As Action)
		' Takes only an Action, so members added through this overload pass the indexer's
		' DirectCast.
		MyBase.Add(rzAction)
	End Sub

	''' <summary>
	'''   Returns a reference to the <see cref="Action">Action</see> at a specific index.
	''' </summary>
	Default Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As Action
		Get
			' DirectCast raises InvalidCastException if the member at this index is not an Action.
			Item = DirectCast(MyBase.Item(rintIndex), Action)
		End Get
	End Property

End Class
