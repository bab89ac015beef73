' Collects CimeraError entries and keeps the highest return code among those added, so callers can
' test one number to judge a whole operation. There are two serialized forms. The positional
' SerializedObject holds the highest code at index 0 and the error collection at index 1. The .NET
' ISerializable path stores that positional form's text under the single key "BASE" and reads it
' back into the SerializedObject constructor. Both paths therefore depend on the index order
' written by SerializeObject.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class ErrorInfo : Implements ISerializable, ICimeraSerializable

  Public Const cintNoError As Integer = 0
  Public Const MaxTolerance As Integer = 4

  ''' <summary>
  ''' Codes from ConditionalError up end a data load; lower failures (such as access denied) skip
  ''' one row.
  ''' </summary>
  Public Enum ReturnCodes
    Good = 0
    Good_with_Warning = 4
    ConditionalError = 12
  End Enum

  Private mzErrors As CimeraErrors
  ''' <summary>
  ''' Starts at 0 and is only raised, never lowered, by AddError; the SerializedObject constructor
  ''' restores it as saved.
  ''' </summary>
  Private mintHighestRC As Integer

  ''' <summary>
  ''' Returns the added error's own code, not the running maximum: with a highest code of 8, adding
  ''' an RC 4 error keeps 8 but returns 4.
  ''' </summary>
  Public Function AddError(ByVal rzError As CimeraError) As Integer
    Me.mzErrors.Add(rzError)
    If rzError.RC > Me.mintHighestRC Then Me.mintHighestRC = rzError.RC
    Return rzError.RC
  End Function

  ''' <summary>
  ''' Each error goes through the single-error overload, so the maximum is updated; the result is
  ''' the other object's highest code, not this one's.
  ''' </summary>
  Public Function AddError(rzErrors as ErrorInfo) As Integer
    For Each rzError As CimeraError In rzErrors.Errors
      AddError(rzError)
    Next
    Return rzErrors.RC
  End Function

  Public Sub New()
    Me.mzErrors = New CimeraErrors()
    Me.mintHighestRC = 0
	End Sub

  ''' <summary>
  ''' Deserialization constructor; the "BASE" key must match the one written by GetObjectData.
  ''' </summary>
  Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    Me.New(New SerializedObject(info.GetString("BASE")))
  End Sub

  Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
    info.AddValue("BASE", Me.SerializeObject.ToString(), GetType(System.String))
  End Sub

  ''' <summary>
  ''' Index 0 is parsed with Convert.ToInt32 and index 1 is a nested collection, matching the array
  ''' order in SerializeObject.
  ''' </summary>
  Public Sub New(ByVal rzSO As SerializedObject)
    Me.mintHighestRC = Convert.ToInt32(rzSO.GetString(0))
    Me.mzErrors = New CimeraErrors(rzSO.GetSO(1))
  End Sub

  Public Function SerializeObject() As SerializedObject Implements ICimeraSerializable.SerializeObject
    Return New SerializedObject(Me.GetType().Name, Nothing, New Object() {Me.mintHighestRC, Me.mzErrors})
  End Function

  Public ReadOnly Property Errors() As CimeraErrors
    Get
      Return Me.mzErrors
    End Get
  End Property

  Public ReadOnly Property RC() As Integer
    Get
      Return Me.mintHighestRC
    End Get
  End Property

  ''' <summary>
  ''' Severity of an error, given as its return code: the same levels as ZalvaRen.Utilities
  ''' ErrorHandling (4 warning, 8 error, 12 severe, 16 critical).
  ''' </summary>
  Public Enum Categories
    seInfo = 0
    seWarning = 4
    seError = 8
    seSevere = 12
    seCrit = 16
  End Enum

  ''' <summary>
  ''' Reason codes an error may carry; 0 means no particular reason.
  ''' </summary>
  Public Enum Reasons
    None = 0
  End Enum

  Public Overrides Function ToString() As String
    Return Me.ToString(True,False)
  End Function

  ''' <summary>
  ''' Puts each error on its own line with a trailing newline; gives an empty string when there are
  ''' no errors, and the parameterless ToString includes diagnostics but not creation times.
  ''' </summary>
  Public Overloads Function ToString(ByVal rblnIncludeDiagnostics As Boolean, Optional ByVal rblnIncludeCreateTime As Boolean=False) As String
    Dim sb As String = ""
    For Each rzError as CimeraError In Errors
      sb &= rzError.ToString(rblnIncludeDiagnostics, rblnIncludeCreateTime) & ControlChars.NewLine
    Next
    Return sb
  End Function

End Class
