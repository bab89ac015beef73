''' <summary>
''' Specialises Thresholds for a single field. Both methods add four symbolic keys before delegating
''' to the base class, which substitutes them into each condition: [ISREADONLY_CONDITIONAL],
''' [ISREADONLY_DISPLAY], [ISREADONLY_SECURITY] and [ISMANDATORY]. ValidateThresholds fills every
''' key with 'true', so conditions that use these keys can be resolved and evaluated without real
''' field state. GetColours instead quotes the field's actual flags through Boolean.ToString, giving
''' 'True' or 'False'. The field definition is passed through so that references resolve against the
''' current field, and the constructors simply forward to Thresholds.
''' </summary>
<Serializable()> Public Class FieldThresholds
	Inherits Thresholds

	Public Sub New()
	End Sub

	''' <param name="rstrDelimitedThresholdString">Delimited string of a single or multiple thresholds separated by rchrDelimiter parameter</param>
	''' <param name="rchrDelimiter">Delimiting character</param>
	Sub New(ByVal rstrDelimitedThresholdString As String, ByVal rchrDelimiter As Char)
		MyBase.New(rstrDelimitedThresholdString, rchrDelimiter)
	End Sub

	Public Sub New(ByVal rzSO As SerializedObject)
		MyBase.New(rzSO)
	End Sub ' New

	Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
		MyBase.New(rzXMLSerializedObject)
	End Sub ' New

	Public Function ValidateThresholds(ByVal rzFieldDef As FieldDef, ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection) As String

		Dim zExtraSymbolics As New StringCollection

		zExtraSymbolics.Add("'true'", "[ISREADONLY_CONDITIONAL]")
		zExtraSymbolics.Add("'true'", "[ISREADONLY_DISPLAY]")
		zExtraSymbolics.Add("'true'", "[ISREADONLY_SECURITY]")
		zExtraSymbolics.Add("'true'", "[ISMANDATORY]")

		Return MyBase.ValidateThresholds(rzFieldDef, rzEvaluator, rzFieldDefs, zExtraSymbolics)

	End Function


	Public Shadows Function GetColours(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDef As FieldDef, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldValues As FieldDataCollection, ByVal rblnIsReadOnly_Conditional As Boolean, ByVal rblnIsReadOnly_Security As Boolean, ByVal rblnIsReadOnly_Display As Boolean, ByVal rblnIsMandatory As Boolean) As ThresholdColours

		Dim zExtraSymbolics As New StringCollection

		zExtraSymbolics.Add("'" & rblnIsReadOnly_Conditional.ToString & "'", "[ISREADONLY_CONDITIONAL]")
		zExtraSymbolics.Add("'" & rblnIsReadOnly_Security.ToString & "'", "[ISREADONLY_SECURITY]")
		zExtraSymbolics.Add("'" & rblnIsReadOnly_Display.ToString & "'", "[ISREADONLY_DISPLAY]")
		zExtraSymbolics.Add("'" & rblnIsMandatory.ToString & "'", "[ISMANDATORY]")

		Return MyBase.GetColours(rzEvaluator, rzFieldDef, rzFieldDefs, rzFieldValues, zExtraSymbolics)

	End Function

End Class
