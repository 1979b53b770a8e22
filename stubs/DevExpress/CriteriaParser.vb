' Stand-in for the criteria language parser of DevExpress.Data.Filtering (CriteriaOperator.Parse): our own
' recursive-descent parser for the criteria strings the program builds.
Imports System.Globalization
Imports System.Text

Namespace DevExpress.Data.Filtering

    ''' <summary>
    ''' Grammar: Or / And / Not, comparisons (= == &lt;&gt; != &lt; &gt; &lt;= &gt;=), Is [Not] Null, [Not] Like, [Not] In (...),
    ''' Between(a, b), + - * / %, ? parameters, 'strings', numbers, #dates#, {guids}, True/False/Null,
    ''' [Property.Path] or bare Property.Path, and functions Name(args) (see FunctionOperatorType).
    ''' </summary>
    Friend Class CriteriaParser
        Private ReadOnly _tokens As New List(Of String)
        Private ReadOnly _parameters As Object()
        Private _pos As Integer
        Private _paramIndex As Integer

        Private Sub New(text As String, parameters As Object())
            _parameters = If(parameters, New Object() {})
            Tokenize(text)
        End Sub

        ''' <summary>
        ''' Every parse error here is raised as a FormatException, whereas DevExpress's own criteria
        ''' parser reports its errors as CriteriaParserException, so a Catch written for that type
        ''' will not see these.
        ''' </summary>
        Public Shared Function Parse(text As String, parameters As Object()) As CriteriaOperator
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            Dim p As New CriteriaParser(text, parameters)
            Dim result = p.ParseOr()
            If p._pos < p._tokens.Count Then Throw New FormatException("Unexpected '" & p._tokens(p._pos) & "' in criteria: " & text)
            Return result
        End Function

        Private Sub Tokenize(s As String)
            Dim i = 0
            While i < s.Length
                Dim c = s(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "'"c Then
                    Dim sb As New StringBuilder("'")
                    i += 1
                    While i < s.Length
                        If s(i) = "'"c Then
                            If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then
                                sb.Append("'"c) : i += 2 : Continue While
                            End If
                            Exit While
                        End If
                        sb.Append(s(i)) : i += 1
                    End While
                    i += 1
                    _tokens.Add(sb.ToString())
                ElseIf c = "["c OrElse c = "#"c OrElse c = "{"c Then
                    Dim close = If(c = "["c, "]"c, If(c = "#"c, "#"c, "}"c))
                    Dim e = s.IndexOf(close, i + 1)
                    If e < 0 Then Throw New FormatException("Missing " & close & " in criteria: " & s)
                    _tokens.Add(c & s.Substring(i + 1, e - i - 1))
                    i = e + 1
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) Then
                    Dim st = i
                    While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c)
                        i += 1
                    End While
                    If i < s.Length AndAlso "mMlLdDfF".IndexOf(s(i)) >= 0 Then i += 1
                    _tokens.Add(s.Substring(st, i - st))
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    Dim st = i
                    While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "_"c OrElse s(i) = "."c)
                        i += 1
                    End While
                    _tokens.Add(s.Substring(st, i - st))
                Else
                    Dim two = If(i + 1 < s.Length, s.Substring(i, 2), "")
                    If {"<>", "<=", ">=", "!=", "==", "&&", "||"}.Contains(two) Then
                        _tokens.Add(two) : i += 2
                    Else
                        _tokens.Add(c.ToString()) : i += 1
                    End If
                End If
            End While
        End Sub

        Private Function Peek(Optional ahead As Integer = 0) As String
            Return If(_pos + ahead < _tokens.Count, _tokens(_pos + ahead), Nothing)
        End Function

        Private Function IsWord(token As String, ParamArray words As String()) As Boolean
            Return token IsNot Nothing AndAlso words.Any(Function(w) String.Equals(w, token, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function Accept(ParamArray words As String()) As Boolean
            If IsWord(Peek(), words) Then _pos += 1 : Return True
            Return False
        End Function

        Private Sub Expect(word As String)
            If Not Accept(word) Then Throw New FormatException("Expected '" & word & "' in criteria near '" & Peek() & "'")
        End Sub

        Private Function ParseOr() As CriteriaOperator
            Dim left = ParseAnd()
            While Accept("Or", "||")
                left = GroupOperator.Combine(GroupOperatorType.Or, {left, ParseAnd()})
            End While
            Return left
        End Function

        Private Function ParseAnd() As CriteriaOperator
            Dim left = ParseNot()
            While Accept("And", "&&")
                left = GroupOperator.Combine(GroupOperatorType.And, {left, ParseNot()})
            End While
            Return left
        End Function

        Private Function ParseNot() As CriteriaOperator
            If Accept("Not", "!") Then Return New UnaryOperator(UnaryOperatorType.Not, ParseNot())
            Return ParseComparison()
        End Function

        Private Function ParseComparison() As CriteriaOperator
            Dim left = ParseAdditive()
            Dim t = Peek()
            Dim ops As New Dictionary(Of String, BinaryOperatorType) From {
                {"=", BinaryOperatorType.Equal}, {"==", BinaryOperatorType.Equal}, {"<>", BinaryOperatorType.NotEqual},
                {"!=", BinaryOperatorType.NotEqual}, {"<", BinaryOperatorType.Less}, {">", BinaryOperatorType.Greater},
                {"<=", BinaryOperatorType.LessOrEqual}, {">=", BinaryOperatorType.GreaterOrEqual}}
            If t IsNot Nothing AndAlso ops.ContainsKey(t) Then
                _pos += 1
                Return New BinaryOperator(left, ParseAdditive(), ops(t))
            End If
            If Accept("Is") Then
                Dim negate = Accept("Not")
                Expect("Null")
                Dim isNull As CriteriaOperator = New UnaryOperator(UnaryOperatorType.IsNull, left)
                Return If(negate, New UnaryOperator(UnaryOperatorType.Not, isNull), isNull)
            End If
            Dim neg = False
            If IsWord(t, "Not") AndAlso IsWord(Peek(1), "Like", "In", "Between") Then _pos += 1 : neg = True
            Dim result As CriteriaOperator = Nothing
            If Accept("Like") Then
                result = New BinaryOperator(left, ParseAdditive(), BinaryOperatorType.Like)
            ElseIf Accept("In") Then
                Expect("(")
                Dim items As New List(Of CriteriaOperator)
                If Not Accept(")") Then
                    Do
                        items.Add(ParseAdditive())
                    Loop While Accept(",")
                    Expect(")")
                End If
                result = New InOperator(left, items)
            ElseIf Accept("Between") Then
                Expect("(")
                Dim a = ParseAdditive()
                Expect(",")
                Dim b = ParseAdditive()
                Expect(")")
                result = New BetweenOperator(left, a, b)
            Else
                Return left
            End If
            Return If(neg, New UnaryOperator(UnaryOperatorType.Not, result), result)
        End Function

        Private Function ParseAdditive() As CriteriaOperator
            Dim left = ParseMultiplicative()
            Do
                If Accept("+") Then
                    left = New BinaryOperator(left, ParseMultiplicative(), BinaryOperatorType.Plus)
                ElseIf Accept("-") Then
                    left = New BinaryOperator(left, ParseMultiplicative(), BinaryOperatorType.Minus)
                Else
                    Return left
                End If
            Loop
        End Function

        Private Function ParseMultiplicative() As CriteriaOperator
            Dim left = ParseUnary()
            Do
                If Accept("*") Then
                    left = New BinaryOperator(left, ParseUnary(), BinaryOperatorType.Multiply)
                ElseIf Accept("/") Then
                    left = New BinaryOperator(left, ParseUnary(), BinaryOperatorType.Divide)
                ElseIf Accept("%") Then
                    left = New BinaryOperator(left, ParseUnary(), BinaryOperatorType.Modulo)
                Else
                    Return left
                End If
            Loop
        End Function

        Private Function ParseUnary() As CriteriaOperator
            If Accept("-") Then
                Dim operand = ParseUnary()
                Dim v = TryCast(operand, OperandValue)
                If v IsNot Nothing AndAlso v.Value IsNot Nothing AndAlso IsNumeric(v.Value) Then Return New OperandValue(-v.Value)
                Return New UnaryOperator(UnaryOperatorType.Minus, operand)
            End If
            Return ParsePrimary()
        End Function

        Private Function ParsePrimary() As CriteriaOperator
            Dim t = Peek()
            If t Is Nothing Then Throw New FormatException("Unexpected end of criteria")
            _pos += 1
            Select Case t(0)
                Case "'"c
                    Return New OperandValue(t.Substring(1))
                Case "["c
                    ' A bracket token always becomes a plain property. The collection forms that
                    ' DevExpress parses are not read here and end in a FormatException from Parse,
                    ' because their leftover tokens go unconsumed. These include
                    ' [Orders][condition], which ToText itself writes for a ContainsOperator, and
                    ' [Orders].Count().
                    Return New OperandProperty(t.Substring(1))
                Case "#"c
                    Return New OperandValue(Date.Parse(t.Substring(1), CultureInfo.InvariantCulture))
                Case "{"c
                    Return New OperandValue(New Guid(t.Substring(1)))
                Case "?"c
                    If _paramIndex >= _parameters.Length Then Throw New FormatException("Too few parameters for criteria")
                    Dim v = _parameters(_paramIndex)
                    _paramIndex += 1
                    Return If(TypeOf v Is CriteriaOperator, DirectCast(v, CriteriaOperator), New OperandValue(v))
                Case "("c
                    Dim inner = ParseOr()
                    Expect(")")
                    Return inner
            End Select
            If Char.IsDigit(t(0)) OrElse t(0) = "."c Then Return New OperandValue(ParseNumber(t))
            If IsWord(t, "True") Then Return New OperandValue(True)
            If IsWord(t, "False") Then Return New OperandValue(False)
            If IsWord(t, "Null") Then Return New OperandValue(Nothing)
            If Char.IsLetter(t(0)) OrElse t(0) = "_"c Then
                If Peek() = "(" Then
                    _pos += 1
                    Dim args As New List(Of CriteriaOperator)
                    If Not Accept(")") Then
                        Do
                            args.Add(ParseOr())
                        Loop While Accept(",")
                        Expect(")")
                    End If
                    Dim type As FunctionOperatorType
                    ' Only names declared in this stub's FunctionOperatorType are accepted,
                    ' matched case-insensitively. DevExpress's criteria language also knows
                    ' functions such as ToStr, Abs or GetHour, and those throw "Unknown criteria
                    ' function" here.
                    If Not [Enum].TryParse(t, True, type) Then Throw New FormatException("Unknown criteria function " & t)
                    Return New FunctionOperator(type, args)
                End If
                Return New OperandProperty(t)
            End If
            Throw New FormatException("Unexpected '" & t & "' in criteria")
        End Function

        Private Shared Function ParseNumber(t As String) As Object
            Dim inv = CultureInfo.InvariantCulture
            Dim suffix = Char.ToLowerInvariant(t(t.Length - 1))
            If Char.IsLetter(suffix) Then
                Dim body = t.Substring(0, t.Length - 1)
                Select Case suffix
                    Case "m"c : Return Decimal.Parse(body, inv)
                    Case "l"c : Return Long.Parse(body, inv)
                    Case "f"c : Return Single.Parse(body, inv)
                    Case Else : Return Double.Parse(body, inv)
                End Select
            End If
            If t.Contains(".") Then Return Double.Parse(t, inv)
            Dim i As Integer
            If Integer.TryParse(t, NumberStyles.None, inv, i) Then Return i
            Return Long.Parse(t, inv)
        End Function

        ''' <summary>Criteria as text (for ToString and messages).</summary>
        Public Shared Function ToText(op As CriteriaOperator) As String
            If op Is Nothing Then Return ""
            Select Case True
                Case TypeOf op Is OperandProperty
                    Return "[" & DirectCast(op, OperandProperty).PropertyName & "]"
                Case TypeOf op Is OperandValue
                    Dim v = DirectCast(op, OperandValue).Value
                    If v Is Nothing Then Return "Null"
                    If TypeOf v Is String Then Return "'" & v.ToString().Replace("'", "''") & "'"
                    If TypeOf v Is Date Then Return "#" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "#"
                    If TypeOf v Is Guid Then Return "{" & v.ToString() & "}"
                    Return Convert.ToString(v, CultureInfo.InvariantCulture)
                Case TypeOf op Is BinaryOperator
                    Dim b = DirectCast(op, BinaryOperator)
                    Dim sym = {"=", "<>", ">", "<", "<=", ">=", "Like", "+", "-", "*", "/", "%"}(CInt(b.OperatorType))
                    Return ToText(b.LeftOperand) & " " & sym & " " & ToText(b.RightOperand)
                Case TypeOf op Is GroupOperator
                    Dim g = DirectCast(op, GroupOperator)
                    Return "(" & String.Join(If(g.OperatorType = GroupOperatorType.And, " And ", " Or "), g.Operands.Select(Function(o) ToText(o))) & ")"
                Case TypeOf op Is UnaryOperator
                    Dim u = DirectCast(op, UnaryOperator)
                    Select Case u.OperatorType
                        Case UnaryOperatorType.IsNull : Return ToText(u.Operand) & " Is Null"
                        Case UnaryOperatorType.Minus : Return "-" & ToText(u.Operand)
                        Case Else : Return "Not (" & ToText(u.Operand) & ")"
                    End Select
                Case TypeOf op Is InOperator
                    Dim i = DirectCast(op, InOperator)
                    Return ToText(i.LeftOperand) & " In (" & String.Join(", ", i.Operands.Select(Function(o) ToText(o))) & ")"
                Case TypeOf op Is BetweenOperator
                    Dim b = DirectCast(op, BetweenOperator)
                    Return ToText(b.TestExpression) & " Between(" & ToText(b.BeginExpression) & ", " & ToText(b.EndExpression) & ")"
                Case TypeOf op Is ContainsOperator
                    Dim c = DirectCast(op, ContainsOperator)
                    Return ToText(c.CollectionProperty) & "[" & ToText(c.Condition) & "]"
                Case TypeOf op Is FunctionOperator
                    Dim f = DirectCast(op, FunctionOperator)
                    Return f.OperatorType.ToString() & "(" & String.Join(", ", f.Operands.Select(Function(o) ToText(o))) & ")"
            End Select
            Return op.GetType().Name
        End Function
    End Class

End Namespace
