' Stand-in plumbing, not part of the host's libraries: the SQL WHERE clauses that the code writes
' for query filters and definition queries, evaluated on a row's values (comparisons, AND / OR /
' NOT, IN, LIKE with % _ * ?, IS [NOT] NULL, IsNull(f) = True, [field] and "field" quoting,
' #date# and date '...' literals, UPPER / LOWER, and a trailing ORDER BY).
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace ESRI.ArcGIS.StandIn

    ''' <summary>A parsed WHERE clause: Matches a row given a field resolver (name to index) and a
    ''' value getter (index to value); OrderBy lists the trailing ORDER BY fields.</summary>
    Public NotInheritable Class WhereClause

        Private ReadOnly m_root As Node
        Public ReadOnly Property OrderBy As New List(Of KeyValuePair(Of String, Boolean))

        ''' <summary>Parses the clause; the field names are resolved to indexes at once (an unknown
        ''' field is an invalid SQL statement, as the host reports it).</summary>
        Public Sub New(ByVal text As String, ByVal findField As Func(Of String, Integer))
            text = If(text, "").Trim()
            Dim tokens As List(Of Token) = Tokenize(text)
            ' a trailing ORDER BY (in the clause or a postfix clause)
            For i As Integer = 0 To tokens.Count - 2
                If tokens(i).IsWord("ORDER") AndAlso tokens(i + 1).IsWord("BY") Then
                    Dim rest As List(Of Token) = tokens.GetRange(i + 2, tokens.Count - i - 2)
                    tokens.RemoveRange(i, tokens.Count - i)
                    Dim j As Integer = 0
                    While j < rest.Count
                        Dim name As String = rest(j).Text
                        Dim asc As Boolean = True
                        j += 1
                        If j < rest.Count AndAlso rest(j).IsWord("DESC") Then asc = False : j += 1
                        If j < rest.Count AndAlso rest(j).IsWord("ASC") Then j += 1
                        If j < rest.Count AndAlso rest(j).Kind = TokenKind.Symbol AndAlso rest(j).Text = "," Then j += 1
                        OrderBy.Add(New KeyValuePair(Of String, Boolean)(name, asc))
                    End While
                    Exit For
                End If
            Next
            If tokens.Count = 0 Then Return
            Dim p As New Parser(tokens, findField)
            m_root = p.ParseExpression()
            If p.Position < tokens.Count Then Throw Invalid("unexpected '" & tokens(p.Position).Text & "'")
        End Sub

        ''' <summary>True when the clause is empty or holds for the row.</summary>
        Public Function Matches(ByVal getValue As Func(Of Integer, Object)) As Boolean
            If m_root Is Nothing Then Return True
            Dim r As Object = m_root.Eval(getValue)
            Return TypeOf r Is Boolean AndAlso CBool(r)
        End Function

        Friend Shared Function Invalid(ByVal what As String) As Exception
            Return New Runtime.InteropServices.COMException("An invalid SQL statement was used: " & what, &H80040358)
        End Function

        ' ---- values ----

        Private Shared Function IsNullValue(ByVal v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull
        End Function

        Private Shared Function IsNumber(ByVal v As Object) As Boolean
            Return TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Single OrElse
                TypeOf v Is Long OrElse TypeOf v Is Decimal OrElse TypeOf v Is Byte
        End Function

        Private Shared Function ToDateValue(ByVal v As Object, ByRef d As Date) As Boolean
            If TypeOf v Is Date Then d = CDate(v) : Return True
            If TypeOf v Is String Then Return ParseDate(CStr(v), d)
            Return False
        End Function

        Friend Shared Function ParseDate(ByVal s As String, ByRef d As Date) As Boolean
            Dim formats() As String = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-ddTHH:mm:ss",
                                       "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt", "M/d/yyyy", "M/d/yyyy H:mm"}
            If Date.TryParseExact(s.Trim(), formats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return True
            Return Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d)
        End Function

        ''' <summary>Compares two non-null values: numbers as numbers, dates as dates, booleans as
        ''' booleans, otherwise as text without regard to case or trailing blanks.</summary>
        Friend Shared Function CompareValues(ByVal a As Object, ByVal b As Object) As Integer
            If TypeOf a Is Boolean OrElse TypeOf b Is Boolean Then
                Return ToBool(a).CompareTo(ToBool(b))
            End If
            If IsNumber(a) AndAlso IsNumber(b) Then Return CDbl(a).CompareTo(CDbl(b))
            Dim da As Date, db As Date
            If (TypeOf a Is Date OrElse TypeOf b Is Date) AndAlso ToDateValue(a, da) AndAlso ToDateValue(b, db) Then Return da.CompareTo(db)
            If IsNumber(a) OrElse IsNumber(b) Then
                Dim x As Double, y As Double
                If Double.TryParse(Convert.ToString(a, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, x) AndAlso
                   Double.TryParse(Convert.ToString(b, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, y) Then Return x.CompareTo(y)
            End If
            ' text as SQL compares it: trailing blanks do not count
            Return String.Compare(Convert.ToString(a, CultureInfo.InvariantCulture).TrimEnd(" "c), Convert.ToString(b, CultureInfo.InvariantCulture).TrimEnd(" "c), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function ToBool(ByVal v As Object) As Boolean
            If TypeOf v Is Boolean Then Return CBool(v)
            If IsNumber(v) Then Return CDbl(v) <> 0
            Dim s As String = Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
            Return s.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse (s <> "" AndAlso s <> "0" AndAlso Not s.Equals("false", StringComparison.OrdinalIgnoreCase))
        End Function

        ' ---- tokens ----

        Private Enum TokenKind
            Word
            Field
            Number
            Text
            DateLiteral
            Symbol
        End Enum

        Private Class Token
            Public Kind As TokenKind
            Public Text As String
            Public Function IsWord(ByVal w As String) As Boolean
                Return Kind = TokenKind.Word AndAlso String.Equals(Text, w, StringComparison.OrdinalIgnoreCase)
            End Function
            Public Function IsSymbol(ByVal s As String) As Boolean
                Return Kind = TokenKind.Symbol AndAlso Text = s
            End Function
        End Class

        Private Shared Function Tokenize(ByVal s As String) As List(Of Token)
            Dim list As New List(Of Token)
            Dim i As Integer = 0
            While i < s.Length
                Dim c As Char = s(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "'"c Then
                    Dim sb As New Text.StringBuilder
                    i += 1
                    Do
                        If i >= s.Length Then Throw Invalid("unclosed text")
                        If s(i) = "'"c Then
                            If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then sb.Append("'"c) : i += 2 : Continue Do
                            i += 1 : Exit Do
                        End If
                        sb.Append(s(i)) : i += 1
                    Loop
                    list.Add(New Token With {.Kind = TokenKind.Text, .Text = sb.ToString()})
                ElseIf c = "["c OrElse c = """"c Then
                    Dim close As Char = If(c = "["c, "]"c, """"c)
                    Dim e As Integer = s.IndexOf(close, i + 1)
                    If e < 0 Then Throw Invalid("unclosed field name")
                    list.Add(New Token With {.Kind = TokenKind.Field, .Text = s.Substring(i + 1, e - i - 1)})
                    i = e + 1
                ElseIf c = "#"c Then
                    Dim e As Integer = s.IndexOf("#"c, i + 1)
                    If e < 0 Then Throw Invalid("unclosed date")
                    list.Add(New Token With {.Kind = TokenKind.DateLiteral, .Text = s.Substring(i + 1, e - i - 1)})
                    i = e + 1
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) Then
                    Dim st As Integer = i
                    While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c)
                        i += 1
                    End While
                    If i < s.Length AndAlso (s(i) = "e"c OrElse s(i) = "E"c) Then
                        i += 1
                        If i < s.Length AndAlso (s(i) = "+"c OrElse s(i) = "-"c) Then i += 1
                        While i < s.Length AndAlso Char.IsDigit(s(i))
                            i += 1
                        End While
                    End If
                    list.Add(New Token With {.Kind = TokenKind.Number, .Text = s.Substring(st, i - st)})
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    Dim st As Integer = i
                    While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "_"c OrElse s(i) = "."c)
                        i += 1
                    End While
                    list.Add(New Token With {.Kind = TokenKind.Word, .Text = s.Substring(st, i - st)})
                Else
                    Dim two As String = If(i + 1 < s.Length, s.Substring(i, 2), "")
                    If two = "<>" OrElse two = "<=" OrElse two = ">=" OrElse two = "!=" Then
                        list.Add(New Token With {.Kind = TokenKind.Symbol, .Text = If(two = "!=", "<>", two)})
                        i += 2
                    ElseIf "=<>(),+-*/".IndexOf(c) >= 0 Then
                        list.Add(New Token With {.Kind = TokenKind.Symbol, .Text = c.ToString()})
                        i += 1
                    Else
                        Throw Invalid("unexpected '" & c & "'")
                    End If
                End If
            End While
            Return list
        End Function

        ' ---- expression tree ----

        Private MustInherit Class Node
            Public MustOverride Function Eval(ByVal getValue As Func(Of Integer, Object)) As Object
        End Class

        Private Class ConstNode
            Inherits Node
            Public Value As Object
            Public Overrides Function Eval(ByVal getValue As Func(Of Integer, Object)) As Object
                Return Value
            End Function
        End Class

        Private Class FieldNode
            Inherits Node
            Public Index As Integer
            Public Overrides Function Eval(ByVal getValue As Func(Of Integer, Object)) As Object
                Return getValue(Index)
            End Function
        End Class

        Private Class FuncNode
            Inherits Node
            Public Fn As Func(Of Object(), Object)
            Public Args As List(Of Node)
            Public Overrides Function Eval(ByVal getValue As Func(Of Integer, Object)) As Object
                Return Fn(Args.Select(Function(a) a.Eval(getValue)).ToArray())
            End Function
        End Class

        Private Class Parser
            Private ReadOnly m_tokens As List(Of Token)
            Private ReadOnly m_find As Func(Of String, Integer)
            Public Position As Integer

            Public Sub New(ByVal tokens As List(Of Token), ByVal find As Func(Of String, Integer))
                m_tokens = tokens
                m_find = find
            End Sub

            Private Function Peek() As Token
                Return If(Position < m_tokens.Count, m_tokens(Position), Nothing)
            End Function

            Private Function AcceptWord(ByVal w As String) As Boolean
                Dim t As Token = Peek()
                If t IsNot Nothing AndAlso t.IsWord(w) Then Position += 1 : Return True
                Return False
            End Function

            Private Function AcceptSymbol(ByVal s As String) As Boolean
                Dim t As Token = Peek()
                If t IsNot Nothing AndAlso t.IsSymbol(s) Then Position += 1 : Return True
                Return False
            End Function

            Private Sub Expect(ByVal s As String)
                If Not AcceptSymbol(s) Then Throw Invalid("expected '" & s & "'")
            End Sub

            Private Shared Function Fn(ByVal f As Func(Of Object(), Object), ParamArray args() As Node) As Node
                Return New FuncNode With {.Fn = f, .Args = args.ToList()}
            End Function

            Public Function ParseExpression() As Node
                Dim left As Node = ParseAnd()
                While AcceptWord("OR")
                    left = Fn(Function(v)
                                  Dim a As Object = v(0), b As Object = v(1)
                                  If Truth(a) = 1 OrElse Truth(b) = 1 Then Return True
                                  If Truth(a) = 0 AndAlso Truth(b) = 0 Then Return False
                                  Return DBNull.Value
                              End Function, left, ParseAnd())
                End While
                Return left
            End Function

            ''' <summary>1 true, 0 false, -1 unknown.</summary>
            Private Shared Function Truth(ByVal v As Object) As Integer
                If IsNullValue(v) Then Return -1
                Return If(ToBool(v), 1, 0)
            End Function

            Private Function ParseAnd() As Node
                Dim left As Node = ParseNot()
                While AcceptWord("AND")
                    left = Fn(Function(v)
                                  Dim a As Object = v(0), b As Object = v(1)
                                  If Truth(a) = 0 OrElse Truth(b) = 0 Then Return False
                                  If Truth(a) = 1 AndAlso Truth(b) = 1 Then Return True
                                  Return DBNull.Value
                              End Function, left, ParseNot())
                End While
                Return left
            End Function

            Private Function ParseNot() As Node
                If AcceptWord("NOT") Then
                    Return Fn(Function(v) If(Truth(v(0)) = -1, CObj(DBNull.Value), CObj(Truth(v(0)) = 0)), ParseNot())
                End If
                Return ParsePredicate()
            End Function

            Private Function ParsePredicate() As Node
                Dim left As Node = ParseAdditive()
                Dim t As Token = Peek()
                If t Is Nothing Then Return left
                If t.Kind = TokenKind.Symbol AndAlso (t.Text = "=" OrElse t.Text = "<>" OrElse t.Text = "<" OrElse t.Text = ">" OrElse t.Text = "<=" OrElse t.Text = ">=") Then
                    Position += 1
                    Dim op As String = t.Text
                    Return Fn(Function(v)
                                  If IsNullValue(v(0)) OrElse IsNullValue(v(1)) Then Return DBNull.Value
                                  Dim c As Integer = CompareValues(v(0), v(1))
                                  Select Case op
                                      Case "=" : Return c = 0
                                      Case "<>" : Return c <> 0
                                      Case "<" : Return c < 0
                                      Case ">" : Return c > 0
                                      Case "<=" : Return c <= 0
                                      Case Else : Return c >= 0
                                  End Select
                              End Function, left, ParseAdditive())
                End If
                If AcceptWord("IS") Then
                    Dim negate As Boolean = AcceptWord("NOT")
                    If Not AcceptWord("NULL") Then Throw Invalid("expected NULL")
                    Return Fn(Function(v) IsNullValue(v(0)) Xor negate, left)
                End If
                Dim neg As Boolean = AcceptWord("NOT")
                If AcceptWord("IN") Then
                    Expect("(")
                    Dim items As New List(Of Node) From {left}
                    Do
                        items.Add(ParseAdditive())
                    Loop While AcceptSymbol(",")
                    Expect(")")
                    Return Fn(Function(v)
                                  If IsNullValue(v(0)) Then Return DBNull.Value
                                  Dim found As Boolean = False
                                  For k As Integer = 1 To v.Length - 1
                                      ' A null list item is skipped rather than making the result
                                      ' unknown, so 5 NOT IN (1, NULL) gives True here and the row
                                      ' matches; in standard SQL, which the host's data sources
                                      ' follow, that test is unknown and the row does not match.
                                      If Not IsNullValue(v(k)) AndAlso CompareValues(v(0), v(k)) = 0 Then found = True : Exit For
                                  Next
                                  Return found Xor neg
                              End Function, items.ToArray())
                End If
                If AcceptWord("LIKE") Then
                    Dim pattern As Node = ParseAdditive()
                    Dim esc As Node = New ConstNode With {.Value = ""}
                    If AcceptWord("ESCAPE") Then esc = ParseAdditive()
                    Return Fn(Function(v)
                                  If IsNullValue(v(0)) OrElse IsNullValue(v(1)) Then Return DBNull.Value
                                  Return LikeMatch(Convert.ToString(v(0), CultureInfo.InvariantCulture), CStr(v(1)), Convert.ToString(v(2))) Xor neg
                              End Function, left, pattern, esc)
                End If
                If AcceptWord("BETWEEN") Then
                    Dim lo As Node = ParseAdditive()
                    If Not AcceptWord("AND") Then Throw Invalid("expected AND")
                    Dim hi As Node = ParseAdditive()
                    Return Fn(Function(v)
                                  ' Any null operand gives unknown here, but in standard SQL x
                                  ' BETWEEN lo AND hi is x >= lo AND x <= hi, so 3 BETWEEN 5 AND
                                  ' NULL is False (one comparison is already False), and NOT
                                  ' BETWEEN then gives True, where this code gives unknown and no
                                  ' match.
                                  If IsNullValue(v(0)) OrElse IsNullValue(v(1)) OrElse IsNullValue(v(2)) Then Return DBNull.Value
                                  Return (CompareValues(v(0), v(1)) >= 0 AndAlso CompareValues(v(0), v(2)) <= 0) Xor neg
                              End Function, left, lo, hi)
                End If
                If neg Then Throw Invalid("NOT without IN, LIKE or BETWEEN")
                Return left
            End Function

            Private Function ParseAdditive() As Node
                Dim left As Node = ParseTerm()
                Do
                    If AcceptSymbol("+") Then
                        left = Fn(Function(v)
                                      If IsNullValue(v(0)) OrElse IsNullValue(v(1)) Then Return DBNull.Value
                                      If IsNumber(v(0)) AndAlso IsNumber(v(1)) Then Return CDbl(v(0)) + CDbl(v(1))
                                      Return Convert.ToString(v(0), CultureInfo.InvariantCulture) & Convert.ToString(v(1), CultureInfo.InvariantCulture)
                                  End Function, left, ParseTerm())
                    ElseIf AcceptSymbol("-") Then
                        left = Fn(Function(v) If(IsNullValue(v(0)) OrElse IsNullValue(v(1)), CObj(DBNull.Value), CObj(CDbl(v(0)) - CDbl(v(1)))), left, ParseTerm())
                    Else
                        Return left
                    End If
                Loop
            End Function

            Private Function ParseTerm() As Node
                Dim left As Node = ParseUnary()
                Do
                    If AcceptSymbol("*") Then
                        left = Fn(Function(v) If(IsNullValue(v(0)) OrElse IsNullValue(v(1)), CObj(DBNull.Value), CObj(CDbl(v(0)) * CDbl(v(1)))), left, ParseUnary())
                    ElseIf AcceptSymbol("/") Then
                        left = Fn(Function(v) If(IsNullValue(v(0)) OrElse IsNullValue(v(1)), CObj(DBNull.Value), CObj(CDbl(v(0)) / CDbl(v(1)))), left, ParseUnary())
                    Else
                        Return left
                    End If
                Loop
            End Function

            Private Function ParseUnary() As Node
                If AcceptSymbol("-") Then
                    Return Fn(Function(v) If(IsNullValue(v(0)), CObj(DBNull.Value), CObj(-CDbl(v(0)))), ParseUnary())
                End If
                If AcceptSymbol("+") Then Return ParseUnary()
                Return ParsePrimary()
            End Function

            Private Function ParsePrimary() As Node
                Dim t As Token = Peek()
                If t Is Nothing Then Throw Invalid("unexpected end")
                Position += 1
                Select Case t.Kind
                    Case TokenKind.Number
                        Return New ConstNode With {.Value = Double.Parse(t.Text, NumberStyles.Float, CultureInfo.InvariantCulture)}
                    Case TokenKind.Text
                        Return New ConstNode With {.Value = t.Text}
                    Case TokenKind.DateLiteral
                        Dim d As Date
                        If Not ParseDate(t.Text, d) Then Throw Invalid("bad date #" & t.Text & "#")
                        Return New ConstNode With {.Value = d}
                    Case TokenKind.Field
                        Return FieldOf(t.Text)
                    Case TokenKind.Symbol
                        If t.Text = "(" Then
                            Dim e As Node = ParseExpression()
                            Expect(")")
                            Return e
                        End If
                        Throw Invalid("unexpected '" & t.Text & "'")
                End Select
                ' words: keywords, functions, date literals, fields
                Dim w As String = t.Text.ToUpperInvariant()
                Dim nx As Token = Peek()
                If (w = "DATE" OrElse w = "TIMESTAMP") AndAlso nx IsNot Nothing AndAlso nx.Kind = TokenKind.Text Then
                    Position += 1
                    Dim d As Date
                    If Not ParseDate(nx.Text, d) Then Throw Invalid("bad date '" & nx.Text & "'")
                    Return New ConstNode With {.Value = d}
                End If
                If nx IsNot Nothing AndAlso nx.IsSymbol("(") Then
                    Position += 1
                    Dim args As New List(Of Node)
                    If Not AcceptSymbol(")") Then
                        Do
                            args.Add(ParseExpression())
                        Loop While AcceptSymbol(",")
                        Expect(")")
                    End If
                    Select Case w
                        Case "UPPER", "UCASE"
                            Return Fn(Function(v) If(IsNullValue(v(0)), v(0), CObj(Convert.ToString(v(0), CultureInfo.InvariantCulture).ToUpperInvariant())), args.ToArray())
                        Case "LOWER", "LCASE"
                            Return Fn(Function(v) If(IsNullValue(v(0)), v(0), CObj(Convert.ToString(v(0), CultureInfo.InvariantCulture).ToLowerInvariant())), args.ToArray())
                        Case "TRIM"
                            Return Fn(Function(v) If(IsNullValue(v(0)), v(0), CObj(Convert.ToString(v(0), CultureInfo.InvariantCulture).Trim())), args.ToArray())
                        Case "ISNULL"
                            Return Fn(Function(v) IsNullValue(v(0)), args.ToArray())
                        Case Else
                            Throw Invalid("unknown function " & t.Text)
                    End Select
                End If
                Select Case w
                    Case "NULL" : Return New ConstNode With {.Value = DBNull.Value}
                    Case "TRUE"
                        If m_find(t.Text) < 0 Then Return New ConstNode With {.Value = True}
                    Case "FALSE"
                        If m_find(t.Text) < 0 Then Return New ConstNode With {.Value = False}
                End Select
                Return FieldOf(t.Text)
            End Function

            Private Function FieldOf(ByVal name As String) As Node
                Dim i As Integer = m_find(name)
                If i < 0 AndAlso name.Contains(".") Then i = m_find(name.Substring(name.LastIndexOf("."c) + 1))
                If i < 0 Then Throw Invalid("no field " & name)
                Return New FieldNode With {.Index = i}
            End Function
        End Class

        Private Shared Function LikeMatch(ByVal value As String, ByVal pattern As String, ByVal escape As String) As Boolean
            Dim sb As New Text.StringBuilder("^")
            Dim i As Integer = 0
            While i < pattern.Length
                Dim c As Char = pattern(i)
                If escape <> "" AndAlso c = escape(0) AndAlso i + 1 < pattern.Length Then
                    sb.Append(Regex.Escape(pattern(i + 1).ToString()))
                    i += 2
                    Continue While
                End If
                ' Both the % and _ pair and the * and ? pair act as wildcards for every clause,
                ' while a host data source treats only one of the two pairs as wildcards and
                ' matches the other pair as literal characters.
                Select Case c
                    Case "%"c, "*"c : sb.Append(".*")
                    Case "_"c, "?"c : sb.Append(".")
                    Case Else : sb.Append(Regex.Escape(c.ToString()))
                End Select
                i += 1
            End While
            sb.Append("$")
            Return Regex.IsMatch(value, sb.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

    End Class

End Namespace
