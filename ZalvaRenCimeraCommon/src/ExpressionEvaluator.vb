' Evaluates rule expressions held as text using an UltraCalcManager set to synchronous
' calculation. Each Evaluate method first replaces symbolic keys in the text, then calculates and
' converts the result to the requested type. Any failure during calculation or conversion is
' rethrown as ExpressionEvaluatorException, carrying the resolved expression and the target type
' name. The working calendar and user are only stored and exposed here. Dispose releases the calc
' manager.
Imports Infragistics.Win.UltraWinCalcManager

''' <summary>
''' Wraps evaluation failures in one message holding the resolved expression, the expected result
''' type and the inner exception text.
''' </summary>
Public Class ExpressionEvaluatorException
    Inherits Exception
    Public Sub New(ByVal rstrExpression As String, ByVal rstrEvaluatingTo As String, ByVal rstrExceptionText As String)
        MyBase.New("Invalid rule syntax or format. Contact your Cimera administrator." & vbCrLf &
                   "Expression being evaluated: " & rstrExpression & vbCrLf &
                   "Result format: " & rstrEvaluatingTo & vbCrLf &
                   "Error: " & rstrExceptionText)
    End Sub
End Class

Public Class ExpressionEvaluator
    Implements IDisposable

#Region "Member Varaibles"

    Private mzUltraCalcManager As UltraCalcManager 
    Private mzSymbolics As StringCollection

    Private _WorkingCalendar As WorkingCalendar
    Private _User As User 

#End Region

#Region "Properties"

    Public ReadOnly Property WorkingCalendar As WorkingCalendar
        Get
            Return _WorkingCalendar
        End Get
    End Property

    Public ReadOnly Property User As User
        Get
            Return _User
        End Get
    End Property

#End Region

    Public Sub New(ByVal rzWorkingCalendar As WorkingCalendar, ByVal rzUser As User, _
                   Optional ByVal rzSymbolics As StringCollection = Nothing)
        mzUltraCalcManager = New UltraCalcManager
        ' Calculation is set to run synchronously, so Calculate can be used directly inside each
        ' Evaluate method.
        mzUltraCalcManager.CalcFrequency = CalcFrequency.Synchronous
        _WorkingCalendar = rzWorkingCalendar
        _User = rzUser
        mzSymbolics = rzSymbolics
    End Sub

    Public ReadOnly Property sWorkingCalendar As WorkingCalendar
        Get
            Return Me.WorkingCalendar
        End Get
    End Property

    Public Function EvaluateToBoolean(ByVal rstrExpression As String) As Boolean
        Const eExpressionEvaluatingTo As String = "Boolean"

        ' The whole resolved expression is trimmed and upper-cased before the literal checks, and
        ' that upper-cased text is what gets calculated. Any string literals inside it are
        ' upper-cased too.
        Dim lstrResolvedExpression As String = ResolveSymbolics(rstrExpression).Trim().ToUpper()

        Try
            ' Shortcut for bare or quoted literals. For example, " true " becomes "TRUE" and
            ' returns True without calling the calculator.
            If lstrResolvedExpression = "TRUE" OrElse _
                lstrResolvedExpression = "'TRUE'" Then
                Return True
            ElseIf lstrResolvedExpression = "FALSE" OrElse _
                    lstrResolvedExpression = "'FALSE'" Then
                Return False
            End If

            'Evaluates to a boolean, a 1 or a 0 - 4.1.7
            Return mzUltraCalcManager.Calculate(lstrResolvedExpression).ToBoolean()

        Catch ex As Exception
            ' ResolveSymbolics runs before the Try in every Evaluate method, so an exception
            ' thrown during substitution is not wrapped in ExpressionEvaluatorException.
            Throw New ExpressionEvaluatorException(lstrResolvedExpression, eExpressionEvaluatingTo, ex.ToString)
        End Try
    End Function

    Public Function EvaluateToString(ByVal rstrExpression As String) As String
        Const eExpressionEvaluatingTo As String = "String"

        ' Unlike EvaluateToBoolean, this method and the numeric and date methods pass the
        ' expression on without trimming or changing case.
        Dim lstrResolvedExpression As String = ResolveSymbolics(rstrExpression)

        Try
            Return mzUltraCalcManager.Calculate(lstrResolvedExpression).ToString()
        Catch ex As Exception
            Throw New ExpressionEvaluatorException(lstrResolvedExpression, eExpressionEvaluatingTo, ex.ToString)
        End Try
    End Function

    Public Function EvaluateToDateTime(ByVal rstrExpression As String) As DateTime
        Const eExpressionEvaluatingTo As String = "DateTime"
        Dim lstrResolvedExpression As String = ResolveSymbolics(rstrExpression)

        Try
            Return mzUltraCalcManager.Calculate(lstrResolvedExpression).ToDateTime()
        Catch ex As Exception
            Throw New ExpressionEvaluatorException(lstrResolvedExpression, eExpressionEvaluatingTo, ex.ToString)
        End Try
    End Function

    Public Function EvaluateToFloat(ByVal rstrExpression As String) As Double
        Const eExpressionEvaluatingTo As String = "Double"
        Dim lstrResolvedExpression As String = ResolveSymbolics(rstrExpression)

        Try
            Return mzUltraCalcManager.Calculate(lstrResolvedExpression).ToDouble()
        Catch ex As Exception
            Throw New ExpressionEvaluatorException(lstrResolvedExpression, eExpressionEvaluatingTo, ex.ToString)
        End Try
    End Function

    Public Function EvaluateToInteger(ByVal rstrExpression As String) As Long
        Const eExpressionEvaluatingTo As String = "Long"
        Dim lstrResolvedExpression As String = ResolveSymbolics(rstrExpression)

        Try
            Return mzUltraCalcManager.Calculate(lstrResolvedExpression).ToInt64()
        Catch ex As Exception
            Throw New ExpressionEvaluatorException(lstrResolvedExpression, eExpressionEvaluatingTo, ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns the text unchanged when no symbol collection was given.
    ''' </summary>
    Private Function ResolveSymbolics(ByVal rstrExpression As String) As String
        If mzSymbolics Is Nothing Then Return rstrExpression

        For Each lstrSymbolKey As String In mzSymbolics.Keys
            ' Each key is replaced case-insensitively, one after another in key order. A
            ' replacement value that contains a later key is substituted again by that later pass.
            rstrExpression = rstrExpression.Replace(lstrSymbolKey, mzSymbolics(lstrSymbolKey), StringComparison.OrdinalIgnoreCase)
        Next

        Return rstrExpression
    End Function

#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The calc manager is disposed at most once, and only on the explicit Dispose path. The
        ' flag is set either way, so later calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                mzUltraCalcManager.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region
End Class
