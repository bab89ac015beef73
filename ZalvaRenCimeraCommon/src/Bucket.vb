' Defines a cached bucket object, which holds a name, a description and a list of item type IDs,
' and a collection that keys buckets by object ID. A bucket can be rebuilt from three forms: a
' positional SerializedObject (ID, cache level, name, description and type list at indices 0 to
' 4), named XML nodes, or binary serialization, which unwraps a "BASE" string into a
' SerializedObject. Audit lists and validation compare a bucket field by field with an earlier
' copy or with the cache. Lookups in the collection try the object ID first and then fall back to
' a case-insensitive name search.
Option Strict On

'****************************************************
'*
'*  CLASSES:    BucketCollection, Bucket
'*
'*  PURPOSE:    To hold Buckets.
'*
'****************************************************
<Serializable()> _
Public Class BucketCollection
	Inherits SerializableKeyedCollectionBase

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)
	End Sub

	''' <summary>
	''' Rebuilds one member from its serialized form and stores it under its object ID through Add.
	''' </summary>
	Protected Overrides Sub NewMember(ByVal rzSO As SerializedObject)
		Me.Add(New Bucket(rzSO))
	End Sub

	Public Sub Add(ByVal rzBucket As Bucket)
		AddItem(rzBucket, rzBucket.ObjectID)
	End Sub

	Public Sub AddReplace(ByVal rzBucket As Bucket)
		AddReplaceItem(rzBucket, rzBucket.ObjectID)
	End Sub

	''' <summary>
	''' The returned collection is new but holds the same Bucket instances, not copies. The type ID
	''' is upper-cased here and again in IsTypeInBucket.
	''' </summary>
	Public Function GetAllBucketsForType(ByVal rstrTypeObjID As String) As BucketCollection
		Dim bcnRet As New BucketCollection
		For Each bktBucket As Bucket In Me
			If bktBucket.IsTypeInBucket(rstrTypeObjID.ToUpper) = True Then
				bcnRet.Add(bktBucket)
			End If
		Next
		GetAllBucketsForType = bcnRet
	End Function

	Default Public Overloads ReadOnly Property Item(ByVal rintIndex As Integer) As Bucket
		Get
			Return CType(MyBase.Item(rintIndex), Bucket)
		End Get
	End Property

	Default Public Overloads ReadOnly Property Item(ByVal rstrObjID As String) As Bucket
		Get
			Return CType(MyBase.Item(rstrObjID), Bucket)
		End Get
	End Property

	''' <summary>
	''' Names come in the collection's enumeration order, and duplicates are not removed.
	''' </summary>
	Public Function GetBucketNames() As Strings
		Dim bckNames As New Strings
		For Each bktBucket As Bucket In Me
			bckNames.Add(bktBucket.Name)
		Next
		Return bckNames
	End Function

	''' <summary>
	''' A Nothing list gives an empty collection, and IDs that are not present are skipped without
	''' error.
	''' </summary>
	Public Function GetBucketsFromBucketIDs(ByVal rzBucketIDs As KeyList) As BucketCollection
		Dim rseRet As New BucketCollection
		If rzBucketIDs Is Nothing Then Return rseRet

		For Each strBucketId As String In rzBucketIDs
			If Me.Exists(strBucketId) Then
				rseRet.Add(Me.Item(strBucketId))
			End If
		Next
		Return rseRet
	End Function

	''' <summary>
	''' The trimmed text is tried as an object ID before it is tried as a name, so text that matches
	''' one bucket's ID returns that bucket even if another bucket has that text as its name.
	''' Nothing as input throws on Trim.
	''' </summary>
	Public Function FindByNameOrId(ByVal rNameOrId As String) As Bucket

		rNameOrId = rNameOrId.Trim

		If Me.Exists(rNameOrId) Then
			FindByNameOrId = Me.Item(rNameOrId)
		Else
			FindByNameOrId = Me.FindByName(rNameOrId)
		End If

	End Function

	''' <summary>
	''' Returns the first bucket whose name matches ordinally, ignoring case, or Nothing when none
	''' matches.
	''' </summary>
	Public Function FindByName(ByVal rName As String) As Bucket
		rName = rName.Trim

		For Each bucket As Bucket In Me

			If bucket.Name.Equals(rName, StringComparison.OrdinalIgnoreCase) Then
				Return bucket
			End If

		Next
		Return Nothing
	End Function


End Class

<Serializable()> _
Public Class Bucket
	Inherits CacheObject

	Public Const OBJECTID_PREFIX As String = "BKT"
	Private mstrName As String
	Private mstrDesc As String
	''' <summary>
	''' Every constructor sets this to a KeyList instance and never leaves it Nothing, so members
	''' such as IsTypeInBucket and CacheValidation can use it without a null check.
	''' </summary>
	Private mzValidItemTypes As KeyList

	Public Sub New(ByVal rstrObjID As String, ByVal rstrName As String, ByVal rstrDesc As String, ByVal rzValidItemTypes As KeyList, ByVal rintLastCacheUpdateLevel As Integer)
		MyBase.New(rstrObjID, rintLastCacheUpdateLevel)
		mstrName = rstrName
		mstrDesc = rstrDesc
		If rzValidItemTypes Is Nothing Then
			mzValidItemTypes = New KeyList
		Else
			mzValidItemTypes = rzValidItemTypes
		End If
	End Sub

	Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
		' The binary serialization payload is the "BASE" string, which is turned back into a
		' SerializedObject and passed to the positional constructor.
		Me.New(New SerializedObject(info.GetString("BASE")))
	End Sub

	Public Sub New(ByVal rzSO As SerializedObject)
		' The indices must match the array order in SerializeObject: 0 ID, 1 cache update level, 2
		' name, 3 description, 4 type list.
		MyBase.New(rzSO.GetString(0), rzSO.GetInt(1))
		mstrName = rzSO.GetString(2)
		mstrDesc = rzSO.GetString(3)
		mzValidItemTypes = New KeyList(rzSO.GetSO(4))
	End Sub

	Public Overrides Function SerializeObject() As SerializedObject
		' The order of this array defines the indices that the SerializedObject constructor reads
		' back.
		Return New SerializedObject(Me.GetType.Name, Nothing, New Object() {mstrObjID, Me.CacheUpdateLevel, mstrName, mstrDesc, mzValidItemTypes})
	End Function

	'xml serialization
	Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
		' XML values are read by node name, so their order is free. The cache level is stored as
		' text and converted back here.
		MyBase.new(rzXMLSerializedObject.GetValue("ObjID"), Convert.ToInt32(rzXMLSerializedObject.GetValue("CacheUpdateLevel")))
		mstrName = rzXMLSerializedObject.GetValue("Name")
		mstrDesc = rzXMLSerializedObject.GetValue("Description")
		mzValidItemTypes = New KeyList(rzXMLSerializedObject.GetSerializedObject("ValidTypes"))
	End Sub

	Public Overrides Function XMLSerializeObject(rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
		Return rzXMLSerializer.CreateObjectNode(Me.GetType().Name, Nothing, New Xml.XmlNode() {rzXMLSerializer.CreateNode("ObjID", mstrObjID),
																											rzXMLSerializer.CreateNode("Name", mstrName),
																											rzXMLSerializer.CreateNode("Description", mstrDesc),
																											rzXMLSerializer.CreateNode("ValidTypes", CType(mzValidItemTypes, ICimeraSerializableXML)),
																											rzXMLSerializer.CreateNode("CacheUpdateLevel", CStr(Me.CacheUpdateLevel))})
	End Function


	Public Function IsTypeInBucket(ByVal rstrTypeObjID As String) As Boolean
		' Only the query is upper-cased, so a stored key matches only if the KeyList holds it in
		' upper case.
		Return mzValidItemTypes.Contains(rstrTypeObjID.ToUpper)
	End Function

	Public Overrides Function CacheType() As String
		Return "Bucket"
	End Function

	Public Overrides Function CacheObjectName() As String
		Return Me.Name
	End Function

	Public Overrides Function GetObjectIdPrefix() As String
		Return OBJECTID_PREFIX
	End Function

	Public Function Clone() As Bucket
		' Clones by a serialize round trip, so the clone gets its own new KeyList built from the
		' serialized type list.
		Return New Bucket(Me.SerializeObject)
	End Function

	Public Overrides Function GetAuditDetailsForCreate(ByVal rzCache As CacheBase) As FieldActionsList
		Dim zRet As New FieldActionsList
		' For a create, every old value is blank. The delete audit below mirrors this with blank
		' new values.
		zRet.Add(FieldAction.FieldChangeType.eNormal, "ObjectID", "", Me.ObjectID)
		zRet.Add(FieldAction.FieldChangeType.eNormal, "Name", "", Me.Name)
		zRet.Add(FieldAction.FieldChangeType.eNormal, "Description", "", Me.Description)
		zRet.AddResolve(rzCache, "Valid Item Types", Nothing, Me.ValidItemTypes)
		Return zRet
	End Function

	Public Overrides Function GetAuditDetailsForDelete(ByVal rzCache As CacheBase) As FieldActionsList
		Dim zRet As New FieldActionsList
		zRet.Add(FieldAction.FieldChangeType.eNormal, "ObjectID", Me.ObjectID, "")
		zRet.Add(FieldAction.FieldChangeType.eNormal, "Name", Me.Name, "")
		zRet.Add(FieldAction.FieldChangeType.eNormal, "Description", Me.Description, "")
		zRet.AddResolve(rzCache, "Valid Item Types", Me.ValidItemTypes, Nothing)
		Return zRet
	End Function

	''' <summary>Return the modification history between two Bucket Objects</summary>
	''' <param name="rzOriginalObject">The original Cache Object.</param>
	''' <returns>The set of Fields modified between the two Buckets.</returns>
	Public Overrides Function GetAuditDetailsForUpdate(ByVal rzCache As CacheBase, ByVal rzOriginalObject As CacheObject) As FieldActionsList
		' The cast throws InvalidCastException if the original object is not a Bucket.
		Dim zOriginalBucket As Bucket = CType(rzOriginalObject, Bucket)

		Dim zRet As New FieldActionsList
		zRet.Add(FieldAction.FieldChangeType.eNormal, "ObjectID", zOriginalBucket.ObjectID, Me.ObjectID)
		zRet.Add(FieldAction.FieldChangeType.eNormal, "Name", zOriginalBucket.Name, Me.Name)
		zRet.Add(FieldAction.FieldChangeType.eNormal, "Description", zOriginalBucket.Description, Me.Description)

		zRet.AddResolve(rzCache, "Valid Item Types", zOriginalBucket.ValidItemTypes, Me.ValidItemTypes)

		Return zRet
	End Function

	Public Function IsChanged(rzOriginalBucket As Bucket) As Boolean

		' Name and description are compared case-sensitively, and the type lists are compared only
		' through their ToString text.
		If Me.ObjectID <> rzOriginalBucket.ObjectID OrElse
			Me.Name <> rzOriginalBucket.Name OrElse
			Me.Description <> rzOriginalBucket.Description OrElse
			Me.ValidItemTypes.ToString <> rzOriginalBucket.ValidItemTypes.ToString Then

			Return True
		Else
			Return False
		End If

	End Function

	''' <summary>
	''' Gathers every error instead of stopping at the first one, so one pass can report several
	''' problems.
	''' </summary>
	Public Overrides Sub CacheValidation(rzCache As CacheBase, rzCacheMsgs As CacheValidationMessages)
		Dim strValue As String
		strValue = ValidateObjectId(Me.ObjectID)
		If strValue <> "" Then rzCacheMsgs.AddError(strValue)

		strValue = ValidateName(Me.Name)
		If strValue <> "" Then rzCacheMsgs.AddError(strValue)

		If IsNameUnique(rzCache) = False Then
			rzCacheMsgs.AddError("Name must be unique. There is another Bucket with the name " & Name)
		End If

		strValue = ValidateDescription(Me.Description)
		If strValue <> "" Then rzCacheMsgs.AddError(strValue)

		' A type ID that is missing gets only the "must exist" error. Only types that exist are
		' checked for IsCreatable.
		For Each strTypeObjID As String In ValidItemTypes
			If rzCache.CITypes.Exists(strTypeObjID) = False Then
				rzCacheMsgs.AddError("All of the Bucket's Item Types must exist. Item Type with ID '" & strTypeObjID & "' not found")
			Else
				If rzCache.CITypes.Item(strTypeObjID).IsCreatable = False Then
					rzCacheMsgs.AddError("All of the Bucket's Item Types must be creatable. '" & rzCache.CITypes.Item(strTypeObjID).Name & "' is not creatable")
				End If
			End If
		Next
	End Sub

	Public Overloads Shared Function ValidateObjectId(rstrObjId As String) As String
		Return CacheObject.ValidateObjectId(rstrObjId, OBJECTID_PREFIX)
	End Function

	''' <summary>
	''' Skips the bucket that has the given ID, so a bucket never clashes with itself. The
	''' comparison is through ToUpper, so "Spare" and "SPARE" on different buckets make this return
	''' False.
	''' </summary>
	Public Overloads Shared Function IsNameUnique(ByVal rstrName As String, ByVal rstrObjId As String, ByVal rzCache As CacheBase) As Boolean
		For Each zBucket As Bucket In rzCache.Buckets
			If zBucket.ObjectID <> rstrObjId Then
				If zBucket.Name.ToUpper = rstrName.ToUpper Then
					Return False
				End If
			End If
		Next
		Return True
	End Function

	Public Overloads Function IsNameUnique(ByVal rzCache As CacheBase) As Boolean
		Return IsNameUnique(Me.Name, Me.ObjectID, rzCache)
	End Function

	Public ReadOnly Property Name() As String
		Get
			Return mstrName
		End Get
	End Property

	Public ReadOnly Property Description() As String
		Get
			Return mstrDesc
		End Get
	End Property

	Public ReadOnly Property ValidItemTypes As KeyList
		Get
			Return mzValidItemTypes
		End Get
	End Property

End Class
