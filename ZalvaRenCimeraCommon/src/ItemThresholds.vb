''' <summary>
''' Thresholds for a whole item rather than one field. Both methods pass Nothing for the field
''' definition and the symbolic keys, so no current field is supplied and no substitution happens.
''' The delimited-string constructor adds entries through the base Add, and Clone copies the list by
''' round-tripping it through SerializeObject.
''' </summary>
<Serializable()> Public Class ItemThresholds
	Inherits Thresholds

	Public Sub New()
	End Sub

	''' <param name="rstrDelimitedThresholdString">Delimited string of a single or multiple thresholds separated by rchrDelimiter parameter</param>
	''' <param name="rchrDelimiter">Delimiting character</param>
	Public Sub New(ByVal rstrDelimitedThresholdString As String, ByVal rchrDelimiter As Char)
		MyBase.New()
		MyBase.Add(rstrDelimitedThresholdString, rchrDelimiter)
	End Sub

	Public Function Clone() As ItemThresholds
		Return New ItemThresholds(SerializeObject)
	End Function

	Public Sub New(ByVal rzSO As SerializedObject)
		MyBase.New(rzSO)
	End Sub ' New

	Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
		MyBase.New(rzXMLSerializedObject)
	End Sub ' New


	Public Shadows Function ValidateThresholds(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection) As String
		Return MyBase.ValidateThresholds(Nothing, rzEvaluator, rzFieldDefs, Nothing)
	End Function


	Public Shadows Function GetColours(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldValues As FieldDataCollection) As ThresholdColours

		Return MyBase.GetColours(rzEvaluator, Nothing, rzFieldDefs, rzFieldValues, Nothing)

	End Function
End Class
