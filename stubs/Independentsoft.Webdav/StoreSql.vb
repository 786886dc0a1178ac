' Stand-in for Independentsoft.Webdav: the Exchange store SQL that a SEARCH request carries, parsed and run by the
' server end (StoreServer.vb). Understood: SELECT "name", ... FROM "url" | SCOPE('shallow|deep traversal of "url"')
' [WHERE cond {AND|OR cond}, NOT, parentheses; cond: "name" =|<>|<|<=|>|>= value, "name" IS [NOT] NULL; value: 'text',
' number, TRUE, FALSE, CAST("..." as 'dateTime'|'boolean'|...)] [ORDER BY "name" [ASC|DESC], ...].
Imports System.Globalization
Imports System.Text

Namespace Independentsoft.Webdav.Exchange

  ''' <summary>
  ''' Parses a store query into a statement that filters and orders resource rows. Tokenize splits
  ''' the text into words, double-quoted names, single-quoted texts (a doubled quote stands for one
  ''' quote), numbers and symbols, and ends the list with an end token. A recursive descent through
  ''' ParseOr, ParseAnd, ParseNot and ParsePredicate then fills Names, FromUrl and Deep, builds the
  ''' WHERE clause as nested delegates and collects the ORDER BY keys. Matches runs that delegate on
  ''' a row. When there are sort keys, Sort returns a sorted copy that compares key by key and
  ''' reverses the result for DESC. Syntax errors the parser finds are thrown through Bad.
  ''' </summary>
  Friend Class SqlStatement
    Friend ReadOnly Names As New List(Of String)
    Friend FromUrl As String
    Friend Deep As Boolean
    Private _where As Func(Of ResourceView, Boolean)
    Private ReadOnly _order As New List(Of Tuple(Of String, Boolean))

    Private _tokens As List(Of Token)
    Private _pos As Integer

    Private Enum Kind
      Word
      Name
      Text
      Number
      Symbol
      [End]
    End Enum

    Private Class Token
      Public Kind As Kind
      Public Value As String
    End Class

    Friend Shared Function Parse(sql As String) As SqlStatement
      Dim s As New SqlStatement With {._tokens = Tokenize(sql)}
      s.ParseQuery()
      Return s
    End Function

    Friend Function Matches(row As ResourceView) As Boolean
      Return _where Is Nothing OrElse _where(row)
    End Function

    Friend Function Sort(rows As List(Of ResourceView)) As List(Of ResourceView)
      If _order.Count = 0 Then Return rows
      Dim sorted As List(Of ResourceView) = rows.ToList()
      sorted.Sort(Function(a, b)
                    For Each o As Tuple(Of String, Boolean) In _order
                      Dim c As Integer = CompareValues(a.Value(o.Item1), b.Value(o.Item1))
                      If c <> 0 Then Return If(o.Item2, -c, c)
                    Next
                    Return 0
                  End Function)
      Return sorted
    End Function

#Region "parser"

    Private Sub ParseQuery()
      ExpectWord("SELECT")
      If Peek.Kind = Kind.Symbol AndAlso Peek.Value = "*" Then
        Advance()
      Else
        Do
          Names.Add(Expect(Kind.Name).Value)
        Loop While TrySymbol(",")
      End If

      ExpectWord("FROM")
      If IsWord("SCOPE") Then
        Advance()
        ExpectSymbol("(")
        Dim scope As String = Expect(Kind.Text).Value
        ExpectSymbol(")")
        Dim m = RegularExpressions.Regex.Match(scope, "^\s*(?:(shallow|deep|hierarchical)\s+traversal\s+of\s+)?""([^""]*)""", RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Throw Bad("SCOPE " & scope)
        ' A folder named in SCOPE without a depth is searched deeply.
        Deep = Not m.Groups(1).Success OrElse m.Groups(1).Value.Equals("deep", StringComparison.OrdinalIgnoreCase)
        FromUrl = m.Groups(2).Value
      Else
        FromUrl = Expect(Kind.Name).Value
      End If

      If IsWord("WHERE") Then
        Advance()
        _where = ParseOr()
      End If

      If IsWord("ORDER") Then
        Advance()
        ExpectWord("BY")
        Do
          Dim name As String = Expect(Kind.Name).Value
          Dim descending As Boolean = False
          If IsWord("DESC") Then
            descending = True
            Advance()
          ElseIf IsWord("ASC") Then
            Advance()
          End If
          _order.Add(Tuple.Create(name, descending))
        Loop While TrySymbol(",")
      End If

      If Peek.Kind <> Kind.End Then Throw Bad(Peek.Value)
    End Sub

    Private Function ParseOr() As Func(Of ResourceView, Boolean)
      Dim left As Func(Of ResourceView, Boolean) = ParseAnd()
      While IsWord("OR")
        Advance()
        Dim a = left, b = ParseAnd()
        left = Function(r) a(r) OrElse b(r)
      End While
      Return left
    End Function

    Private Function ParseAnd() As Func(Of ResourceView, Boolean)
      Dim left As Func(Of ResourceView, Boolean) = ParseNot()
      While IsWord("AND")
        Advance()
        Dim a = left, b = ParseNot()
        left = Function(r) a(r) AndAlso b(r)
      End While
      Return left
    End Function

    Private Function ParseNot() As Func(Of ResourceView, Boolean)
      If IsWord("NOT") Then
        Advance()
        Dim inner = ParseNot()
        Return Function(r) Not inner(r)
      End If
      If TrySymbol("(") Then
        Dim inner = ParseOr()
        ExpectSymbol(")")
        Return inner
      End If
      Return ParsePredicate()
    End Function

    Private Function ParsePredicate() As Func(Of ResourceView, Boolean)
      Dim name As String
      If IsWord("CAST") Then
        Advance()
        ExpectSymbol("(")
        name = Expect(Kind.Name).Value
        ExpectWord("AS")
        Expect(Kind.Text)
        ExpectSymbol(")")
      Else
        name = Expect(Kind.Name).Value
      End If

      If IsWord("IS") Then
        Advance()
        Dim negate As Boolean = False
        If IsWord("NOT") Then
          negate = True
          Advance()
        End If
        ExpectWord("NULL")
        Return Function(r) String.IsNullOrEmpty(r.Value(name)) Xor negate
      End If

      Dim op As String = Expect(Kind.Symbol).Value
      If Not {"=", "<>", "!=", "<", "<=", ">", ">="}.Contains(op) Then Throw Bad(op)
      Dim literal As Object = ParseValue()
      Return Function(r) Compare(r.Value(name), op, literal)
    End Function

    Private Function ParseValue() As Object
      Dim t As Token = Advance()
      Select Case t.Kind
        Case Kind.Text : Return t.Value
        Case Kind.Number : Return Double.Parse(t.Value, CultureInfo.InvariantCulture)
        Case Kind.Word
          If t.Value.Equals("TRUE", StringComparison.OrdinalIgnoreCase) Then Return True
          If t.Value.Equals("FALSE", StringComparison.OrdinalIgnoreCase) Then Return False
          If t.Value.Equals("CAST", StringComparison.OrdinalIgnoreCase) Then
            ExpectSymbol("(")
            Dim inner As Token = Advance()
            If inner.Kind <> Kind.Name AndAlso inner.Kind <> Kind.Text Then Throw Bad(inner.Value)
            ExpectWord("AS")
            Dim type As String = Expect(Kind.Text).Value.ToLowerInvariant()
            ExpectSymbol(")")
            If type.StartsWith("datetime") Then
              Dim d As Date
              If Not PropertyValues.TryParseDate(inner.Value, d) Then Throw Bad(inner.Value)
              Return d
            End If
            If type = "boolean" Then Return StoreServer.ParseFlag(inner.Value)
            Return inner.Value
          End If
      End Select
      Throw Bad(t.Value)
    End Function

#End Region

#Region "evaluation"

    ''' <summary>Compares a property's text with a typed literal; a property that is not defined matches nothing.</summary>
    Private Shared Function Compare(actual As String, op As String, literal As Object) As Boolean
      If actual Is Nothing Then Return False
      Dim c As Integer
      If TypeOf literal Is Boolean Then
        c = StoreServer.ParseFlag(actual).CompareTo(CBool(literal))
      ElseIf TypeOf literal Is Date Then
        Dim d As Date
        If Not PropertyValues.TryParseDate(actual, d) Then Return False
        c = d.CompareTo(CDate(literal))
      ElseIf TypeOf literal Is Double Then
        Dim n As Double
        If Not Double.TryParse(actual, NumberStyles.Float, CultureInfo.InvariantCulture, n) Then Return False
        c = n.CompareTo(CDbl(literal))
      Else
        c = String.Compare(actual, CStr(literal), StringComparison.OrdinalIgnoreCase)
      End If
      Select Case op
        Case "=" : Return c = 0
        Case "<>", "!=" : Return c <> 0
        Case "<" : Return c < 0
        Case "<=" : Return c <= 0
        Case ">" : Return c > 0
        Case Else : Return c >= 0
      End Select
    End Function

    ''' <summary>Dates by time, else text; an undefined value sorts first.</summary>
    Private Shared Function CompareValues(a As String, b As String) As Integer
      If a Is Nothing OrElse b Is Nothing Then Return If(a Is Nothing, If(b Is Nothing, 0, -1), 1)
      Dim da, db As Date
      If PropertyValues.TryParseDate(a, da) AndAlso PropertyValues.TryParseDate(b, db) AndAlso a.Contains("-") AndAlso b.Contains("-") Then
        Return da.CompareTo(db)
      End If
      Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

#Region "tokens"

    Private Shared Function Tokenize(sql As String) As List(Of Token)
      Dim tokens As New List(Of Token)
      Dim i As Integer = 0
      While i < sql.Length
        Dim c As Char = sql(i)
        If Char.IsWhiteSpace(c) Then
          i += 1
        ElseIf c = """"c Then
          Dim j As Integer = sql.IndexOf(""""c, i + 1)
          If j < 0 Then Throw Bad(sql.Substring(i))
          tokens.Add(New Token With {.Kind = Kind.Name, .Value = sql.Substring(i + 1, j - i - 1)})
          i = j + 1
        ElseIf c = "'"c Then
          Dim sb As New StringBuilder()
          i += 1
          Do
            If i >= sql.Length Then Throw Bad(sb.ToString())
            If sql(i) = "'"c Then
              If i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then
                sb.Append("'"c)
                i += 2
                Continue Do
              End If
              i += 1
              Exit Do
            End If
            sb.Append(sql(i))
            i += 1
          Loop
          tokens.Add(New Token With {.Kind = Kind.Text, .Value = sb.ToString()})
        ElseIf Char.IsDigit(c) OrElse (c = "-"c AndAlso i + 1 < sql.Length AndAlso Char.IsDigit(sql(i + 1))) Then
          Dim j As Integer = i + 1
          While j < sql.Length AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c)
            j += 1
          End While
          tokens.Add(New Token With {.Kind = Kind.Number, .Value = sql.Substring(i, j - i)})
          i = j
        ElseIf Char.IsLetter(c) OrElse c = "_"c Then
          Dim j As Integer = i + 1
          While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c)
            j += 1
          End While
          tokens.Add(New Token With {.Kind = Kind.Word, .Value = sql.Substring(i, j - i)})
          i = j
        Else
          Dim two As String = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
          If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" Then
            tokens.Add(New Token With {.Kind = Kind.Symbol, .Value = two})
            i += 2
          ElseIf "=<>(),*".IndexOf(c) >= 0 Then
            tokens.Add(New Token With {.Kind = Kind.Symbol, .Value = c.ToString()})
            i += 1
          Else
            Throw Bad(c.ToString())
          End If
        End If
      End While
      tokens.Add(New Token With {.Kind = Kind.End, .Value = "(end)"})
      Return tokens
    End Function

    Private ReadOnly Property Peek As Token
      Get
        Return _tokens(_pos)
      End Get
    End Property

    Private Function Advance() As Token
      Dim t As Token = _tokens(_pos)
      If t.Kind <> Kind.End Then _pos += 1
      Return t
    End Function

    Private Function IsWord(word As String) As Boolean
      Return Peek.Kind = Kind.Word AndAlso Peek.Value.Equals(word, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub ExpectWord(word As String)
      If Not IsWord(word) Then Throw Bad(Peek.Value)
      Advance()
    End Sub

    Private Function TrySymbol(symbol As String) As Boolean
      If Peek.Kind = Kind.Symbol AndAlso Peek.Value = symbol Then
        Advance()
        Return True
      End If
      Return False
    End Function

    Private Sub ExpectSymbol(symbol As String)
      If Not TrySymbol(symbol) Then Throw Bad(Peek.Value)
    End Sub

    Private Function Expect(kind As Kind) As Token
      If Peek.Kind <> kind Then Throw Bad(Peek.Value)
      Return Advance()
    End Function

    ''' <summary>What Exchange answers to a query it can't read: 400 Bad Request.</summary>
    Private Shared Function Bad(near As String) As Net.WebException
      Return StoreServer.Failure(Nothing, Net.HttpStatusCode.BadRequest, "Bad Request (SQL syntax near '" & near & "')")
    End Function

#End Region

  End Class

End Namespace
