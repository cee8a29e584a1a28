' Stands in for DevExpress Data.Filtering (with Helpers): criteria strings parsed to operator trees, handed back as given, and evaluated on rows.
Imports System.ComponentModel
Imports System.Globalization

Namespace DevExpress.Data.Filtering

    Public MustInherit Class CriteriaOperator
        Friend SourceText As String

        Public Shared Function Parse(criteria As String, ParamArray parameters As Object()) As CriteriaOperator
            If String.IsNullOrWhiteSpace(criteria) Then Return Nothing
            Dim p As New CriteriaParser(criteria, parameters)
            Dim result = p.ParseAll()
            result.SourceText = criteria
            Return result
        End Function

        Public Shared Function Parse(criteria As String, ByRef criteriaParametersList As OperandValue()) As CriteriaOperator
            If String.IsNullOrWhiteSpace(criteria) Then
                criteriaParametersList = New OperandValue() {}
                Return Nothing
            End If
            Dim p As New CriteriaParser(criteria, New Object() {})
            Dim result = p.ParseAll()
            result.SourceText = criteria
            criteriaParametersList = p.Values.ToArray()
            Return result
        End Function

        Public Overloads Shared Function ToString(criteria As CriteriaOperator) As String
            Return If(criteria Is Nothing, "", criteria.ToString())
        End Function

        Public Shared Function [And](ParamArray operands As CriteriaOperator()) As CriteriaOperator
            Return New GroupOperator(GroupOperatorType.And, operands)
        End Function

        Public Shared Function [Or](ParamArray operands As CriteriaOperator()) As CriteriaOperator
            Return New GroupOperator(GroupOperatorType.Or, operands)
        End Function

        Friend MustOverride Function Render() As String

        Public Overloads Overrides Function ToString() As String
            ' ToString gives back the parsed source text unchanged whenever there is one, so "A=1"
            ' stays "A=1" and later edits to a parsed tree do not show up. DevExpress instead
            ' renders the current tree, giving "[A] = 1".
            Return If(SourceText, Render())
        End Function
    End Class

    Public Class OperandProperty
        Inherits CriteriaOperator
        Public Property PropertyName As String

        Public Sub New()
        End Sub

        Public Sub New(propertyName As String)
            Me.PropertyName = propertyName
        End Sub

        Friend Overrides Function Render() As String
            Return "[" & PropertyName & "]"
        End Function
    End Class

    Public Class OperandValue
        Inherits CriteriaOperator
        Public Property Value As Object

        Public Sub New()
        End Sub

        Public Sub New(value As Object)
            Me.Value = value
        End Sub

        Friend Overrides Function Render() As String
            Dim v = Value
            If v Is Nothing Then Return "null"
            If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
            If TypeOf v Is Date Then Return "#" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "#"
            If TypeOf v Is Boolean Then Return If(CBool(v), "True", "False")
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class ConstantValue
        Inherits OperandValue

        Public Sub New(value As Object)
            MyBase.New(value)
        End Sub
    End Class

    Public Class OperandParameter
        Inherits OperandValue
        Public Property ParameterName As String

        Public Sub New()
        End Sub

        Public Sub New(parameterName As String)
            Me.ParameterName = parameterName
        End Sub

        Public Sub New(parameterName As String, value As Object)
            MyBase.New(value)
            Me.ParameterName = parameterName
        End Sub

        Friend Overrides Function Render() As String
            Return "?" & ParameterName
        End Function
    End Class

    Public Enum BinaryOperatorType
        Equal
        NotEqual
        Greater
        Less
        LessOrEqual
        GreaterOrEqual
        [Like]
        BitwiseAnd
        BitwiseOr
        BitwiseXor
        Divide
        Modulo
        Multiply
        Plus
        Minus
    End Enum

    Public Class BinaryOperator
        Inherits CriteriaOperator
        Public Property LeftOperand As CriteriaOperator
        Public Property RightOperand As CriteriaOperator
        Public Property OperatorType As BinaryOperatorType

        Public Sub New()
        End Sub

        Public Sub New(leftOperand As CriteriaOperator, rightOperand As CriteriaOperator, type As BinaryOperatorType)
            Me.LeftOperand = leftOperand
            Me.RightOperand = rightOperand
            OperatorType = type
        End Sub

        Public Sub New(propertyName As String, value As Object, type As BinaryOperatorType)
            Me.New(New OperandProperty(propertyName), New OperandValue(value), type)
        End Sub

        Public Sub New(propertyName As String, value As Object)
            Me.New(propertyName, value, BinaryOperatorType.Equal)
        End Sub

        Friend Shared ReadOnly Symbols As String() = {"=", "<>", ">", "<", "<=", ">=", "Like", "&", "|", "^", "/", "%", "*", "+", "-"}

        Friend Overrides Function Render() As String
            Return LeftOperand.ToString() & " " & Symbols(OperatorType) & " " & RightOperand.ToString()
        End Function
    End Class

    Public Enum GroupOperatorType
        [And]
        [Or]
    End Enum

    Public Class GroupOperator
        Inherits CriteriaOperator
        Public Property OperatorType As GroupOperatorType
        Public ReadOnly Property Operands As New List(Of CriteriaOperator)()
        Friend Parenthesized As Boolean

        Public Sub New()
        End Sub

        Public Sub New(type As GroupOperatorType, ParamArray operands As CriteriaOperator())
            OperatorType = type
            Me.Operands.AddRange(operands.Where(Function(o) o IsNot Nothing))
        End Sub

        Public Sub New(ParamArray operands As CriteriaOperator())
            Me.New(GroupOperatorType.And, operands)
        End Sub

        Public Shared Function Combine(type As GroupOperatorType, ParamArray operands As CriteriaOperator()) As CriteriaOperator
            Dim present = operands.Where(Function(o) o IsNot Nothing).ToArray()
            If present.Length = 0 Then Return Nothing
            If present.Length = 1 Then Return present(0)
            Return New GroupOperator(type, present)
        End Function

        Friend Overrides Function Render() As String
            Return "(" & String.Join(If(OperatorType = GroupOperatorType.And, " And ", " Or "), Operands.Select(Function(o) o.ToString())) & ")"
        End Function
    End Class

    Public Enum UnaryOperatorType
        BitwiseNot
        Plus
        Minus
        [Not]
        IsNull
    End Enum

    Public Class UnaryOperator
        Inherits CriteriaOperator
        Public Property Operand As CriteriaOperator
        Public Property OperatorType As UnaryOperatorType

        Public Sub New()
        End Sub

        Public Sub New(type As UnaryOperatorType, operand As CriteriaOperator)
            OperatorType = type
            Me.Operand = operand
        End Sub

        Friend Overrides Function Render() As String
            Select Case OperatorType
                Case UnaryOperatorType.IsNull : Return Operand.ToString() & " Is Null"
                Case UnaryOperatorType.Not : Return "Not " & Operand.ToString()
                Case UnaryOperatorType.Minus : Return "-" & Operand.ToString()
                Case UnaryOperatorType.BitwiseNot : Return "~" & Operand.ToString()
                Case Else : Return "+" & Operand.ToString()
            End Select
        End Function
    End Class

    Public Class NotOperator
        Inherits UnaryOperator

        Public Sub New(operand As CriteriaOperator)
            MyBase.New(UnaryOperatorType.Not, operand)
        End Sub
    End Class

    Public Class BetweenOperator
        Inherits CriteriaOperator
        Public Property TestExpression As CriteriaOperator
        Public Property BeginExpression As CriteriaOperator
        Public Property EndExpression As CriteriaOperator

        Public Sub New()
        End Sub

        Public Sub New(testExpression As CriteriaOperator, beginExpression As CriteriaOperator, endExpression As CriteriaOperator)
            Me.TestExpression = testExpression
            Me.BeginExpression = beginExpression
            Me.EndExpression = endExpression
        End Sub

        Friend Overrides Function Render() As String
            Return TestExpression.ToString() & " Between(" & BeginExpression.ToString() & ", " & EndExpression.ToString() & ")"
        End Function
    End Class

    Public Class InOperator
        Inherits CriteriaOperator
        Public Property LeftOperand As CriteriaOperator
        Public ReadOnly Property Operands As New List(Of CriteriaOperator)()

        Public Sub New()
        End Sub

        Public Sub New(leftOperand As CriteriaOperator, operands As IEnumerable(Of CriteriaOperator))
            Me.LeftOperand = leftOperand
            Me.Operands.AddRange(operands)
        End Sub

        Public Sub New(propertyName As String, values As IEnumerable)
            Me.New(New OperandProperty(propertyName), values.Cast(Of Object)().Select(Function(v) CType(New OperandValue(v), CriteriaOperator)))
        End Sub

        Friend Overrides Function Render() As String
            Return LeftOperand.ToString() & " In (" & String.Join(", ", Operands.Select(Function(o) o.ToString())) & ")"
        End Function
    End Class

    Public Enum FunctionOperatorType
        None
        Custom
        CustomNonDeterministic
        Iif
        IsNull
        IsNullOrEmpty
        Trim
        Len
        Substring
        Upper
        Lower
        Concat
        Ascii
        [Char]
        ToStr
        Replace
        Reverse
        Insert
        CharIndex
        Remove
        Abs
        Sqr
        Cos
        Sin
        Atn
        Exp
        Log
        Rnd
        Tan
        Power
        Sign
        Round
        Ceiling
        Floor
        Max
        Min
        ToInt
        ToLong
        ToFloat
        ToDouble
        ToDecimal
        LocalDateTimeToday
        LocalDateTimeNow
        Today
        Now
        GetDate
        GetYear
        GetMonth
        GetDay
        GetHour
        GetMinute
        GetSecond
        GetDayOfWeek
        GetDayOfYear
        AddDays
        AddMonths
        AddYears
        AddHours
        AddMinutes
        AddSeconds
        DateDiffDay
        DateDiffMonth
        DateDiffYear
        StartsWith
        EndsWith
        Contains
        PadLeft
        PadRight
    End Enum

    Public Class FunctionOperator
        Inherits CriteriaOperator
        Public Property OperatorType As FunctionOperatorType
        Public ReadOnly Property Operands As New List(Of CriteriaOperator)()

        Public Sub New()
        End Sub

        Public Sub New(type As FunctionOperatorType, ParamArray operands As CriteriaOperator())
            OperatorType = type
            Me.Operands.AddRange(operands)
        End Sub

        Public Sub New(customFunctionName As String, ParamArray operands As CriteriaOperator())
            OperatorType = FunctionOperatorType.Custom
            Me.Operands.Add(New OperandValue(customFunctionName))
            Me.Operands.AddRange(operands)
        End Sub

        Friend Overrides Function Render() As String
            Dim name = OperatorType.ToString()
            Dim args = Operands.AsEnumerable()
            If OperatorType = FunctionOperatorType.Custom OrElse OperatorType = FunctionOperatorType.CustomNonDeterministic Then
                name = CStr(DirectCast(Operands(0), OperandValue).Value)
                args = Operands.Skip(1)
            End If
            Return name & "(" & String.Join(", ", args.Select(Function(o) o.ToString())) & ")"
        End Function
    End Class

    ' A collection aggregate, [Collection][Condition].Aggregate(Expression); top level when it names no collection.
    Public Class AggregateOperand
        Inherits CriteriaOperator
        Public Property CollectionProperty As OperandProperty
        Public Property Condition As CriteriaOperator
        Public Property AggregatedExpression As CriteriaOperator

        Public ReadOnly Property IsTopLevel As Boolean
            Get
                Return CollectionProperty Is Nothing
            End Get
        End Property

        Friend Overrides Function Render() As String
            Return If(IsTopLevel, "", CollectionProperty.ToString()) & "[" & CriteriaOperator.ToString(Condition) & "].Aggregate(" & CriteriaOperator.ToString(AggregatedExpression) & ")"
        End Function
    End Class

    ' Reads the criteria language: [Field] or Field, 'text', numbers, #date#, True/False/Null, ?parameters,
    ' Or/And/Not, comparisons, Like, In (...), Between(a, b), Is [Not] Null, arithmetic and function calls.
    Friend Class CriteriaParser
        Private ReadOnly _s As String
        Private _i As Integer
        Private ReadOnly _args As Object()
        Private _argIndex As Integer
        Friend ReadOnly Values As New List(Of OperandValue)()

        Public Sub New(s As String, args As Object())
            _s = s
            _args = If(args, New Object() {})
        End Sub

        Public Function ParseAll() As CriteriaOperator
            Dim r = ParseOr()
            SkipWs()
            ' Malformed criteria throw FormatException in this stub, whereas DevExpress reports
            ' parse failures with its CriteriaParserException.
            If _i < _s.Length Then Throw New FormatException("Unexpected '" & _s.Substring(_i) & "' in criteria: " & _s)
            Return r
        End Function

        Private Sub SkipWs()
            While _i < _s.Length AndAlso Char.IsWhiteSpace(_s(_i))
                _i += 1
            End While
        End Sub

        Private Function PeekWord(word As String) As Boolean
            SkipWs()
            If String.Compare(_s, _i, word, 0, word.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then Return False
            Dim e = _i + word.Length
            Return e >= _s.Length OrElse Not (Char.IsLetterOrDigit(_s(e)) OrElse _s(e) = "_"c)
        End Function

        Private Function TakeWord(word As String) As Boolean
            If Not PeekWord(word) Then Return False
            _i += word.Length
            Return True
        End Function

        Private Function TakeSym(sym As String) As Boolean
            SkipWs()
            If String.CompareOrdinal(_s, _i, sym, 0, sym.Length) <> 0 Then Return False
            _i += sym.Length
            Return True
        End Function

        Private Sub Expect(sym As String)
            If Not TakeSym(sym) Then Throw New FormatException("Expected '" & sym & "' in criteria: " & _s)
        End Sub

        Private Function ParseOr() As CriteriaOperator
            Dim left = ParseAnd()
            While TakeWord("Or") OrElse TakeSym("||")
                left = Join(GroupOperatorType.Or, left, ParseAnd())
            End While
            Return left
        End Function

        Private Function ParseAnd() As CriteriaOperator
            Dim left = ParseNot()
            While TakeWord("And") OrElse TakeSym("&&")
                left = Join(GroupOperatorType.And, left, ParseNot())
            End While
            Return left
        End Function

        Private Shared Function Join(type As GroupOperatorType, left As CriteriaOperator, right As CriteriaOperator) As CriteriaOperator
            Dim g = TryCast(left, GroupOperator)
            If g IsNot Nothing AndAlso g.OperatorType = type AndAlso g.SourceText Is Nothing AndAlso Not g.Parenthesized Then
                g.Operands.Add(right)
                Return g
            End If
            Return New GroupOperator(type, left, right)
        End Function

        Private Function ParseNot() As CriteriaOperator
            If TakeWord("Not") OrElse (PeekSym("!") AndAlso Not PeekSym("!=") AndAlso TakeSym("!")) Then Return New UnaryOperator(UnaryOperatorType.Not, ParseNot())
            Return ParseComparison()
        End Function

        Private Function PeekSym(sym As String) As Boolean
            SkipWs()
            Return String.CompareOrdinal(_s, _i, sym, 0, sym.Length) = 0
        End Function

        Private Function ParseComparison() As CriteriaOperator
            Dim left = ParseAdditive()
            Do
                If TakeWord("Is") Then
                    Dim negate = TakeWord("Not")
                    If Not TakeWord("Null") Then Throw New FormatException("Expected Null in criteria: " & _s)
                    Dim isNull As CriteriaOperator = New UnaryOperator(UnaryOperatorType.IsNull, left)
                    left = If(negate, New UnaryOperator(UnaryOperatorType.Not, isNull), isNull)
                ElseIf TakeWord("Like") Then
                    left = New BinaryOperator(left, ParseAdditive(), BinaryOperatorType.Like)
                ElseIf PeekWord("Not") AndAlso LooksLikeNotIn() Then
                    TakeWord("Not")
                    TakeWord("In")
                    left = New UnaryOperator(UnaryOperatorType.Not, ParseIn(left))
                ElseIf TakeWord("In") Then
                    left = ParseIn(left)
                ElseIf TakeWord("Between") Then
                    Expect("(")
                    Dim a = ParseOr()
                    Expect(",")
                    Dim b = ParseOr()
                    Expect(")")
                    left = New BetweenOperator(left, a, b)
                Else
                    Dim t As BinaryOperatorType
                    If TakeSym("<>") OrElse TakeSym("!=") Then
                        t = BinaryOperatorType.NotEqual
                    ElseIf TakeSym("<=") Then
                        t = BinaryOperatorType.LessOrEqual
                    ElseIf TakeSym(">=") Then
                        t = BinaryOperatorType.GreaterOrEqual
                    ElseIf TakeSym("==") OrElse TakeSym("=") Then
                        t = BinaryOperatorType.Equal
                    ElseIf TakeSym("<") Then
                        t = BinaryOperatorType.Less
                    ElseIf TakeSym(">") Then
                        t = BinaryOperatorType.Greater
                    Else
                        Return left
                    End If
                    left = New BinaryOperator(left, ParseAdditive(), t)
                End If
            Loop
        End Function

        Private Function LooksLikeNotIn() As Boolean
            Dim save = _i
            TakeWord("Not")
            Dim r = PeekWord("In")
            _i = save
            Return r
        End Function

        Private Function ParseIn(left As CriteriaOperator) As CriteriaOperator
            Expect("(")
            Dim items As New List(Of CriteriaOperator)()
            If Not TakeSym(")") Then
                Do
                    items.Add(ParseOr())
                Loop While TakeSym(",")
                Expect(")")
            End If
            Return New InOperator(left, items)
        End Function

        Private Function ParseAdditive() As CriteriaOperator
            Dim left = ParseMultiplicative()
            Do
                If TakeSym("+") Then
                    left = New BinaryOperator(left, ParseMultiplicative(), BinaryOperatorType.Plus)
                ElseIf PeekSym("-") Then
                    TakeSym("-")
                    left = New BinaryOperator(left, ParseMultiplicative(), BinaryOperatorType.Minus)
                Else
                    Return left
                End If
            Loop
        End Function

        Private Function ParseMultiplicative() As CriteriaOperator
            Dim left = ParseUnary()
            Do
                If TakeSym("*") Then
                    left = New BinaryOperator(left, ParseUnary(), BinaryOperatorType.Multiply)
                ElseIf TakeSym("/") Then
                    left = New BinaryOperator(left, ParseUnary(), BinaryOperatorType.Divide)
                ElseIf TakeSym("%") Then
                    left = New BinaryOperator(left, ParseUnary(), BinaryOperatorType.Modulo)
                ElseIf PeekSym("&") AndAlso Not PeekSym("&&") Then
                    TakeSym("&")
                    left = New BinaryOperator(left, ParseUnary(), BinaryOperatorType.BitwiseAnd)
                ElseIf PeekSym("|") AndAlso Not PeekSym("||") Then
                    TakeSym("|")
                    left = New BinaryOperator(left, ParseUnary(), BinaryOperatorType.BitwiseOr)
                Else
                    Return left
                End If
            Loop
        End Function

        Private Function ParseUnary() As CriteriaOperator
            If TakeSym("-") Then
                Dim o = ParseUnary()
                Dim v = TryCast(o, OperandValue)
                If v IsNot Nothing AndAlso Not TypeOf v Is OperandParameter AndAlso TypeOf v.Value Is IConvertible AndAlso IsNumeric(v.Value) Then
                    v.Value = Negate(v.Value)
                    Return v
                End If
                Return New UnaryOperator(UnaryOperatorType.Minus, o)
            End If
            If TakeSym("+") Then Return New UnaryOperator(UnaryOperatorType.Plus, ParseUnary())
            If TakeSym("~") Then Return New UnaryOperator(UnaryOperatorType.BitwiseNot, ParseUnary())
            Return ParsePrimary()
        End Function

        Private Shared Function Negate(v As Object) As Object
            If TypeOf v Is Integer Then Return -CInt(v)
            If TypeOf v Is Long Then Return -CLng(v)
            If TypeOf v Is Double Then Return -CDbl(v)
            If TypeOf v Is Single Then Return -CSng(v)
            Return -CDec(v)
        End Function

        Private Function ParsePrimary() As CriteriaOperator
            SkipWs()
            If _i >= _s.Length Then Throw New FormatException("Unexpected end of criteria: " & _s)
            Dim c = _s(_i)
            If c = "("c Then
                _i += 1
                Dim inner = ParseOr()
                Expect(")")
                Dim g = TryCast(inner, GroupOperator)
                If g IsNot Nothing Then g.Parenthesized = True
                Return inner
            End If
            If c = "["c Then
                Dim e = _s.IndexOf("]"c, _i + 1)
                If e < 0 Then Throw New FormatException("Missing ']' in criteria: " & _s)
                Dim name = _s.Substring(_i + 1, e - _i - 1)
                _i = e + 1
                Return New OperandProperty(name)
            End If
            If c = "'"c Then
                Dim sb As New Text.StringBuilder()
                _i += 1
                Do
                    If _i >= _s.Length Then Throw New FormatException("Unclosed string in criteria: " & _s)
                    If _s(_i) = "'"c Then
                        If _i + 1 < _s.Length AndAlso _s(_i + 1) = "'"c Then
                            sb.Append("'"c)
                            _i += 2
                            Continue Do
                        End If
                        _i += 1
                        Exit Do
                    End If
                    sb.Append(_s(_i))
                    _i += 1
                Loop
                Return AddValue(New OperandValue(sb.ToString()))
            End If
            If c = "#"c Then
                Dim e = _s.IndexOf("#"c, _i + 1)
                If e < 0 Then Throw New FormatException("Unclosed date in criteria: " & _s)
                Dim text = _s.Substring(_i + 1, e - _i - 1)
                _i = e + 1
                Return AddValue(New OperandValue(DateTime.Parse(text, CultureInfo.InvariantCulture)))
            End If
            If c = "?"c Then
                _i += 1
                Dim start = _i
                While _i < _s.Length AndAlso (Char.IsLetterOrDigit(_s(_i)) OrElse _s(_i) = "_"c)
                    _i += 1
                End While
                Dim name = _s.Substring(start, _i - start)
                If name = "" Then
                    Dim v = If(_argIndex < _args.Length, _args(_argIndex), Nothing)
                    _argIndex += 1
                    Return AddValue(New OperandValue(v))
                End If
                Return AddValue(New OperandParameter(name))
            End If
            If Char.IsDigit(c) OrElse (c = "."c AndAlso _i + 1 < _s.Length AndAlso Char.IsDigit(_s(_i + 1))) Then Return AddValue(New OperandValue(ReadNumber()))
            If Char.IsLetter(c) OrElse c = "_"c Then
                Dim start = _i
                While _i < _s.Length AndAlso (Char.IsLetterOrDigit(_s(_i)) OrElse _s(_i) = "_"c OrElse _s(_i) = "."c)
                    _i += 1
                End While
                Dim word = _s.Substring(start, _i - start)
                If String.Equals(word, "True", StringComparison.OrdinalIgnoreCase) Then Return AddValue(New OperandValue(True))
                If String.Equals(word, "False", StringComparison.OrdinalIgnoreCase) Then Return AddValue(New OperandValue(False))
                If String.Equals(word, "Null", StringComparison.OrdinalIgnoreCase) Then Return AddValue(New OperandValue(Nothing))
                If TakeSym("(") Then
                    Dim args As New List(Of CriteriaOperator)()
                    If Not TakeSym(")") Then
                        Do
                            args.Add(ParseOr())
                        Loop While TakeSym(",")
                        Expect(")")
                    End If
                    Dim t As FunctionOperatorType
                    If [Enum].TryParse(word, True, t) AndAlso t <> FunctionOperatorType.Custom AndAlso t <> FunctionOperatorType.None AndAlso t <> FunctionOperatorType.CustomNonDeterministic Then
                        Return New FunctionOperator(t, args.ToArray())
                    End If
                    Return New FunctionOperator(word, args.ToArray())
                End If
                Return New OperandProperty(word)
            End If
            Throw New FormatException("Unexpected '" & c & "' in criteria: " & _s)
        End Function

        Private Function AddValue(v As OperandValue) As OperandValue
            Values.Add(v)
            Return v
        End Function

        Private Function ReadNumber() As Object
            Dim start = _i
            While _i < _s.Length AndAlso (Char.IsDigit(_s(_i)) OrElse _s(_i) = "."c)
                _i += 1
            End While
            Dim text = _s.Substring(start, _i - start)
            Dim suffix = If(_i < _s.Length, Char.ToLowerInvariant(_s(_i)), ControlChars.NullChar)
            Select Case suffix
                Case "m"c : _i += 1 : Return Decimal.Parse(text, CultureInfo.InvariantCulture)
                Case "d"c : _i += 1 : Return Double.Parse(text, CultureInfo.InvariantCulture)
                Case "f"c : _i += 1 : Return Single.Parse(text, CultureInfo.InvariantCulture)
                Case "l"c : _i += 1 : Return Long.Parse(text, CultureInfo.InvariantCulture)
            End Select
            If text.Contains(".") Then Return Double.Parse(text, CultureInfo.InvariantCulture)
            Dim i As Integer
            If Integer.TryParse(text, NumberStyles.None, CultureInfo.InvariantCulture, i) Then Return i
            Return Long.Parse(text, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace

Namespace DevExpress.Data.Filtering.Helpers

    ' Evaluates a criteria tree on a row: a DataRowView, DataRow, or any object with properties.
    Public Class ExpressionEvaluator
        Private ReadOnly _props As PropertyDescriptorCollection
        Private ReadOnly _criteria As CriteriaOperator
        Private ReadOnly _caseSensitive As Boolean
        Friend RowResolver As Func(Of Object, Object)

        Public Sub New(properties As PropertyDescriptorCollection, criteria As CriteriaOperator)
            Me.New(properties, criteria, True)
        End Sub

        Public Sub New(properties As PropertyDescriptorCollection, criteria As CriteriaOperator, caseSensitive As Boolean)
            _props = properties
            _criteria = criteria
            _caseSensitive = caseSensitive
        End Sub

        Public Sub New(properties As PropertyDescriptorCollection, criteria As String)
            Me.New(properties, CriteriaOperator.Parse(criteria))
        End Sub

        Public Function Evaluate(theObject As Object) As Object
            If RowResolver IsNot Nothing Then theObject = RowResolver(theObject)
            Return Eval(_criteria, theObject)
        End Function

        Public Function Fit(theObject As Object) As Boolean
            Dim r = Evaluate(theObject)
            Return r IsNot Nothing AndAlso Not IsDBNull(r) AndAlso Convert.ToBoolean(r, CultureInfo.InvariantCulture)
        End Function

        Public Function Filter(objects As IEnumerable) As ICollection
            Return objects.Cast(Of Object)().Where(Function(o) Fit(o)).ToList()
        End Function

        Private Function GetProperty(row As Object, name As String) As Object
            If row Is Nothing Then Return Nothing
            If name = "This" Then Return row
            Dim drv = TryCast(row, DataRowView)
            If drv IsNot Nothing Then
                If drv.Row.Table.Columns.Contains(name) Then Return Nz(drv(name))
                Throw New InvalidOperationException("Unknown field '" & name & "'.")
            End If
            Dim dr = TryCast(row, DataRow)
            If dr IsNot Nothing Then
                If dr.Table.Columns.Contains(name) Then Return Nz(dr(name))
                Throw New InvalidOperationException("Unknown field '" & name & "'.")
            End If
            Dim p = If(_props IsNot Nothing, _props.Find(name, True), Nothing)
            If p Is Nothing OrElse Not p.ComponentType.IsInstanceOfType(row) Then p = TypeDescriptor.GetProperties(row).Find(name, True)
            If p Is Nothing Then
                Dim dot = name.IndexOf("."c)
                If dot > 0 Then Return GetProperty(GetProperty(row, name.Substring(0, dot)), name.Substring(dot + 1))
                Throw New InvalidOperationException("Unknown field '" & name & "'.")
            End If
            Return Nz(p.GetValue(row))
        End Function

        Private Shared Function Nz(v As Object) As Object
            Return If(IsDBNull(v), Nothing, v)
        End Function

        Private Function Eval(op As CriteriaOperator, row As Object) As Object
            If op Is Nothing Then Return True
            Select Case True
                Case TypeOf op Is OperandProperty
                    Return GetProperty(row, DirectCast(op, OperandProperty).PropertyName)
                Case TypeOf op Is OperandValue
                    Return DirectCast(op, OperandValue).Value
                Case TypeOf op Is GroupOperator
                    Dim g = DirectCast(op, GroupOperator)
                    If g.OperatorType = GroupOperatorType.And Then Return g.Operands.All(Function(o) IsTrue(Eval(o, row)))
                    Return g.Operands.Any(Function(o) IsTrue(Eval(o, row)))
                Case TypeOf op Is UnaryOperator
                    Dim u = DirectCast(op, UnaryOperator)
                    Dim v = Eval(u.Operand, row)
                    Select Case u.OperatorType
                        Case UnaryOperatorType.IsNull : Return v Is Nothing
                        Case UnaryOperatorType.Not : Return If(v Is Nothing, Nothing, CObj(Not IsTrue(v)))
                        Case UnaryOperatorType.Minus : Return If(v Is Nothing, Nothing, Negate(v))
                        Case UnaryOperatorType.BitwiseNot : Return If(v Is Nothing, Nothing, CObj(Not CLng(v)))
                        Case Else : Return v
                    End Select
                Case TypeOf op Is BinaryOperator
                    Dim b = DirectCast(op, BinaryOperator)
                    Return Binary(b.OperatorType, Eval(b.LeftOperand, row), Eval(b.RightOperand, row))
                Case TypeOf op Is BetweenOperator
                    Dim b = DirectCast(op, BetweenOperator)
                    Dim v = Eval(b.TestExpression, row)
                    If v Is Nothing Then Return False
                    Return Compare(v, Eval(b.BeginExpression, row)) >= 0 AndAlso Compare(v, Eval(b.EndExpression, row)) <= 0
                Case TypeOf op Is InOperator
                    Dim i = DirectCast(op, InOperator)
                    Dim v = Eval(i.LeftOperand, row)
                    Return i.Operands.Any(Function(o) AreEqual(v, Eval(o, row)))
                Case TypeOf op Is FunctionOperator
                    Return CallFunction(DirectCast(op, FunctionOperator), row)
            End Select
            ' An AggregateOperand ends here with NotSupportedException in this stub, whereas the
            ' DevExpress evaluator computes collection aggregates. The stub's parser also cannot
            ' read the [Collection][Condition] form: it stops after [Collection] and ParseAll
            ' throws on the rest.
            Throw New NotSupportedException(op.GetType().Name)
        End Function

        Private Shared Function IsTrue(v As Object) As Boolean
            Return v IsNot Nothing AndAlso Convert.ToBoolean(v, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Negate(v As Object) As Object
            If TypeOf v Is Integer Then Return -CInt(v)
            If TypeOf v Is Long Then Return -CLng(v)
            If TypeOf v Is Double OrElse TypeOf v Is Single Then Return -CDbl(v)
            Return -Convert.ToDecimal(v, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function IsNumber(v As Object) As Boolean
            Return TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Single OrElse
                TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is SByte OrElse TypeOf v Is UShort OrElse TypeOf v Is UInteger OrElse TypeOf v Is ULong
        End Function

        Private Function AreEqual(a As Object, b As Object) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is Nothing AndAlso b Is Nothing
            Return Compare(a, b) = 0
        End Function

        Private Function Compare(a As Object, b As Object) As Integer
            If IsNumber(a) AndAlso IsNumber(b) Then
                If TypeOf a Is Double OrElse TypeOf b Is Double OrElse TypeOf a Is Single OrElse TypeOf b Is Single Then Return Convert.ToDouble(a).CompareTo(Convert.ToDouble(b))
                Return Convert.ToDecimal(a).CompareTo(Convert.ToDecimal(b))
            End If
            If TypeOf a Is String OrElse TypeOf b Is String Then
                If TypeOf a Is Date AndAlso TypeOf b Is String Then Return CDate(a).CompareTo(Date.Parse(CStr(b), CultureInfo.InvariantCulture))
                If IsNumber(a) AndAlso TypeOf b Is String Then Return Convert.ToDecimal(a).CompareTo(Convert.ToDecimal(b, CultureInfo.InvariantCulture))
                Return String.Compare(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture),
                                      If(_caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
            End If
            If TypeOf a Is Boolean OrElse TypeOf b Is Boolean Then Return Convert.ToBoolean(a).CompareTo(Convert.ToBoolean(b))
            If a.GetType() Is b.GetType() AndAlso TypeOf a Is IComparable Then Return DirectCast(a, IComparable).CompareTo(b)
            Return DirectCast(a, IComparable).CompareTo(Convert.ChangeType(b, a.GetType(), CultureInfo.InvariantCulture))
        End Function

        Private Function Binary(t As BinaryOperatorType, a As Object, b As Object) As Object
            Select Case t
                Case BinaryOperatorType.Equal : Return AreEqual(a, b)
                Case BinaryOperatorType.NotEqual : Return Not AreEqual(a, b)
            End Select
            If a Is Nothing OrElse b Is Nothing Then
                If t = BinaryOperatorType.Plus AndAlso (TypeOf a Is String OrElse TypeOf b Is String) Then Return CStr(If(a, "")) & CStr(If(b, ""))
                Return If(t <= BinaryOperatorType.Like, CObj(False), Nothing)
            End If
            Select Case t
                Case BinaryOperatorType.Greater : Return Compare(a, b) > 0
                Case BinaryOperatorType.Less : Return Compare(a, b) < 0
                Case BinaryOperatorType.GreaterOrEqual : Return Compare(a, b) >= 0
                Case BinaryOperatorType.LessOrEqual : Return Compare(a, b) <= 0
                Case BinaryOperatorType.Like
                    Dim pattern = "^" & Text.RegularExpressions.Regex.Escape(CStr(b)).Replace("%", ".*").Replace("_", ".") & "$"
                    Return Text.RegularExpressions.Regex.IsMatch(CStr(a), pattern, If(_caseSensitive, Text.RegularExpressions.RegexOptions.Singleline, Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline))
                Case BinaryOperatorType.Plus
                    If TypeOf a Is String OrElse TypeOf b Is String Then Return Convert.ToString(a, CultureInfo.InvariantCulture) & Convert.ToString(b, CultureInfo.InvariantCulture)
                    If TypeOf a Is Date AndAlso TypeOf b Is TimeSpan Then Return CDate(a).Add(CType(b, TimeSpan))
            End Select
            If TypeOf a Is Date AndAlso TypeOf b Is Date AndAlso t = BinaryOperatorType.Minus Then Return CDate(a) - CDate(b)
            Dim useDouble = TypeOf a Is Double OrElse TypeOf b Is Double OrElse TypeOf a Is Single OrElse TypeOf b Is Single
            Dim useInt = (TypeOf a Is Integer OrElse TypeOf a Is Long OrElse TypeOf a Is Short) AndAlso (TypeOf b Is Integer OrElse TypeOf b Is Long OrElse TypeOf b Is Short)
            If useInt Then
                Dim x = Convert.ToInt64(a), y = Convert.ToInt64(b)
                Select Case t
                    Case BinaryOperatorType.Plus : Return Narrow(x + y, a, b)
                    Case BinaryOperatorType.Minus : Return Narrow(x - y, a, b)
                    Case BinaryOperatorType.Multiply : Return Narrow(x * y, a, b)
                    Case BinaryOperatorType.Divide : Return Narrow(x \ y, a, b)
                    Case BinaryOperatorType.Modulo : Return Narrow(x Mod y, a, b)
                    Case BinaryOperatorType.BitwiseAnd : Return Narrow(x And y, a, b)
                    Case BinaryOperatorType.BitwiseOr : Return Narrow(x Or y, a, b)
                    Case BinaryOperatorType.BitwiseXor : Return Narrow(x Xor y, a, b)
                End Select
            End If
            If useDouble Then
                Dim x = Convert.ToDouble(a, CultureInfo.InvariantCulture), y = Convert.ToDouble(b, CultureInfo.InvariantCulture)
                Select Case t
                    Case BinaryOperatorType.Plus : Return x + y
                    Case BinaryOperatorType.Minus : Return x - y
                    Case BinaryOperatorType.Multiply : Return x * y
                    Case BinaryOperatorType.Divide : Return x / y
                    Case BinaryOperatorType.Modulo : Return x Mod y
                End Select
            End If
            Dim dx = Convert.ToDecimal(a, CultureInfo.InvariantCulture), dy = Convert.ToDecimal(b, CultureInfo.InvariantCulture)
            Select Case t
                Case BinaryOperatorType.Plus : Return dx + dy
                Case BinaryOperatorType.Minus : Return dx - dy
                Case BinaryOperatorType.Multiply : Return dx * dy
                Case BinaryOperatorType.Divide : Return dx / dy
                Case BinaryOperatorType.Modulo : Return dx Mod dy
            End Select
            Throw New NotSupportedException(t.ToString())
        End Function

        Private Shared Function Narrow(v As Long, a As Object, b As Object) As Object
            If TypeOf a Is Long OrElse TypeOf b Is Long OrElse v > Integer.MaxValue OrElse v < Integer.MinValue Then Return v
            Return CInt(v)
        End Function

        Private Function CallFunction(f As FunctionOperator, row As Object) As Object
            If f.OperatorType = FunctionOperatorType.Iif Then
                Dim k = 0
                While k + 1 < f.Operands.Count
                    If IsTrue(Eval(f.Operands(k), row)) Then Return Eval(f.Operands(k + 1), row)
                    k += 2
                End While
                Return If(k < f.Operands.Count, Eval(f.Operands(k), row), Nothing)
            End If
            Dim a = f.Operands.Select(Function(o) Eval(o, row)).ToArray()
            Dim s = Function(i As Integer) Convert.ToString(a(i), CultureInfo.InvariantCulture)
            Dim d = Function(i As Integer) Convert.ToDouble(a(i), CultureInfo.InvariantCulture)
            Dim dt = Function(i As Integer) Convert.ToDateTime(a(i), CultureInfo.InvariantCulture)
            Select Case f.OperatorType
                Case FunctionOperatorType.IsNull
                    If a.Length = 1 Then Return a(0) Is Nothing
                    Return If(a(0), a(1))
                Case FunctionOperatorType.IsNullOrEmpty : Return a(0) Is Nothing OrElse s(0) = ""
                Case FunctionOperatorType.Trim : Return If(a(0) Is Nothing, Nothing, s(0).Trim())
                Case FunctionOperatorType.Len : Return If(a(0) Is Nothing, Nothing, CObj(s(0).Length))
                Case FunctionOperatorType.Substring : Return If(a.Length > 2, s(0).Substring(CInt(a(1)), CInt(a(2))), s(0).Substring(CInt(a(1))))
                Case FunctionOperatorType.Upper : Return If(a(0) Is Nothing, Nothing, s(0).ToUpperInvariant())
                Case FunctionOperatorType.Lower : Return If(a(0) Is Nothing, Nothing, s(0).ToLowerInvariant())
                Case FunctionOperatorType.Concat : Return String.Concat(a.Select(Function(x) Convert.ToString(x, CultureInfo.InvariantCulture)))
                Case FunctionOperatorType.ToStr : Return If(a(0) Is Nothing, Nothing, s(0))
                Case FunctionOperatorType.Replace : Return s(0).Replace(s(1), s(2))
                Case FunctionOperatorType.Reverse : Return New String(s(0).Reverse().ToArray())
                Case FunctionOperatorType.Insert : Return s(0).Insert(CInt(a(1)), s(2))
                Case FunctionOperatorType.Remove : Return If(a.Length > 2, s(0).Remove(CInt(a(1)), CInt(a(2))), s(0).Remove(CInt(a(1))))
                Case FunctionOperatorType.CharIndex : Return If(a.Length > 2, s(1).IndexOf(s(0), CInt(a(2)), StringComparison.Ordinal), s(1).IndexOf(s(0), StringComparison.Ordinal))
                Case FunctionOperatorType.PadLeft : Return s(0).PadLeft(CInt(a(1)), If(a.Length > 2, s(2)(0), " "c))
                Case FunctionOperatorType.PadRight : Return s(0).PadRight(CInt(a(1)), If(a.Length > 2, s(2)(0), " "c))
                Case FunctionOperatorType.StartsWith : Return a(0) IsNot Nothing AndAlso s(0).StartsWith(s(1), Cmp())
                Case FunctionOperatorType.EndsWith : Return a(0) IsNot Nothing AndAlso s(0).EndsWith(s(1), Cmp())
                Case FunctionOperatorType.Contains : Return a(0) IsNot Nothing AndAlso s(0).IndexOf(s(1), Cmp()) >= 0
                Case FunctionOperatorType.Ascii : Return AscW(s(0)(0))
                Case FunctionOperatorType.Char : Return ChrW(CInt(a(0)))
                Case FunctionOperatorType.Abs : Return If(a(0) Is Nothing, Nothing, If(Compare(a(0), 0) < 0, Negate(a(0)), a(0)))
                Case FunctionOperatorType.Sqr : Return Math.Sqrt(d(0))
                Case FunctionOperatorType.Cos : Return Math.Cos(d(0))
                Case FunctionOperatorType.Sin : Return Math.Sin(d(0))
                Case FunctionOperatorType.Tan : Return Math.Tan(d(0))
                Case FunctionOperatorType.Atn : Return Math.Atan(d(0))
                Case FunctionOperatorType.Exp : Return Math.Exp(d(0))
                Case FunctionOperatorType.Log : Return If(a.Length > 1, Math.Log(d(0), d(1)), Math.Log(d(0)))
                Case FunctionOperatorType.Power : Return Math.Pow(d(0), d(1))
                Case FunctionOperatorType.Sign : Return Math.Sign(d(0))
                Case FunctionOperatorType.Round
                    If TypeOf a(0) Is Decimal Then Return Math.Round(CDec(a(0)), If(a.Length > 1, CInt(a(1)), 0))
                    Return Math.Round(d(0), If(a.Length > 1, CInt(a(1)), 0))
                Case FunctionOperatorType.Ceiling : Return Math.Ceiling(d(0))
                Case FunctionOperatorType.Floor : Return Math.Floor(d(0))
                Case FunctionOperatorType.Max : Return If(Compare(a(0), a(1)) >= 0, a(0), a(1))
                Case FunctionOperatorType.Min : Return If(Compare(a(0), a(1)) <= 0, a(0), a(1))
                Case FunctionOperatorType.ToInt : Return Convert.ToInt32(a(0), CultureInfo.InvariantCulture)
                Case FunctionOperatorType.ToLong : Return Convert.ToInt64(a(0), CultureInfo.InvariantCulture)
                Case FunctionOperatorType.ToFloat : Return Convert.ToSingle(a(0), CultureInfo.InvariantCulture)
                Case FunctionOperatorType.ToDouble : Return d(0)
                Case FunctionOperatorType.ToDecimal : Return Convert.ToDecimal(a(0), CultureInfo.InvariantCulture)
                Case FunctionOperatorType.LocalDateTimeToday, FunctionOperatorType.Today : Return Date.Today
                Case FunctionOperatorType.LocalDateTimeNow, FunctionOperatorType.Now : Return Date.Now
                Case FunctionOperatorType.GetDate : Return dt(0).Date
                Case FunctionOperatorType.GetYear : Return dt(0).Year
                Case FunctionOperatorType.GetMonth : Return dt(0).Month
                Case FunctionOperatorType.GetDay : Return dt(0).Day
                Case FunctionOperatorType.GetHour : Return dt(0).Hour
                Case FunctionOperatorType.GetMinute : Return dt(0).Minute
                Case FunctionOperatorType.GetSecond : Return dt(0).Second
                Case FunctionOperatorType.GetDayOfWeek : Return CInt(dt(0).DayOfWeek)
                Case FunctionOperatorType.GetDayOfYear : Return dt(0).DayOfYear
                Case FunctionOperatorType.AddDays : Return dt(0).AddDays(d(1))
                Case FunctionOperatorType.AddMonths : Return dt(0).AddMonths(CInt(a(1)))
                Case FunctionOperatorType.AddYears : Return dt(0).AddYears(CInt(a(1)))
                Case FunctionOperatorType.AddHours : Return dt(0).AddHours(d(1))
                Case FunctionOperatorType.AddMinutes : Return dt(0).AddMinutes(d(1))
                Case FunctionOperatorType.AddSeconds : Return dt(0).AddSeconds(d(1))
                Case FunctionOperatorType.DateDiffDay : Return CInt((dt(1).Date - dt(0).Date).TotalDays)
                Case FunctionOperatorType.DateDiffMonth : Return (dt(1).Year - dt(0).Year) * 12 + dt(1).Month - dt(0).Month
                Case FunctionOperatorType.DateDiffYear : Return dt(1).Year - dt(0).Year
            End Select
            Throw New NotSupportedException("Function " & f.ToString() & " is not supported.")
        End Function

        Private Function Cmp() As StringComparison
            Return If(_caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

End Namespace
