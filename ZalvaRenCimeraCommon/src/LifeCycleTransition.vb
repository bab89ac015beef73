' Represents one lifecycle step from a 'From' status to a 'To' status, stored as status ObjIDs,
' plus a flag marking the step as normal. It can be built directly, from a SerializedObject (the
' binary ISerializable path wraps that as a string under "BASE"), or from XML. Each reader depends
' on its matching writer's field order or node names. CacheValidation checks the pair against the
' cache's Statuses and reports errors instead of throwing.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class LifeCycleTransition : Implements ISerializable, ICimeraSerializableXML

	Private mstrStatusFromObjID As String
	Private mstrStatusToObjID As String
	Private mblnNormal As Boolean

	''' <summary>
	''' Upper-casing both IDs lets the same-status check compare them case-insensitively; a Nothing
	''' ID throws here.
	''' </summary>
	Public Sub New(ByVal rstrStatusFromObjID As String, ByVal rstrStatusToObjID As String, ByVal rblnNormal As Boolean)
		mstrStatusFromObjID = rstrStatusFromObjID.ToUpper
		mstrStatusToObjID = rstrStatusToObjID.ToUpper
		mblnNormal = rblnNormal
	End Sub

#Region "ISerializable"
	Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		Me.New(New SerializedObject(info.GetString("BASE")))
	End Sub

	Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
		info.AddValue("BASE", SerializeObject.ToString, GetType(String))
	End Sub
#End Region

#Region " SerializeObject "
	''' <summary>
	''' Reads by position (0 From, 1 To, 2 Normal), matching SerializeObject's array; unlike the
	''' other constructors, it does not upper-case the IDs.
	''' </summary>
	Public Sub New(ByVal rzSO As SerializedObject)
		mstrStatusFromObjID = rzSO.GetString(0)
		mstrStatusToObjID = rzSO.GetString(1)
		mblnNormal = CBool(rzSO.GetString(2))
	End Sub

	Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
		Return New SerializedObject(Me.GetType.Name, Nothing, _
		  New Object() {mstrStatusFromObjID, _
						mstrStatusToObjID, _
						mblnNormal})
	End Function
#End Region

#Region "XmlSerializeObject"
	''' <summary>
	''' The Normal node holds CStr of a Boolean, "True" or "False", which CBool turns back into the
	''' flag.
	''' </summary>
	Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
		mstrStatusFromObjID = rzXMLSerializedObject.GetValue("FromStatusObjID").ToUpper
		mstrStatusToObjID = rzXMLSerializedObject.GetValue("ToStatusObjID").ToUpper
		mblnNormal = CBool(rzXMLSerializedObject.GetValue("Normal"))
	End Sub

	Public Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As Xml.XmlNode Implements ICimeraSerializableXML.XMLSerializeObject
		Return rzXMLSerializer.CreateObjectNode(Me.GetType.Name, Nothing, _
		 New Xml.XmlNode() {rzXMLSerializer.CreateNode("FromStatusObjID", mstrStatusFromObjID), _
							 rzXMLSerializer.CreateNode("ToStatusObjID", mstrStatusToObjID), _
							 rzXMLSerializer.CreateNode("Normal", CStr(mblnNormal))})
	End Function
#End Region

#Region "Cache Validation"
	''' <summary>
	''' Each check runs on its own, so two blank IDs give both blank errors plus the same-status
	''' error, since "" equals "", as well as any not-found errors.
	''' </summary>
	Public Sub CacheValidation(ByVal rzCache As CacheBase, ByVal rzCacheMsgs As CacheValidationMessages)
		If FromStatusObjectID = "" Then
			rzCacheMsgs.AddError("Lifecycle transition has a blank 'From' Status")
		End If
		If ToStatusObjectID = "" Then
			rzCacheMsgs.AddError("Lifecycle transition has a blank 'To' Status")
		End If
		If FromStatusObjectID = ToStatusObjectID Then
			rzCacheMsgs.AddError("Lifecycle transition has the same Status defined for both 'From' and 'To'.")
		End If
		If Not rzCache.Statuses.Exists(FromStatusObjectID) Then
			rzCacheMsgs.AddError("Lifecycle transition has an invalid 'From' Status of '" & FromStatusObjectID & "'")
		End If
		If Not rzCache.Statuses.Exists(ToStatusObjectID) Then
			rzCacheMsgs.AddError("Lifecycle transition has an invalid " & Chr(34) & "To" & Chr(34) & " Status of '" & ToStatusObjectID & "'")
		End If
	End Sub
#End Region

#Region "Properties"
	Public ReadOnly Property FromStatusObjectID() As String
		Get
			Return mstrStatusFromObjID
		End Get
	End Property

	Public ReadOnly Property ToStatusObjectID() As String
		Get
			Return mstrStatusToObjID
		End Get
	End Property

	Public ReadOnly Property IsNormal() As Boolean
		Get
			Return mblnNormal
		End Get
	End Property

	Public ReadOnly Property IsNormalText() As String
		Get
			Dim strText As String
			' Returns "Normal" for normal transitions and an empty string otherwise.
			If IsNormal = True Then
				strText = "Normal"
			Else
				strText = ""
			End If
			Return strText
		End Get
	End Property

#End Region

End Class
