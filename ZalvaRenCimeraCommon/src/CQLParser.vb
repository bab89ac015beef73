''' <summary>
''' Turns CQL query text into a CIQuery plus the item type it searches, checking every type, field,
''' value and link name against the cache. The text is tokenised once, and the resulting token
''' stream is the only state shared by the parsing methods: each one reads from the current token
''' and advances past what it used, so they must run in token order. The header (Find, type,
''' optional Item or Version, Where) is read first; the criteria are then arranged into a QueryBlock
''' tree by operator precedence. A link condition's bracketed subquery is copied into its own stream
''' and parsed recursively as a full query, then matched to a valid link. Internal ParserException
''' errors are rewrapped as CQLParserException at the public entry point.
''' </summary>
Public Class CQLParser
	''' <summary>
	''' Reads a complete query from the stream: 'Find', an item type, an optional Item or Version
	''' keyword, then either end of stream or 'Where' followed by criteria. Also used on a link's
	''' subquery stream, so a subquery must start with 'Find' too.
	''' </summary>
	Private Shared Function AnalyseQuery(rzTokens As ParserTokenStream, rzCache As CacheBase) As CiQueryAndItemType
		Dim rzItemType As ItemType = Nothing

		' InitialPos is reported here because there is no token to take a position from; for a
		' subquery stream it points just after the opening parenthesis.
		If rzTokens.EOF Then Throw New ParserException($"No query provided at position {rzTokens.InitialPos.ToString}")

		If TypeOf rzTokens.GetCurrentToken Is parserToken_FIND Then
			rzTokens.ConsumeToken()
		Else
			Throw New ParserException($"Query must start with 'Find'. Position {rzTokens.GetCurrentToken.Pos.ToString}")
		End If

		If rzTokens.EOF Then Throw New ParserException($"No Item Type specified. Position {rzTokens.GetEOFPos.ToString}")

		If TypeOf (rzTokens.GetCurrentToken) Is ParserToken_String Then
			Dim strName As String = rzTokens.GetCurrentToken.Value
			' An exact key in CITypes is tried first, using the upper-cased text as the key.
			If rzCache.CITypes.Exists(strName.ToUpper) Then
				rzItemType = rzCache.CITypes.BuiltItemTypes(strName.ToUpper)
			Else
				' Otherwise the type's name or its reporting view name may be given, compared
				' without case; the first built type that matches either one is used.
				For Each rzIT As ItemType In rzCache.CITypes.BuiltItemTypes
					If rzIT.Name.ToUpper = strName.ToUpper Then
						rzItemType = rzIT
						Exit For
					End If

					If rzIT.ReportingDbViewName.ToUpper = strName.ToUpper Then
						rzItemType = rzIT
						Exit For
					End If
				Next

				If rzItemType Is Nothing Then
					Throw New ParserException($"No Item Type '{strName}' found. Position {rzTokens.GetCurrentToken.Pos.ToString}")
				End If
			End If

			rzTokens.ConsumeToken()
		Else
			Throw New ParserException($"Expected an Item Type at position {rzTokens.GetCurrentToken.Pos.ToString}")
		End If

		' The keyword after the type is optional; any other token is left for the 'Where' check
		' below.
		Dim blnVersion As Boolean = False

		If Not rzTokens.EOF Then
			If TypeOf (rzTokens.GetCurrentToken) Is parserToken_ITEM Then
				rzTokens.ConsumeToken()
			ElseIf TypeOf (rzTokens.GetCurrentToken) Is parserToken_VERSION Then
				blnVersion = True
				rzTokens.ConsumeToken()
			End If
		End If

		' GetPreviousToken here is the Version keyword just consumed, so the error points at it.
		If blnVersion AndAlso Not rzItemType.IsVersionable Then Throw New ParserException($"Item Type '{rzItemType.Name}' is not versionable. Position {rzTokens.GetPreviousToken.Pos.ToString}")

		' Supplemental types are wrapped in the built-in version or non-version type chosen by the
		' keyword, so later field and link lookups see both sets of definitions.
		If rzItemType.Category = ItemType.CategoryType.Supplemental Then
			If blnVersion Then
				rzItemType = New ItemType(rzCache.CITypes("TYP:$VER"), rzItemType)
			Else
				rzItemType = New ItemType(rzCache.CITypes("TYP:$NONVER"), rzItemType)
			End If
		End If

		' Restricts results to the chosen type: a root type matches any object with a type, a
		' non-creatable type matches any of its descendants, and a creatable type matches only
		' itself.
		Dim rzTypeCriteria As QueryCondition
		If rzItemType.IsRoot Then
			rzTypeCriteria = New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.eISNOTNULL)
		ElseIf Not rzItemType.IsCreatable Then
			rzTypeCriteria = New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.eIN, rzCache.CITypes.GetDescendents(rzItemType.ObjectID))
		Else
			rzTypeCriteria = New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.eEQ, rzItemType.ObjectID)
		End If

		' The object type of the query follows the keyword: versions when Version was given, items
		' otherwise.
		Dim rzQuery As CIQuery
		If blnVersion Then
			rzQuery = New CIQuery(CIObject.CIObjectType.CIVersion, ge_CIDetail.eNone, ge_CIDetail.ePartialLinks, ge_CIDetail.eObjectSpec)
		Else
			rzQuery = New CIQuery(CIObject.CIObjectType.CI, ge_CIDetail.ePartialLinks, ge_CIDetail.eNone, ge_CIDetail.eNone)
		End If

		' With no Where clause, the type restriction is the whole criteria.
		If rzTokens.EOF Then
			rzQuery.Criteria = rzTypeCriteria
			Return New CiQueryAndItemType With {.Query = rzQuery, .ItemType = rzItemType}
		End If

		' Anything after the type (and keyword) other than 'Where' is an error, including a stray
		' keyword.
		If TypeOf rzTokens.GetCurrentToken Is parserToken_WHERE Then
			rzTokens.ConsumeToken()
		Else
			Throw New ParserException($"No 'Where' clause specified. Expected at position {rzTokens.GetCurrentToken.Pos.ToString}")
		End If

		If rzTokens.EOF Then Throw New ParserException($"No criteria specified following 'Where' clause. Position {rzTokens.GetEOFPos.ToString}")

		' The type restriction is always ANDed with the user's criteria, so a criteria block can
		' never widen the result beyond the chosen type.
		rzQuery.Criteria = New QueryAND(rzTypeCriteria, ParseCriteria(rzTokens, rzCache, rzItemType, blnVersion))

		Return New CiQueryAndItemType With {.Query = rzQuery, .ItemType = rzItemType}
	End Function

	''' <summary>
	''' Public entry point. Tokenising and parsing errors come back as CQLParserException with a
	''' prefix saying which stage failed.
	''' </summary>
	Public Shared Function Parse(rstrCQL As String, rzCache As CacheBase) As CiQueryAndItemType
		Dim rzTokeniser As New CQLTokenizer(rstrCQL)

		Dim rzTokens As ParserTokenStream
		Try
			rzTokens = rzTokeniser.GetTokens
		Catch ex As CQLTokenizer.TokenizerException
			Throw New CQLParserException("Invalid Query structure: " & ex.Message)
		End Try

		Try
			Return AnalyseQuery(rzTokens, rzCache)
		Catch ex As ParserException
			Throw New CQLParserException("Invalid Query syntax: " & ex.Message)
		Catch ex As ParserTokenStream.NoMoreTokensException
			Throw New CQLParserException("Invalid Query structure: This is an unusual error - please report to ZalvaRen Support if you encounter it and include a screenshot of this message." & vbNewLine & ex.ToString)
		End Try
	End Function

	''' <summary>
	''' Converts the criteria after 'Where' into one QueryBlock using an operator stack: conditions
	''' go to an output queue in postfix order, then the queue is evaluated on a stack. Parentheses
	''' and NOT come before a condition; a closing parenthesis, AND or OR must follow it.
	''' </summary>
	Private Shared Function ParseCriteria(rzTokens As ParserTokenStream, rzCache As CacheBase, rzItemType As ItemType, rblnVersion As Boolean) As QueryBlock
		' Count of open parentheses not yet closed; used to reject an unmatched ')' as it is read
		' and an unclosed '(' at the end.
		Dim intParenLevel As Integer = 0
		' Holds QueryBlock conditions and logical operator tokens in postfix order; the evaluation
		' loop tells them apart by type.
		Dim rzOutput As New Queue
		Dim rzOperators As New OperatorStack

		Do While Not rzTokens.EOF
			' Any number of '(' and NOT tokens may precede a condition; both are stacked as
			' logical operators.
			Do While TypeOf rzTokens.GetCurrentToken Is ParserToken_OpenParenthesis OrElse TypeOf rzTokens.GetCurrentToken Is parsertoken_NOT
				If TypeOf rzTokens.GetCurrentToken Is ParserToken_OpenParenthesis Then intParenLevel += 1
				rzOperators.Push(CType(rzTokens.ConsumeToken, parserToken_LogicalOperator))
			Loop

			If Not TypeOf rzTokens.GetCurrentToken Is ParserToken_String Then Throw New ParserException("Expected a field or link name at position " & rzTokens.GetCurrentToken.Pos.ToString)

			Dim blnLinkCondition As Boolean = False

			' A name followed directly by '(' is a link name with a subquery rather than a field
			' name. TokensRemaining is checked first so the next index exists.
			If rzTokens.TokensRemaining > 1 AndAlso TypeOf rzTokens(rzTokens.CurrentTokenIndex + 1) Is ParserToken_OpenParenthesis Then
				rzOutput.Enqueue(ParseLinkCondition(rzCache, rzTokens, rzItemType, rblnVersion))
				blnLinkCondition = True
			End If

			If Not blnLinkCondition Then
				Dim rzToken As ParserToken = rzTokens.GetCurrentToken
				Dim strField As String = rzToken.Value
				Dim strKey As String = strField.ToUpper
				Dim rzFieldDef As FieldDef = Nothing

				' For a version query, version fields are searched before item fields, so a
				' version field wins when both would match.
				If rblnVersion Then
					For Each rzFDI As FormDisplayItem In rzItemType.CIVDisplayItems
						If rzFDI.DisplaysAField Then
							' Display item labels are checked without exiting the loop, so two
							' labels matching the same text raise the 'Multiple field matches'
							' error.
							If strKey = rzFDI.DisplayItemLabelText.ToUpper OrElse strKey = rzFDI.LabelText.ToUpper Then
								Dim rzFD As FieldDef = rzItemType.CIVFields(rzFDI.ObjectID)
								If rzFD.Type = FieldDef.FieldType.Text OrElse rzFD.Type = FieldDef.FieldType.History Then Throw New ParserException($"Cannot query for long text field '{strField}'. Position {rzToken.Pos.ToString}")
								If rzFieldDef IsNot Nothing Then Throw New ParserException($"Multiple field matches for '{strField}'. Try using Field Id instead. Position {rzToken.Pos.ToString}")
								rzFieldDef = rzFD
							End If
						End If
					Next

					For Each rzFD As FieldDef In rzItemType.CIVFields
						' A field already matched through its label is skipped, so matching it
						' again by ID or name does not count as a duplicate.
						If rzFD IsNot rzFieldDef Then
							' The ID is compared with the upper-cased input as it stands; a name
							' is compared without case. The loop stops at the first ID or name
							' match.
							If strKey = rzFD.ID OrElse strKey = rzFD.Name.ToUpper Then
								If rzFD.Type = FieldDef.FieldType.Text OrElse rzFD.Type = FieldDef.FieldType.History Then Throw New ParserException($"Cannot query for long text field '{strField}'. Position {rzToken.Pos.ToString}")
								If rzFieldDef IsNot Nothing Then Throw New ParserException($"Multiple field matches for '{strField}'. Try using Field Id instead. Position {rzToken.Pos.ToString}")
								rzFieldDef = rzFD
								Exit For
							End If
						End If
					Next
				End If

				' Item fields are searched only when no version field matched, in the same order:
				' labels first, then ID or name.
				If rzFieldDef Is Nothing Then
					For Each rzFDI As FormDisplayItem In rzItemType.CIDisplayItems
						If rzFDI.DisplaysAField Then
							If strKey = rzFDI.DisplayItemLabelText.ToUpper OrElse strKey = rzFDI.LabelText.ToUpper Then
								Dim rzFD As FieldDef = rzItemType.CIFields(rzFDI.ObjectID)
								If rzFD.Type = FieldDef.FieldType.Text OrElse rzFD.Type = FieldDef.FieldType.History Then Throw New ParserException($"Cannot query for long text field '{strField}'. Position {rzToken.Pos.ToString}")
								If rzFieldDef IsNot Nothing Then Throw New ParserException($"Multiple field matches for '{strField}'. Try using Field Id instead. Position {rzToken.Pos.ToString}")
								rzFieldDef = rzFD
							End If
						End If
					Next

					For Each rzFD As FieldDef In rzItemType.CIFields
						If rzFD IsNot rzFieldDef Then
							If strKey = rzFD.ID OrElse strKey = rzFD.Name.ToUpper Then
								If rzFD.Type = FieldDef.FieldType.Text OrElse rzFD.Type = FieldDef.FieldType.History Then Throw New ParserException($"Cannot query for long text field '{strField}'. Position {rzToken.Pos.ToString}")
								If rzFieldDef IsNot Nothing Then Throw New ParserException($"Multiple field matches for '{strField}'. Try using Field Id instead. Position {rzToken.Pos.ToString}")
								rzFieldDef = rzFD
								Exit For
							End If
						End If
					Next
				End If

				If rzFieldDef Is Nothing Then Throw New ParserException($"No field for type '{rzItemType.Name}' matches '{strField}'. Position {rzToken.Pos.ToString}")

				' ParseFieldCondition consumes the field name itself, which is still the current
				' token here.
				rzOutput.Enqueue(ParseFieldCondition(rzCache, rzFieldDef, rzTokens))
			End If

			' Ending the stream straight after a condition is valid; the leftover operators are
			' flushed after the loop.
			If rzTokens.EOF Then Exit Do

			' Each ')' moves operators to the output until its matching '(' and then drops that
			' '('.
			Do While Not rzTokens.EOF AndAlso TypeOf rzTokens.GetCurrentToken Is ParserToken_CloseParenthesis
				' A ')' with no open '(' is rejected before the stack is searched, so the Peek
				' loop below always finds a '('.
				If intParenLevel < 1 Then Throw New ParserException("Mismatched parentheses")

				Do Until TypeOf rzOperators.Peek Is ParserToken_OpenParenthesis
					rzOutput.Enqueue(rzOperators.Pop)
				Loop
				rzOperators.Pop()
				rzTokens.ConsumeToken()
				intParenLevel -= 1
			Loop

			If rzTokens.EOF Then Exit Do

			' Between conditions only AND or OR is accepted; a NOT or a field name here is an
			' error.
			If TypeOf rzTokens.GetCurrentToken Is parserToken_AND OrElse TypeOf rzTokens.GetCurrentToken Is parserToken_OR Then
				Dim rzLogOp As parserToken_LogicalOperator = rzTokens.ConsumeToken
				If rzTokens.EOF Then Throw New ParserException($"Condition expected following logical operator. Position {rzTokens.GetEOFPos.ToString}")

				' Only stacked operators with strictly higher precedence are output first. An
				' equal one stays, so A OR B OR C becomes A B C OR OR and groups as A OR (B OR C).
				Do While Not rzOperators.Count = 0 AndAlso rzOperators.Peek.Precedence > rzLogOp.Precedence
					rzOutput.Enqueue(rzOperators.Pop)
				Loop

				rzOperators.Push(rzLogOp)
			Else
				Throw New ParserException("Logical operator (AND or OR) expected at position " & rzTokens.GetCurrentToken.Pos.ToString)
			End If
		Loop

		' Leftover open parentheses mean a '(' was never closed.
		If intParenLevel > 0 Then Throw New ParserException("Mismatched parentheses")

		' Remaining operators are output last, top of stack first.
		Do While rzOperators.Count > 0
			rzOutput.Enqueue(rzOperators.Pop)
		Loop

		' Evaluates the postfix queue: each condition is pushed, and each operator replaces its
		' operands on the stack with the combined block. For A B AND, A and B are pushed, then AND
		' pops both and pushes one QueryAND.
		Dim rzQueryStack As New Stack
		Do While rzOutput.Count > 0
			If TypeOf rzOutput.Peek Is QueryBlock Then
				rzQueryStack.Push(rzOutput.Dequeue)
			Else
				Dim rzOper As parserToken_LogicalOperator = CType(rzOutput.Dequeue, parserToken_LogicalOperator)
				Select Case True
					Case TypeOf rzOper Is parserToken_AND
						rzQueryStack.Push(New QueryAND(CType(rzQueryStack.Pop, QueryBlock), CType(rzQueryStack.Pop, QueryBlock)))
					Case TypeOf rzOper Is parserToken_OR
						rzQueryStack.Push(New QueryOR(CType(rzQueryStack.Pop, QueryBlock), CType(rzQueryStack.Pop, QueryBlock)))
					Case TypeOf rzOper Is parsertoken_NOT
						Dim rzQueryBlock As QueryBlock
						rzQueryBlock = rzQueryStack.Pop
						' NOT flips the flag on the block below it rather than wrapping it, so NOT
						' NOT A leaves A's flag as it was.
						rzQueryBlock.NOT = Not rzQueryBlock.NOT
						rzQueryStack.Push(rzQueryBlock)
				End Select
			End If
		Loop

		' After a well-formed expression exactly one block is left: the root of the criteria tree.
		Return rzQueryStack.Pop
	End Function

	''' <summary>
	''' Reads one condition starting at the field name: the name, a comparison operator, then a
	''' value, a bracketed list of values, or nothing, according to the operator's kind. Each value
	''' is checked and translated for the field before being stored.
	''' </summary>
	Private Shared Function ParseFieldCondition(rzCache As CacheBase, rzFieldDef As FieldDef, rzTokens As ParserTokenStream) As QueryCondition
		Dim strField As String = CType(rzTokens.ConsumeToken, ParserToken_String).Value

		If rzTokens.EOF Then Throw New ParserException("Conditional operator expected but end of query text reached. Position " & rzTokens.GetEOFPos.ToString)

		If Not TypeOf rzTokens.GetCurrentToken Is ParserToken_Operator Then Throw New ParserException("Conditional operator not found at position " & rzTokens.GetCurrentToken.Pos.ToString)

		' The operator is inspected before it is consumed so a Like error can report its position.
		Dim rzOper As ParserToken_Operator = rzTokens.GetCurrentToken

		' Like and InLike are blocked for boolean, number and object formats. The field type is
		' checked after the format and overrides it: an unrestricted selection list is always
		' allowed and a restricted one never is.
		If TypeOf rzOper Is parserToken_LIKE OrElse TypeOf rzOper Is parserToken_INLIKE Then
			Dim blnOK As Boolean = True

			Select Case rzFieldDef.Format
				Case FieldDef.FieldFormat.Boolean, FieldDef.FieldFormat.Float, FieldDef.FieldFormat.Integer, FieldDef.FieldFormat.CimeraObject
					blnOK = False
			End Select

			Select Case rzFieldDef.Type
				Case FieldDef.FieldType.SelectionListRestricted
					blnOK = False
				Case FieldDef.FieldType.SelectionListUnrestricted
					blnOK = True
			End Select

			If Not blnOK Then Throw New ParserException("Cannot specify 'Like' for field '" & strField & "'. Position " & rzTokens.GetCurrentToken.Pos.ToString)
		End If

		' Consumes the operator, leaving the first value or '(' as the current token.
		rzTokens.ConsumeToken()

		If TypeOf rzOper Is ParserToken_Operator_SingleValue Then
			If rzTokens.EOF Then Throw New ParserException($"Value expected at position {rzTokens.GetEOFPos.ToString}")

			If Not TypeOf rzTokens.GetCurrentToken Is ParserToken_String Then Throw New ParserException($"Value expected at position {rzTokens.GetCurrentToken.Pos.ToString}")

			Dim strValue As String = CType(rzTokens.ConsumeToken, ParserToken_String).Value

			' GetPreviousToken is the value just consumed, so a bad value reports its own
			' position.
			Return New QueryCondition(rzFieldDef.ID, rzOper.ToQueryOperator, CheckAndTranslateValue(rzCache, rzFieldDef, strField, strValue, rzTokens.GetPreviousToken))
		ElseIf TypeOf rzOper Is ParserToken_Operator_MultipleValues Then
			If rzTokens.EOF Then Throw New ParserException($"List of multiple values must be preceded by '('. Position {rzTokens.GetEOFPos.ToString}")

			If Not TypeOf rzTokens.GetCurrentToken Is ParserToken_OpenParenthesis Then Throw New ParserException($"List of multiple values must be preceded by '('. Position {rzTokens.GetCurrentToken.Pos.ToString}")

			rzTokens.ConsumeToken()

			Dim rzStrings As New Strings

			If rzTokens.EOF Then Throw New ParserException($"Value expected at position {rzTokens.GetEOFPos.ToString}")

			If Not TypeOf rzTokens.GetCurrentToken Is ParserToken_String Then Throw New ParserException($"Value expected at position {rzTokens.GetCurrentToken.Pos.ToString}")

			Dim strValue As String = rzTokens.ConsumeToken.Value
			rzStrings.Add(CheckAndTranslateValue(rzCache, rzFieldDef, strField, strValue, rzTokens.GetPreviousToken))

			' Stops at ')' or end of stream; after each value only a comma may continue the list.
			Do Until rzTokens.EOF OrElse TypeOf rzTokens.GetCurrentToken Is ParserToken_CloseParenthesis
				If Not TypeOf rzTokens.GetCurrentToken Is ParserToken_Comma Then Throw New ParserException($"Value separator ',' expected at position {rzTokens.GetCurrentToken.Pos.ToString}")
				rzTokens.ConsumeToken()
				If rzTokens.EOF Then Throw New ParserException($"Value expected at position {rzTokens.GetEOFPos.ToString}")
				If Not TypeOf rzTokens.GetCurrentToken Is ParserToken_String Then Throw New ParserException($"Value expected at position {rzTokens.GetCurrentToken.Pos.ToString}")
				strValue = CType(rzTokens.ConsumeToken, ParserToken_String).Value
				rzStrings.Add(CheckAndTranslateValue(rzCache, rzFieldDef, strField, strValue, rzTokens.GetPreviousToken))
			Loop

			' Reaching the end here means the closing ')' is missing.
			If rzTokens.EOF Then Throw New ParserException($"Value separator ',' expected at position {rzTokens.GetEOFPos.ToString}")

			' Consumes the closing ')'.
			rzTokens.ConsumeToken()

			Return New QueryCondition(rzFieldDef.ID, rzOper.ToQueryOperator, rzStrings)
		Else
			' Operators that are neither single- nor multiple-value take no value.
			Return New QueryCondition(rzFieldDef.ID, rzOper.ToQueryOperator)
		End If
	End Function

	''' <summary>
	''' Validates a condition value against the field's format and type and returns it in the form
	''' the query stores. Numbers are normalised, names of types, buckets, statuses, groups and
	''' users become object IDs, dates and times become the Cimera string forms, and selection list
	''' values take the list's own spelling.
	''' </summary>
	Private Shared Function CheckAndTranslateValue(rzCache As CacheBase, rzFieldDef As FieldDef, rstrField As String, rstrValue As String, rzToken As ParserToken) As String
		Dim strUValue As String = rstrValue.ToUpper

		Select Case rzFieldDef.Format
			' Boolean and float values are only validated by parsing; the original text is
			' returned unchanged.
			Case FieldDef.FieldFormat.Boolean
				Try
					Boolean.Parse(rstrValue)
				Catch ex As Exception
					Throw New ParserException($"Value '{rstrValue}' is not valid for boolean field '{rstrField}'. Position {rzToken.Pos.ToString}")
				End Try

				Return rstrValue
			Case FieldDef.FieldFormat.Float
				Try
					Double.Parse(rstrValue)
				Catch ex As Exception
					Throw New ParserException($"Value '{rstrValue}' is not valid for floating point field '{rstrField}'. Position {rzToken.Pos.ToString}")
				End Try

				Return rstrValue
			Case FieldDef.FieldFormat.Integer
				Dim lngNewInteger As Int64

				Select Case rzFieldDef.Type
					Case FieldDef.FieldType.Integer
						Try
							' Normalises the text, so "007" is stored as "7".
							lngNewInteger = Convert.ToInt64(rstrValue)
							Return lngNewInteger.ToString
						Catch ex As Exception
							Throw New ParserException($"Value '{rstrValue}' is not valid for integer field '{rstrField}'. Position {rzToken.Pos.ToString}")
						End Try
					Case FieldDef.FieldType.Binary
						Try
							' Read as base 2: "101" is stored as "5".
							lngNewInteger = Convert.ToInt64(rstrValue, 2)
							Return lngNewInteger.ToString
						Catch ex As Exception
							Throw New ParserException($"Value '{rstrValue}' is not valid for binary field '{rstrField}'. Position {rzToken.Pos.ToString}")
						End Try
					Case FieldDef.FieldType.Hexadecimal
						Try
							' Read as base 16: "FF" is stored as "255".
							lngNewInteger = Convert.ToInt64(rstrValue, 16)
							Return lngNewInteger.ToString
						Catch ex As Exception
							Throw New ParserException($"Value '{rstrValue}' is not valid for hexadecimal field '{rstrField}'. Position {rzToken.Pos.ToString}")
						End Try
				End Select
			Case FieldDef.FieldFormat.CimeraObject
				Select Case rzFieldDef.Type
					Case FieldDef.FieldType.CIType
						' An item type may be given by object ID, name or reporting view name,
						' case-insensitively; the first type matching any of them gives its object
						' ID.
						For Each rzItemType As ItemType In rzCache.CITypes.BuiltItemTypes
							If rzItemType.ObjectID = rstrValue.ToUpper Then
								Return rzItemType.ObjectID
							End If

							If rzItemType.Name.ToUpper = rstrValue.ToUpper Then
								Return rzItemType.ObjectID
							End If

							If rzItemType.ReportingDbViewName.ToUpper = rstrValue.ToUpper Then
								Return rzItemType.ObjectID
							End If
						Next

						Throw New ParserException($"Item Type '{rstrValue}' not found. Position {rzToken.Pos.ToString}")
					Case FieldDef.FieldType.CIBucket
						' A bucket or status may be given by object ID or by name,
						' case-insensitively.
						For Each rzBucket As Bucket In rzCache.Buckets
							If rzBucket.ObjectID = rstrValue.ToUpper Then
								Return rzBucket.ObjectID
							End If

							If rzBucket.Name.ToUpper = rstrValue.ToUpper Then
								Return rzBucket.ObjectID
							End If
						Next

						Throw New ParserException($"Bucket '{rstrValue}' not found. Position {rzToken.Pos.ToString}")
					Case FieldDef.FieldType.CIStatus
						For Each rzStatus As Status In rzCache.Statuses
							If rzStatus.ObjectID = rstrValue.ToUpper Then
								Return rzStatus.ObjectID
							End If

							If rzStatus.Name.ToUpper = rstrValue.ToUpper Then
								Return rzStatus.ObjectID
							End If
						Next

						Throw New ParserException($"Status '{rstrValue}' not found. Position {rzToken.Pos.ToString}")
					Case FieldDef.FieldType.Group
						Dim strID As String = rzCache.Groups.GetGroupObjID(rstrValue.ToUpper)
						' An empty ID from the lookup, or an ID the cache does not hold, means no
						' such group.
						If strID = "" OrElse Not rzCache.Groups.Exists(strID) Then Throw New ParserException($"Group '{rstrValue}' not found. Position {rzToken.Pos.ToString}")

						Return strID
					Case FieldDef.FieldType.User
						Dim strID As String = rzCache.Users.GetUserObjID(rstrValue.ToUpper)
						If strID = "" OrElse Not rzCache.Users.Exists(strID) Then Throw New ParserException($"User '{rstrValue}' not found. Position {rzToken.Pos.ToString}")

						Return strID
					Case FieldDef.FieldType.Group_User, FieldDef.FieldType.Group_OptUser
						' Value is GROUP or GROUP/USER. For "Ops/%" the group name is translated
						' to its ID and "%" kept, giving "<group id>/%"; "Ops" alone gives "<group
						' id>/".
						Dim astrValue() As String = rstrValue.ToUpper.Split({"/"c})

						Dim strGroup As String = astrValue(0)
						Dim strUser As String = ""
						If astrValue.Length > 1 Then strUser = astrValue(1)

						' A group of "%" is passed through untranslated.
						If strGroup <> "%" Then strGroup = rzCache.Groups.GetGroupObjID(strGroup)
						If strGroup = "" Then Throw New ParserException($"Group '{astrValue(0)}' not found. Position {rzToken.Pos.ToString}")

						' An empty user or "%" is kept as it is; only a real user name is
						' translated.
						If strUser <> "" AndAlso strUser <> "%" Then
							strUser = rzCache.Users.GetUserObjID(strUser)
							If strUser = "" Then Throw New ParserException($"User '{astrValue(1)}' not found. Position {rzToken.Pos.ToString}")
						End If

						Return $"{strGroup}/{strUser}"
				End Select
			Case Else
				Select Case rzFieldDef.Type
					Case FieldDef.FieldType.Date
						Try
							' Symbolic references are resolved against the database's working
							' calendar; other text goes through CDate, which follows the current
							' culture's date format.
							If DateTimeReferenceResolver.IsADateOrDateTimeSymbolicReference(strUValue) Then
								Dim rzResolver As New DateTimeReferenceResolver(rzCache.CimeraDb.WorkingCalendar)
								Return New CimeraDate(rzResolver.ResolveSpecialDateTimeField(strUValue)).ToString
							Else
								' Any failure in conversion, including from CDate, becomes the
								' 'not a valid date' error below.
								Return New CimeraDate(CDate(rstrValue)).ToString
							End If
						Catch ex As Exception
							Throw New ParserException($"Value '{rstrValue}' is not a valid date or symbolic. Position {rzToken.Pos.ToString}")
						End Try
					Case FieldDef.FieldType.Time
						Try
							Return New CimeraTime(CDate(rstrValue)).ToString
						Catch ex As Exception
							Throw New ParserException($"Value '{rstrValue}' is not a valid time. Position {rzToken.Pos.ToString}")
						End Try
					Case FieldDef.FieldType.DateTime
						Try
							' Same as the date case, but the result is built in local time zone
							' mode.
							If DateTimeReferenceResolver.IsADateOrDateTimeSymbolicReference(strUValue) Then
								Dim rzResolver As New DateTimeReferenceResolver(rzCache.CimeraDb.WorkingCalendar)
								Return New CimeraDateTime(rzResolver.ResolveSpecialDateTimeField(strUValue), CimeraDateTime.TimeZoneMode.eLocal).ToString
							Else
								Return New CimeraDateTime(CDate(rstrValue), CimeraDateTime.TimeZoneMode.eLocal).ToString
							End If
						Catch ex As Exception
							Throw New ParserException($"Value '{rstrValue}' is not a valid datetime or symbolic. Position {rzToken.Pos.ToString}")
						End Try
					Case FieldDef.FieldType.SelectionListRestricted
						' The match ignores case but returns the list's own item, so "high"
						' becomes the stored spelling of that option.
						For Each strItem As String In FieldDef.GetRangeSelectionList(rzFieldDef.RangeLow)
							If strItem.ToUpper = rstrValue.ToUpper Then Return strItem
						Next

						Throw New ParserException($"Value '{rstrValue}' is not an option for selection list field '{rstrField}'. Position {rzToken.Pos.ToString}")
					' Any other type is returned as given.
					Case Else
						' We don't need to check text, long text or link fields.
						Return rstrValue
				End Select
		End Select

		' Reached only by an Integer or CimeraObject format whose type has no case above.
		Throw New ArgumentOutOfRangeException("rzFieldDef.Format")
	End Function

	''' <summary>
	''' Reads NAME ( subquery ), parses the subquery as a full query, and finds the valid link it
	''' names. For a version query the link is looked for on both the item and the version and must
	''' match on exactly one.
	''' </summary>
	Private Shared Function ParseLinkCondition(rzCache As CacheBase, rzTokens As ParserTokenStream, rzSourceItemType As ItemType, rblnSourceItemVersion As Boolean) As QueryLinkedItems
		' The link name's position is kept for every error this condition raises.
		Dim rzStartPos As TextPos = rzTokens.GetCurrentToken.Pos
		Dim strLinkType As String = CType(rzTokens.ConsumeToken, ParserToken_String).Value

		If rzTokens.EOF OrElse Not TypeOf rzTokens.GetCurrentToken Is ParserToken_OpenParenthesis Then Throw New ParserException($"'(' expected after link name '{strLinkType}' at position {rzStartPos.ToString}")

		rzTokens.ConsumeToken()

		' Counts the '(' just consumed, so nested parentheses inside the subquery are copied
		' rather than ending it.
		Dim intParenLevel As Integer = 1

		' The substream starts one character after the '(' so an empty subquery is reported just
		' past it.
		Dim rzSubToken As New ParserTokenStream(New TextPos(rzTokens.GetPreviousToken.Pos))
		rzSubToken.InitialPos.Char += 1

		Do Until rzTokens.EOF
			Select Case True
				Case TypeOf rzTokens.GetCurrentToken Is ParserToken_OpenParenthesis
					intParenLevel += 1
				Case TypeOf rzTokens.GetCurrentToken Is ParserToken_CloseParenthesis
					intParenLevel -= 1
					' Only the ')' that balances the opening one ends the subquery; it is consumed
					' but not copied.
					If intParenLevel = 0 Then
						rzTokens.ConsumeToken()
						Exit Do
					End If
			End Select

			' Every other token, including inner parentheses, is moved into the substream.
			rzSubToken.Add(rzTokens.ConsumeToken)
		Loop

		If intParenLevel > 0 Then Throw New ParserException($"Could not find ')' delimiting the end of the subquery for link name '{strLinkType}' at position {rzStartPos.ToString}")

		' The subquery gets its own type and Where clause; its item type is the link's target.
		Dim rzParseResult As CiQueryAndItemType = AnalyseQuery(rzSubToken, rzCache)

		Dim rzItemResult As QueryLinkedItems = Nothing
		' Item-level links are always checked; version-level links only when the outer query is on
		' versions.
		rzItemResult = CheckItemOrVersionForLinks(rzCache, rzSourceItemType, CIObject.CIObjectType.CI, strLinkType, rzParseResult.ItemType, rzParseResult.Query, rzStartPos)

		Dim rzVersResult As QueryLinkedItems = Nothing
		If rblnSourceItemVersion Then rzVersResult = CheckItemOrVersionForLinks(rzCache, rzSourceItemType, CIObject.CIObjectType.CIVersion, strLinkType, rzParseResult.ItemType, rzParseResult.Query, rzStartPos)

		If rzItemResult Is Nothing AndAlso rzVersResult Is Nothing Then Throw New ParserException($"Link type '{strLinkType}' not found or targets do not include type '{rzParseResult.ItemType.Name}'. Position {rzStartPos.ToString}")
		' A name valid on both the item and the version is ambiguous and must be made specific.
		If rzItemResult IsNot Nothing AndAlso rzVersResult IsNot Nothing Then Throw New ParserException($"Link matches for '{strLinkType}' found on both Item and Version. Try using the Item or Version's Field name instead. Position {rzStartPos.ToString}")

		If rzItemResult Is Nothing Then Return rzVersResult
		Return rzItemResult
	End Function

	''' <summary>
	''' Finds the one valid link joining the source type and object kind to the subquery's type, and
	''' returns the linked-items condition or Nothing when none fits. The link may be given as a
	''' "VLK:" key, a display label on the source form, or a link's forward or backward text; more
	''' than one match is an error.
	''' </summary>
	Private Shared Function CheckItemOrVersionForLinks(rzCache As CacheBase, rzSourceItemType As ItemType, reSourceObjType As CIObject.CIObjectType, rstrLinkType As String, rzSubQueryType As ItemType, rzSubQuery As CIQuery, rzLinkPos As TextPos) As QueryLinkedItems
		Dim strLinkType As String = rstrLinkType.ToUpper
		Dim reObjType As CIObject.CIObjectType = CIObject.CIObjectType.Undefined
		Dim rzFoundVLK As ValidLinkKey = Nothing

		' An explicit key names the link and its direction, so no label or text search is done.
		If strLinkType.StartsWith("VLK:") Then
			Dim rzVL As ValidLink
			Try
				rzFoundVLK = New ValidLinkKey(strLinkType)
			Catch ex As Exception
				Throw New ParserException($"Valid Link '{rstrLinkType}' is invalid format. Position {rzLinkPos.ToString}")
			End Try

			If Not rzCache.ValidLinks.Exists(rzFoundVLK.Id) Then Throw New ParserException($"Valid Link '{rstrLinkType}' does not exist. Position {rzLinkPos.ToString}")

			rzVL = rzCache.ValidLinks(rzFoundVLK.Id)

			' F and R are accepted only for directional links and N only for non-directional ones;
			' any other direction is rejected.
			Select Case rzFoundVLK.Direction
				Case ValidLink.Direction.F, ValidLink.Direction.R
					If rzVL.Type = ValidLink.LinkType.NonDirectional Then Throw New ParserException($"Valid Link '{rstrLinkType}' direction is invalid. Position {rzLinkPos.ToString}")
				Case ValidLink.Direction.N
					If Not rzVL.Type = ValidLink.LinkType.NonDirectional Then Throw New ParserException($"Valid Link '{rstrLinkType}' direction is invalid. Position {rzLinkPos.ToString}")
				Case Else
					Throw New ParserException($"Valid Link '{rstrLinkType}' does not exist or format is invalid. Position {rzLinkPos.ToString}")
			End Select

			reObjType = CheckValidLinkMatch(rzCache, rzVL, rzFoundVLK.Direction, rzSourceItemType.ObjectID, reSourceObjType, strLinkType, rzSubQueryType.ObjectID, rzSubQuery.CIObjType)
		Else
			' Labels are searched on the version form or the item form according to the object
			' kind being checked.
			Dim rzFDIs As FormDisplayItemCollection = Nothing
			If reSourceObjType = CIObject.CIObjectType.CIVersion Then
				rzFDIs = rzSourceItemType.CIVDisplayItems
			Else
				rzFDIs = rzSourceItemType.CIDisplayItems
			End If

			' Each display item for a valid link whose label matches is checked against both
			' types; a label that matches but whose types do not is ignored.
			For Each rzFDI As FormDisplayItem In rzFDIs
				If rzFDI.DisplaysAValidLink Then
					If strLinkType = rzFDI.DisplayItemLabelText.ToUpper OrElse strLinkType = rzFDI.LabelText.ToUpper Then
						Dim rzVLAD As ValidLinkAndDirection = rzCache.ValidLinks.GetValidLinkFromKey(rzFDI.ObjectID)
						Dim reFoundObjType As CIObject.CIObjectType = CheckValidLinkMatch(rzCache, rzVLAD.ValidLink, rzVLAD.Direction, rzSourceItemType.ObjectID, reSourceObjType, rzVLAD.ValidLink.ObjectID, rzSubQueryType.ObjectID, rzSubQuery.CIObjType)
						Dim rzFoundVLKey As New ValidLinkKey(rzFDI.ObjectID)
						If reFoundObjType <> CIObject.CIObjectType.Undefined Then
							If reObjType <> CIObject.CIObjectType.Undefined Then
								Throw New ParserException($"Multiple link matches for '{rstrLinkType}'. Try using Valid Link Id instead. Position {rzLinkPos.ToString}")
							Else
								reObjType = reFoundObjType
								rzFoundVLK = rzFoundVLKey
							End If
						End If
					End If
				End If
			Next

			' Only when no label matched are all valid links searched by their link text.
			If reObjType = CIObject.CIObjectType.Undefined Then
				For Each rzVL As ValidLink In rzCache.ValidLinks
					Dim rzFoundVLKey As ValidLinkKey
					Dim reFoundObjType As CIObject.CIObjectType
					' A non-directional link is tried only in direction N.
					If rzVL.Type = ValidLink.LinkType.NonDirectional Then
						rzFoundVLKey = New ValidLinkKey(rzVL.ObjectID, ValidLink.Direction.N)
						reFoundObjType = CheckValidLinkMatch(rzCache, rzVL, rzFoundVLKey.Direction, rzSourceItemType.ObjectID, reSourceObjType, strLinkType, rzSubQueryType.ObjectID, rzSubQuery.CIObjType)
					Else
						' A directional link is tried forward first and reverse only when forward
						' fails, so one link gives at most one match here.
						rzFoundVLKey = New ValidLinkKey(rzVL.ObjectID, ValidLink.Direction.F)
						reFoundObjType = CheckValidLinkMatch(rzCache, rzVL, rzFoundVLKey.Direction, rzSourceItemType.ObjectID, reSourceObjType, strLinkType, rzSubQueryType.ObjectID, rzSubQuery.CIObjType)
						If reFoundObjType = CIObject.CIObjectType.Undefined Then
							rzFoundVLKey = New ValidLinkKey(rzVL.ObjectID, ValidLink.Direction.R)
							reFoundObjType = CheckValidLinkMatch(rzCache, rzVL, rzFoundVLKey.Direction, rzSourceItemType.ObjectID, reSourceObjType, strLinkType, rzSubQueryType.ObjectID, rzSubQuery.CIObjType)
						End If
					End If

					If reFoundObjType <> CIObject.CIObjectType.Undefined Then
						If reObjType <> CIObject.CIObjectType.Undefined Then
							Throw New ParserException($"Multiple link matches for '{rstrLinkType}'. Try using Valid Link Id instead. Position {rzLinkPos.ToString}")
						Else
							reObjType = reFoundObjType
							rzFoundVLK = rzFoundVLKey
						End If
					End If
				Next
			End If
		End If

		' Undefined means no link matched; the caller then decides whether the other object kind
		' did.
		If reObjType = CIObject.CIObjectType.Undefined Then
			Return Nothing
		Else
			Return New QueryLinkedItems(reObjType, rzFoundVLK, rzSubQuery)
		End If
	End Function

	''' <summary>
	''' Returns the source part's object kind when the link text fits the direction and both ends
	''' accept their types, otherwise Undefined.
	''' </summary>
	Private Shared Function CheckValidLinkMatch(rzCache As CacheBase, rzValidLink As ValidLink, reValidLinkDir As ValidLink.Direction, rstrSourceItemTypeID As String, reSourceObjType As CIObject.CIObjectType, rstrLinkText As String, rstrTargetItemTypeID As String, reTargetObjType As CIObject.CIObjectType) As CIObject.CIObjectType
		rstrLinkText = rstrLinkText.ToUpper

		' Text given as a "VLK:" key is already resolved, so the forward or backward text check is
		' skipped.
		If Not rstrLinkText.StartsWith("VLK:") Then
			Dim rzLink As Link = rzCache.Links(rzValidLink.LinkObjectID)

			' F and N compare with the link's forward text, R with its backward text.
			If reValidLinkDir = ValidLink.Direction.F Or reValidLinkDir = ValidLink.Direction.N Then
				If Not rstrLinkText = rzLink.ForwardText.ToUpper Then Return CIObject.CIObjectType.Undefined
			Else
				If Not rstrLinkText = rzLink.BackwardText.ToUpper Then Return CIObject.CIObjectType.Undefined
			End If
		End If

		Dim rzSourcePart As ValidLinkPart = Nothing, rzTargetPart As ValidLinkPart = Nothing

		' The direction decides which part is the source: F uses Part1 to Part2, R swaps them, and
		' N uses Part1 for both ends.
		Select Case reValidLinkDir
			Case ValidLink.Direction.F
				rzSourcePart = rzValidLink.Part1
				rzTargetPart = rzValidLink.Part2
			Case ValidLink.Direction.R
				rzSourcePart = rzValidLink.Part2
				rzTargetPart = rzValidLink.Part1
			Case ValidLink.Direction.N
				rzSourcePart = rzValidLink.Part1
				rzTargetPart = rzValidLink.Part1
		End Select

		' The source result is returned on success, so the condition records the source's object
		' kind, not the target's.
		Dim reSourceOK As CIObject.CIObjectType = CheckTargetMatch(rzCache, rzSourcePart, rstrSourceItemTypeID, reSourceObjType)

		If reSourceOK = CIObject.CIObjectType.Undefined Then Return reSourceOK

		If CheckTargetMatch(rzCache, rzTargetPart, rstrTargetItemTypeID, reTargetObjType) = CIObject.CIObjectType.Undefined Then Return CIObject.CIObjectType.Undefined

		Return reSourceOK
	End Function

	''' <summary>
	''' Returns the object kind of the first criteria of the part that covers the item type and
	''' whose kind bits are all present in reObjType, or Undefined.
	''' </summary>
	Private Shared Function CheckTargetMatch(rzCache As CacheBase, rzPart As ValidLinkPart, rstrItemType As String, reObjType As CIObject.CIObjectType) As CIObject.CIObjectType
		For Each rzTargCriteria As ValidTypeCriteria In rzPart.ValidLinkTypes
			' The item type qualifies if it is among the descendants of the criteria's type.
			If rzCache.CITypes.GetDescendents(rzTargCriteria.CITypeID).Contains(rstrItemType) Then
				' Bitwise test: every bit of the criteria's kind must be set in the requested
				' kind, so a criteria for a kind not requested is skipped.
				If (rzTargCriteria.CIObjType And reObjType) = rzTargCriteria.CIObjType Then Return rzTargCriteria.CIObjType
			End If
		Next

		Return CIObject.CIObjectType.Undefined
	End Function

	''' <summary>
	''' Stack used by ParseCriteria for parentheses, NOT, AND and OR; the typed Peek, Pop and Push
	''' let the parser read Precedence and compare token types without casts.
	''' </summary>
	Private Class OperatorStack
		Inherits Stack

		Private Overloads Sub Push(obj As Object)
		End Sub

		Public Overloads Function Peek() As parserToken_LogicalOperator
			Return MyBase.Peek
		End Function

		Public Overloads Function Pop() As parserToken_LogicalOperator
			Return MyBase.Pop
		End Function

		Public Overloads Sub Push(rzToken As parserToken_LogicalOperator)
			MyBase.Push(rzToken)
		End Sub
	End Class

	''' <summary>
	''' Result of parsing: the built query and the item type it searches, which after the
	''' supplemental wrap may differ from the type named in the text.
	''' </summary>
	Public Class CiQueryAndItemType
		Public Query As CIQuery
		Public ItemType As ItemType
	End Class

	''' <summary>
	''' Raised for every syntax or lookup error inside this class; Parse converts it before it
	''' reaches callers.
	''' </summary>
	Private Class ParserException
		Inherits Exception
		Public Sub New(rstrMessage As String)
			MyBase.New(rstrMessage)
		End Sub
	End Class
End Class
