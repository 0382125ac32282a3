Imports System.Globalization
Imports System.Reflection
Imports Microsoft.VisualBasic.CompilerServices

''' <summary>
''' Evaluates the expressions of the report templates: numbers, "text" or 'text', True/False,
''' + - * / \ Mod ^ and &amp; (text), = &lt;&gt; &lt; &gt; &lt;= &gt;=, And Or Not, brackets, and calls of the
''' formula functions of EvalExtend.EvalFunctions by name (any case), as VB computes them.
''' </summary>
Public Class Evaluator
    ''' <summary>
    ''' Its public instance methods, declared on its own class, are the functions an expression may
    ''' call. CallFunction finds them by reflection, so inherited members such as ToString cannot be
    ''' called.
    ''' </summary>
    Private ReadOnly funcs As New EvalExtend.EvalFunctions()
    ''' <summary>
    ''' s is the expression and p the cursor into it. Eval resets both, every parse method reads s
    ''' and moves p past what it consumes, and so one instance parses one expression at a time.
    ''' </summary>
    Private s As String
    Private p As Integer

    Public Function Eval(ByVal expr As String) As Object
        s = expr & ""
        p = 0
        Dim v As Object = OrExpr()
        Skip()
        ' Example: "1 2" parses as 1 with p at 1. Skip moves to "2", and because text remains,
        ' FormatException is thrown.
        If p < s.Length Then Throw New FormatException("Unexpected '" & s.Substring(p) & "' in " & expr)
        Return v
    End Function

    Private Sub Skip()
        While p < s.Length AndAlso Char.IsWhiteSpace(s(p))
            p += 1
        End While
    End Sub

    ' Takes the operator op (a word only when no letter follows) if it comes next.
    Private Function Take(ByVal op As String) As Boolean
        Skip()
        ' This compares at most op.Length characters from p, ignoring case. Near the end of s, a
        ' shorter remainder compares unequal, so the operator is not taken.
        If String.Compare(s, p, op, 0, op.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then Return False
        ' A word operator must end at a word boundary. Without this, "Order" would be taken as Or
        ' and "Modulo(5)" as Mod, instead of reaching Primary as names.
        If Char.IsLetter(op(0)) AndAlso p + op.Length < s.Length AndAlso (Char.IsLetterOrDigit(s(p + op.Length)) OrElse s(p + op.Length) = "_"c) Then Return False
        p += op.Length
        Return True
    End Function

    Private Function OrExpr() As Object
        Dim v As Object = AndExpr()
        While Take("Or")
            ' Both sides are always evaluated (no short-circuit). OrObject and AndObject follow
            ' VB's rules: Booleans logically, numbers bitwise.
            v = Operators.OrObject(v, AndExpr())
        End While
        Return v
    End Function

    Private Function AndExpr() As Object
        Dim v As Object = NotExpr()
        While Take("And")
            v = Operators.AndObject(v, NotExpr())
        End While
        Return v
    End Function

    Private Function NotExpr() As Object
        ' Not recurses, so "Not Not x" works. It sits above comparisons, so "Not 1 = 2" is Not (1
        ' = 2), which gives True.
        If Take("Not") Then Return Operators.NotObject(NotExpr())
        Return Compare()
    End Function

    ' Comparisons are one level, taken left to right (5 > 3 = True).
    Private Function Compare() As Object
        Dim v As Object = Concat()
        Do
            ' Two-character operators are tried before "=", "<" and ">"; otherwise "<=" would be
            ' taken as "<" followed by an operand starting with "=", which fails.
            If Take("<>") Then
                v = Operators.CompareObjectNotEqual(v, Concat(), False)
            ElseIf Take("<=") Then
                v = Operators.CompareObjectLessEqual(v, Concat(), False)
            ElseIf Take(">=") Then
                v = Operators.CompareObjectGreaterEqual(v, Concat(), False)
            ElseIf Take("=") Then
                ' The False argument selects binary (case-sensitive) text comparison, so "a" = "A"
                ' is False.
                v = Operators.CompareObjectEqual(v, Concat(), False)
            ElseIf Take("<") Then
                v = Operators.CompareObjectLess(v, Concat(), False)
            ElseIf Take(">") Then
                v = Operators.CompareObjectGreater(v, Concat(), False)
            Else
                Return v
            End If
        Loop
    End Function

    Private Function Concat() As Object
        Dim v As Object = Sum()
        ' & binds looser than + and -, so "1 + 2 & 3" gives "33".
        While Take("&")
            v = Operators.ConcatenateObject(v, Sum())
        End While
        Return v
    End Function

    Private Function Sum() As Object
        Dim v As Object = ModExpr()
        Do
            If Take("+") Then
                v = Operators.AddObject(v, ModExpr())
            ElseIf Take("-") Then
                v = Operators.SubtractObject(v, ModExpr())
            Else
                Return v
            End If
        Loop
    End Function

    ' VB's levels: ^, then negation, then * /, then \, then Mod.
    Private Function ModExpr() As Object
        Dim v As Object = IntDivide()
        While Take("Mod")
            v = Operators.ModObject(v, IntDivide())
        End While
        Return v
    End Function

    Private Function IntDivide() As Object
        Dim v As Object = Product()
        While Take("\")
            ' With numeric operands, VB's \ rounds both sides to Long before dividing, so "7 \ 2"
            ' gives 3.
            v = Operators.IntDivideObject(v, Product())
        End While
        Return v
    End Function

    Private Function Product() As Object
        Dim v As Object = Unary()
        Do
            If Take("*") Then
                v = Operators.MultiplyObject(v, Unary())
            ElseIf Take("/") Then
                v = Operators.DivideObject(v, Unary())
            Else
                Return v
            End If
        Loop
    End Function

    Private Function Unary() As Object
        ' The sign sits below Power, so "-2^2" is -(2^2) = -4. The recursion allows "--2" = 2.
        If Take("-") Then Return Operators.NegateObject(Unary())
        If Take("+") Then Return Unary()
        Return Power()
    End Function

    ' ^ left to right (2^3^2 = 64); its right side may carry a sign (2^-1).
    Private Function Power() As Object
        Dim v As Object = Primary()
        While Take("^")
            ' Primary accepts no sign, so a sign after ^ is handled here. "2^-1" negates 1 first
            ' and gives 0.5.
            If Take("-") Then
                v = Operators.ExponentObject(v, Operators.NegateObject(Primary()))
            Else
                Take("+")
                v = Operators.ExponentObject(v, Primary())
            End If
        End While
        Return v
    End Function

    Private Function Primary() As Object
        Skip()
        ' An operand was expected but the text ended, as in "1 +".
        If p >= s.Length Then Throw New FormatException("Unexpected end of " & s)
        Dim c As Char = s(p)
        ' A bracket restarts at the lowest level, OrExpr, so any expression may stand inside it.
        If Take("(") Then
            Dim v As Object = OrExpr()
            If Not Take(")") Then Throw New FormatException("Missing ) in " & s)
            Return v
        End If
        If c = """"c OrElse c = "'"c Then Return Text(c)
        ' Only digits and dots are read, without sign or exponent. ".5" parses as 0.5, and "1.2.3"
        ' makes Double.Parse throw. Every number becomes a Double.
        If Char.IsDigit(c) OrElse c = "."c Then
            Dim st As Integer = p
            While p < s.Length AndAlso (Char.IsDigit(s(p)) OrElse s(p) = "."c)
                p += 1
            End While
            Return Double.Parse(s.Substring(st, p - st), CultureInfo.InvariantCulture)
        End If
        ' True and False are matched in any case. Any other name is a function call, so a bare
        ' name without brackets is a call with no arguments.
        If Char.IsLetter(c) OrElse c = "_"c Then
            Dim st As Integer = p
            While p < s.Length AndAlso (Char.IsLetterOrDigit(s(p)) OrElse s(p) = "_"c)
                p += 1
            End While
            Dim name As String = s.Substring(st, p - st)
            If String.Equals(name, "True", StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(name, "False", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim args As New List(Of Object)
            ' "f()" takes both brackets and leaves args empty. "f(1, 2)" reads full expressions
            ' split by commas.
            If Take("(") AndAlso Not Take(")") Then
                Do
                    args.Add(OrExpr())
                Loop While Take(",")
                If Not Take(")") Then Throw New FormatException("Missing ) after the arguments of " & name)
            End If
            Return CallFunction(name, args)
        End If
        Throw New FormatException("Unexpected '" & s.Substring(p) & "' in " & s)
    End Function

    Private Function Text(ByVal q As Char) As String
        Dim b As New System.Text.StringBuilder()
        ' Skips the opening quote. A doubled quote inside stands for one, so 'it''s' gives it's,
        ' and nothing else is an escape.
        p += 1
        Do
            If p >= s.Length Then Throw New FormatException("Unclosed text in " & s)
            If s(p) = q Then
                If p + 1 < s.Length AndAlso s(p + 1) = q Then
                    b.Append(q)
                    p += 2
                Else
                    p += 1
                    Return b.ToString()
                End If
            Else
                b.Append(s(p))
                p += 1
            End If
        Loop
    End Function

    ' The formula function of that name and number of arguments, each argument converted to its
    ' parameter's type.
    Private Function CallFunction(ByVal name As String, ByVal args As List(Of Object)) As Object
        ' A method matches on its name (any case) and the number of arguments. Overloads with the
        ' same count are not told apart: the first one reflection lists is used.
        For Each m As MethodInfo In funcs.GetType().GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            Dim ps As ParameterInfo() = m.GetParameters()
            If String.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso ps.Length = args.Count Then
                Dim values(ps.Length - 1) As Object
                For i As Integer = 0 To ps.Length - 1
                    Dim t As Type = ps(i).ParameterType
                    ' For a ByRef parameter, the element type drives the conversion. Anything the
                    ' function writes back stays in the values array, which is discarded.
                    If t.IsByRef Then t = t.GetElementType()
                    ' Conversions.ChangeType applies VB's conversions. For example, the Double 2
                    ' becomes Integer 2, and text that cannot convert raises InvalidCastException.
                    values(i) = IIf(t Is GetType(Object), args(i), Conversions.ChangeType(args(i), t))
                Next
                Try
                    Return m.Invoke(funcs, values)
                Catch ex As TargetInvocationException
                    ' The function's own exception is raised instead of the reflection wrapper.
                    Throw ex.InnerException
                End Try
            End If
        Next
        ' Reached for an unknown name or the wrong number of arguments.
        Throw New MissingMethodException("No function " & name & " with " & args.Count & " arguments")
    End Function
End Class
