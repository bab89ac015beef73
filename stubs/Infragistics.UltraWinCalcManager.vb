' Stand-in for Infragistics.Win.UltraWinCalcManager (the commercial Infragistics calc engine).
' It has only what ExpressionEvaluator.vb calls: New, CalcFrequency, Calculate and Dispose, and
' a result with ToBoolean, ToString, ToDateTime, ToDouble and ToInt64. The formula work is
' handed on to NCalc (NuGet NCalcSync). The formulas come from the rule preprocessor: values in
' single quotes with \' escapes, numbers, TRUE/FALSE, comparison and arithmetic operators, and
' the functions IF, AND, OR and NOT.
Imports System.Linq
Imports NCalc

Namespace Infragistics.Win.UltraWinCalcManager

    Public Enum CalcFrequency
        Synchronous
        Asynchronous
        Manual
    End Enum

    Public Class UltraCalcManager
        Implements IDisposable

        Public Property CalcFrequency As CalcFrequency = CalcFrequency.Asynchronous

        ''' <summary>
        ''' Evaluates the formula at once; any parse or evaluation failure throws.
        ''' </summary>
        Public Function Calculate(ByVal rstrFormula As String) As UltraCalcValue
            Dim zExpression As New Expression(rstrFormula, ExpressionOptions.IgnoreCaseAtBuiltInFunctions)
            AddHandler zExpression.EvaluateFunction, AddressOf EvaluateFunction
            Return New UltraCalcValue(zExpression.Evaluate())
        End Function

        ''' <summary>
        ''' AND, OR and NOT in their function form, as the Infragistics engine has them.
        ''' </summary>
        Private Shared Sub EvaluateFunction(ByVal rstrName As String, ByVal rzArgs As Handlers.FunctionEventArgs)
            Dim zArgs As Handlers.FunctionData = rzArgs.Parameters
            Select Case rstrName.ToUpperInvariant
                Case "AND"
                    rzArgs.Result = Enumerable.Range(0, zArgs.Count).All(Function(i) UltraCalcValue.AsBoolean(zArgs.Evaluate(i)))
                Case "OR"
                    rzArgs.Result = Enumerable.Range(0, zArgs.Count).Any(Function(i) UltraCalcValue.AsBoolean(zArgs.Evaluate(i)))
                Case "NOT"
                    rzArgs.Result = Not UltraCalcValue.AsBoolean(zArgs.Evaluate(0))
            End Select
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The result of Calculate, converted on request.
    ''' </summary>
    Public Class UltraCalcValue
        Private ReadOnly moValue As Object

        Public Sub New(ByVal roValue As Object)
            moValue = roValue
        End Sub

        ''' <summary>
        ''' True, a non-zero number, or the text TRUE (any case) is True.
        ''' </summary>
        Friend Shared Function AsBoolean(ByVal roValue As Object) As Boolean
            If TypeOf roValue Is Boolean Then Return CBool(roValue)
            If TypeOf roValue Is String Then Return CStr(roValue).Trim.Equals("TRUE", StringComparison.OrdinalIgnoreCase)
            Return Convert.ToDouble(roValue, Globalization.CultureInfo.InvariantCulture) <> 0
        End Function

        Public Function ToBoolean() As Boolean
            Return AsBoolean(moValue)
        End Function

        Public Overrides Function ToString() As String
            Return Convert.ToString(moValue, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function ToDateTime() As DateTime
            If TypeOf moValue Is DateTime Then Return CDate(moValue)
            Return DateTime.Parse(ToString(), Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function ToDouble() As Double
            Return Convert.ToDouble(moValue, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function ToInt64() As Long
            Return Convert.ToInt64(moValue, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
