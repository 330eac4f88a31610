' STAND-IN for the COM control MSScriptControl.ScriptControl (Windows only), which FormulaVal
' uses in a 32-bit process when oGvar.bUm4UsaMSScriptControl is set. It evaluates a formula
' over the variables that AddCode assigns ("a=1.5"); the helper function NTSIIf is built in.
Imports System.Globalization

Namespace MSScriptControl
  Public Class ScriptControl
    Public Class ScriptError
      Public Description As String = ""
    End Class

    ''' <summary>
    ''' AllowUI and Language are only stored here and change nothing, while the real control uses
    ''' Language to choose its script engine.
    ''' </summary>
    Public AllowUI As Boolean
    Public Language As String = ""
    Public ReadOnly [Error] As New ScriptError
    Private ReadOnly dctVars As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Only "name=number" lines are kept, read with the invariant culture; Function definitions and
    ''' every other line are silently dropped, unlike the real control, which runs any VBScript it
    ''' is given.
    ''' </summary>
    Public Sub AddCode(ByVal strCode As String)
      Dim nEq As Integer = strCode.IndexOf("="c)
      If strCode.TrimStart.StartsWith("Function", StringComparison.OrdinalIgnoreCase) OrElse nEq < 0 Then Return
      dctVars(strCode.Substring(0, nEq).Trim) = Double.Parse(strCode.Substring(nEq + 1), CultureInfo.InvariantCulture)
    End Sub

    Public Function Eval(ByVal strExpr As String) As Object
      Try
        Return New Parser(strExpr, dctVars).Parse()
      Catch ex As Exception
        [Error].Description = ex.Message
        Throw
      End Try
    End Function

    ''' <summary>Arithmetic (+ - * / ^, parentheses, comparisons) and NTSIIf(cond, a, b).</summary>
    Private Class Parser
      Private ReadOnly s As String
      Private ReadOnly vars As Dictionary(Of String, Double)
      Private p As Integer

      Public Sub New(ByVal strExpr As String, ByVal dctVars As Dictionary(Of String, Double))
        s = strExpr
        vars = dctVars
      End Sub

      Public Function Parse() As Double
        Dim d As Double = Comparison()
        Skip()
        If p < s.Length Then Throw New Exception("Syntax error")
        Return d
      End Function

      Private Sub Skip()
        While p < s.Length AndAlso Char.IsWhiteSpace(s(p)) : p += 1 : End While
      End Sub

      Private Function Accept(ByVal strOp As String) As Boolean
        Skip()
        If String.Compare(s, p, strOp, 0, strOp.Length) = 0 Then
          p += strOp.Length
          Return True
        End If
        Return False
      End Function

      Private Function Comparison() As Double
        Dim d As Double = Sum()
        For Each strOp As String In {"<=", ">=", "<>", "=", "<", ">"}
          If Accept(strOp) Then
            Dim r As Double = Sum()
            Dim b As Boolean = If(strOp = "<=", d <= r, If(strOp = ">=", d >= r, If(strOp = "<>", d <> r, If(strOp = "=", d = r, If(strOp = "<", d < r, d > r)))))
            ' A comparison yields the number -1 or 0 here, where VBScript gives a Boolean True or
            ' False.
            Return If(b, -1, 0)
          End If
        Next
        Return d
      End Function

      Private Function Sum() As Double
        Dim d As Double = Product()
        Do
          If Accept("+") Then
            d += Product()
          ElseIf Accept("-") Then
            d -= Product()
          Else
            Return d
          End If
        Loop
      End Function

      Private Function Product() As Double
        Dim d As Double = Unary()
        Do
          If Accept("*") Then
            d *= Unary()
          ElseIf Accept("/") Then
            Dim r As Double = Unary()
            If r = 0 Then Throw New DivideByZeroException("Division by zero")
            d /= r
          Else
            Return d
          End If
        Loop
      End Function

      ' "^" binds tighter than a leading sign and works from left to right, as in VBScript: a sign
      ' after "^" takes only the next operand.
      Private Function Unary(Optional ByVal bPower As Boolean = True) As Double
        If Accept("-") Then Return -Unary(bPower)
        If Accept("+") Then Return Unary(bPower)
        Return If(bPower, Power(), Primary())
      End Function

      Private Function Power() As Double
        Dim d As Double = Primary()
        While Accept("^") : d = Math.Pow(d, Unary(False)) : End While
        Return d
      End Function

      Private Function Primary() As Double
        If Accept("(") Then
          Dim d As Double = Comparison()
          If Not Accept(")") Then Throw New Exception("Expected ')'")
          Return d
        End If
        Skip()
        Dim st As Integer = p
        If p < s.Length AndAlso (Char.IsDigit(s(p)) OrElse s(p) = "."c) Then
          While p < s.Length AndAlso (Char.IsDigit(s(p)) OrElse s(p) = "."c) : p += 1 : End While
          Return Double.Parse(s.Substring(st, p - st), CultureInfo.InvariantCulture)
        End If
        While p < s.Length AndAlso Char.IsLetterOrDigit(s(p)) : p += 1 : End While
        Dim strName As String = s.Substring(st, p - st)
        If strName.Equals("NTSIIf", StringComparison.OrdinalIgnoreCase) Then
          If Not Accept("(") Then Throw New Exception("Expected '('")
          Dim c As Double = Comparison()
          Accept(",")
          Dim a As Double = Comparison()
          Accept(",")
          Dim b As Double = Comparison()
          Accept(")")
          Return If(c <> 0, a, b)
        End If
        If Not vars.ContainsKey(strName) Then Throw New Exception("Variable is undefined: '" & strName & "'")
        Return vars(strName)
      End Function
    End Class
  End Class
End Namespace
