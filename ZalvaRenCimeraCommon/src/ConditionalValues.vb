''' <summary>
''' An ordered list of rules, each "condition | value" or "condition | value | message". The first
''' rule whose condition is true supplies the value.
''' </summary>
<Serializable> _
Public Class ConditionalValues
    Inherits Strings

    Public Sub New()

    End Sub

    Public Sub New(ByVal rstrDelimitedConditionalValuesString As String, _
                   ByVal rchrDelimiter As Char)

        ' Splits the delimited string and appends each piece as one rule, keeping its order.
        Me.Add(rstrDelimitedConditionalValuesString, rchrDelimiter)
    End Sub

    ''' <summary>
    ''' Adds the items in a ConditionalValues Object to the end of the ConditionalValues
    ''' </summary>
    ''' <param name="rzConditionalValues"></param>
    ''' <remarks></remarks>
    Public Overloads Sub Add(ByVal rzConditionalValues As ConditionalValues)
        ' Rules are appended after the existing ones, so they are tried after them.
        For Each rstrItem As String In rzConditionalValues
            Me.Add(rstrItem)
        Next
    End Sub

    Public Overloads Sub Add(ByVal rstrDelimitedConditionalValuesString As String, _
        ByVal rchrDelimiter As Char)

        Dim zConditionalValues As New Strings(rstrDelimitedConditionalValuesString, rchrDelimiter, True)

        For Each rstrItem As String In zConditionalValues
            Me.Add(rstrItem)
        Next
    End Sub

    Public Sub New(ByVal rzSO As SerializedObject)
        MyBase.New(rzSO)
    End Sub

    Public Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
        MyBase.New(rzXMLSerializedObject)
    End Sub

    ''' <summary>
    ''' Empty entries are skipped. If no rule matches, the result keeps MatchingRule False and an
    ''' empty value and message. It does not fall back to the field default.
    ''' </summary>
    Public Function Evaluate(ByVal rstrFieldID As String, _
                             ByVal rzFieldDef As FieldDef, _
                             ByVal rzCache As CacheBase, _
                             ByVal rzEvaluator As ExpressionEvaluator, _
                             ByVal rzFieldDefs As FieldDefCollection, _
                             ByVal rzDisplayItems As FormDisplayItemCollection, _
                             ByVal rzFieldValues As FieldDataCollection) As ConditionalValuesEvaluationResult

        Dim zEvaluationResult As ConditionalValuesEvaluationResult

        Try

            'create an initial result which uses the default value
            zEvaluationResult = New ConditionalValuesEvaluationResult()

            'go through each conditional value until we find a matching rule
            For Each rstrConditionalValue As String In Me
                If rstrConditionalValue <> "" Then
                    ' A rule is split on every "|", so no part may contain a pipe. For example, "A
                    ' = 1 | Yes | Set" gives 3 parts, and a fourth pipe makes the rule invalid.
                    Dim strRuleElements As String() = rstrConditionalValue.Split("|"c)
                    If strRuleElements.Length < 2 OrElse strRuleElements.Length > 3 Then
                        Throw New ConditionalValueEvaluationException(rstrConditionalValue, rstrFieldID, "Invalid conditional value format. Correct format is 'condition | value' or 'condition | value | message'")
                    End If
                    Dim strCondition As String = strRuleElements(0).Trim()
                    Dim strValue As String = strRuleElements(1).Trim()

                    'resolve the condition - ok if it fails
                    strCondition = ReferenceResolver.ResolveForEvaluation(strCondition, rzFieldDefs, rstrFieldID, True, rzEvaluator.WorkingCalendar, rzEvaluator.User, rzFieldValues)

                    ' Only the condition of a matching rule leads to its value being resolved and
                    ' evaluated. Values of earlier rules that did not match are never touched.
                    If rzEvaluator.EvaluateToBoolean(strCondition) = True Then

                        'Build the result for this matching rule, evaluating the value only
                        zEvaluationResult.MatchingRule = True
                        zEvaluationResult.EvaluatedValue = rzEvaluator.EvaluateToString( _
                            ReferenceResolver.ResolveForEvaluation(strValue, rzFieldDefs, rstrFieldID, True, rzEvaluator.WorkingCalendar, rzEvaluator.User, rzFieldValues))

                        'Add the message if it exists
                        If strRuleElements.Length = 3 Then
                            ' The message is returned trimmed but is not resolved or evaluated
                            ' here.
                            zEvaluationResult.Message = strRuleElements(2).Trim()
                        End If
                        'Exit the For-Next loop as we have found the first matching rule
                        Exit For

                    End If
                End If
            Next

        Catch zCVEvalEx As ConditionalValueEvaluationException
            'just re-throw the error
            Throw
        Catch ex As Exception
            'convert to better exception type
            Throw New ConditionalValueEvaluationException(Me.ToString(), rstrFieldID, ex.ToString())
        End Try

        ' Any exception that is not already a ConditionalValueEvaluationException has been wrapped
        ' in one above. Callers therefore only need to catch that type.
        Return zEvaluationResult

    End Function


    ''' <summary>
    ''' Validate the conditional values and returns an error string if any issues are found
    ''' </summary>
    ''' <param name="rstrFieldID"></param>
    ''' <param name="rzFieldDef"></param>
    ''' <param name="rzCache"></param>
    ''' <param name="rzEvaluator"></param>
    ''' <param name="rzFieldDefs"></param>
    ''' <param name="rzFieldValues"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ValidateConditionalValues(ByVal rstrFieldID As String, _
                             ByVal rzFieldDef As FieldDef, _
                             ByVal rzCache As CacheBase, _
                             ByVal rzEvaluator As ExpressionEvaluator, _
                             ByVal rzFieldDefs As FieldDefCollection, _
                             ByVal rzFieldValues As FieldDataCollection) As String

        ' Checks every rule, not just up to the first match, and returns the first problem found.
        ' It does not throw for format or resolution errors.
        For Each rstrConditionalValue As String In Me
            If rstrConditionalValue <> "" Then
                Dim strRuleElements As String() = rstrConditionalValue.Split("|"c)
                If strRuleElements.Length < 2 OrElse strRuleElements.Length > 3 Then
                    Return "Invalid conditional value format. Correct format is 'condition | value' or 'condition | value | message'"
                End If
                Dim strCondition As String = strRuleElements(0).Trim()
                Dim strValue As String = strRuleElements(1).Trim()

                Dim strResolvedCondition As String
                Try
                    'resolve the condition - ok if it fails
                    strResolvedCondition = ReferenceResolver.ResolveForEvaluation(strCondition, rzFieldDefs, rstrFieldID, True, rzEvaluator.WorkingCalendar, rzEvaluator.User, rzFieldValues)
                Catch ex As Exception
                    Return "Error resolving references for Condition '" & strCondition & "'.  Exception: " & ex.Message()
                End Try

                ' Only ExpressionEvaluatorException becomes an error string; any other exception
                ' from evaluation propagates to the caller.
                Try
                    'Evaluate but don't use the result, just need to check for errors here
                    rzEvaluator.EvaluateToBoolean(strResolvedCondition)
                Catch exEval As ExpressionEvaluatorException
                    Return "Evaluation of Condition '" & strCondition & "' (resolved to '" & strResolvedCondition & "') failed. Exception: " & exEval.Message()
                End Try

                Try
                    'resolve the value.  Don't need to check the result.  Just need to catch and return any resolution errors
                    ReferenceResolver.ResolveForEvaluation(strValue, rzFieldDefs, rstrFieldID, True, rzEvaluator.WorkingCalendar, rzEvaluator.User, rzFieldValues)
                Catch ex As Exception
                    Return "Error resolving references for Value '" & strValue & "'.  Exception: " & ex.Message()
                End Try

                'check message if one is provided
                If strRuleElements.Length = 3 Then
                    Dim strMessage As String = strRuleElements(2).Trim()
                    Try
                        'resolve the value.  Don't need to check the result.  Just need to catch and return any resolution errors
                        ReferenceResolver.ResolveForEvaluation(strMessage, rzFieldDefs, rstrFieldID, True, rzEvaluator.WorkingCalendar, rzEvaluator.User, rzFieldValues)
                    Catch ex As Exception
                        Return "Error resolving references for Message '" & strMessage & "'.  Exception: " & ex.Message()
                    End Try
                End If
            End If

        Next
        ' An empty string means no problems were found, and this includes an empty rule list.
        Return ""
    End Function

End Class
