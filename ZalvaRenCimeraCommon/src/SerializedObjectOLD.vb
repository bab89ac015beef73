''' <summary>
''' Holds an object in a delimited text form and converts it both ways: a class name, an optional
''' serialized base class, and a list of string values. Each part is written as Chr(1), the text,
''' then Chr(2), in a fixed order: class name, base class, then each value. The string constructor
''' parses that layout back into the same three fields. The Get methods read values by index and
''' treat an empty string as a missing value.
''' </summary>
Public Class SerializedObjectOLD

#Region " Private Class-level Variables "

	Private mstrClassName As String
	Private mzSerializedBaseClass As SerializedObject
	Private mzValues As New Strings

#End Region

#Region " Private Constructors "

	'No-arg constructor forces use of either overloaded constructor
	Private Sub New()

		MyBase.New()

	End Sub

#End Region

#Region " Public Constructors "

	''' <summary>
	''' Nothing becomes an empty string, which the Get methods read back as null. An
	''' ICimeraSerializable value is stored as its own serialized text. Any other value goes through
	''' CType to String.
	''' </summary>
	Public Sub New(ByVal rstrClassName As String, ByVal rzSerializedBaseClass As SerializedObject, ByVal ParamArray roValues As Object())

		MyBase.New()
		mstrClassName = rstrClassName
		mzSerializedBaseClass = rzSerializedBaseClass
		For Each oValue As Object In roValues
			Select Case True
				Case oValue Is Nothing
					mzValues.Add("")
				Case TypeOf oValue Is String
					mzValues.Add(CType(oValue, String))
				Case TypeOf oValue Is ICimeraSerializable
					mzValues.Add(CType(oValue, ICimeraSerializable).SerializeObject.ToString)
				Case Else
					mzValues.Add(CType(oValue, String))
			End Select
		Next

	End Sub

	Public Sub New(ByVal rstrSerializedString As String)

		MyBase.New()

		Dim zCurrentValue As System.Text.StringBuilder
		Dim lngState, lngFields As Integer
		Dim chrCurrent As Char

		' Counts delimited fields from one: field 1 is the class name, field 2 is the base class,
		' and every later field is a value.
		lngFields = 1
		'State Machine
		'0 = Outside serialized object
		'1 = Parsing field
		' 2+ = Within 2 or more nested Serialized objects
		lngState = 0
		zCurrentValue = New System.Text.StringBuilder
		For Each chrCurrent In rstrSerializedString.ToCharArray
			Select Case lngState
				Case 0
					If chrCurrent = Chr(1) Then
						'Start collecting data
						lngState = 1
					ElseIf chrCurrent = " "c Then
						'Do nothing
					Else
						Throw New BadSerializedDataException
					End If
				Case 1
					If chrCurrent = Chr(2) Then
						'Current value is complete
						Select Case lngFields
							Case 1
								'Class name
								mstrClassName = zCurrentValue.ToString
							Case 2
								'Base class
								If zCurrentValue.Length > 0 Then
									' An empty second field leaves the base class as Nothing,
									' which mirrors how ToString writes a missing base.
									mzSerializedBaseClass = New SerializedObject(zCurrentValue.ToString)
								End If
							Case Else
								'Field value
								mzValues.Add(zCurrentValue.ToString)
						End Select
						lngFields += 1
						zCurrentValue = New System.Text.StringBuilder
						lngState = 0
					Else
						zCurrentValue.Append(chrCurrent)
						' A Chr(1) inside a field starts a nested serialized object. Raising the
						' depth keeps that object's own Chr(2) markers from ending the outer field
						' early.
						If chrCurrent = Chr(1) Then
							lngState = 2
						End If
					End If
				' Each nested Chr(1) adds one to the depth and each Chr(2) takes one away. Once
				' the depth is back to 1, the next Chr(2) closes the field.
				Case Else
					zCurrentValue.Append(chrCurrent)
					If chrCurrent = Chr(1) Then
						lngState += 1
					ElseIf chrCurrent = Chr(2) Then
						lngState -= 1
					End If
			End Select

		Next

	End Sub

#End Region

#Region " ToString "

	Public Overrides Function ToString() As String

		Dim zResult As New System.Text.StringBuilder
		Dim strBaseClass As String

		strBaseClass = ""
		If Not mzSerializedBaseClass Is Nothing Then strBaseClass = mzSerializedBaseClass.ToString

		'Class Name
		zResult.Append(Chr(1) & mstrClassName & Chr(2) & Chr(1) & strBaseClass & Chr(2))

		'Values
		For Each strValue As String In mzValues
			zResult.Append(Chr(1))
			zResult.Append(strValue)
			zResult.Append(Chr(2))
		Next

		Return zResult.ToString

	End Function

#End Region

#Region " Properties "

	Public ReadOnly Property ClassName() As String
		Get
			Return mstrClassName
		End Get
	End Property

	Public ReadOnly Property SerializedBaseClass() As SerializedObject
		Get
			Return mzSerializedBaseClass
		End Get
	End Property

	Public ReadOnly Property Values() As Strings
		Get
			Return mzValues
		End Get
	End Property

	Public Function GetString(ByVal rintIndex As Integer) As String

		If mzValues(rintIndex) = "" Then
			GetString = ""
		Else
			GetString = mzValues(rintIndex)
		End If

	End Function


	Public Function GetInt(ByVal rintIndex As Integer) As Integer

		' An empty string counts as null here, so it returns 0 instead of being passed to CInt.
		If mzValues(rintIndex) = "" Then
			GetInt = 0
		Else
			GetInt = CInt(mzValues(rintIndex))
		End If

	End Function

	Public Function GetBool(ByVal rintIndex As Integer) As Boolean

		If mzValues(rintIndex) = "" Then
			GetBool = False
		Else
			GetBool = CBool(mzValues(rintIndex))
		End If

	End Function

	Public Function GetSO(ByVal rintIndex As Integer) As SerializedObject

		If mzValues(rintIndex) = "" Then
			GetSO = Nothing
		Else
			GetSO = New SerializedObject(mzValues(rintIndex))
		End If

	End Function

	Public Function IsNull(ByVal rintIndex As Integer) As Boolean

		Return (mzValues(rintIndex) = "")

	End Function

#End Region

End Class
