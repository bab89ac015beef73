''' <summary>
''' Holds one query condition: a field name, an operator, a list of values and an optional subquery.
''' It can test the condition in memory against a record's fields, or turn it into a SQL fragment.
''' The constructors normalise the field name to a "FLD:" form and reject History and Text formats.
''' AddValue then normalises each value to match the field's format and changes the operator as the
''' number of values grows, so EQ turns into IN and back again. Evaluate and BuildSQL both read the
''' inherited [NOT] flag to invert their result. Binary and XML serialization both round-trip the
''' field, operator, values and subquery.
''' </summary>
<Serializable()> _
Public Class QueryCondition
  Inherits QueryBlock

  ''' <summary>
  ''' Only values 0 to 15 are distinct operators, and they index both mstrEnum and the display table
  ''' in OperatorToString. Every later name is an alias with the same number, so it compares equal
  ''' to its primary member.
  ''' </summary>
  Public Enum QueryOperator
    eEQ = 0
    eGE = 1
    eGT = 2
    eLE = 3
    eLT = 4
    eNE = 5
    eIN = 6
    eNOTIN = 7
    eLIKE = 8
    eCONTAINS = 9
    eSTARTSWITH = 10
    eENDSWITH = 11
    eISNULL = 12
    eISNOTNULL = 13
    eINLIKE = 14
    eNOTINLIKE = 15
    EQ = eEQ
    eqEqual = eEQ
    Equal = eEQ
    [Equals] = eEQ
    EqualTo = eEQ
    GreaterThanOrEquals = eGE
    LaterOrEqualTo = eGE
    LessThanOrEquals = eLE
    EarlierOrEqualTo = eLE
    NotEquals = eNE
    [In] = eIN
    _In = eIN
    InList = eIN
    IsInList = eIN
    IsOneOfList = eIN
  End Enum

  ''' <summary>
  ''' SQL token for each operator, indexed by its number. BuildSQL reads it only for eLE and eLT,
  ''' where it gives "&lt;=" and "&lt;".
  ''' </summary>
  Private mstrEnum() As String = {"=", ">=", ">", "<=", "<", "<>", "IN", "NOT IN", "LIKE", "LIKE", "LIKE", "LIKE", "ISNULL", "ISNOTNULL", "IN", "NOT IN"}

  '''''''''''''''''''''''''''''''''''''''''''
  'Properties
  Private mstrFieldName As String
  ''' <summary>
  ''' AddValue can rewrite this after construction, so it may not match the operator the caller
  ''' passed in.
  ''' </summary>
  Private meOperator As QueryOperator
  ''' <summary>
  ''' Stored values are already normalised: upper-cased for text-like formats and in canonical
  ''' numeric text for numbers.
  ''' </summary>
  Private mzValues As Strings
  ''' <summary>
  ''' Set by the subquery constructor or by deserialization, and written out only when it is not
  ''' Nothing. Evaluate and BuildSQL do not read it.
  ''' </summary>
  Public SubQuery As Query

  ''' <summary>
  ''' The name is upper-cased and given a "FLD:" prefix if it lacks one. The length check then
  ''' demands at least two characters after the prefix, so "x" becomes "FLD:X" (length 5) and throws
  ''' CIME14E.
  ''' </summary>
  Sub New(ByVal rstrFieldName As String, ByVal reOperator As QueryOperator)
    mstrFieldName = rstrFieldName.ToUpper

    If Not mstrFieldName.StartsWith("FLD:") Then
      mstrFieldName = "FLD:" & mstrFieldName
    End If

    If mstrFieldName.Length < 6 Then
      Throw New QueryFieldException("CIME14E Invalid field name '" & rstrFieldName & "' passed to query condition")
    End If

    ' The format is looked up from the normalised name, so "abc" and "FLD:ABC" resolve the same
    ' way.
    Dim reFormat As FieldDef.FieldFormat = FieldDef.GetFieldFormat(FieldName)
    If reFormat = FieldDef.FieldFormat.History OrElse
       reFormat = FieldDef.FieldFormat.Text Then
      Throw New QueryFieldException("CIME13E Field '" & FieldName & "' has format '" & reFormat.ToString & "' which is not a supported query field format")
    End If

    ' With no values yet, the operator is kept exactly as given. Only AddValue changes it.
    meOperator = reOperator
    mzValues = New Strings
  End Sub
  ''' <summary>
  ''' Each value goes through AddValue, so normalisation and operator rewriting apply. For example,
  ''' eEQ with two values ends up as eIN.
  ''' </summary>
  Sub New(ByVal rstrFieldName As String, ByVal reOperator As QueryOperator, ByVal rzValues As Strings)
    Me.New(rstrFieldName, reOperator)

    For Each u As Object In rzValues
      AddValue(CStr(u))
    Next
  End Sub
  ''' <summary>
  ''' One value collapses list operators, so eIN given a single value is stored as eEQ.
  ''' </summary>
  Sub New(ByVal rstrFieldName As String, ByVal reOperator As QueryOperator, ByVal rstrValue As String)
    Me.New(rstrFieldName, reOperator)
    AddValue(rstrValue)
  End Sub
  ''' <summary>
  ''' No values are added, so the operator stays exactly as passed.
  ''' </summary>
  Sub New(ByVal rstrFieldName As String, ByVal reOperator As QueryOperator, ByVal rzSubQuery As Query)
    Me.New(rstrFieldName, reOperator)
    SubQuery = rzSubQuery
  End Sub
  Public ReadOnly Property FieldName As String
    Get
      Return mstrFieldName
    End Get
  End Property
  Public ReadOnly Property [Operator] As QueryOperator
    Get
      Return meOperator
    End Get
  End Property
  Public Function Values(ByVal rintIndex As Integer) As String
    Return mzValues(rintIndex)
  End Function
  ''' <summary>
  ''' Doubles single quotes for a SQL literal, so O'BRIEN becomes O''BRIEN.
  ''' </summary>
  Public Function ValuesForSQL(ByVal rintIndex As Integer) As String
    Return mzValues(rintIndex).Replace("'", "''")
  End Function
  Public Function ValuesForSQL() As Strings
    ' Escapes quotes across the whole ToString form of the list and rebuilds a Strings from it
    ' with a comma separator argument. The result therefore depends on how Strings joins and
    ' splits its items.
    Return New Strings(mzValues.ToString.Replace("'", "''"), ",", True, False)
  End Function

  ''' <summary>
  ''' The operator is left as it is. After ClearValues, a condition that had become eIN stays eIN
  ''' until AddValue sees a single value again.
  ''' </summary>
  Public Sub ClearValues()
    mzValues = New Strings
  End Sub
  ''' <summary>
  ''' Returns a copy, so callers cannot add items that bypass AddValue's normalisation and operator
  ''' rewriting.
  ''' </summary>
  Public Function GetValues() As Strings
    Dim zStrings As New Strings
    For Each s As String In mzValues
      zStrings.Add(s)
    Next

    Return zStrings
  End Function

  Public Function ValueCount() As Integer
    Return mzValues.Count
  End Function
  Overloads Sub AddValue(ByVal rzValues As Strings)
    For Each u As Object In rzValues
      AddValue(CStr(u))
    Next
  End Sub
  ''' <summary>
  ''' Normalises the value by field format, appends it, and then adjusts the operator according to
  ''' the new count.
  ''' </summary>
  Overloads Sub AddValue(rstrValue As String)
    Dim reFieldFormat As FieldDef.FieldFormat = FieldDef.GetFieldFormat(mstrFieldName)

    ' Text-like values are upper-cased here, and Evaluate upper-cases field contents, so
    ' comparisons ignore case.
    Select Case reFieldFormat
      Case FieldDef.FieldFormat.Attachments,
           FieldDef.FieldFormat.CimeraObject,
           FieldDef.FieldFormat.Alphanumeric,
           FieldDef.FieldFormat.History,
           FieldDef.FieldFormat.Text
        rstrValue = rstrValue.ToUpper
      Case FieldDef.FieldFormat.Boolean
        Try
          ' A boolean is stored as the integer text CBoolToInt produces. This matches the
          ' FLRInteger column that BuildSQL uses for booleans.
          rstrValue = CStr(GeneralCimeraFunctions.CBoolToInt(CBool(rstrValue)))
        Catch ex As Exception
          Throw New QueryFieldException("CIME16E Invalid value '" & rstrValue & "' supplied for boolean field '" & mstrFieldName & "'")
        End Try
      Case FieldDef.FieldFormat.Integer
        Try
          ' Rewrites the value as canonical whole-number text, so "007" becomes "7". CLng rounds
          ' fractions to even, so "2.5" becomes "2".
          rstrValue = CStr(CLng(rstrValue))
        Catch ex As Exception
          Throw New QueryFieldException("CIME16E Invalid value '" & rstrValue & "' supplied for integer field '" & mstrFieldName & "'")
        End Try
      Case FieldDef.FieldFormat.Float
        Try
          ' Parsed and reformatted with the current culture, so "1.50" becomes "1.5". Formats not
          ' listed here are stored unchanged.
          rstrValue = CStr(CDbl(rstrValue))
        Catch ex As Exception
          Throw New QueryFieldException("CIME16E Invalid value '" & rstrValue & "' supplied for floating number field '" & mstrFieldName & "'")
        End Try
    End Select

    ' The value is appended before the operator checks below, so if a check throws, the value is
    ' already in the list.
    mzValues.Add(rstrValue)
    Select Case mzValues.Count
      Case 0
      ' First value: the null tests take no values, and list operators collapse to their single
      ' form. eNOTINLIKE is not collapsed.
      Case 1
        Select Case meOperator
          Case QueryOperator.eISNULL, QueryOperator.eISNOTNULL
            Throw New QueryFieldException("CIME15E Field '" & mstrFieldName & "' had as invalid operator/value combination")
          Case QueryOperator.eIN
            meOperator = QueryOperator.eEQ
          Case QueryOperator.eNOTIN
            meOperator = QueryOperator.eNE
          Case QueryOperator.eINLIKE
            meOperator = QueryOperator.eLIKE
          Case Else
        End Select
      ' Second and later values widen EQ, NE and LIKE to IN, NOTIN and INLIKE. Any other scalar
      ' operator throws. Trace: create with eEQ, add "A" (stays eEQ), add "B" (becomes eIN), call
      ' ClearValues, add "C" (count 1, back to eEQ).
      Case Else
        Select Case meOperator
          Case QueryOperator.eIN, QueryOperator.eNOTIN,
               QueryOperator.eINLIKE, QueryOperator.eNOTINLIKE
            'do nothing
          Case QueryOperator.eEQ
            meOperator = QueryOperator.eIN
          Case QueryOperator.eNE
            meOperator = QueryOperator.eNOTIN
          Case QueryOperator.eLIKE
            meOperator = QueryOperator.eINLIKE
          Case Else
            Throw New QueryFieldException("CIME15E Field '" & mstrFieldName & "' had as invalid operator/value combination")
        End Select

    End Select
  End Sub
  '''''''''''''''''''''''''''''''''''''''''''
  'Serialization

  Sub New(ByVal rzSO As SerializedObject)
    ' Rebuilds from slots 0 to 3 in the order SerializeObject writes them. The constructor checks
    ' and AddValue normalisation are not rerun, so values are taken exactly as stored.
    MyBase.New(rzSO.SerializedBaseClass)
    mstrFieldName = rzSO.GetString(0)
    ' The stored operator text is converted numerically into the enum.
    meOperator = CType(rzSO.GetString(1), QueryOperator)
    mzValues = New Strings(rzSO.GetSO(2))

    If Not rzSO.IsNull(3) Then
      Dim SO As SerializedObject = rzSO.GetSO(3)
      ' The subquery type is chosen by class name. A name not listed here leaves SubQuery as
      ' Nothing.
      Select Case SO.ClassName
        Case GetType(CIQuery).Name
          SubQuery = New CIQuery(SO)
        Case GetType(CILinkQuery).Name
          SubQuery = New CILinkQuery(SO)
        Case GetType(TransactionLogQuery).Name
          SubQuery = New TransactionLogQuery(SO)
      End Select
    End If
  End Sub

  ''' <summary>
  ''' Runtime serialization hook. It reads the "BASE" string and delegates to the SerializedObject
  ''' constructor.
  ''' </summary>
  Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    Me.New(New SerializedObject(info.GetString("BASE")))
  End Sub

  Public Overrides Function SerializeObject() As SerializedObject
    ' The item order must match the slot indexes the SerializedObject constructor reads back. The
    ' subquery becomes slot 3 only when present.
    Dim zSO As New SerializedObject("QueryCondition", MyBase.SerializeObject, New Object() {FieldName, [Operator], mzValues})
    If SubQuery IsNot Nothing Then zSO.Add(SubQuery)
    Return zSO
  End Function

  Sub New(ByVal rzXMLSerializedObject As XMLSerializedObject)
    MyBase.New(rzXMLSerializedObject.SerializedBaseClass)
    ' The field name is upper-cased but not prefixed or validated as it is in the normal
    ' constructors.
    mstrFieldName = rzXMLSerializedObject.GetValue("FieldName").ToUpper
    meOperator = CType(rzXMLSerializedObject.GetValue("Operator"), QueryOperator)
    mzValues = New Strings(rzXMLSerializedObject.GetSerializedObject("Values"))

    If rzXMLSerializedObject.Exists("SubQuery") Then
      Select Case rzXMLSerializedObject.GetSerializedObject("SubQuery").ClassName
        Case GetType(CIQuery).Name
          SubQuery = New CIQuery(rzXMLSerializedObject.GetSerializedObject("SubQuery"))
        Case GetType(CILinkQuery).Name
          SubQuery = New CILinkQuery(rzXMLSerializedObject.GetSerializedObject("SubQuery"))
        Case GetType(TransactionLogQuery).Name
          SubQuery = New TransactionLogQuery(rzXMLSerializedObject.GetSerializedObject("SubQuery"))
      End Select
    End If
  End Sub

  Public Overrides Function XMLSerializeObject(ByVal rzXMLSerializer As CimeraXMLSerializer) As System.Xml.XmlNode
    ' The operator is written as integer text, which the XML constructor converts back with CType.
    Return rzXMLSerializer.CreateObjectNode("QueryCondition", MyBase.XMLSerializeObject(rzXMLSerializer), New Xml.XmlNode() {rzXMLSerializer.CreateNode("FieldName", FieldName), rzXMLSerializer.CreateNode("Operator", CStr(CType([Operator], Integer))), rzXMLSerializer.CreateNode("Values", mzValues), rzXMLSerializer.CreateNode("SubQuery", SubQuery)})
  End Function

  '''''''''''''''''''''''''''

  Public Overrides Function Evaluate(rzFields As IAccessFields) As Boolean

    'array is here for a future development
    Dim zValues As New Strings
    ' Resolves the values first. A value of the form "=FLD:..." names another field whose current
    ' contents become the comparison value. Every other value is upper-cased.
    For Each s As String In mzValues
      If s.StartsWith("=FLD:") Then
        ' The character after "FLD:" in the referenced name must equal the one in FieldName.
        ' "=FLD:A$X" against FieldName "FLD:A$Y" passes because both give "A". A mismatch or a
        ' missing field returns [NOT], meaning no match.
        If s.Length > 5 AndAlso s.Substring(5, 1) = FieldName.Substring(4, 1) Then
          Dim target As String = s.Substring(1)
          If rzFields.Fields.Exists(target) Then
            zValues.Add(rzFields.Fields(target).Value.ToUpper)
          Else
            Return [NOT]
          End If
        Else
          Return [NOT]

        End If
      Else
        zValues.Add(s.ToUpper)
      End If
    Next

    Dim intrLoop As Integer
    ' FieldName may list several comma-separated fields. The condition holds if any one of them
    ' matches.
    Dim astrFieldNames As String() = FieldName.Split(","c)
    For intrLoop = 0 To astrFieldNames.Length - 1

      Dim bolResult As Boolean = False
      Dim strFieldName As String = astrFieldNames(intrLoop)

      Select Case Me.Operator
        Case QueryOperator.eISNULL
          ' Null means an empty field value.
          bolResult = (rzFields.Fields(strFieldName).Value = "")
        Case QueryOperator.eISNOTNULL
          bolResult = (rzFields.Fields(strFieldName).Value <> "")
        Case Else
          ' With no values there is nothing to compare, so the result is "no match" after
          ' negation.
          If mzValues.Count = 0 Then Return [NOT]

          ' The format comes from the whole FieldName, not from the individual field being tested.
          Select Case FieldDef.GetFieldFormat(FieldName)

            Case FieldDef.FieldFormat.Alphanumeric, FieldDef.FieldFormat.CimeraObject, FieldDef.FieldFormat.Attachments
              Dim strField As String = rzFields.Fields(strFieldName).Value.ToUpper
              Select Case Me.Operator
                Case QueryOperator.eEQ
                  ' Scalar operators compare against the first value only.
                  bolResult = strField = zValues(0)

                Case QueryOperator.eGE
                  bolResult = strField >= zValues(0)

                Case QueryOperator.eGT
                  bolResult = strField > zValues(0)

                Case QueryOperator.eLE
                  bolResult = strField <= zValues(0)

                Case QueryOperator.eLT
                  bolResult = strField < zValues(0)

                Case QueryOperator.eNE
                  bolResult = strField <> zValues(0)

                Case QueryOperator.eIN
                  For Each s As String In zValues
                    If strField = s Then
                      bolResult = True
                      ' Once a match decides the result, the jump skips the remaining values.
                      GoTo FieldLoopEnd
                    End If
                  Next

                Case QueryOperator.eINLIKE
                  For Each s As String In zValues
                    ' SQL wildcards become VB Like wildcards, so "AB%" becomes "AB*". Like
                    ' characters such as # or [ in a value keep their Like meaning.
                    Dim sL As String = s.Replace("%"c, "*"c).Replace("_"c, "?"c)
                    If strField Like sL Then
                      bolResult = True
                      GoTo FieldLoopEnd
                    End If
                  Next

                Case QueryOperator.eNOTIN
                  ' NOT IN starts true, and the first equal value makes it false.
                  bolResult = True
                  For Each s As String In zValues
                    If strField = s Then
                      bolResult = False
                      GoTo FieldLoopEnd
                    End If
                  Next

                Case QueryOperator.eNOTINLIKE
                  bolResult = True
                  For Each s As String In zValues
                    Dim sL As String = s.Replace("%"c, "*"c).Replace("_"c, "?"c)
                    If strField Like sL Then
                      bolResult = False
                      GoTo FieldLoopEnd
                    End If
                  Next

                Case QueryOperator.eLIKE
                  Dim sL As String = zValues(0).Replace("%"c, "*"c).Replace("_"c, "?"c)
                  bolResult = strField Like sL

                Case QueryOperator.eCONTAINS
                  ' CONTAINS, STARTSWITH and ENDSWITH wrap the value in Like "*" patterns, so any
                  ' * or ? inside the value also acts as a wildcard.
                  bolResult = strField Like "*" & zValues(0) & "*"

                Case QueryOperator.eSTARTSWITH
                  bolResult = strField Like zValues(0) & "*"

                Case QueryOperator.eENDSWITH
                  bolResult = strField Like "*" & zValues(0)

                Case Else
                  Throw New QueryConditionException("Invalid operator '" & Me.OperatorToString & "' found in query for (Alphanumeric or Attachment or CimeraObject) field '" & FieldName & "'")

              End Select

            Case FieldDef.FieldFormat.Boolean
              ' The stored value holds CBoolToInt's integer text. CBool reads numeric text as
              ' False for zero and True otherwise.
              Dim bolField As Boolean = CBool(rzFields.Fields(strFieldName).Value)
              Select Case Me.Operator
                Case QueryOperator.eEQ
                  bolResult = bolField = CBool(zValues(0))

                Case QueryOperator.eNE
                  bolResult = bolField <> CBool(zValues(0))

                Case Else
                  Throw New QueryConditionException("Invalid operator '" & Me.OperatorToString & "' found in query for boolean field '" & FieldName & "'")

              End Select

            Case FieldDef.FieldFormat.Float
              ' CDbl throws on empty or non-numeric field text, so a blank float field raises
              ' InvalidCastException rather than not matching.
              Dim dblField As Double = CDbl(rzFields.Fields(strFieldName).Value)
              Select Case Me.Operator
                Case QueryOperator.eEQ
                  bolResult = dblField = CDbl(zValues(0))

                Case QueryOperator.eGE
                  bolResult = dblField >= CDbl(zValues(0))

                Case QueryOperator.eGT
                  bolResult = dblField > CDbl(zValues(0))

                Case QueryOperator.eLE
                  bolResult = dblField <= CDbl(zValues(0))

                Case QueryOperator.eLT
                  bolResult = dblField < CDbl(zValues(0))

                Case QueryOperator.eNE
                  bolResult = dblField <> CDbl(zValues(0))

                Case QueryOperator.eIN
                  For Each s As String In zValues
                    If CDbl(s) = dblField Then
                      bolResult = True
                      GoTo FieldLoopEnd
                    End If
                  Next

                Case QueryOperator.eNOTIN
                  bolResult = True
                  For Each s As String In zValues
                    If CDbl(s) = dblField Then
                      bolResult = False
                      GoTo FieldLoopEnd
                    End If
                  Next

                Case Else
                  Throw New QueryConditionException("Invalid operator '" & Me.OperatorToString & "' found in query for float field '" & FieldName & "'")

              End Select

            Case FieldDef.FieldFormat.Integer
              ' As with floats, CLng throws on blank or non-numeric field text.
              Dim lngField As Long = CLng(rzFields.Fields(strFieldName).Value)
              Select Case Me.Operator
                Case QueryOperator.eEQ
                  bolResult = lngField = CLng(zValues(0))

                Case QueryOperator.eGE
                  bolResult = lngField >= CLng(zValues(0))

                Case QueryOperator.eGT
                  bolResult = lngField > CLng(zValues(0))

                Case QueryOperator.eLE
                  bolResult = lngField <= CLng(zValues(0))

                Case QueryOperator.eLT
                  bolResult = lngField < CLng(zValues(0))

                Case QueryOperator.eNE
                  bolResult = lngField <> CLng(zValues(0))

                Case QueryOperator.eIN
                  For Each s As String In zValues
                    If CLng(s) = lngField Then
                      bolResult = True
                      GoTo FieldLoopEnd
                    End If
                  Next

                Case QueryOperator.eNOTIN
                  bolResult = True
                  For Each s As String In zValues
                    If CLng(s) = lngField Then
                      bolResult = False
                      GoTo FieldLoopEnd
                    End If
                  Next

                Case Else
                  Throw New QueryConditionException("Invalid operator '" & Me.OperatorToString & "' found in query for integer field '" & FieldName & "'")

              End Select

            Case Else
              Throw New QueryConditionException("Invalid field type specified in query. Field name '" & FieldName & "'")
          End Select

      End Select
' Reached either by falling out of the operator switch or by a GoTo that settled the result early.
FieldLoopEnd:

      ' The first field whose result is true decides: [NOT] Xor True. With fields A and B, where A
      ' fails and B matches, the result is True, or False when [NOT] is set. If no field matches,
      ' the loop ends and [NOT] is returned.
      If bolResult Then Return [NOT] Xor bolResult
    Next


    Return [NOT]
  End Function

  Public Overrides Function BuildSQL(ByVal rzDBAccessor As DBAccessor, ByVal rzQuery As Query) As String
    ' The format check is repeated because the deserializing constructors skip the one in the
    ' normal constructor.
    Dim reFieldFormat As FieldDef.FieldFormat = FieldDef.GetFieldFormat(FieldName)
    If reFieldFormat = FieldDef.FieldFormat.History OrElse
       reFieldFormat = FieldDef.FieldFormat.Text Then
      Throw New QueryFieldException("CIME13E Field '" & FieldName & "' is of type '" & reFieldFormat.ToString & "' which is not a supported query field type")
    End If

    Dim zStringBuilder As New System.Text.StringBuilder
    ' Negative operators are built as their positive form inside NOT(...), combined with [NOT].
    ' For example, eNE with [NOT] set cancels out and emits plain equality with no wrapper.
    Dim bolIsNOT As Boolean = [NOT]

    Select Case meOperator
      Case QueryOperator.eNE, QueryOperator.eNOTIN, QueryOperator.eISNOTNULL, _
           QueryOperator.eNOTINLIKE
        bolIsNOT = Not bolIsNOT
      Case Else
    End Select

    ' Every path that opens this wrapper closes it, either in the null-test branch or at the end
    ' of the method.
    If bolIsNOT Then zStringBuilder.Append(" NOT(")

    ' System fields test their column for NULL. Custom fields count as null when the object has no
    ' FLR row for the field. ISNOTNULL is the same text inside NOT(...).
    If [Operator] = QueryOperator.eISNULL OrElse [Operator] = QueryOperator.eISNOTNULL Then
      If FieldDef.IsSystemField(FieldName) Then
        ' Substring(6) drops "FLD:" and two further characters, so "FLD:A$CICREATED" gives the
        ' column CICREATED.
        zStringBuilder.Append(FieldName.Substring(6))
        zStringBuilder.Append(" IS NULL ")
      Else
        ' The object-id column depends on the query type. Any other query type writes no column
        ' name here.
        If TypeOf rzQuery Is CIQuery Then
          zStringBuilder.Append(" CIID ")
        ElseIf TypeOf rzQuery Is CILinkQuery Then
          zStringBuilder.Append(" OLKID ")
        End If
        zStringBuilder.Append("NOT IN (SELECT FLRObjectID FROM " & rzDBAccessor.GetTableRef("FLR") & " WHERE FLRField = '" & FieldName.Replace("'", "''") & "') ")
      End If
      If bolIsNOT Then zStringBuilder.Append(") ")
      Return zStringBuilder.ToString

    Else
      ' With no values, (1=0) matches nothing, and the NOT wrapper inverts it to match everything.
      If mzValues.Count = 0 Then
        zStringBuilder.Append("(1=0)")

      Else
        Dim strValueDelimeter As String = ""
        Dim strValueEndDelimeter As String = ""

        ' Alphanumeric and attachment values get the accessor's unicode prefix plus a quote.
        ' CimeraObject values get plain quotes. Numbers stay bare. System date fields skip
        ' delimiters because they become tick counts.
        Select Case FieldDef.GetFieldFormat(FieldName)
          Case FieldDef.FieldFormat.Attachments, FieldDef.FieldFormat.Alphanumeric
            If Not IsSystemDateField() Then
              strValueDelimeter = rzDBAccessor.GetUnicodeDelimeter & "'"
              strValueEndDelimeter = rzDBAccessor.GetUnicodeDelimeter & "'"
            End If
          Case FieldDef.FieldFormat.CimeraObject
            strValueDelimeter = "'"
            strValueEndDelimeter = "'"
        End Select
        Dim strValue As String = ""
        If IsSystemDateField() Then
          ' Scalar operators use the first value. For the dates named in IsSystemDateField it is
          ' converted to ticks since 2000 so it compares as a number.
          strValue = CStr(New CimeraDateTime(ValuesForSQL(0)).ToTicksSince2000())
        Else
          strValue = ValuesForSQL(0)
        End If

        If FieldDef.IsSystemField(FieldName) Then
          Dim strSystemFieldName As String = FieldName.Substring(6)

          Select Case [Operator]
            Case QueryOperator.eEQ, QueryOperator.eNE
              ' An empty value means IS NULL. For eNE, the NOT wrapper turns this into NOT(col IS
              ' NULL).
              If strValue = "" Then
                zStringBuilder.Append(strSystemFieldName & " IS NULL")
              Else
                ' The IS NOT NULL guard keeps NULL rows out of a positive match.
                zStringBuilder.Append("(" & strSystemFieldName & " IS NOT NULL AND " & strSystemFieldName & " = " & strValueDelimeter & strValue & strValueEndDelimeter & ")")
              End If
            Case QueryOperator.eLE, QueryOperator.eLT
              ' Less-than comparisons also accept NULL, which treats a missing value as the
              ' smallest. For the same reason, GE against an empty value below is always true.
              zStringBuilder.Append("(" & strSystemFieldName & " IS NULL OR " & strSystemFieldName & " " & mstrEnum([Operator]) & " " & strValueDelimeter & strValue & strValueEndDelimeter & ")")
            Case QueryOperator.eGT
              zStringBuilder.Append("(" & strSystemFieldName & " IS NOT NULL AND " & strSystemFieldName & " > " & strValueDelimeter & strValue & strValueEndDelimeter & ")")
            Case QueryOperator.eGE
              If strValue = "" Then
                zStringBuilder.Append("1=1")
              Else
                zStringBuilder.Append("(" & strSystemFieldName & " IS NOT NULL AND " & strSystemFieldName & " >= " & strValueDelimeter & strValue & strValueEndDelimeter & ")")
              End If
            Case QueryOperator.eLIKE, QueryOperator.eCONTAINS, QueryOperator.eSTARTSWITH, QueryOperator.eENDSWITH
              Dim strLike As String = ""
              Select Case [Operator]
                Case QueryOperator.eLIKE
                  strLike = strValue
                Case QueryOperator.eCONTAINS
                  strLike = "%" & strValue & "%"
                Case QueryOperator.eSTARTSWITH
                  strLike = strValue & "%"
                Case QueryOperator.eENDSWITH
                  strLike = "%" & strValue
              End Select
              ' A pattern of only "%" matches every row, including NULLs. STARTSWITH or ENDSWITH
              ' with an empty value yields it, but CONTAINS yields "%%".
              If strLike = "%" Then
                zStringBuilder.Append("(1=1)")
              Else
                zStringBuilder.Append("(" & strSystemFieldName & " IS NOT NULL AND " & strSystemFieldName & " LIKE " & strValueDelimeter & strLike & strValueEndDelimeter & ")")
              End If
            ' A blank entry in the list means NULL rows should match too, so the guard switches
            ' from IS NOT NULL AND to IS NULL OR.
            Case QueryOperator.eIN, QueryOperator.eNOTIN
              Dim bolIncludeBlank As Boolean = False
              For Each s As String In ValuesForSQL()
                If s = "" Then
                  bolIncludeBlank = True
                  Exit For
                End If
              Next
              If bolIncludeBlank Then
                zStringBuilder.Append("(" & strSystemFieldName & " IS NULL OR " & strSystemFieldName & " IN (")
              Else
                zStringBuilder.Append("(" & strSystemFieldName & " IS NOT NULL AND " & strSystemFieldName & " IN (")
              End If
              For Each strListValue As String In ValuesForSQL()
                If IsSystemDateField() Then
                  zStringBuilder.Append(CStr(New CimeraDateTime(strListValue).ToTicksSince2000()) & ",")
                Else
                  zStringBuilder.Append(strValueDelimeter & strListValue & strValueEndDelimeter & ",")
                End If
              Next
              ' Drops the trailing comma. At least one item exists because the zero-values case
              ' was handled earlier.
              zStringBuilder.Remove(zStringBuilder.Length - 1, 1)
              zStringBuilder.Append("))")
            ' Each value becomes its own OR term. Values A% and B give (COL LIKE 'A%' OR COL =
            ' 'B') with the format's delimiters. A blank value gives IS NULL and "%" gives 1=1.
            Case QueryOperator.eINLIKE, QueryOperator.eNOTINLIKE
              zStringBuilder.Append("(")
              For Each sV As String In ValuesForSQL()
                If sV = "" Then
                  zStringBuilder.Append(strSystemFieldName & " IS NULL")
                ElseIf sV = "%" Then
                  zStringBuilder.Append("1=1")
                Else
                  If sV.IndexOfAny({"%"c, "_"c}) >= 0 Then
                    zStringBuilder.Append(strSystemFieldName & " LIKE ")
                  Else
                    zStringBuilder.Append(strSystemFieldName & " = ")
                  End If
                  zStringBuilder.Append(strValueDelimeter & sV & strValueEndDelimeter)
                End If
                zStringBuilder.Append(" OR ")
              Next
              ' Removes the last four-character " OR " separator.
              zStringBuilder.Remove(zStringBuilder.Length - 4, 4)
              zStringBuilder.Append(")")
          End Select


        Else
          'Custom field

          Dim strObjectID As String = ""
          ' The object-id column used for custom fields is CIObjID for CIQuery and OLKID for
          ' CILinkQuery.
          Select Case True
            Case TypeOf rzQuery Is CIQuery
              strObjectID = "CIObjID"
            Case TypeOf rzQuery Is CILinkQuery
              strObjectID = "OLKID"
          End Select
          ' Selects the ids of objects that have an FLR row for the field. Several comma-separated
          ' fields become an IN list instead of an equality.
          Dim zFLRSubquery As New System.Text.StringBuilder("SELECT FLRObjectID FROM " & rzDBAccessor.GetTableRef("FLR") & " WHERE FLRFIELD")
          Dim strFields() As String = FieldName.Split(","c)
          If strFields.Length = 1 Then
            zFLRSubquery.Append("='" & strFields(0).Replace("'", "''") & "'")
          Else
            zFLRSubquery.Append(" IN(")
            For Each s As String In strFields
              zFLRSubquery.Append("'" & s.Replace("'", "''") & "',")
            Next
            zFLRSubquery.Remove(zFLRSubquery.Length - 1, 1)
            zFLRSubquery.Append(")")

          End If
          Dim strSubquery As String = zFLRSubquery.ToString
          Dim strFLRFieldName As String = ""
          ' Each format stores its value in its own FLR column. Booleans share the integer column.
          Select Case reFieldFormat
            Case FieldDef.FieldFormat.Alphanumeric, FieldDef.FieldFormat.Attachments, FieldDef.FieldFormat.CimeraObject
              strFLRFieldName = "FLRText"
            Case FieldDef.FieldFormat.Integer, FieldDef.FieldFormat.Boolean
              strFLRFieldName = "FLRInteger"
            Case FieldDef.FieldFormat.Float
              strFLRFieldName = "FLRFloat"
          End Select

          Select Case [Operator]
            Case QueryOperator.eEQ, QueryOperator.eNE
              If strValue = "" Then
                'If NOT is operator, everything is true except that and it shouldn't happen with the <> operator
                zStringBuilder.Append(strObjectID & " NOT IN(" & strSubquery & ")")
              Else
                ' The object must have a row for the field, plus a row whose value matches. The
                ' second subquery appends an AND to the first one's WHERE clause.
                zStringBuilder.Append("(" & strObjectID & " IN (" & strSubquery & ") AND " & strObjectID & " IN(" & strSubquery & " AND " & strFLRFieldName & " = " & strValueDelimeter & strValue & strValueEndDelimeter & "))")
              End If
            Case QueryOperator.eLE, QueryOperator.eLT
              ' Less-than comparisons also accept objects with no row for the field, matching the
              ' system-field rule.
              zStringBuilder.Append("(" & strObjectID & " NOT IN(" & strSubquery & ") OR " & strObjectID & " IN(" & strSubquery & " AND " & strFLRFieldName & " " & mstrEnum([Operator]) & " " & strValueDelimeter & strValue & strValueEndDelimeter & "))")
            Case QueryOperator.eGT
              zStringBuilder.Append("(" & strObjectID & " IN (" & strSubquery & ") AND " & strObjectID & " IN(" & strSubquery & " AND " & strFLRFieldName & " > " & strValueDelimeter & strValue & strValueEndDelimeter & "))")
            Case QueryOperator.eGE
              If strValue = "" Then
                zStringBuilder.Append("1=1")
              Else
                zStringBuilder.Append("(" & strObjectID & " IN (" & strSubquery & ") AND " & strObjectID & " IN(" & strSubquery & " AND " & strFLRFieldName & " >= " & strValueDelimeter & strValue & strValueEndDelimeter & "))")
              End If
            Case QueryOperator.eLIKE, QueryOperator.eCONTAINS, QueryOperator.eSTARTSWITH, QueryOperator.eENDSWITH
              Dim strLike As String = ""
              Select Case [Operator]
                Case QueryOperator.eLIKE
                  strLike = strValue
                Case QueryOperator.eCONTAINS
                  strLike = "%" & strValue & "%"
                Case QueryOperator.eSTARTSWITH
                  strLike = strValue & "%"
                Case QueryOperator.eENDSWITH
                  strLike = "%" & strValue
              End Select
              ' As for system fields, a pattern of only "%" accepts every object, including those
              ' without a row.
              If strLike = "%" Then
                zStringBuilder.Append("(1=1)")
              Else
                zStringBuilder.Append("(" & strObjectID & " IN (" & strSubquery & ") AND " & strObjectID & " IN(" & strSubquery & " AND " & strFLRFieldName & " LIKE " & strValueDelimeter & strLike & strValueEndDelimeter & "))")
              End If
            Case QueryOperator.eIN, QueryOperator.eNOTIN
              Dim bolIncludeBlank As Boolean = False
              For Each s As String In Me.ValuesForSQL
                If s = "" Then
                  bolIncludeBlank = True
                  Exit For
                End If
              Next
              If bolIncludeBlank Then
                ' A blank entry makes objects without any row for the field match as well.
                zStringBuilder.Append("(" & strObjectID & " NOT IN(" & strSubquery & ") OR " & strObjectID & " IN(" & strSubquery & " AND " & strFLRFieldName & " IN(")
              Else
                zStringBuilder.Append("(" & strObjectID & " IN(" & strSubquery & ") AND " & strObjectID & " IN(" & strSubquery & " AND " & strFLRFieldName & " IN(")
              End If
              For Each strListValue As String In Me.ValuesForSQL
                zStringBuilder.Append(strValueDelimeter & strListValue & strValueEndDelimeter & ",")
              Next
              zStringBuilder.Remove(zStringBuilder.Length - 1, 1)
              zStringBuilder.Append(")))")
            ' Each value becomes its own subquery test, OR-ed together. A blank value means no row
            ' and "%" means always true.
            Case QueryOperator.eINLIKE, QueryOperator.eNOTINLIKE
              zStringBuilder.Append("(")
              For Each sV As String In ValuesForSQL()
                If sV = "" Then
                  zStringBuilder.Append(strObjectID & " NOT IN(" & strSubquery & ")")
                ElseIf sV = "%" Then
                  zStringBuilder.Append("1=1")
                Else
                  If sV.IndexOfAny({"%"c, "_"c}) >= 0 Then
                    zStringBuilder.Append(strObjectID & " IN(" & strSubquery & " AND " & strFLRFieldName & " LIKE " & strValueDelimeter & sV & strValueEndDelimeter & ")")
                  Else
                    zStringBuilder.Append(strObjectID & " IN(" & strSubquery & " AND " & strFLRFieldName & " = " & strValueDelimeter & sV & strValueEndDelimeter & ")")
                  End If
                End If
                zStringBuilder.Append(" OR ")
              Next
              zStringBuilder.Remove(zStringBuilder.Length - 4, 4)
              zStringBuilder.Append(")")

          End Select
        End If
      End If
    End If

    ' Closes the NOT wrapper. Either way a trailing space separates this fragment from whatever
    ' text follows.
    If bolIsNOT Then
      zStringBuilder.Append(") ")
    Else
      zStringBuilder.Append(" ")
    End If

    Return zStringBuilder.ToString
  End Function

  ''' <summary>
  ''' These names are the system fields whose values BuildSQL turns into tick counts.
  ''' </summary>
  Private Function IsSystemDateField() As Boolean
    Return (FieldName = "FLD:A$CIVERSIONUPDATED" OrElse _
            FieldName = "FLD:A$CIVERSIONCREATED" OrElse _
            FieldName = "FLD:A$CICREATED" OrElse _
            FieldName = "FLD:A$CIUPDATED" OrElse _
            FieldName = "FLD:A$OLDUPDATED" OrElse _
            FieldName = "FLD:A$OLDCREATED" OrElse _
            FieldName = "FLD:A$ACVDATETIME" OrElse _
            FieldName = "FLD:A$ACTDATETIME")
  End Function

  Public Function OperatorToString() As String
    Return OperatorToString([Operator])
  End Function
  ''' <summary>
  ''' Display text, unlike mstrEnum, separates like, contains, starts with and ends with. An
  ''' operator above 15 is returned as its number in text form.
  ''' </summary>
  Public Shared Function OperatorToString(ByVal reOperator As QueryOperator) As String
    Dim strOperator() As String = {"=", ">=", ">", "<=", "<", "<>", "in list", "not in list", "like", "contains", "starts with", "ends with", "is null", "is not null", "in list", "not in list"}
    If reOperator > strOperator.GetUpperBound(0) Then
      Return CType(reOperator, String)
    Else
      Return strOperator(reOperator)
    End If
  End Function
  ''' <summary>
  ''' ToString returns the debug SQL, so printing a condition builds SQL.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return BuildSQL_Debugging()
  End Function

  Public Overrides Function BuildSQL_Debugging() As String
    Dim zDBInfo As DbInfo
    ' A throwaway JET/OLEDB accessor and a plain CIQuery give BuildSQL the context it needs.
    ' Custom fields therefore render against CIObjID.
    zDBInfo = New DbInfo("Debug", DbInfo.DBSystemType.JET, DbInfo.DBConnectionType.OLEDB, True, "", "", "", "", "", "", "", "")
    Dim zDBA As New DBAccessor(zDBInfo, DBAccessor.ConnectionMode.Query)
    Dim q As New CIQuery(CIObject.CIObjectType.CI, ge_CIDetail.eNone, ge_CIDetail.eNone, ge_CIDetail.eNone, Nothing, False, False, Nothing, False)

    ' Breaks lines around OR and AND so long fragments are easier to read.
    Return BuildSQL(zDBA, q).Replace(" OR ", vbCrLf & " OR " & vbCrLf).Replace(" AND ", vbCrLf & " AND " & vbCrLf)
  End Function
End Class
