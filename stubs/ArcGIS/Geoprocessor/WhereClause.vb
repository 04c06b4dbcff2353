' Stand-in plumbing, not part of the host's libraries: the where clauses the system tools take
' (comparisons of fields, numbers, 'text' and #dates# / date 'dates', IS [NOT] NULL, [NOT] IN,
' [NOT] LIKE, joined by AND / OR / NOT and parentheses), evaluated on rows of joined tables.
Imports System.Globalization

Namespace ESRI.ArcGIS.Geoprocessor

    Friend MustInherit Class WhereNode
        ''' <summary>The field names the node reads.</summary>
        Public MustOverride Sub CollectFields(ByVal into As List(Of String))
        Public MustOverride Function Evaluate(ByVal field As Func(Of String, Object)) As Object
    End Class

    Friend Class WhereField
        Inherits WhereNode
        Public Name As String
        Public Overrides Sub CollectFields(ByVal into As List(Of String))
            into.Add(Name)
        End Sub
        Public Overrides Function Evaluate(ByVal field As Func(Of String, Object)) As Object
            Return field(Name)
        End Function
    End Class

    Friend Class WhereConstant
        Inherits WhereNode
        Public Value As Object
        Public Overrides Sub CollectFields(ByVal into As List(Of String))
        End Sub
        Public Overrides Function Evaluate(ByVal field As Func(Of String, Object)) As Object
            Return Value
        End Function
    End Class

    Friend Class WhereOp
        Inherits WhereNode
        Public Op As String
        Public Args As New List(Of WhereNode)

        Public Overrides Sub CollectFields(ByVal into As List(Of String))
            For Each a As WhereNode In Args
                a.CollectFields(into)
            Next
        End Sub

        Public Overrides Function Evaluate(ByVal field As Func(Of String, Object)) As Object
            Select Case Op
                Case "AND"
                    Return Args.All(Function(a) IsTrue(a.Evaluate(field)))
                Case "OR"
                    Return Args.Any(Function(a) IsTrue(a.Evaluate(field)))
                Case "NOT"
                    Return Not IsTrue(Args(0).Evaluate(field))
                Case "ISNULL"
                    Return IsNull(Args(0).Evaluate(field))
                Case "IN"
                    Dim v As Object = Args(0).Evaluate(field)
                    Return Args.Skip(1).Any(Function(a) Compare(v, a.Evaluate(field)) = 0)
                Case "LIKE"
                    Dim v As Object = Args(0).Evaluate(field)
                    Dim p As Object = Args(1).Evaluate(field)
                    If IsNull(v) OrElse IsNull(p) Then Return False
                    Dim rx As String = "^" & Text.RegularExpressions.Regex.Escape(Convert.ToString(p, CultureInfo.InvariantCulture)).Replace("%", ".*").Replace("_", ".") & "$"
                    Return Text.RegularExpressions.Regex.IsMatch(Convert.ToString(v, CultureInfo.InvariantCulture), rx, Text.RegularExpressions.RegexOptions.IgnoreCase)
                Case Else
                    Dim a As Object = Args(0).Evaluate(field)
                    Dim b As Object = Args(1).Evaluate(field)
                    If IsNull(a) OrElse IsNull(b) Then Return False
                    Dim c As Integer = Compare(a, b)
                    Select Case Op
                        Case "=" : Return c = 0
                        Case "<>", "!=" : Return c <> 0
                        Case "<" : Return c < 0
                        Case "<=" : Return c <= 0
                        Case ">" : Return c > 0
                        Case ">=" : Return c >= 0
                    End Select
            End Select
            Return False
        End Function

        Private Shared Function IsTrue(ByVal o As Object) As Boolean
            Return TypeOf o Is Boolean AndAlso CBool(o)
        End Function

        Friend Shared Function IsNull(ByVal o As Object) As Boolean
            Return o Is Nothing OrElse TypeOf o Is DBNull
        End Function

        ''' <summary>Numbers as numbers, dates as dates, else text.</summary>
        Friend Shared Function Compare(ByVal a As Object, ByVal b As Object) As Integer
            If IsNull(a) OrElse IsNull(b) Then Return If(IsNull(a) AndAlso IsNull(b), 0, If(IsNull(a), -1, 1))
            If TypeOf a Is Date OrElse TypeOf b Is Date Then
                Dim da, db As Date
                If AsDate(a, da) AndAlso AsDate(b, db) Then Return da.CompareTo(db)
            End If
            Dim x, y As Double
            If AsNumber(a, x) AndAlso AsNumber(b, y) Then Return x.CompareTo(y)
            Return String.CompareOrdinal(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture))
        End Function

        Private Shared Function AsDate(ByVal o As Object, ByRef d As Date) As Boolean
            If TypeOf o Is Date Then d = CDate(o) : Return True
            Return Date.TryParse(Convert.ToString(o, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.None, d)
        End Function

        Friend Shared Function AsNumber(ByVal o As Object, ByRef d As Double) As Boolean
            If TypeOf o Is Boolean OrElse TypeOf o Is Date Then Return False
            If TypeOf o Is IConvertible AndAlso Not TypeOf o Is String Then
                Try
                    d = Convert.ToDouble(o, CultureInfo.InvariantCulture)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End If
            Return Double.TryParse(Convert.ToString(o, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, d)
        End Function
    End Class

    ''' <summary>Parses a where clause into nodes.</summary>
    Friend Class WhereParser
        Private ReadOnly m_tokens As New List(Of String)
        Private m_pos As Integer

        Public Shared Function Parse(ByVal text As String) As WhereNode
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            Dim p As New WhereParser(text)
            Dim n As WhereNode = p.ParseOr()
            If p.m_pos < p.m_tokens.Count Then Throw New FormatException("Invalid where clause: " & text)
            Return n
        End Function

        ''' <summary>The clauses joined by AND at the top of a where clause.</summary>
        Public Shared Function Conjuncts(ByVal node As WhereNode) As List(Of WhereNode)
            Dim list As New List(Of WhereNode)
            If node Is Nothing Then Return list
            Dim op As WhereOp = TryCast(node, WhereOp)
            If op IsNot Nothing AndAlso op.Op = "AND" Then
                For Each a As WhereNode In op.Args
                    list.AddRange(Conjuncts(a))
                Next
            Else
                list.Add(node)
            End If
            Return list
        End Function

        Private Sub New(ByVal text As String)
            Dim i As Integer = 0
            While i < text.Length
                Dim c As Char = text(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "'"c Then
                    Dim sb As New Text.StringBuilder("'")
                    i += 1
                    While i < text.Length
                        If text(i) = "'"c Then
                            If i + 1 < text.Length AndAlso text(i + 1) = "'"c Then sb.Append("'"c) : i += 2 : Continue While
                            Exit While
                        End If
                        sb.Append(text(i)) : i += 1
                    End While
                    i += 1
                    m_tokens.Add(sb.ToString())
                ElseIf c = "#"c Then
                    Dim j As Integer = text.IndexOf("#"c, i + 1)
                    If j < 0 Then j = text.Length
                    m_tokens.Add(text.Substring(i, Math.Min(j + 1, text.Length) - i))
                    i = j + 1
                ElseIf "<>!=".IndexOf(c) >= 0 Then
                    If i + 1 < text.Length AndAlso "=>".IndexOf(text(i + 1)) >= 0 AndAlso c <> "="c Then
                        m_tokens.Add(text.Substring(i, 2)) : i += 2
                    Else
                        m_tokens.Add(c.ToString()) : i += 1
                    End If
                ElseIf "(),".IndexOf(c) >= 0 Then
                    m_tokens.Add(c.ToString()) : i += 1
                Else
                    Dim j As Integer = i
                    While j < text.Length AndAlso Not Char.IsWhiteSpace(text(j)) AndAlso "'#<>!=(),".IndexOf(text(j)) < 0
                        j += 1
                    End While
                    m_tokens.Add(text.Substring(i, j - i))
                    i = j
                End If
            End While
        End Sub

        Private Function Peek() As String
            Return If(m_pos < m_tokens.Count, m_tokens(m_pos), "")
        End Function

        Private Function IsWord(ByVal word As String) As Boolean
            Return String.Equals(Peek(), word, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function [Next]() As String
            m_pos += 1
            Return m_tokens(m_pos - 1)
        End Function

        Private Function ParseOr() As WhereNode
            Dim left As WhereNode = ParseAnd()
            While IsWord("OR")
                [Next]()
                Dim op As New WhereOp With {.Op = "OR"}
                op.Args.Add(left) : op.Args.Add(ParseAnd())
                left = op
            End While
            Return left
        End Function

        Private Function ParseAnd() As WhereNode
            Dim left As WhereNode = ParseNot()
            While IsWord("AND")
                [Next]()
                Dim op As New WhereOp With {.Op = "AND"}
                op.Args.Add(left) : op.Args.Add(ParseNot())
                left = op
            End While
            Return left
        End Function

        Private Function ParseNot() As WhereNode
            If IsWord("NOT") Then
                [Next]()
                Dim op As New WhereOp With {.Op = "NOT"}
                op.Args.Add(ParseNot())
                Return op
            End If
            If Peek() = "(" Then
                [Next]()
                Dim inner As WhereNode = ParseOr()
                If Peek() = ")" Then [Next]()
                Return inner
            End If
            Return ParseComparison()
        End Function

        Private Function ParseComparison() As WhereNode
            Dim left As WhereNode = ParseOperand()
            Dim negate As Boolean = False
            If IsWord("IS") Then
                [Next]()
                If IsWord("NOT") Then [Next]() : negate = True
                [Next]() ' NULL
                Return Negated(New WhereOp With {.Op = "ISNULL", .Args = New List(Of WhereNode) From {left}}, negate)
            End If
            If IsWord("NOT") Then [Next]() : negate = True
            If IsWord("IN") Then
                [Next]()
                Dim op As New WhereOp With {.Op = "IN"}
                op.Args.Add(left)
                If Peek() = "(" Then [Next]()
                While Peek() <> ")" AndAlso Peek() <> ""
                    op.Args.Add(ParseOperand())
                    If Peek() = "," Then [Next]()
                End While
                If Peek() = ")" Then [Next]()
                Return Negated(op, negate)
            End If
            If IsWord("LIKE") Then
                [Next]()
                Return Negated(New WhereOp With {.Op = "LIKE", .Args = New List(Of WhereNode) From {left, ParseOperand()}}, negate)
            End If
            Dim t As String = Peek()
            If t = "=" OrElse t = "<>" OrElse t = "!=" OrElse t = "<" OrElse t = "<=" OrElse t = ">" OrElse t = ">=" Then
                [Next]()
                Return New WhereOp With {.Op = t, .Args = New List(Of WhereNode) From {left, ParseOperand()}}
            End If
            Throw New FormatException("Invalid where clause near " & t)
        End Function

        Private Shared Function Negated(ByVal node As WhereNode, ByVal negate As Boolean) As WhereNode
            If Not negate Then Return node
            Return New WhereOp With {.Op = "NOT", .Args = New List(Of WhereNode) From {node}}
        End Function

        Private Function ParseOperand() As WhereNode
            Dim t As String = [Next]()
            If t.StartsWith("'") Then Return New WhereConstant With {.Value = t.Substring(1)}
            If t.StartsWith("#") Then Return New WhereConstant With {.Value = ParseDate(t.Trim("#"c))}
            If String.Equals(t, "date", StringComparison.OrdinalIgnoreCase) AndAlso Peek().StartsWith("'") Then
                Return New WhereConstant With {.Value = ParseDate([Next]().Substring(1))}
            End If
            If String.Equals(t, "NULL", StringComparison.OrdinalIgnoreCase) Then Return New WhereConstant With {.Value = Nothing}
            Dim d As Double
            If Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return New WhereConstant With {.Value = d}
            If t = "-" Then Return New WhereConstant With {.Value = -Double.Parse([Next](), CultureInfo.InvariantCulture)}
            Return New WhereField With {.Name = t.Trim("["c, "]"c, """"c)}
        End Function

        Private Shared Function ParseDate(ByVal text As String) As Object
            Dim d As Date
            If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return text
        End Function
    End Class

End Namespace
