' Describes an access profile made of a class name, a dot-separated resource mask, a default
' access level, an access list and an update level. It also provides the comparison and audit
' helpers used when profiles are created, changed or deleted. For the ITEMS class the mask is read
' through ITEMSResourceMask, whose first segment names an item type and whose second names an
' object type. ProfileNameResolved turns each mask segment into a readable name through the cache
' and appends fixed markers to segments that do not resolve. The validity checks then search the
' resolved text for those markers.
#Region " Imports "

Imports System
Imports System.Runtime.Serialization

#End Region

<Serializable()>
Public Class ResourceAccessProfile
	Inherits CimeraObject

	Private mstrObjID As String
	Private mstrClass As String
	Private mstrProfileName As String
	Private meUACC As ge_AccessLevel				' Default Access
	Private mzAccessList As ResourceACL				' List of acl entries
	Private mintUpdateLevel As Integer

	''' <summary>
	''' Both markers are appended by ProfileNameResolved and searched for by IsITEMSFieldValid and
	''' IsITEMSStatusValid, so their text must stay the same in all three places.
	''' </summary>
	Private Const mcstrInvalidFieldResolvedMessage As String = " [*** Field invalid for the Item Type ***]"
	Private Const mcstrInvalidStatusResolvedMessage As String = " [*** Status invalid for the Item Type ***]"

	Public Enum ProfileClass
		ITEMS
		BUCKETS
		VALIDLINKS
	End Enum

	''' <summary>
	''' These must equal the enum member names and the stored class text, since the Class property
	''' maps one to the other by string.
	''' </summary>
	Public Shared ITEMS As String = "ITEMS"
	Public Shared BUCKETS As String = "BUCKETS"
	Public Shared VALIDLINKS As String = "VALIDLINKS"

	Public Sub New(ByVal rstrObjID As String,
				   ByVal rstrClass As String,
				   ByVal rstrProfileName As String,
				   ByVal reUACC As ge_AccessLevel,
				   ByVal rzAccessList As ResourceACL,
				   ByVal rintUpdateLevel As Integer)
		' The id, class and mask are stored in upper case, so the Class mapping matches whatever
		' case the caller used.
		mstrObjID = rstrObjID.ToUpper
		mstrClass = rstrClass.ToUpper
		mstrProfileName = rstrProfileName.ToUpper
		meUACC = reUACC
		mzAccessList = rzAccessList
		mintUpdateLevel = rintUpdateLevel
	End Sub

	''' <summary>
	''' Produces a blank profile with empty strings, Undefined access and no access list. Its Class
	''' property throws, because the empty class matches none of the three names.
	''' </summary>
	Public Shared Function NewSkeleton() As ResourceAccessProfile
		Return New ResourceAccessProfile("",
										 "",
										 "",
										 ge_AccessLevel.Undefined,
										 Nothing,
										 0)
	End Function

	Public Sub New(ByVal info As SerializationInfo,
				   ByVal context As StreamingContext)
		Me.New(New SerializedObject(info.GetString("BASE")))
	End Sub

	''' <summary>
	''' The stored order is id, name, access level, access list, class, update level. This matches
	''' SerializeObject rather than the main constructor's parameter order. Values are taken as
	''' stored, without upper-casing.
	''' </summary>
	Public Sub New(ByVal rzSO As SerializedObject)
		mstrObjID = rzSO.GetString(0)
		mstrProfileName = rzSO.GetString(1)
		meUACC = CType(rzSO.GetString(2), ge_AccessLevel)
		mzAccessList = New ResourceACL(rzSO.GetSO(3))
		mstrClass = rzSO.GetString(4)
		mintUpdateLevel = CType(rzSO.GetString(5), Integer)
	End Sub

	Public Overrides Function SerializeObject() As SerializedObject
		Return New SerializedObject(Me.GetType.Name, Nothing, mstrObjID, mstrProfileName, meUACC, mzAccessList, mstrClass, mintUpdateLevel)
	End Function

	Public Overrides ReadOnly Property ObjectID() As String
		Get
			Return mstrObjID
		End Get
	End Property

	''' <summary>
	''' Produces text such as [id]  Class(ITEMS)  Resource(resolved mask), resolving through the
	''' cache on every call.
	''' </summary>
	Public Overloads Function ToString(ByVal rzCache As CacheBase) As String
		Return "[" & mstrObjID &
			   "]  Class(" & mstrClass &
			   ")  Resource(" & Me.ProfileNameResolved(rzCache) &
			   ")"
	End Function

	Public Overrides Function ToString() As String
		Return mstrClass & "/" & mstrProfileName
	End Function

	Public ReadOnly Property ClassName() As String
		Get
			Return mstrClass
		End Get
	End Property

	''' <summary>
	''' Any class text other than the three names throws InvalidObjectStateException.
	''' </summary>
	Public ReadOnly Property [Class]() As ProfileClass
		Get
			Select Case mstrClass
				Case ITEMS
					Return ProfileClass.ITEMS
				Case BUCKETS
					Return ProfileClass.BUCKETS
				Case VALIDLINKS
					Return ProfileClass.VALIDLINKS
				Case Else
					Throw New InvalidObjectStateException("mstrClass", mstrClass)
			End Select
		End Get
	End Property

	Public ReadOnly Property ProfileName() As String
		Get
			Return mstrProfileName
		End Get
	End Property

	''' <summary>
	''' Splits the mask on dots, resolves each segment through the cache, then joins the segments
	''' again with dots.
	''' </summary>
	Public ReadOnly Property ProfileNameResolved(ByVal rzCache As CacheBase) As String
		Get
			Dim zProfileNameArr As Strings
			Dim zProfileNameResolved As Strings
			Dim zItemType As ItemType
			Dim zFieldOrStatus As String
			Dim zResolvedFieldOrStatus As String

			zProfileNameArr = New Strings(Me.ProfileName, "."c, True)
			zProfileNameResolved = New Strings

			zItemType = Nothing
			' Only ITEMS masks have an item type. For other classes, wildcard item types or types
			' missing from the cache it stays Nothing, and every segment then falls through to the
			' plain reference resolution below.
			If mstrClass = ITEMS Then
				zItemType = Me.ITEMSResourceMask.ItemType(rzCache)
			End If

			For Each zFieldOrStatus In zProfileNameArr

				Select Case True
					' Field names come from the item fields when the mask covers items, otherwise
					' from the version fields when it covers versions. A field that is not found,
					' or a mask that covers neither, keeps the raw text and gets the invalid-field
					' marker.
					Case CacheBase.IsField(zFieldOrStatus) AndAlso Me.Class = ProfileClass.ITEMS AndAlso zItemType IsNot Nothing
						zResolvedFieldOrStatus = zFieldOrStatus
						'  resolve from item type if possible
						If Me.ITEMSResourceMask.MaskCoversItems Then
							If zItemType.CIFields.Exists(zFieldOrStatus) Then
								zResolvedFieldOrStatus = zItemType.CIFields.Item(zFieldOrStatus).Name
							End If
						ElseIf Me.ITEMSResourceMask.MaskCoversVersions Then
							If zItemType.CIVFields.Exists(zFieldOrStatus) Then
								zResolvedFieldOrStatus = zItemType.CIVFields.Item(zFieldOrStatus).Name
							End If
						End If
						If zResolvedFieldOrStatus = zFieldOrStatus Then
							zResolvedFieldOrStatus &= mcstrInvalidFieldResolvedMessage
						End If
						zProfileNameResolved.Add(zResolvedFieldOrStatus)
					Case CacheBase.IsStatus(zFieldOrStatus) AndAlso Me.Class = ProfileClass.ITEMS AndAlso zItemType IsNot Nothing
						' The segment is wrapped in caret delimiters for ResolveObjectReferences
						' and the carets are trimmed afterwards. The marker is added only when the
						' item type's life cycle is in the cache and does not list this status, so
						' an unknown life cycle leaves the status unmarked.
						zResolvedFieldOrStatus = rzCache.ResolveObjectReferences("^" & zFieldOrStatus & "^").Trim("^"c)
						'  if status, we need to resolve life cycle, if known
						If rzCache.LifeCycles.Exists(zItemType.LifeCycleObjectId) Then
							' validate the status against the lifecycle
							If (rzCache.LifeCycles.Item(zItemType.LifeCycleObjectId).GetAllStatusIDs.Contains(zFieldOrStatus)) = False Then
								zResolvedFieldOrStatus &= mcstrInvalidStatusResolvedMessage
							End If
						End If
						zProfileNameResolved.Add(zResolvedFieldOrStatus)
					Case Else
						zProfileNameResolved.Add(rzCache.ResolveObjectReferences("^" & zFieldOrStatus & "^").Trim("^"c))
				End Select


			Next

			Return zProfileNameResolved.ToString(".")
		End Get

	End Property

	Public ReadOnly Property UACC() As ge_AccessLevel
		Get
			Return meUACC
		End Get
	End Property

	Public ReadOnly Property AccessList() As ResourceACL
		Get
			Return mzAccessList
		End Get
	End Property

	Public Property UpdateLevel() As Integer
		Get
			Return mintUpdateLevel
		End Get
		Set(ByVal value As Integer)
			mintUpdateLevel = value
		End Set
	End Property

	Public Sub SetObjectID(ByVal rstrObjID As String)
		mstrObjID = rstrObjID.ToUpper
	End Sub

	''' <summary>
	''' Compares the class, mask, default access and access list; the object id and update level are
	''' not part of the comparison.
	''' </summary>
	Public Function IsChanged(ByVal rzOriginalProfile As ResourceAccessProfile) As Boolean
		If Me.ClassName <> rzOriginalProfile.ClassName OrElse Me.ProfileName <> rzOriginalProfile.ProfileName OrElse Me.UACC <> rzOriginalProfile.UACC OrElse Me.AccessList.IsChanged(rzOriginalProfile.AccessList) = True Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Returns Nothing for BUCKETS and VALIDLINKS, and throws through Class for any other class
	''' text.
	''' </summary>
	Public Function ITEMSResourceMask() As ITEMSResourceMask
		If [Class] = ProfileClass.ITEMS Then
			Return New ITEMSResourceMask(Me.ProfileName)
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Each call re-resolves the whole mask through the cache, and the marker search ignores case.
	''' </summary>
	Public Function IsITEMSFieldValid(ByVal rzcache As CacheBase) As Boolean
		If Me.ProfileNameResolved(rzcache).IndexOf(mcstrInvalidFieldResolvedMessage, StringComparison.OrdinalIgnoreCase) > -1 Then
			Return False
		End If
		Return True
	End Function

	Public Function IsITEMSStatusValid(ByVal rzcache As CacheBase) As Boolean
		If Me.ProfileNameResolved(rzcache).IndexOf(mcstrInvalidStatusResolvedMessage, StringComparison.OrdinalIgnoreCase) > -1 Then
			Return False
		End If
		Return True
	End Function


	Public Function GetAuditDetailsForCreate() As FieldActionsList
		Dim zChanges As New FieldActionsList
		zChanges.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Class", "", Me.ClassName))
		zChanges.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Resource Mask", "", Me.ProfileName))
		zChanges.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Default Access", "", Me.UACC.ToString))
		Return zChanges
	End Function

	Public Function GetAuditDetailsForDelete() As FieldActionsList
		Dim zChanges As New FieldActionsList
		zChanges.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Class", Me.ClassName, ""))
		zChanges.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Resource Mask", Me.ProfileName, ""))
		zChanges.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Default Access", Me.UACC.ToString, ""))
		Return zChanges
	End Function

	''' <summary>
	''' Records only differences in class, mask and default access; changes to the access list
	''' produce no entry here.
	''' </summary>
	Public Function GetAuditDetailsForUpdate(ByVal rzOriginalProfile As ResourceAccessProfile) As FieldActionsList
		Dim zChanges As New FieldActionsList
		If rzOriginalProfile.ClassName <> Me.ClassName Then
			zChanges.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Class", rzOriginalProfile.ClassName, Me.ClassName))
		End If
		If rzOriginalProfile.ProfileName <> Me.ProfileName Then
			zChanges.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Resource Mask", rzOriginalProfile.ProfileName, Me.ProfileName))
		End If
		If rzOriginalProfile.UACC <> Me.UACC Then
			zChanges.Add(New FieldAction(FieldAction.FieldChangeType.eNormal, "Default Access", rzOriginalProfile.UACC.ToString, Me.UACC.ToString))
		End If
		Return zChanges
	End Function

End Class

''' <summary>
''' Example: ABC.CIV.X gives item type id ABC and object type CIV, so MaskCoversVersions is True and
''' MaskCoversItems is False. A mask with no dot gives an empty object type, which IsObjectTypeValid
''' accepts but which covers neither items nor versions.
''' </summary>
Public Class ITEMSResourceMask

	Private mstrResourceMask As String

	Public Sub New(ByVal rstrResourceMask As String)
		mstrResourceMask = rstrResourceMask
	End Sub

	Public ReadOnly Property ItemTypeID() As String
		Get
			Return mstrResourceMask.Split("."c)(0)
		End Get
	End Property

	Public ReadOnly Property ItemType(ByVal rzcache As CacheBase) As ItemType
		Get
			' A wildcard item type matches no single type, so no type is returned.
			If Me.ItemTypeID = "*" OrElse Me.ItemTypeID = "**" Then
				Return Nothing
			End If
			If rzcache.CITypes.Exists(Me.ItemTypeID) = False Then
				Return Nothing
			End If
			Return rzcache.CITypes.Item(Me.ItemTypeID)
		End Get
	End Property

	Public Function IsObjectTypeValid() As Boolean
		Select Case ObjectType
			Case "", "*", "**", "CI", "CIV", "CIS", "PROMOTE"
				Return True
			Case Else
				Return False
		End Select
	End Function

	Public Function IsPromote() As Boolean
		Return ObjectType.ToUpper = "PROMOTE"
	End Function

	Public ReadOnly Property ObjectType() As String
		Get
			Dim aryElements As String() = mstrResourceMask.Split("."c)
			If aryElements.Length > 1 Then
				Return aryElements(1)
			End If
			Return ""
		End Get
	End Property

	Public ReadOnly Property MaskCoversItems() As Boolean
		Get
			Select Case ObjectType
				' CIS counts as covering items but not versions, while the wildcards cover both.
				Case "CI", "CIS", "*", "**"
					Return True
				Case Else
					Return False
			End Select
		End Get
	End Property

	Public ReadOnly Property MaskCoversVersions() As Boolean
		Get
			Select Case ObjectType
				Case "CIV", "*", "**"
					Return True
				Case Else
					Return False
			End Select
		End Get
	End Property

End Class
