''' <summary>
''' Holds one field's value as an original value plus a pending new value, and a non-Nothing pending
''' value is what marks the field as changed. Value reads the pending value when there is one and
''' the original otherwise, and setting Value back to the original cancels the pending change.
''' Instances round-trip through a SerializedObject of three or four entries, and the ISerializable
''' members wrap that same form in a single "BASE" string. ApplyNewValue folds the pending value
''' into the original, merging History-format fields instead of overwriting them.
''' ValueFormattedforExpressions turns values into quoted or numeric literals according to the
''' field's format.
''' </summary>
<Serializable>
Public Class FieldData
  Implements System.Runtime.Serialization.ISerializable 'Needed so you can serialize types that dont constain a dataset
  Implements ICimeraSerializable
  Private mstrObjID As String
  Private meAccess As ge_AccessLevel
  Private mstrValue As String
  Private mstrNewValue As String

  Public Sub New(ByVal rstrObjID As String, ByVal rstrValue As String, Optional ByVal reAccess As ge_AccessLevel = ge_AccessLevel.Read, Optional ByVal rstrNewValue As String = Nothing)
    ' The ID is stored upper-cased, so later FieldDef lookups see one key whatever casing the
    ' caller used; a Nothing ID throws here.
    mstrObjID = rstrObjID.ToUpper
    meAccess = reAccess
    mstrValue = rstrValue
    mstrNewValue = rstrNewValue
  End Sub

  ''' <summary>
  ''' Copies the ID exactly as stored in the source, without upper-casing it again.
  ''' </summary>
  Public Sub New(ByVal rzFieldData As FieldData)
    mstrObjID = rzFieldData.FieldObjectID
    meAccess = rzFieldData.Access
    mstrValue = rzFieldData.OriginalValue
    mstrNewValue = rzFieldData.NewValue
  End Sub

  Public Sub New(ByVal rzSO As SerializedObject)
    mstrObjID = rzSO.GetString(0)
    ' Positions 0 to 2 follow the order SerializeObject writes; the access level comes back as a
    ' string and is converted to the enum.
    meAccess = CType(rzSO.GetString(1), ge_AccessLevel)
    mstrValue = rzSO.GetString(2)
    ' A fourth entry exists only when a pending value was serialized, so its absence leaves
    ' NewValue Nothing, meaning unchanged.
    If rzSO.Count > 3 Then
      mstrNewValue = rzSO.GetString(3)
    End If
  End Sub

  Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
    ' Leaving out the trailing entry when nothing is pending keeps "unchanged" apart from a
    ' pending empty string, which is written as its own entry.
    If mstrNewValue Is Nothing Then
      Return New SerializedObject(Me.GetType.Name, Nothing, mstrObjID, meAccess, mstrValue)
    Else
      Return New SerializedObject(Me.GetType.Name, Nothing, mstrObjID, meAccess, mstrValue, mstrNewValue)
    End If
  End Function

  Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) 'Serialization Constructor
    ' Rebuilds from the string GetObjectData stored under "BASE", reusing the SerializedObject
    ' constructor.
    Me.New(New SerializedObject(info.GetString("BASE")))
  End Sub

  Public Overridable Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
    info.AddValue("BASE", SerializeObject.ToString, GetType(String))
  End Sub

    ReadOnly Property FieldObjectID() As String
        Get
            Return mstrObjID
        End Get
    End Property
    Function GetFieldFormat() As FieldDef.FieldFormat
        Return FieldDef.GetFieldFormat(mstrObjID)
    End Function
    Property Access() As ge_AccessLevel
        Get
            Return meAccess
        End Get
        Set(value As ge_AccessLevel)
            meAccess = value
        End Set
    End Property
    Property Value() As String
        Get
            If mstrNewValue Is Nothing Then
                Return mstrValue
            Else
                Return mstrNewValue
            End If
        End Get
        Set(ByVal Value As String)
            ' Assigning the original value cancels any pending change rather than recording a
            ' no-op: with original "A", setting "B" and then "A" leaves IsChanged False.
            If mstrValue = Value Then
                mstrNewValue = Nothing
            Else
                ' Nothing becomes "" so that clearing a field still counts as a change, because a
                ' Nothing pending value is reserved for "unchanged".
                If Value Is Nothing Then
                    mstrNewValue = ""
                Else
                    mstrNewValue = Value
                End If
            End If
        End Set
    End Property

    ReadOnly Property NewValue() As String
        Get
            Return mstrNewValue
        End Get
    End Property

    ReadOnly Property OriginalValue() As String
        Get
            Return mstrValue
        End Get
    End Property

    ''' <summary>
    ''' Replaces only the original and leaves any pending change in place.
    ''' </summary>
    Friend Sub SetOriginalValue(ByVal rstrOriginalValue As String)
        mstrValue = rstrOriginalValue
    End Sub

    Enum ValueRequired
        [Default]
        Original
        [New]
    End Enum

    Function GetValue(reValueReq As ValueRequired) As String
        Select Case reValueReq
            Case ValueRequired.Default
                Return Value()
            Case ValueRequired.Original
                Return OriginalValue()
            Case ValueRequired.New
                ' For New, "no pending change" and "pending empty string" both give "".
                If NewValue() Is Nothing Then
                    Return ("")
                Else
                    Return NewValue()
                End If
            Case Else
                Throw New ArgumentOutOfRangeException("reValueReq")
        End Select
    End Function

    Function ValueFormattedforExpressions() As String
        Return ValueFormattedforExpressions(Value(), FieldObjectID)
    End Function

    Function ValueFormattedforExpressions(reValueReq As ValueRequired) As String
        Select Case reValueReq
            Case ValueRequired.Default
                Return ValueFormattedforExpressions(Value(), FieldObjectID)
            Case ValueRequired.Original
                Return ValueFormattedforExpressions(OriginalValue, FieldObjectID)
            Case ValueRequired.New
                If NewValue() Is Nothing Then
                    Return ValueFormattedforExpressions("", FieldObjectID)
                Else
                    Return ValueFormattedforExpressions(NewValue, FieldObjectID)
                End If
            Case Else
                Throw New ArgumentOutOfRangeException("reValueReq")
        End Select
    End Function

    ''' <summary>
    ''' Formats the given value so we can use it in a where clause. Does not consider arrays or sub-arrays (see GroupUserOpt func)
    ''' </summary>
    ''' <param name="rstrValue">The value to format</param>
    ''' <param name="rstrFieldObjectID">The ID of the fld we are formatting</param>
    Public Shared Function ValueFormattedforExpressions(rstrValue As String, rstrFieldObjectID As String) As String
        Dim lstrEscapedValue As String
        ' Nothing is treated as empty, and single quotes are escaped with a backslash before any
        ' quoting.
        lstrEscapedValue = If(rstrValue, "")
        lstrEscapedValue = lstrEscapedValue.Replace("'", "\'")
        Select Case FieldDef.GetFieldFormat(rstrFieldObjectID)
            Case FieldDef.FieldFormat.Alphanumeric
                Return "'" + lstrEscapedValue + "'"
            Case FieldDef.FieldFormat.Float, FieldDef.FieldFormat.Integer
                ' An empty numeric value becomes 0 so the expression stays well-formed; for an
                ' Integer field "" gives 0 and "12" gives 12, unquoted.
                If rstrValue = "" Then
                    Return "0"
                Else
                    Return lstrEscapedValue
                End If
            Case FieldDef.FieldFormat.Boolean
                ' Booleans are normalised through CTriState to 'TRUE' or 'FALSE', and anything it
                ' maps to neither gives ''.
                Select Case GeneralCimeraFunctions.CTriState(lstrEscapedValue)
                    Case ge_TriState.eTrue
                        Return ("'TRUE'")
                    Case ge_TriState.eFalse
                        Return ("'FALSE'")
                    Case Else
                        Return ("''")
                End Select
            Case FieldDef.FieldFormat.CimeraObject
                Return "'" + lstrEscapedValue + "'"
            ' Every other format is quoted like text.
            Case Else
                Return "'" + lstrEscapedValue + "'"
        End Select
    End Function

    Function IsChanged() As Boolean
        ' A pending empty string still counts as a change.
        Return mstrNewValue IsNot Nothing
    End Function

    Function IsChangedStringQuotes() As String
        If IsChanged() Then
            Return "'TRUE'"
        Else
            Return "'FALSE'"
        End If
    End Function
    
    ''' <summary>
    ''' Resets both values but keeps the ID and the access level.
    ''' </summary>
    Sub ClearValues()
        mstrValue = Nothing
        mstrNewValue = Nothing
    End Sub
    Friend Sub ApplyNewValue()
        If mstrNewValue IsNot Nothing Then
            ' For History fields the pending value holds serialized changes rather than a full
            ' replacement, so they are applied onto the original history list and the result is
            ' serialized back into the original.
            If FieldDef.GetFieldFormat(mstrObjID) = FieldDef.FieldFormat.History Then
                Dim rzOrigHist As New HistoryEntryList(mstrValue)
                Dim rzChanges As New HistoryEntryListChanges(New SerializedData(mstrNewValue))
                rzOrigHist.ApplyChanges(rzChanges)
                mstrValue = rzOrigHist.SerializeData.ToString
            Else
                mstrValue = mstrNewValue
            End If
            ' Clearing after the apply leaves the field unchanged, so a second call does nothing.
            mstrNewValue = Nothing
        End If
    End Sub

End Class
