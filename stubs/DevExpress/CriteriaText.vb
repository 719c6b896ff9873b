' Stand-in for the DevExpress criteria text: the parser behind CriteriaOperator.Parse and the
' writer CriteriaToBasicStyleParameterlessProcessor (with CriteriaToStringVisitResult). Written
' from the callers in src/EvvaLinXpress/Control, not from the real library. The text form:
'   [Path] = 'text'   (=, <>, >, >=, <, <=, Like)      a And b, a Or b, Not a, (…)
'   Contains([P], 'x'), IsNull([P]), Plus(a, b)       an operator type's name used as a function
'   Group17(a, b)      a group whose type is not And/Or, or with fewer than two operands
'   HasRole(Path, 'k') any other name: a Custom function, name first as an OperandValue, the
'                      quoted literals as ConstantValues; bare paths may hold dots, @x reads as x
'   literals: 'it''s', 12, 1.5, 1.5m, True, #2024-01-31T00:00:00.0000000#, {guid}, ? (no value)
Imports System.Globalization
Imports DevExpress.Data.Filtering.Helpers

Namespace DevExpress.Data.Filtering

    Friend Class CriteriaParser
        Private ReadOnly _text As String
        Private _pos As Integer
        Private _literalsAsConstants As Boolean

        Friend Sub New(text As String)
            _text = If(text, String.Empty)
        End Sub

        Friend Function ParseAll() As CriteriaOperator
            If _text.Trim().Length = 0 Then Return Nothing
            Dim result = ParseOr()
            SkipSpaces()
            If _pos < _text.Length Then Throw Failure("unexpected text")
            Return result
        End Function

        Private Function Failure(message As String) As Exception
            Return New FormatException(String.Format("Criteria '{0}': {1} at {2}", _text, message, _pos))
        End Function

        Private Function ParseOr() As CriteriaOperator
            Return ParseChain("Or", GroupOperatorType.Or, AddressOf ParseAnd)
        End Function

        Private Function ParseAnd() As CriteriaOperator
            Return ParseChain("And", GroupOperatorType.And, AddressOf ParseNot)
        End Function

        Private Function ParseChain(keyword As String, type As GroupOperatorType, parseItem As Func(Of CriteriaOperator)) As CriteriaOperator
            Dim first = parseItem()
            If Not TryKeyword(keyword) Then Return first
            Dim group As New GroupOperator(type, first)
            Do
                group.Operands.Add(parseItem())
            Loop While TryKeyword(keyword)
            Return group
        End Function

        Private Function ParseNot() As CriteriaOperator
            If TryKeyword("Not") Then Return New UnaryOperator(UnaryOperatorType.Not, ParseNot())
            Dim left = ParsePrimary()
            SkipSpaces()
            Dim type As BinaryOperatorType
            If TryKeyword("Like") Then
                type = BinaryOperatorType.Like
            Else
                ' Only these comparison symbols and Like are read after an operand; the infix
                ' arithmetic (+, -, *, /), In, Between and Is Null forms that DevExpress parses
                ' leave text behind here, which makes Parse throw a FormatException.
                Dim symbols = {"<>", ">=", "<=", "=", ">", "<"}
                Dim types = {BinaryOperatorType.NotEqual, BinaryOperatorType.GreaterOrEqual,
                             BinaryOperatorType.LessOrEqual, BinaryOperatorType.Equal, BinaryOperatorType.Greater, BinaryOperatorType.Less}
                Dim found = Array.FindIndex(symbols, Function(s) String.CompareOrdinal(_text, _pos, s, 0, s.Length) = 0)
                If found < 0 Then Return left
                _pos += symbols(found).Length
                type = types(found)
            End If
            Return New BinaryOperator With {.LeftOperand = left, .OperatorType = type, .RightOperand = ParsePrimary()}
        End Function

        Private Function ParsePrimary() As CriteriaOperator
            SkipSpaces()
            If _pos >= _text.Length Then Throw Failure("operand expected")
            Dim c = _text(_pos)
            Select Case c
                Case "("c
                    _pos += 1
                    Dim inner = ParseOr()
                    Expect(")"c)
                    Return inner
                Case "["c
                    Dim close = _text.IndexOf("]"c, _pos)
                    If close < 0 Then Throw Failure("] expected")
                    Dim name = _text.Substring(_pos + 1, close - _pos - 1)
                    _pos = close + 1
                    Return New OperandProperty(name)
                Case "'"c
                    Dim sb As New System.Text.StringBuilder()
                    _pos += 1
                    Do
                        If _pos >= _text.Length Then Throw Failure("' expected")
                        If _text(_pos) = "'"c Then
                            If _pos + 1 < _text.Length AndAlso _text(_pos + 1) = "'"c Then
                                sb.Append("'"c)
                                _pos += 2
                                Continue Do
                            End If
                            _pos += 1
                            Exit Do
                        End If
                        sb.Append(_text(_pos))
                        _pos += 1
                    Loop
                    Return Literal(sb.ToString())
                Case "#"c
                    Dim close = _text.IndexOf("#"c, _pos + 1)
                    If close < 0 Then Throw Failure("# expected")
                    Dim value = DateTime.Parse(_text.Substring(_pos + 1, close - _pos - 1), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
                    _pos = close + 1
                    Return Literal(value)
                Case "{"c
                    Dim close = _text.IndexOf("}"c, _pos)
                    If close < 0 Then Throw Failure("} expected")
                    Dim value = Guid.Parse(_text.Substring(_pos, close - _pos + 1))
                    _pos = close + 1
                    Return Literal(value)
                Case "?"c
                    _pos += 1
                    Return Literal(Nothing)
            End Select
            If Char.IsDigit(c) OrElse (c = "-"c AndAlso _pos + 1 < _text.Length AndAlso Char.IsDigit(_text(_pos + 1))) Then Return ParseNumber()
            Dim ident = ReadIdentifier()
            If ident.Length = 0 Then Throw Failure("operand expected")
            SkipSpaces()
            If _pos < _text.Length AndAlso _text(_pos) = "("c Then Return ParseCall(ident)
            If String.Equals(ident, "True", StringComparison.OrdinalIgnoreCase) Then Return Literal(True)
            If String.Equals(ident, "False", StringComparison.OrdinalIgnoreCase) Then Return Literal(False)
            Return New OperandProperty(ident)
        End Function

        Private Function Literal(value As Object) As OperandValue
            Return If(_literalsAsConstants, New ConstantValue(value), New OperandValue(value))
        End Function

        Private Function ParseNumber() As CriteriaOperator
            Dim start = _pos
            _pos += 1
            While _pos < _text.Length AndAlso (Char.IsDigit(_text(_pos)) OrElse _text(_pos) = "."c OrElse Char.ToUpperInvariant(_text(_pos)) = "E"c OrElse
                                           ((_text(_pos) = "-"c OrElse _text(_pos) = "+"c) AndAlso Char.ToUpperInvariant(_text(_pos - 1)) = "E"c))
                _pos += 1
            End While
            Dim digits = _text.Substring(start, _pos - start)
            Dim suffix = If(_pos < _text.Length, Char.ToLowerInvariant(_text(_pos)), " "c)
            Dim inv = CultureInfo.InvariantCulture
            ' Only the m suffix is read; DevExpress also reads suffixes such as L for Int64 and f
            ' for Single, and here such a letter is left unread, so Parse throws.
            Select Case suffix
                Case "m"c : _pos += 1 : Return Literal(Decimal.Parse(digits, NumberStyles.Float, inv))
            End Select
            Dim whole As Integer
            If Integer.TryParse(digits, NumberStyles.AllowLeadingSign, inv, whole) Then Return Literal(whole)
            Return Literal(Double.Parse(digits, NumberStyles.Float, inv))
        End Function

        Private Function ParseCall(name As String) As CriteriaOperator
            Dim groupType = System.Text.RegularExpressions.Regex.Match(name, "^Group(-?\d+)$")
            Dim functionType As FunctionOperatorType
            Dim isFunction = [Enum].TryParse(name, functionType) AndAlso Not IsNumeric(name)
            Dim outer = _literalsAsConstants
            _literalsAsConstants = Not groupType.Success AndAlso Not isFunction
            Dim args As New List(Of CriteriaOperator)
            Expect("("c)
            SkipSpaces()
            If _pos < _text.Length AndAlso _text(_pos) = ")"c Then
                _pos += 1
            Else
                Do
                    args.Add(ParseOr())
                    SkipSpaces()
                    If _pos < _text.Length AndAlso _text(_pos) = ","c Then
                        _pos += 1
                        Continue Do
                    End If
                    Expect(")"c)
                    Exit Do
                Loop
            End If
            _literalsAsConstants = outer

            Dim unaryType As UnaryOperatorType, binaryType As BinaryOperatorType
            If groupType.Success Then Return New GroupOperator(CType(CInt(groupType.Groups(1).Value), GroupOperatorType), args)
            If args.Count = 1 AndAlso [Enum].TryParse(name, unaryType) AndAlso Not IsNumeric(name) Then Return New UnaryOperator(unaryType, args(0))
            If args.Count = 2 AndAlso [Enum].TryParse(name, binaryType) AndAlso Not IsNumeric(name) Then
                Return New BinaryOperator With {.LeftOperand = args(0), .OperatorType = binaryType, .RightOperand = args(1)}
            End If
            If isFunction Then Return New FunctionOperator(functionType, args.ToArray())
            Dim custom As New FunctionOperator(FunctionOperatorType.Custom, New OperandValue(name))
            custom.Operands.AddRange(args)
            Return custom
        End Function

        ''' <summary>Letters, digits, _ . * and inner hyphens; @x stands for x.</summary>
        Private Function ReadIdentifier() As String
            Dim sb As New System.Text.StringBuilder()
            While _pos < _text.Length
                Dim c = _text(_pos)
                If c = "@"c AndAlso _pos + 1 < _text.Length Then
                    sb.Append(_text(_pos + 1))
                    _pos += 2
                ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "."c OrElse c = "*"c OrElse
                       (c = "-"c AndAlso sb.Length > 0 AndAlso _pos + 1 < _text.Length AndAlso Char.IsLetterOrDigit(_text(_pos + 1))) Then
                    sb.Append(c)
                    _pos += 1
                Else
                    Exit While
                End If
            End While
            Return sb.ToString()
        End Function

        Private Function TryKeyword(word As String) As Boolean
            SkipSpaces()
            Dim after = _pos + word.Length
            If after > _text.Length OrElse String.Compare(_text, _pos, word, 0, word.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then Return False
            If after < _text.Length AndAlso (Char.IsLetterOrDigit(_text(after)) OrElse _text(after) = "_"c OrElse _text(after) = "."c) Then Return False
            _pos = after
            Return True
        End Function

        Private Sub Expect(c As Char)
            SkipSpaces()
            If _pos >= _text.Length OrElse _text(_pos) <> c Then Throw Failure(c & " expected")
            _pos += 1
        End Sub

        Private Sub SkipSpaces()
            While _pos < _text.Length AndAlso Char.IsWhiteSpace(_text(_pos))
                _pos += 1
            End While
        End Sub
    End Class

End Namespace

Namespace DevExpress.Data.Filtering.Helpers

    Public Class CriteriaToStringVisitResult
        Public Sub New(result As String)
            Me.Result = result
        End Sub

        Public ReadOnly Property Result As String
    End Class

    ''' <summary>Writes criteria as the text CriteriaOperator.Parse reads.</summary>
    Public Class CriteriaToBasicStyleParameterlessProcessor
        Implements ICriteriaVisitor

        Public Overloads Shared Function ToString(operand As CriteriaOperator) As String
            If operand Is Nothing Then Return String.Empty
            Dim result = operand.Accept(New CriteriaToBasicStyleParameterlessProcessor())
            Dim text = TryCast(result, CriteriaToStringVisitResult)
            Return If(text IsNot Nothing, text.Result, Convert.ToString(result, CultureInfo.InvariantCulture))
        End Function

        Private Shared Function Text(operand As CriteriaOperator) As String
            Return If(operand Is Nothing, "?", ToString(operand))
        End Function

        Private Shared Function [Call](name As String, operands As IEnumerable(Of CriteriaOperator)) As CriteriaToStringVisitResult
            Return New CriteriaToStringVisitResult(name & "(" & String.Join(", ", operands.Select(AddressOf Text)) & ")")
        End Function

        Private Function VisitGroup(theOperator As GroupOperator) As Object Implements ICriteriaVisitor.Visit
            Dim type = theOperator.OperatorType
            If theOperator.Operands.Count < 2 OrElse Not [Enum].IsDefined(GetType(GroupOperatorType), type) Then
                Return [Call]("Group" & CInt(type).ToString(CultureInfo.InvariantCulture), theOperator.Operands)
            End If
            Return New CriteriaToStringVisitResult("(" & String.Join(" " & type.ToString() & " ", theOperator.Operands.Select(AddressOf Text)) & ")")
        End Function

        Private Function VisitFunction(theOperator As FunctionOperator) As Object Implements ICriteriaVisitor.Visit
            Dim operands = theOperator.Operands
            Dim name = If(operands.Count > 0, TryCast(TryCast(operands(0), OperandValue)?.Value, String), Nothing)
            If theOperator.OperatorType = FunctionOperatorType.Custom AndAlso name IsNot Nothing AndAlso
               System.Text.RegularExpressions.Regex.IsMatch(name, "^[A-Za-z_][A-Za-z0-9_]*$") Then
                Return [Call](name, operands.Skip(1))
            End If
            Return [Call](theOperator.OperatorType.ToString(), operands)
        End Function

        Private Function VisitUnary(theOperator As UnaryOperator) As Object Implements ICriteriaVisitor.Visit
            If theOperator.OperatorType = UnaryOperatorType.Not Then Return New CriteriaToStringVisitResult("Not (" & Text(theOperator.Operand) & ")")
            Return [Call](theOperator.OperatorType.ToString(), {theOperator.Operand})
        End Function

        Private Function VisitBinary(theOperator As BinaryOperator) As Object Implements ICriteriaVisitor.Visit
            Dim symbols = {"=", "<>", ">", ">=", "<", "<=", "Like"}
            Dim index = CInt(theOperator.OperatorType)
            If index >= symbols.Length OrElse index < 0 Then Return [Call](theOperator.OperatorType.ToString(), {theOperator.LeftOperand, theOperator.RightOperand})
            Return New CriteriaToStringVisitResult(Text(theOperator.LeftOperand) & " " & symbols(index) & " " & Text(theOperator.RightOperand))
        End Function

        Private Function VisitProperty(theOperand As OperandProperty) As Object Implements ICriteriaVisitor.Visit
            Return New CriteriaToStringVisitResult("[" & theOperand.PropertyName & "]")
        End Function

        Private Function VisitValue(theOperand As OperandValue) As Object Implements ICriteriaVisitor.Visit
            Dim inv = CultureInfo.InvariantCulture
            Dim value = theOperand.Value
            Dim text As String
            If value Is Nothing Then
                text = "?"
            ElseIf TypeOf value Is Boolean Then
                text = If(CBool(value), "True", "False")
            ElseIf TypeOf value Is Integer Then
                text = CInt(value).ToString(inv)
            ElseIf TypeOf value Is Decimal Then
                text = CDec(value).ToString(inv) & "m"
            ElseIf TypeOf value Is Double Then
                text = CDbl(value).ToString("R", inv)
                If text.IndexOfAny({"."c, "E"c}) < 0 Then text &= ".0"
            ElseIf TypeOf value Is DateTime Then
                text = "#" & CDate(value).ToString("o", inv) & "#"
            ElseIf TypeOf value Is Guid Then
                text = "{" & value.ToString() & "}"
            Else
                ' Any other value type, such as Long or Single, lands here and is written as
                ' quoted text, so Parse reads it back as a String; DevExpress writes such values
                ' as typed literals with a suffix.
                text = "'" & Convert.ToString(value, inv).Replace("'", "''") & "'"
            End If
            Return New CriteriaToStringVisitResult(text)
        End Function
    End Class

End Namespace
