''' <summary>
''' Keeps threshold strings of the form "condition | backcolour | forecolour" and turns them into
''' colours. GetColours walks the entries in order and skips blank ones. For each entry it
''' substitutes the extra symbolic keys regardless of case, resolves field references and evaluates
''' the condition, then returns the first true entry's colours, or empty colours. A malformed entry
''' it reaches throws ThresholdEvaluationException. ValidateThresholds repeats these steps without
''' field values and returns the first error message, or "". A colour is "#RRGGBB" hex or a name
''' that Color.FromName recognises, and "" gives Color.Empty.
''' </summary>
<Serializable> Public MustInherit Class Thresholds
	Inherits Strings

	Public Sub New()
	End Sub

	''' <param name="rstrDelimitedThresholdString">Delimited string of a single or multiple thresholds separated by rchrDelimiter parameter</param>
	''' <param name="rchrDelimiter">Delimiting character</param>
	Sub New(ByVal rstrDelimitedThresholdString As String, ByVal rchrDelimiter As Char)
		Add(rstrDelimitedThresholdString, rchrDelimiter)
	End Sub

	Public Overloads Sub Add(ByVal rzThresholds As Thresholds)
		For Each thresh As String In rzThresholds
			Add(thresh)
		Next
	End Sub

	Public Overloads Sub Add(ByVal rstrDelimitedThresholdString As String, ByVal rchrDelimiter As Char)
		Dim zThresholds As New Strings(rstrDelimitedThresholdString, rchrDelimiter, True)
		For Each thresh As String In zThresholds
			Add(thresh)
		Next
	End Sub


	Public Sub New(ByVal rzSO As SerializedObject)
		MyBase.new(rzSO)
	End Sub ' New

	Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
		MyBase.New(rzXMLSerializedObject)

	End Sub ' New


	Protected Function GetColours(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDef As FieldDef, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldValues As FieldDataCollection, ByVal rzExtraSymbolics As StringCollection) As ThresholdColours

		Dim zColours As New ThresholdColours

		Dim strParts() As String
		For Each strColouring As String In Me
            If strColouring.Trim() <> "" Then
                strParts = strColouring.Split("|"c)

                If strParts.Length <> 3 Then
                    Throw New ThresholdEvaluationException("Illegal Threshold format of '" & strColouring & "'.  Threshold format is 'condition | backcolour | forecolour'")
                End If

                Dim strCondition As String = strParts(0).Trim()

                If strCondition = "" Then
                    Throw New ThresholdEvaluationException("Threshold condition must be supplied. Threshold format is 'condition | backcolour | forecolour'")
                End If

                Dim strBackColour As String = strParts(1).Trim()
                Dim strForeColour As String = strParts(2).Trim()

                Dim strModifiedCondition = strCondition

                If rzExtraSymbolics IsNot Nothing Then
                    For Each key As String In rzExtraSymbolics.Keys
                        ' Each key found in the condition is replaced by its value. Replace here
                        ' is ordinal and ignores case.
                        strModifiedCondition = strModifiedCondition.Replace(key, rzExtraSymbolics(key), StringComparison.OrdinalIgnoreCase)
                    Next
                End If

                Try
                    Dim strCurrentFieldDefID As String = ""
                    If rzFieldDef IsNot Nothing Then strCurrentFieldDefID = rzFieldDef.ID
                    strModifiedCondition = ReferenceResolver.ResolveForEvaluation(strModifiedCondition, rzFieldDefs, strCurrentFieldDefID, True, rzEvaluator.WorkingCalendar, rzEvaluator.User, rzFieldValues)
                Catch ex As InvalidFieldReferenceException
                    Throw New ThresholdEvaluationException("Threshold condition '" & strCondition & "' contains invalid field reference. Error: " & ex.Message)
                End Try

                Dim blnConditionTrue As Boolean = False

                Try
                    blnConditionTrue = rzEvaluator.EvaluateToBoolean(strModifiedCondition)
                Catch ex As ExpressionEvaluatorException
                    Throw New ThresholdEvaluationException("Error evaluating Threshold condition '" & strCondition & "'. Error: " & ex.Message)
                End Try

                If blnConditionTrue Then
                    Try
                        zColours.BackColour = ConvertStringToColour(strBackColour)
                    Catch ex As Exception
                        Throw New ThresholdEvaluationException("Error determining Threshold Backcolour '" & strBackColour & "'. Error: " & ex.Message)
                    End Try
                    Try
                        zColours.ForeColour = ConvertStringToColour(strForeColour)
                    Catch ex As Exception
                        Throw New ThresholdEvaluationException("Error determining Threshold Forecolour '" & strForeColour & "'. Error: " & ex.Message)
                    End Try

                    Return zColours
                End If
            End If
		Next

		Return zColours

	End Function


	Protected Function ValidateThresholds(ByVal rzFieldDef As FieldDef, ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection, ByVal rzExtraSymbolics As StringCollection) As String

        If rzExtraSymbolics Is Nothing Then rzExtraSymbolics = New StringCollection

		For Each strThreshold As String In Me
			Dim strError As String = ValidateThreshold(strThreshold, rzFieldDef, rzFieldDefs, rzEvaluator, rzExtraSymbolics)
			If strError <> "" Then Return strError
		Next

		Return ""

	End Function

	Private Function ValidateThreshold(ByVal rstrThreshold As String, ByVal rzFieldDef As FieldDef, ByVal rzFieldDefs As FieldDefCollection, ByVal rzEvaluator As ExpressionEvaluator, ByVal rzExtraSymbolics As StringCollection) As String
		If rstrThreshold.Trim = "" Then Return ""

		Dim strParts() As String = rstrThreshold.Split("|"c)

		If strParts.Length <> 3 Then
			Return "Illegal colouring format of '" & rstrThreshold & "'. Colouring format is 'condition | backcolour | forecolour'"
		End If

		Dim strCondition As String = strParts(0).Trim()

		If strCondition = "" Then
			Return "Colouring condition must be supplied. Colouring format is 'condition | backcolour | forecolour'"
		End If

		Dim strBackColour As String = strParts(1).Trim()
		Dim strForeColour As String = strParts(2).Trim()

		Dim strModifiedCondition = strCondition

		' As in GetColours, the keys here are matched without regard to case.
		For Each key As String In rzExtraSymbolics.Keys
			strModifiedCondition = strModifiedCondition.Replace(key, rzExtraSymbolics(key), StringComparison.OrdinalIgnoreCase)
		Next

		Try
			If rzFieldDef IsNot Nothing Then
				strModifiedCondition = ReferenceResolver.ResolveForEvaluation(strModifiedCondition, rzFieldDefs, rzFieldDef.ID, True, rzEvaluator.WorkingCalendar, rzEvaluator.User, Nothing)
			Else
				strModifiedCondition = ReferenceResolver.ResolveForEvaluation(strModifiedCondition, rzFieldDefs, "", False, rzEvaluator.WorkingCalendar, rzEvaluator.User, Nothing)
			End If
		Catch ex As InvalidFieldReferenceException
			Return "Colouring condition '" & strCondition & "' contains invalid field reference. Error: " & ex.Message
		End Try

		Try
			rzEvaluator.EvaluateToBoolean(strModifiedCondition)
		Catch ex As ExpressionEvaluatorException
			Return "Error evaluating colouring condition '" & strCondition & "'. Error: " & ex.Message
		End Try

		If Not IsColourDefinitionValid(strBackColour) Then Return "Invalid colouring backcolour '" & strBackColour & "'."
		If Not IsColourDefinitionValid(strForeColour) Then Return "Invalid colouring forecolour '" & strForeColour & "'."
        Return ""
	End Function


	Public Function IsColourDefinitionValid(ByVal rstrColour As String) As Boolean
		Try
			ConvertStringToColour(rstrColour)
		Catch ex As Exception
			Return False
		End Try
		Return True
	End Function

	Public Shared Function ConvertStringToColour(ByVal rstrColour As String) As Drawing.Color

		If rstrColour = "" Then
			Return Drawing.Color.Empty
		ElseIf rstrColour.StartsWith("#") Then
			Return Drawing.Color.FromArgb(CInt("&H" & rstrColour.Substring(1, 2)), CInt("&H" & rstrColour.Substring(3, 2)), CInt("&H" & rstrColour.Substring(5, 2)))
		Else
			Dim zColor As Drawing.Color = System.Drawing.Color.FromName(rstrColour.ToLower)
			If (zColor.Name = rstrColour.ToLower) Then
				Throw New ThresholdEvaluationException("Invalid colour '" & rstrColour & "' specified")
			Else
				Return zColor
			End If
		End If
	End Function


End Class
