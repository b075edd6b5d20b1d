' Stand-in for mawk.exe, the MBCS adaptation of mawk 1.3.3, which no package registry serves.
' "mawk.exe -f - [files…]" reads an awk program on standard input and runs it over the files'
' lines. It knows only the parts of awk that remarks.exe uses, and of the fields only $0. All text
' is Shift_JIS; regular expressions match per character, substr, RSTART and RLENGTH count bytes.
Class Mawk
	Class Node
		Public K As String, S As String, A As Node()
		Sub New(ByVal k As String, ByVal s As String, ByVal ParamArray a As Node())
			Me.K = k : Me.S = s : Me.A = a
		End Sub
	End Class
	Class NextRecord
		Inherits Exception
	End Class
	Class Returned
		Inherits Exception
		Public V As Object
	End Class

	Shared SJ As Encoding = Encoding.GetEncoding("Shift_JIS")
	Shared Tokens As New List(Of String())
	Shared P As Integer
	Shared Globals As New Dictionary(Of String, Object), Locals As Dictionary(Of String, Object)
	Shared Funcs As New Dictionary(Of String, Node), Files As New Dictionary(Of String, StreamWriter)
	Shared Regexes As New Dictionary(Of String, Regex)
	Shared Rec As String = "", Out As StreamWriter
	Const NumPrefix As String = "^[ \t\n]*[-+]?([0-9]+\.?[0-9]*|\.[0-9]+)([eE][-+]?[0-9]+)?"

	Public Shared Sub Main(ByVal args() As String)
		Lex(New StreamReader(Console.OpenStandardInput(), SJ).ReadToEnd())
		Dim beginRules As New List(Of Node), mainRules As New List(Of Node), endRules As New List(Of Node)
		SkipTerm()
		While Kind() <> "eof"
			Select Case Kind()
				Case "BEGIN" : P += 1 : beginRules.Add(Stmt())
				Case "END" : P += 1 : endRules.Add(Stmt())
				Case "function"
					Dim name As String = Tokens(P + 1)(1), ps As New List(Of Node)
					P += 2 : Expect("(")
					While Kind() = "name"
						ps.Add(New Node("var", Tokens(P)(1))) : P += 1 : Accept(",") : SkipNl()
					End While
					Expect(")") : SkipNl()
					ps.Insert(0, Stmt())
					Funcs(name) = New Node("function", name, ps.ToArray())
				Case Else : mainRules.Add(Stmt())
			End Select
			SkipTerm()
		End While

		Out = New StreamWriter(Console.OpenStandardOutput(), SJ)
		For Each b As Node In beginRules : Exec(b) : Next
		' The first two arguments are skipped without being read, where mawk parses its command
		' line as options, so only the "-f -" form of the call works here.
		For Each f As String In args.Skip(2)
			Using r As New StreamReader(f, SJ)
				Rec = r.ReadLine()
				While Rec IsNot Nothing
					Try
						For Each m As Node In mainRules : Exec(m) : Next
					Catch ex As NextRecord
					End Try
					Rec = r.ReadLine()
				End While
			End Using
		Next
		For Each e As Node In endRules : Exec(e) : Next
		For Each w As StreamWriter In Files.Values : w.Close() : Next
		Out.Flush()
	End Sub

	' Tokens are {kind, text}; a keyword's kind is itself, a name directly before "(" is a call.
	Shared Sub Lex(ByVal src As String)
		Dim lexer As New Regex("\G(?:(?<sp>[ \t\r]+|#[^\n]*)|(?<nl>\n)|""(?<str>(?:\\.|[^""\\])*)""|/(?<re>(?:\\.|[^/\\\n])*)/|(?<num>[0-9]+(?:\.[0-9]*)?)|(?<name>[A-Za-z_][A-Za-z_0-9]*)|(?<op>==|!=|<=|>=|>>|\+\+|--|&&|[-+{}()\[\];,=<>~?:$]))")
		Dim i As Integer = 0
		While i < src.Length
			Dim m As Match = lexer.Match(src, i)
			If Not m.Success Then Throw New Exception("syntax error at: " & src.Substring(i, Math.Min(30, src.Length - i)))
			i += m.Length
			If m.Groups("nl").Success Then
				Tokens.Add({"nl", ""})
			ElseIf m.Groups("str").Success Then
				Tokens.Add({"str", Regex.Replace(m.Groups("str").Value, "\\(.)", Function(x) If(x.Groups(1).Value = "n", vbLf, If(x.Groups(1).Value = """" OrElse x.Groups(1).Value = "\", x.Groups(1).Value, x.Value)))})
			ElseIf m.Groups("re").Success Then
				Tokens.Add({"re", m.Groups("re").Value.Replace("\/", "/")})
			ElseIf m.Groups("num").Success Then
				Tokens.Add({"num", m.Value})
			ElseIf m.Groups("name").Success Then
				Dim k As String = "name"
				If Array.IndexOf({"BEGIN", "END", "function", "if", "else", "while", "for", "next", "return", "print"}, m.Value) >= 0 Then
					k = m.Value
				ElseIf Array.IndexOf({"gsub", "sub", "match", "substr", "split", "jlength"}, m.Value) >= 0 Then
					k = "builtin"
				ElseIf i < src.Length AndAlso src(i) = "("c Then
					k = "call"
				End If
				Tokens.Add({k, m.Value})
			ElseIf m.Groups("op").Success Then
				Tokens.Add({m.Value, m.Value})
			End If
		End While
		Tokens.Add({"eof", ""})
	End Sub

	Shared Function Kind() As String
		Return Tokens(P)(0)
	End Function
	Shared Function Accept(ByVal k As String) As Boolean
		If Kind() <> k Then Return False
		P += 1
		Return True
	End Function
	Shared Sub Expect(ByVal k As String)
		If Not Accept(k) Then Throw New Exception("syntax error: " & k & " expected, " & Tokens(P)(1) & " found")
	End Sub
	Shared Sub SkipNl()
		While Accept("nl") : End While
	End Sub
	Shared Sub SkipTerm()
		While Accept("nl") OrElse Accept(";") : End While
	End Sub

	Shared Function Stmt() As Node
		SkipTerm()
		Dim k As String = Kind()
		P += 1
		Select Case k
			Case "{"
				Dim body As New List(Of Node)
				SkipTerm()
				While Not Accept("}")
					body.Add(Stmt()) : SkipTerm()
				End While
				Return New Node("block", Nothing, body.ToArray())
			Case "if"
				Expect("(")
				Dim c As Node = Expr()
				Expect(")")
				Dim th As Node = Stmt(), back As Integer = P
				SkipTerm()
				If Accept("else") Then Return New Node("if", Nothing, c, th, Stmt())
				P = back
				Return New Node("if", Nothing, c, th, Nothing)
			Case "while"
				Expect("(")
				Dim c As Node = Expr()
				Expect(")")
				Return New Node("while", Nothing, c, Stmt())
			Case "for"
				Expect("(")
				Dim init As Node = If(Kind() = ";", Nothing, Expr())
				Expect(";") : SkipNl()
				Dim c As Node = If(Kind() = ";", Nothing, Expr())
				Expect(";") : SkipNl()
				Dim stp As Node = If(Kind() = ")", Nothing, Expr())
				Expect(")")
				Return New Node("for", Nothing, init, c, stp, Stmt())
			Case "next"
				Return New Node("next", Nothing)
			Case "return"
				Return New Node("return", Nothing, If(Ends(), Nothing, Expr()))
			Case "print"
				Dim items As New List(Of Node) From {Nothing}, redirect As String = Nothing
				InPrint = True
				If Not Ends() AndAlso Kind() <> ">" AndAlso Kind() <> ">>" Then
					Do
						items.Add(Expr())
					Loop While Accept(",")
				End If
				If Kind() = ">" OrElse Kind() = ">>" Then
					redirect = Kind() : P += 1 : items(0) = Binary(3)
				End If
				InPrint = False
				Return New Node("print", redirect, items.ToArray())
			Case Else
				P -= 1
				Return Expr()
		End Select
	End Function

	Shared Function Ends() As Boolean
		Return Kind() = ";" OrElse Kind() = "nl" OrElse Kind() = "}"
	End Function

	' Binary operators from the loosest, "concat" standing for concatenation. In print's list, ">"
	' is the redirection and not a comparison.
	Shared ReadOnly Levels As String()() = {({"&&"}), ({"~"}), ({"==", "!=", "<", "<=", ">", ">="}), ({"concat"}), ({"+", "-"})}
	Shared InPrint As Boolean

	Shared Function Expr() As Node
		Dim c As Node = Binary(0)
		If Kind() = "=" AndAlso IsLvalue(c) Then
			P += 1
			Return New Node("=", Nothing, c, Expr())
		End If
		If Not Accept("?") Then Return c
		SkipNl()
		Dim a As Node = Expr()
		SkipNl() : Expect(":") : SkipNl()
		Return New Node("?:", Nothing, c, a, Expr())
	End Function
	Shared Function Binary(ByVal level As Integer) As Node
		If level = Levels.Length Then Return Incr()
		Dim l As Node = Binary(level + 1)
		Do
			Dim k As String = Kind()
			If level = 3 Then k = If(Array.IndexOf({"str", "num", "name", "call", "builtin", "$", "(", "++", "--"}, k) >= 0, "concat", "")
			If Array.IndexOf(Levels(level), k) < 0 OrElse (k = ">" AndAlso InPrint) Then Return l
			If k <> "concat" Then P += 1 : SkipNl()
			l = New Node(k, Nothing, l, Binary(level + 1))
		Loop
	End Function
	Shared Function Incr() As Node
		If Accept("++") Then Return New Node("pre", "1", Incr())
		If Accept("--") Then Return New Node("pre", "-1", Incr())
		Dim n As Node = Primary()
		If IsLvalue(n) AndAlso Accept("++") Then Return New Node("post", "1", n)
		If IsLvalue(n) AndAlso Accept("--") Then Return New Node("post", "-1", n)
		Return n
	End Function
	Shared Function Primary() As Node
		Dim t As String() = Tokens(P)
		P += 1
		Select Case t(0)
			Case "str", "num", "re" : Return New Node(t(0), t(1))
			Case "$" : Return New Node("$", Nothing, Primary())
			Case "("
				Dim saved As Boolean = InPrint
				InPrint = False
				Dim e As Node = Expr()
				InPrint = saved
				Expect(")")
				Return e
			Case "name"
				If Not Accept("[") Then Return New Node("var", t(1))
				Dim e As Node = Expr()
				Expect("]")
				Return New Node("index", t(1), e)
			Case "call", "builtin"
				Dim args As New List(Of Node)
				Expect("(")
				If Not Accept(")") Then
					Do
						SkipNl() : args.Add(Expr())
					Loop While Accept(",")
					Expect(")")
				End If
				Return New Node(t(0), t(1), args.ToArray())
		End Select
		Throw New Exception("syntax error at " & t(1))
	End Function
	Shared Function IsLvalue(ByVal n As Node) As Boolean
		Return n.K = "var" OrElse n.K = "index" OrElse n.K = "$"
	End Function

	Shared Sub Exec(ByVal n As Node)
		Dim a As Node() = n.A
		Select Case n.K
			Case "block"
				For Each s As Node In a : Exec(s) : Next
			Case "if"
				If Truth(Eval(a(0))) Then
					Exec(a(1))
				ElseIf a(2) IsNot Nothing Then
					Exec(a(2))
				End If
			Case "while"
				While Truth(Eval(a(0)))
					Exec(a(1))
				End While
			Case "for"
				If a(0) IsNot Nothing Then Eval(a(0))
				While a(1) Is Nothing OrElse Truth(Eval(a(1)))
					Exec(a(3))
					If a(2) IsNot Nothing Then Eval(a(2))
				End While
			Case "next"
				Throw New NextRecord()
			Case "return"
				Throw New Returned With {.V = If(a(0) Is Nothing, Nothing, Eval(a(0)))}
			Case "print"
				Dim text As String = If(a.Length = 1, Rec, String.Join(" ", a.Skip(1).Select(Function(x) Str(Eval(x)))))
				Dim w As StreamWriter = Out
				If n.S IsNot Nothing Then
					Dim name As String = Str(Eval(a(0)))
					If Not Files.TryGetValue(name, w) Then
						w = New StreamWriter(name, n.S = ">>", SJ)
						Files(name) = w
					End If
				End If
				w.Write(text & vbLf)
			Case Else
				Eval(n)
		End Select
	End Sub

	Shared Function Eval(ByVal n As Node) As Object
		Dim a As Node() = n.A
		Select Case n.K
			Case "str" : Return n.S
			Case "num" : Return Double.Parse(n.S, CultureInfo.InvariantCulture)
			Case "re" : Return Bool(Rx(n.S).IsMatch(Rec))
			Case "var", "index", "$" : Return GetV(n)
			Case "=" : Dim v As Object = Eval(a(1)) : SetV(a(0), v) : Return v
			Case "pre", "post"
				Dim old As Double = Num(GetV(a(0))), nv As Double = old + CDbl(n.S)
				SetV(a(0), nv)
				Return If(n.K = "pre", nv, old)
			Case "+" : Return Num(Eval(a(0))) + Num(Eval(a(1)))
			Case "-" : Return Num(Eval(a(0))) - Num(Eval(a(1)))
			Case "concat" : Return Str(Eval(a(0))) & Str(Eval(a(1)))
			Case "&&" : Return Bool(Truth(Eval(a(0))) AndAlso Truth(Eval(a(1))))
			Case "?:" : Return Eval(If(Truth(Eval(a(0))), a(1), a(2)))
			Case "~" : Return Bool(Rx(Pattern(a(1))).IsMatch(Str(Eval(a(0)))))
			Case "call" : Return CallFunction(n)
			Case "builtin" : Return Builtin(n)
		End Select
		Dim x As Object = Eval(a(0)), y As Object = Eval(a(1)), c As Integer
		' Any string that looks like a number compares numerically here, string constants
		' included, so "10" < "9" is false; in awk two string constants compare as strings and
		' "10" < "9" is true.
		If IsNum(x) AndAlso IsNum(y) Then c = Num(x).CompareTo(Num(y)) Else c = String.CompareOrdinal(Str(x), Str(y))
		Select Case n.K
			Case "==" : Return Bool(c = 0)
			Case "!=" : Return Bool(c <> 0)
			Case "<" : Return Bool(c < 0)
			Case "<=" : Return Bool(c <= 0)
			Case ">" : Return Bool(c > 0)
		End Select
		Return Bool(c >= 0)
	End Function

	Shared Function CallFunction(ByVal n As Node) As Object
		Dim f As Node = Funcs(n.S), frame As New Dictionary(Of String, Object)
		For i As Integer = 1 To f.A.Length - 1
			frame(f.A(i).S) = If(i <= n.A.Length, Eval(n.A(i - 1)), Nothing)
		Next
		Dim saved As Dictionary(Of String, Object) = Locals
		Locals = frame
		Try
			Exec(f.A(0))
		Catch r As Returned
			Return r.V
		Finally
			Locals = saved
		End Try
		Return Nothing
	End Function

	Shared Function Builtin(ByVal n As Node) As Object
		Dim a As Node() = n.A
		Select Case n.S
			Case "jlength" : Return CDbl(Str(Eval(a(0))).Length)
			Case "substr"
				Dim b As Byte() = SJ.GetBytes(Str(Eval(a(0))))
				Dim first As Integer = CInt(Num(Eval(a(1))))
				Dim last As Integer = If(a.Length > 2, first + CInt(Num(Eval(a(2)))), b.Length + 1)
				first = Math.Max(first, 1) : last = Math.Min(last, b.Length + 1)
				Return If(last > first, SJ.GetString(b, first - 1, last - first), "")
			Case "match"
				Dim s As String = Str(Eval(a(0))), m As Match = Rx(Pattern(a(1))).Match(s)
				Globals("RSTART") = If(m.Success, CDbl(SJ.GetByteCount(s.Substring(0, m.Index)) + 1), 0.0)
				Globals("RLENGTH") = If(m.Success, CDbl(SJ.GetByteCount(m.Value)), -1.0)
				Return Globals("RSTART")
			Case "split"
				Dim s As String = Str(Eval(a(0))), elements As Dictionary(Of String, Object) = Arr(a(1).S), sep As String = Str(Eval(a(2)))
				' A one-character separator splits literally, so " " gives an empty element for
				' each extra blank, where awk splits on runs of blanks and drops leading and
				' trailing ones; the third argument is also required here, while awk falls back to
				' FS when it is left out.
				Dim parts As String() = If(s = "", New String() {}, If(sep.Length = 1, s.Split(sep(0)), Rx(sep).Split(s)))
				elements.Clear()
				For i As Integer = 0 To parts.Length - 1 : elements(CStr(i + 1)) = parts(i) : Next
				Return CDbl(parts.Length)
			Case Else ' sub, gsub: & in the replacement is the match, \& a plain &
				Dim target As Node = If(a.Length > 2, a(2), New Node("$", Nothing)), repl As String = Str(Eval(a(1))), count As Integer = 0
				Dim result As String = Rx(Pattern(a(0))).Replace(Str(GetV(target)), Function(m As Match)
					count += 1
					Return Regex.Replace(repl, "\\&|&", Function(x) If(x.Value = "&", m.Value, "&"))
				End Function, If(n.S = "sub", 1, -1))
				If count > 0 Then SetV(target, result)
				Return CDbl(count)
		End Select
	End Function

	Shared Function Pattern(ByVal n As Node) As String
		Return If(n.K = "re", n.S, Str(Eval(n)))
	End Function
	Shared Function Rx(ByVal text As String) As Regex
		Dim r As Regex = Nothing
		If Not Regexes.TryGetValue(text, r) Then
			' Patterns are compiled as .NET expressions, which take the first alternative that
			' matches rather than awk's leftmost-longest match: /a|ab/ on "ab" matches "a" here
			' and "ab" in awk.
			r = New Regex(text, RegexOptions.Singleline)
			Regexes(text) = r
		End If
		Return r
	End Function

	Shared Function Scope(ByVal name As String) As Dictionary(Of String, Object)
		Return If(Locals IsNot Nothing AndAlso Locals.ContainsKey(name), Locals, Globals)
	End Function
	Shared Function Arr(ByVal name As String) As Dictionary(Of String, Object)
		Dim v As Object = Nothing
		If Not Scope(name).TryGetValue(name, v) OrElse v Is Nothing Then
			v = New Dictionary(Of String, Object)
			Scope(name)(name) = v
		End If
		Return v
	End Function
	Shared Function GetV(ByVal n As Node) As Object
		Dim v As Object = Nothing
		If n.K = "$" Then Return Rec
		' Reading a missing array element leaves the array unchanged here, whereas awk creates the
		' element when it is referenced.
		If n.K = "var" Then Scope(n.S).TryGetValue(n.S, v) Else Arr(n.S).TryGetValue(Str(Eval(n.A(0))), v)
		Return v
	End Function
	Shared Sub SetV(ByVal n As Node, ByVal v As Object)
		If n.K = "$" Then
			Rec = Str(v)
		ElseIf n.K = "var" Then
			Scope(n.S)(n.S) = v
		Else
			Arr(n.S)(Str(Eval(n.A(0)))) = v
		End If
	End Sub

	' Uninitialised values are "" and 0; strings that look like numbers compare as numbers.
	Shared Function Str(ByVal v As Object) As String
		If TypeOf v Is Double Then
			Dim d As Double = v
			Return If(d = Math.Floor(d) AndAlso Math.Abs(d) < 1.0E+16, d.ToString("0", CultureInfo.InvariantCulture), d.ToString("G6", CultureInfo.InvariantCulture))
		End If
		Return If(v, "")
	End Function
	Shared Function Num(ByVal v As Object) As Double
		If TypeOf v Is Double Then Return v
		Dim m As Match = Regex.Match(Str(v), NumPrefix)
		Return If(m.Success, Double.Parse(m.Value, NumberStyles.Float, CultureInfo.InvariantCulture), 0.0)
	End Function
	Shared Function IsNum(ByVal v As Object) As Boolean
		Return Not TypeOf v Is String OrElse Regex.IsMatch(CStr(v), NumPrefix & "[ \t\n]*$")
	End Function
	Shared Function Truth(ByVal v As Object) As Boolean
		Return If(TypeOf v Is Double, CDbl(v) <> 0, Str(v) <> "")
	End Function
	Shared Function Bool(ByVal b As Boolean) As Object
		Return If(b, 1.0, 0.0)
	End Function
End Class
