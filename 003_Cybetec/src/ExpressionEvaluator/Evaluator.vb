Imports System.Globalization
Imports System.Reflection
Imports Microsoft.VisualBasic.CompilerServices

Namespace ExpressionEvaluator

    ''' <summary>
    ''' Evaluates one expression in Visual Basic syntax, such as MD5String(Salt+Password) or
    ''' Site.SiteInfo.Name = "Main" AndAlso UserInRole("Admin"). It knows string literals ("" for a
    ''' quote), numbers, True/False/Nothing, parentheses, the operators ^ * / \ Mod + - &amp; = &lt;&gt;
    ''' &lt; &gt; &lt;= &gt;= Not And AndAlso Or OrElse Xor with VB's precedence and late-bound
    ''' meaning, "a.b" member access and "a(b, c)" calls or indexes. Names ignore case, and [..]
    ''' quotes a name that holds other characters.
    ''' A plain name is asked of the GetVariable handlers, in the order they were added, until one
    ''' finds it; otherwise it is a property of EvalFunctions or of ExtraFunctions (a name followed by
    ''' ".member" is first a property of ExtraFunctions). A name with
    ''' arguments is a function of EvalFunctions, then of ExtraFunctions, else a variable indexed
    ''' by the arguments. An IValue takes part in operators and arguments by its Value, and
    ''' "v.name" reads v.Value(name). Syntax errors throw a FormatException and unknown names a
    ''' MissingMemberException.
    ''' </summary>
    Public Class Evaluator
        ''' <summary>
        ''' Handlers are called one at a time by FindVariable, each starting with value Nothing and
        ''' found False, so a handler that does not know the name just leaves found False and the
        ''' next handler is asked.
        ''' </summary>
        Public Delegate Sub GetVariableEventHandler(ByVal name As String, ByRef value As Object, ByRef found As Boolean)
        ''' <summary>
        ''' Visual Basic backs this event with the hidden GetVariableEvent field, which FindVariable
        ''' reads directly to call each subscribed handler separately and stop at the first one that
        ''' reports found.
        ''' </summary>
        Public Event GetVariable As GetVariableEventHandler

        ''' <summary>
        ''' The second function host, searched after m_functions by FunctionHost, and the first
        ''' place Resolve looks for a name followed by ".member"; while it is Nothing only
        ''' EvalFunctions and the GetVariable handlers supply names.
        ''' </summary>
        Private m_extraFunctions As Object
        ''' <summary>
        ''' The first function host, so one of its members wins over an ExtraFunctions member of the
        ''' same name.
        ''' </summary>
        Private ReadOnly m_functions As New EvalFunctions()

        Public Property ExtraFunctions() As Object
            Get
                Return m_extraFunctions
            End Get
            Set(ByVal value As Object)
                m_extraFunctions = value
            End Set
        End Property

        Public Function Eval(ByVal expression As String) As Object
            ' A new Parser tokenizes and parses the whole text, so syntax errors are thrown before
            ' anything runs; the trailing () then invokes the built function once, and names are
            ' resolved only during that call. For example, "1 + 2" gives the Integer 3.
            Return New Parser(Me, expression).Parse()()
        End Function

        Private Function FindVariable(ByVal name As String, ByRef value As Object) As Boolean
            ' With no handlers subscribed there is nothing to ask.
            If GetVariableEvent Is Nothing Then Return False
            For Each handler As GetVariableEventHandler In GetVariableEvent.GetInvocationList()
                ' Fresh locals for each handler, so a value set by a handler that left found False
                ' never reaches the next handler or the caller.
                Dim found As Boolean = False
                Dim v As Object = Nothing
                handler(name, v, found)
                If found Then
                    value = v
                    Return True
                End If
            Next
            Return False
        End Function

        Private Function FunctionHost(ByVal name As String) As Object
            ' m_functions is listed first, so a name both hosts know is taken from EvalFunctions;
            ' a Nothing ExtraFunctions is skipped.
            For Each host As Object In New Object() {m_functions, m_extraFunctions}
                ' Any public instance or static method, property or field, including inherited
                ' ones, whose name matches ignoring case makes this object the host; the member is
                ' not checked against the arguments here, so a wrong argument count fails later in
                ' LateGet.
                If host IsNot Nothing AndAlso host.GetType().GetMember(name, MemberTypes.Method Or MemberTypes.Property Or MemberTypes.Field, _
                        BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.IgnoreCase Or BindingFlags.FlattenHierarchy).Length > 0 Then
                    Return host
                End If
            Next
            Return Nothing
        End Function

        ' name or name(args) in an expression
        Private Function Resolve(ByVal name As String, ByVal args As Object(), Optional ByVal memberTarget As Boolean = False) As Object
            ' Lookup order: an ExtraFunctions property when members follow, then a variable when
            ' there are no arguments, then a function host, then a variable indexed by the
            ' arguments, else an exception.
            Dim value As Object = Nothing
            ' A name whose members are read ("Site.SiteInfo.Name", PortalMenu's "(Entire Site)") is first a
            ' property of ExtraFunctions (the context's Site, Item, Pane): a selector of that name holds no members.
            If memberTarget AndAlso m_extraFunctions IsNot Nothing Then
                ' Only public instance properties are looked up, ignoring case; an indexed
                ' property is skipped, so the lookup moves on to the handlers and hosts.
                Dim p As PropertyInfo = m_extraFunctions.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If p IsNot Nothing AndAlso p.GetIndexParameters().Length = 0 Then Return p.GetValue(m_extraFunctions, Nothing)
            End If
            ' args is Nothing only for a bare name; "Name()" passes an empty array, so it skips
            ' this lookup and is treated as a call.
            If args Is Nothing AndAlso FindVariable(name, value) Then Return value
            Dim host As Object = FunctionHost(name)
            ' A bare name passes an empty argument list, so LateGet reads a property or field or
            ' calls a parameterless method.
            If host IsNot Nothing Then Return NewLateBinding.LateGet(host, Nothing, name, If(args, New Object() {}), Nothing, Nothing, Nothing)
            ' Reached only when no host has the name, for example Roles(0) where a handler
            ' supplies an array; an IValue is unwrapped before it is indexed.
            If args IsNot Nothing AndAlso FindVariable(name, value) Then Return NewLateBinding.LateIndexGet(Plain(value), args, Nothing)
            Throw New MissingMemberException("Unknown name '" & name & "' in expression.")
        End Function

        Private Shared Function Plain(ByVal value As Object) As Object
            ' Unwraps only one level; an IValue whose Value is itself an IValue is returned as
            ' that inner object.
            If TypeOf value Is IValue Then Return CType(value, IValue).Value
            Return value
        End Function

        Private Shared Function Member(ByVal target As Object, ByVal name As String, ByVal args As Object()) As Object
            ' "v.name" with no arguments on an IValue goes through Value(name); with arguments, or
            ' on any other object, the member is bound late on the unwrapped value.
            If args Is Nothing AndAlso TypeOf target Is IValue Then Return CType(target, IValue).Value(name)
            Return NewLateBinding.LateGet(Plain(target), Nothing, name, If(args, New Object() {}), Nothing, Nothing, Nothing)
        End Function

        Private Enum TokenKind
            [End]
            Number
            Text
            Name
            Symbol
        End Enum

        ''' <summary>
        ''' Position is the 0-based index in the expression where the token starts; Fail reports it
        ''' plus one.
        ''' </summary>
        Private Structure Token
            Public Kind As TokenKind
            Public Text As String
            Public Position As Integer
            ' a keyword or operator word, in lower case; Nothing for a name in brackets
            Public Word As String
        End Structure

        ''' <summary>
        ''' Turns the expression into one function; each operand is a function, so that AndAlso
        ''' and OrElse only evaluate their right side when it counts.
        ''' </summary>
        Private Class Parser
            Private ReadOnly m_owner As Evaluator
            Private ReadOnly m_expression As String
            Private ReadOnly m_tokens As New List(Of Token)
            ''' <summary>
            ''' Index of the current token in m_tokens; the list always ends with an End token,
            ''' which no IsSymbol or Expect matches, so parsing never advances past it.
            ''' </summary>
            Private m_index As Integer

            Public Sub New(ByVal owner As Evaluator, ByVal expression As String)
                m_owner = owner
                m_expression = expression
                Tokenize()
            End Sub

            Public Function Parse() As Func(Of Object)
                ' Minimum precedence 0 admits every binary operator, Xor included.
                Dim result As Func(Of Object) = ParseBinary(0)
                ' Tokens left after a complete expression fail at the first leftover token, e.g.
                ' "1 2" fails at position 3.
                If Current.Kind <> TokenKind.End Then Fail()
                Return result
            End Function

            Private ReadOnly Property Current() As Token
                Get
                    Return m_tokens(m_index)
                End Get
            End Property

            Private Sub Fail()
                Fail(Current.Position)
            End Sub

            Private Sub Fail(ByVal position As Integer)
                ' Always throws, so the code after a call to Fail never runs.
                Throw New FormatException(String.Format("Syntax error at position {0} in expression '{1}'.", position + 1, m_expression))
            End Sub

            Private Function IsSymbol(ByVal symbol As String) As Boolean
                Return Current.Kind = TokenKind.Symbol AndAlso Current.Text = symbol
            End Function

            Private Sub Expect(ByVal symbol As String)
                If Not IsSymbol(symbol) Then Fail()
                m_index += 1
            End Sub

            Private Sub Tokenize()
                Dim s As String = m_expression
                Dim i As Integer = 0
                While True
                    ' Whitespace is skipped before each token; the End token takes the position of
                    ' the end of the text.
                    While i < s.Length AndAlso Char.IsWhiteSpace(s(i))
                        i += 1
                    End While
                    Dim t As New Token()
                    t.Position = i
                    If i >= s.Length Then
                        t.Kind = TokenKind.End
                        m_tokens.Add(t)
                        Exit While
                    End If
                    Dim c As Char = s(i)
                    ' A number starts with a digit or with a dot followed by a digit (".5"), and
                    ' takes every following digit and dot, so "1.2.3" becomes one token that
                    ' ParsePrimary rejects; a dot followed by a letter stays a member-access
                    ' symbol.
                    If Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) Then
                        Dim start As Integer = i
                        While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c)
                            i += 1
                        End While
                        t.Kind = TokenKind.Number
                        t.Text = s.Substring(start, i - start)
                    ElseIf c = """"c Then
                        Dim sb As New System.Text.StringBuilder()
                        i += 1
                        While True
                            ' An unclosed string fails at the position of its opening quote.
                            If i >= s.Length Then Fail(t.Position)
                            If s(i) = """"c Then
                                ' A doubled quote inside a string is one literal quote and does
                                ' not end the string.
                                If i + 1 < s.Length AndAlso s(i + 1) = """"c Then
                                    sb.Append(""""c)
                                    i += 2
                                Else
                                    i += 1
                                    Exit While
                                End If
                            Else
                                sb.Append(s(i))
                                i += 1
                            End If
                        End While
                        t.Kind = TokenKind.Text
                        t.Text = sb.ToString()
                    ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                        Dim start As Integer = i
                        While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "_"c)
                            i += 1
                        End While
                        t.Kind = TokenKind.Name
                        t.Text = s.Substring(start, i - start)
                        ' The lower-cased Word lets keywords and operator words match in any case,
                        ' e.g. ANDALSO or AndAlso.
                        t.Word = t.Text.ToLowerInvariant()
                    ElseIf c = "["c Then
                        ' The text between the brackets is taken as is, spaces and operator
                        ' characters included; there is no nesting, so the first "]" ends the
                        ' name.
                        Dim close As Integer = s.IndexOf("]"c, i)
                        If close < 0 Then Fail(i)
                        t.Kind = TokenKind.Name
                        ' Word stays Nothing, so a bracketed name such as [Not] or [True] is never
                        ' a keyword or operator.
                        t.Text = s.Substring(i + 1, close - i - 1)
                        i = close + 1
                    Else
                        t.Kind = TokenKind.Symbol
                        ' Two-character operators are tried first so that "<=" is not read as "<"
                        ' followed by "=".
                        Dim two As String = If(i + 1 < s.Length, s.Substring(i, 2), "")
                        If two = "<>" OrElse two = "<=" OrElse two = ">=" Then
                            t.Text = two
                        ElseIf "+-*/\^&=<>().,".IndexOf(c) >= 0 Then
                            t.Text = c
                        Else
                            ' Any other character, such as "%" or "!", fails at its own position.
                            Fail(i)
                        End If
                        ' For symbols Word equals Text, so Precedence and Combine can switch on
                        ' Word for symbols and operator words alike.
                        t.Word = t.Text
                        i += t.Text.Length
                    End If
                    m_tokens.Add(t)
                End While
            End Sub

            ' binding strength of a binary operator, -1 if the token is none
            Private Shared Function Precedence(ByVal t As Token) As Integer
                ' Higher numbers bind tighter; ^ and the unary operators are not listed because
                ' ParseUnary handles them below this level, and Not takes 3, between comparisons
                ' and And.
                Select Case t.Word
                    Case "*", "/" : Return 9
                    Case "\" : Return 8
                    Case "mod" : Return 7
                    Case "+", "-" : Return 6
                    Case "&" : Return 5
                    Case "=", "<>", "<", ">", "<=", ">=" : Return 4
                    Case "and", "andalso" : Return 2
                    Case "or", "orelse" : Return 1
                    Case "xor" : Return 0
                End Select
                ' Also returned for ")", "," and ordinary names, which ends the operator loop in
                ' ParseBinary.
                Return -1
            End Function

            ''' <summary>
            ''' Not parses its operand with minimum 4, so it takes in comparisons but stops before
            ''' And: "Not a = b And c" is (Not (a = b)) And c.
            ''' </summary>
            Private Const NOT_PRECEDENCE As Integer = 3

            Private Function ParseBinary(ByVal minPrecedence As Integer) As Func(Of Object)
                Dim left As Func(Of Object)
                ' Not is accepted wherever an operand starts, so "a = Not b" parses as a = (Not
                ' b).
                If Current.Kind = TokenKind.Name AndAlso Current.Word = "not" Then
                    m_index += 1
                    Dim operand As Func(Of Object) = ParseBinary(NOT_PRECEDENCE + 1)
                    left = Function() Operators.NotObject(Plain(operand()))
                Else
                    left = ParseUnary()
                End If
                While Current.Kind = TokenKind.Name OrElse Current.Kind = TokenKind.Symbol
                    Dim op As String = Current.Word
                    Dim prec As Integer = Precedence(Current)
                    ' Since minPrecedence is never below 0, a -1 from a non-operator token always
                    ' ends the loop here.
                    If prec < minPrecedence Then Exit While
                    m_index += 1
                    ' Parsing the right side with prec + 1 makes operators of equal precedence
                    ' group to the left: in "10 - 3 - 2" the inner call stops at the second "-",
                    ' giving (10 - 3) - 2 = 5.
                    left = Combine(op, left, ParseBinary(prec + 1))
                End While
                Return left
            End Function

            Private Shared Function Combine(ByVal op As String, ByVal l As Func(Of Object), ByVal r As Func(Of Object)) As Func(Of Object)
                Select Case op
                    ' Each closure evaluates l before r and unwraps an IValue on each side before
                    ' applying the late-bound Visual Basic operator.
                    Case "*" : Return Function() Operators.MultiplyObject(Plain(l()), Plain(r()))
                    Case "/" : Return Function() Operators.DivideObject(Plain(l()), Plain(r()))
                    Case "\" : Return Function() Operators.IntDivideObject(Plain(l()), Plain(r()))
                    Case "mod" : Return Function() Operators.ModObject(Plain(l()), Plain(r()))
                    Case "+" : Return Function() Operators.AddObject(Plain(l()), Plain(r()))
                    Case "-" : Return Function() Operators.SubtractObject(Plain(l()), Plain(r()))
                    Case "&" : Return Function() Operators.ConcatenateObject(Plain(l()), Plain(r()))
                    ' The False argument makes string comparisons binary rather than text
                    ' comparisons, so "a" = "A" is False.
                    Case "=" : Return Function() Operators.CompareObjectEqual(Plain(l()), Plain(r()), False)
                    Case "<>" : Return Function() Operators.CompareObjectNotEqual(Plain(l()), Plain(r()), False)
                    Case "<" : Return Function() Operators.CompareObjectLess(Plain(l()), Plain(r()), False)
                    Case ">" : Return Function() Operators.CompareObjectGreater(Plain(l()), Plain(r()), False)
                    Case "<=" : Return Function() Operators.CompareObjectLessEqual(Plain(l()), Plain(r()), False)
                    Case ">=" : Return Function() Operators.CompareObjectGreaterEqual(Plain(l()), Plain(r()), False)
                    ' And, Or and Xor always evaluate both sides.
                    Case "and" : Return Function() Operators.AndObject(Plain(l()), Plain(r()))
                    Case "or" : Return Function() Operators.OrObject(Plain(l()), Plain(r()))
                    Case "xor" : Return Function() Operators.XorObject(Plain(l()), Plain(r()))
                    ' r() runs only when l is True, so "False AndAlso Unknown()" never resolves
                    ' Unknown and throws nothing; the result is always Boolean.
                    Case "andalso" : Return Function() Conversions.ToBoolean(Plain(l())) AndAlso Conversions.ToBoolean(Plain(r()))
                    ' ParseBinary passes only operators with a precedence of 0 or more, so this
                    ' branch is reached only for "orelse".
                    Case Else : Return Function() Conversions.ToBoolean(Plain(l())) OrElse Conversions.ToBoolean(Plain(r()))
                End Select
            End Function

            ' - and + bind looser than ^ (-2^2 is -4) and tighter than the other operators
            Private Function ParseUnary() As Func(Of Object)
                ' Prefix signs recurse, so "--2" is 2, and the operand includes its ^ chain:
                ' "-2^2" is -(2^2) = -4.
                If IsSymbol("-") Then
                    m_index += 1
                    Dim operand As Func(Of Object) = ParseUnary()
                    Return Function() Operators.NegateObject(Plain(operand()))
                ElseIf IsSymbol("+") Then
                    m_index += 1
                    Dim operand As Func(Of Object) = ParseUnary()
                    Return Function() Operators.PlusObject(Plain(operand()))
                End If
                Dim left As Func(Of Object) = ParsePostfix()
                ' The loop groups ^ to the left: "2^3^2" is (2^3)^2 = 64, a Double.
                While IsSymbol("^")
                    m_index += 1
                    ' base keeps the previous left so the new closure does not call itself through
                    ' left.
                    Dim base As Func(Of Object) = left
                    Dim exponent As Func(Of Object) = ParseExponent()
                    left = Function() Operators.ExponentObject(Plain(base()), Plain(exponent()))
                End While
                Return left
            End Function

            ' the right side of ^ (2^-1 is allowed, 2^3^2 is (2^3)^2)
            Private Function ParseExponent() As Func(Of Object)
                ' After ^ only a minus sign is accepted as a prefix, so "2^-1" is 0.5 while "2^+1"
                ' is a syntax error; no ^ is consumed here, so chaining stays in ParseUnary.
                If IsSymbol("-") Then
                    m_index += 1
                    Dim operand As Func(Of Object) = ParseExponent()
                    Return Function() Operators.NegateObject(Plain(operand()))
                End If
                Return ParsePostfix()
            End Function

            Private Function ParsePostfix() As Func(Of Object)
                Dim left As Func(Of Object) = ParsePrimary()
                ' Member accesses and calls chain left to right after any operand, as in a.b(1).c
                ' or (x)(0).
                While IsSymbol(".") OrElse IsSymbol("(")
                    ' Holds this step's target so the closure built below refers to the previous
                    ' value rather than to the reassigned left.
                    Dim target As Func(Of Object) = left
                    If IsSymbol(".") Then
                        m_index += 1
                        If Current.Kind <> TokenKind.Name Then Fail()
                        Dim name As String = Current.Text
                        m_index += 1
                        ' Arguments belong to the member only when "(" comes straight after its
                        ' name.
                        Dim args As Func(Of Object()) = If(IsSymbol("("), ParseArguments(), Nothing)
                        left = Function() Member(target(), name, If(args Is Nothing, Nothing, args()))
                    Else
                        Dim args As Func(Of Object()) = ParseArguments()
                        ' A "(" directly after a value indexes it; a name's own first "(" is
                        ' consumed in ParsePrimary, so this handles a second one such as f(1)(2).
                        left = Function() NewLateBinding.LateIndexGet(Plain(target()), args(), Nothing)
                    End If
                End While
                Return left
            End Function

            Private Function ParseArguments() As Func(Of Object())
                Expect("(")
                Dim list As New List(Of Func(Of Object))
                ' "()" gives an empty argument list; each argument is a full expression, commas
                ' included only as separators.
                If Not IsSymbol(")") Then
                    list.Add(ParseBinary(0))
                    While IsSymbol(",")
                        m_index += 1
                        list.Add(ParseBinary(0))
                    End While
                End If
                Expect(")")
                ' Each evaluation builds a new array, evaluating the arguments left to right and
                ' unwrapping an IValue in each.
                Return Function() list.ConvertAll(Function(arg) Plain(arg())).ToArray()
            End Function

            Private Function ParsePrimary() As Func(Of Object)
                Dim t As Token = Current
                Select Case t.Kind
                    Case TokenKind.Number
                        m_index += 1
                        Dim number As Object
                        Dim whole As Long
                        ' NumberStyles.None accepts only digits: "42" gives an Integer and
                        ' "3000000000" a Long, while text with a dot or beyond the Long range is
                        ' read as a Double, so "1.5" gives 1.5.
                        If Long.TryParse(t.Text, NumberStyles.None, CultureInfo.InvariantCulture, whole) Then
                            number = If(whole <= Integer.MaxValue, CObj(CInt(whole)), CObj(whole))
                        Else
                            Dim d As Double
                            If Not Double.TryParse(t.Text, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, d) Then
                                ' Steps back so the error reports the number's own position, e.g.
                                ' for "1.2.3".
                                m_index -= 1
                                Fail()
                            End If
                            number = d
                        End If
                        ' The value is computed once while parsing and returned unchanged on every
                        ' call.
                        Return Function() number
                    Case TokenKind.Text
                        m_index += 1
                        Dim text As String = t.Text
                        Return Function() text
                    Case TokenKind.Name
                        m_index += 1
                        ' Word is Nothing for a bracketed name, so [True] matches no keyword and
                        ' is looked up as a name.
                        Select Case t.Word
                            Case "true" : Return Function() True
                            Case "false" : Return Function() False
                            Case "nothing" : Return Function() Nothing
                            ' An operator word where an operand belongs fails at that word; Not
                            ' only gets here after a unary sign or ^, as in "-Not x", because
                            ' ParseBinary handles it everywhere else.
                            Case "not", "and", "andalso", "or", "orelse", "xor", "mod"
                                m_index -= 1
                                Fail()
                        End Select
                        ' Copies into locals so the closures keep only what they need.
                        Dim owner As Evaluator = m_owner
                        Dim name As String = t.Text
                        If IsSymbol("(") Then
                            Dim args As Func(Of Object()) = ParseArguments()
                            ' The arguments are evaluated first, then Resolve chooses between a
                            ' function and an indexed variable.
                            Return Function() owner.Resolve(name, args())
                        End If
                        ' memberTarget is true only when "." follows the name, which makes Resolve
                        ' try an ExtraFunctions property first.
                        Dim memberTarget As Boolean = IsSymbol(".")
                        Return Function() owner.Resolve(name, Nothing, memberTarget)
                    Case Else
                        If IsSymbol("(") Then
                            m_index += 1
                            Dim inner As Func(Of Object) = ParseBinary(0)
                            Expect(")")
                            ' A parenthesized expression returns the inner function itself, with
                            ' no extra wrapper.
                            Return inner
                        End If
                        ' Any other symbol, or the end of the text, where an operand is expected
                        ' fails here.
                        Fail()
                        Return Nothing
                End Select
            End Function
        End Class
    End Class

End Namespace
