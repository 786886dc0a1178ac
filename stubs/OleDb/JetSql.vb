' Stand-in for the SQL dialect of the Jet/ACE OLE DB engine (Access databases): turns the Jet SQL
' the project's code writes into SQLite's dialect, and numbers its parameters for binding by
' position as OLE DB does.
Imports System.Text

Namespace GALVENO.Archive.DB.OleDb

    Friend Enum JetStatementKind
        ''' <summary>Run Sql on SQLite.</summary>
        Sql
        ''' <summary>ALTER TABLE t ALTER COLUMN c type: SQLite has no such statement, the table is rebuilt.</summary>
        AlterColumn
        ''' <summary>ALTER DATABASE PASSWORD: a SQLite file has no database password.</summary>
        NoOp
    End Enum

    ''' <summary>
    ''' One Jet statement as SQLite runs it. Parameters are written @p0, @p1, ... in binding order:
    ''' the i-th parameter of the command fills @pi.
    ''' </summary>
    Friend Class JetStatement
        Public Kind As JetStatementKind = JetStatementKind.Sql
        Public Sql As String
        Public ParameterCount As Integer
        Public Table As String
        Public Column As String
        Public ColumnType As String
    End Class

    Friend Enum TokenKind
        Space
        Word
        Literal
        Bracketed
        Parameter
        Symbol
    End Enum

    Friend Class Token
        Public Kind As TokenKind
        Public Text As String
        Public Sub New(kind As TokenKind, text As String)
            Me.Kind = kind
            Me.Text = text
        End Sub
        Public Function IsWord(ParamArray words() As String) As Boolean
            If Kind <> TokenKind.Word Then Return False
            For Each w In words
                If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function
        Public Function IsSymbol(s As String) As Boolean
            Return Kind = TokenKind.Symbol AndAlso Text = s
        End Function
        ''' <summary>An identifier without its brackets.</summary>
        Public ReadOnly Property Name As String
            Get
                If Text.Length > 1 AndAlso Text.StartsWith("[") AndAlso Text.EndsWith("]") Then Return Text.Substring(1, Text.Length - 2)
                Return Text
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Friend NotInheritable Class JetSql

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Splits Jet SQL into tokens. A double-quoted string is a text literal in Jet and comes out
        ''' single-quoted. [@x], @x and ? are parameters; @@IDENTITY is a word.
        ''' </summary>
        Public Shared Function Tokenize(sql As String) As List(Of Token)
            Dim list As New List(Of Token)
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                Dim start As Integer = i
                If Char.IsWhiteSpace(c) Then
                    While i < sql.Length AndAlso Char.IsWhiteSpace(sql(i))
                        i += 1
                    End While
                    list.Add(New Token(TokenKind.Space, sql.Substring(start, i - start)))
                ElseIf c = "'"c OrElse c = """"c Then
                    Dim sb As New StringBuilder()
                    i += 1
                    While i < sql.Length
                        If sql(i) = c Then
                            If i + 1 < sql.Length AndAlso sql(i + 1) = c Then
                                sb.Append(c)
                                i += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        sb.Append(sql(i))
                        i += 1
                    End While
                    i += 1
                    list.Add(New Token(TokenKind.Literal, "'" & sb.ToString().Replace("'", "''") & "'"))
                ElseIf c = "["c Then
                    Dim e As Integer = sql.IndexOf("]"c, i)
                    If e < 0 Then e = sql.Length - 1
                    Dim text As String = sql.Substring(i, e - i + 1)
                    i = e + 1
                    ' Only names starting with @ become parameters here. Jet treats any name it
                    ' cannot resolve to a column or table as a parameter, so a misspelt bracketed
                    ' column reaches SQLite as a name and fails there instead of asking for a
                    ' value.
                    list.Add(New Token(If(text.StartsWith("[@"), TokenKind.Parameter, TokenKind.Bracketed), text))
                ElseIf c = "@"c Then
                    i += 1
                    Dim isSystem As Boolean = i < sql.Length AndAlso sql(i) = "@"c
                    If isSystem Then i += 1
                    While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c)
                        i += 1
                    End While
                    list.Add(New Token(If(isSystem, TokenKind.Word, TokenKind.Parameter), sql.Substring(start, i - start)))
                ElseIf c = "?"c Then
                    i += 1
                    list.Add(New Token(TokenKind.Parameter, "?"))
                ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c Then
                    While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse (sql(i) = "."c AndAlso Char.IsDigit(c)))
                        i += 1
                    End While
                    list.Add(New Token(TokenKind.Word, sql.Substring(start, i - start)))
                Else
                    ' Jet's #...# date literals and its & text operator are not translated and
                    ' pass through as plain symbols. SQLite does not read the former as dates and
                    ' treats & as bitwise AND rather than joining text.
                    i += 1
                    list.Add(New Token(TokenKind.Symbol, c.ToString()))
                End If
            End While
            Return list
        End Function

        Private Shared Function Solid(tokens As IEnumerable(Of Token)) As List(Of Token)
            Return tokens.Where(Function(t) t.Kind <> TokenKind.Space).ToList()
        End Function

        Private Shared Function Join(tokens As IEnumerable(Of Token)) As String
            Return String.Concat(tokens.Select(Function(t) t.Text))
        End Function

        ''' <summary>Tokens as text, one space between words, none inside parentheses or before commas.</summary>
        Private Shared Function Compose(tokens As IEnumerable(Of Token)) As String
            Dim sb As New StringBuilder()
            Dim previous As Token = Nothing
            For Each t In tokens
                If previous IsNot Nothing AndAlso Not previous.IsSymbol("(") AndAlso Not t.IsSymbol(")") AndAlso Not t.IsSymbol(",") AndAlso Not (t.IsSymbol("(") AndAlso previous.Kind = TokenKind.Word) Then sb.Append(" "c)
                sb.Append(t.Text)
                previous = t
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Index of the token closing the parenthesis opened at open.</summary>
        Private Shared Function Closing(tokens As List(Of Token), open As Integer) As Integer
            Dim depth As Integer = 0
            For i = open To tokens.Count - 1
                If tokens(i).IsSymbol("(") Then depth += 1
                If tokens(i).IsSymbol(")") Then
                    depth -= 1
                    If depth = 0 Then Return i
                End If
            Next
            Return tokens.Count - 1
        End Function

        ''' <summary>Splits at commas outside parentheses.</summary>
        Private Shared Function SplitTopLevel(tokens As List(Of Token)) As List(Of List(Of Token))
            Dim parts As New List(Of List(Of Token))
            Dim current As New List(Of Token)
            Dim depth As Integer = 0
            For Each t In tokens
                If t.IsSymbol("(") Then depth += 1
                If t.IsSymbol(")") Then depth -= 1
                If depth = 0 AndAlso t.IsSymbol(",") Then
                    parts.Add(current)
                    current = New List(Of Token)
                Else
                    current.Add(t)
                End If
            Next
            parts.Add(current)
            Return parts
        End Function

        ''' <summary>
        ''' Translates one Jet statement. A leading PARAMETERS declaration fixes the binding order of
        ''' the parameters it names; other parameters follow in the order they first appear. A name
        ''' used twice is one parameter, each ? is its own.
        ''' </summary>
        Public Shared Function Translate(jetSql As String) As JetStatement
            Dim result As New JetStatement()
            Dim tokens = Tokenize(If(jetSql, String.Empty))

            ' Parameter order, from PARAMETERS [@a] datetime, [@b] datetime; ...
            Dim order As New List(Of String)
            Dim s = Solid(tokens)
            If s.Count > 0 AndAlso s(0).IsWord("PARAMETERS") Then
                Dim semi = tokens.FindIndex(Function(t) t.IsSymbol(";"))
                Dim decl = Solid(tokens.Take(If(semi < 0, tokens.Count, semi)).Skip(1))
                For Each part In SplitTopLevel(decl)
                    ' Only the name of each declaration is kept and its declared type is dropped,
                    ' so a value is not converted to that type as Jet converts it.
                    If part.Count > 0 Then order.Add(ParameterKey(part(0)))
                Next
                tokens = tokens.Skip(If(semi < 0, tokens.Count, semi + 1)).ToList()
                s = Solid(tokens)
            End If
            ' A trailing ";" ends the statement.
            While tokens.Count > 0 AndAlso (tokens(tokens.Count - 1).Kind = TokenKind.Space OrElse tokens(tokens.Count - 1).IsSymbol(";"))
                tokens.RemoveAt(tokens.Count - 1)
            End While
            s = Solid(tokens)

            If s.Count >= 3 AndAlso s(0).IsWord("ALTER") AndAlso s(1).IsWord("DATABASE") Then
                result.Kind = JetStatementKind.NoOp
                Return result
            End If
            If s.Count >= 3 AndAlso s(0).IsWord("CREATE") AndAlso s(1).IsWord("TABLE") Then
                tokens = TranslateCreateTable(s)
            ElseIf s.Count >= 5 AndAlso s(0).IsWord("ALTER") AndAlso s(1).IsWord("TABLE") Then
                Dim table = s(2)
                Dim rest = s.Skip(4).ToList()
                If s(3).IsWord("ALTER") Then
                    If rest.Count > 0 AndAlso rest(0).IsWord("COLUMN") Then rest.RemoveAt(0)
                    result.Kind = JetStatementKind.AlterColumn
                    result.Table = table.Name
                    result.Column = rest(0).Name
                    result.ColumnType = Compose(TranslateType(rest.Skip(1).ToList(), Nothing))
                    Return result
                ElseIf s(3).IsWord("ADD") AndAlso rest.Count > 0 AndAlso rest(0).IsWord("CONSTRAINT") AndAlso rest.Count > 2 AndAlso rest(2).IsWord("UNIQUE") Then
                    ' ADD CONSTRAINT name UNIQUE (columns) is a unique index in SQLite.
                    tokens = Tokenize(String.Format("CREATE UNIQUE INDEX {0} ON {1} {2}", rest(1).Text, table.Text, Compose(rest.Skip(3))))
                ElseIf s(3).IsWord("ADD") Then
                    If rest.Count > 0 AndAlso rest(0).IsWord("COLUMN") Then rest.RemoveAt(0)
                    tokens = Tokenize(String.Format("ALTER TABLE {0} ADD COLUMN {1}", table.Text, TranslateColumn(rest, Nothing)))
                End If
            ElseIf s.Count > 0 AndAlso s(0).IsWord("SELECT") Then
                tokens = TranslateSelect(tokens)
            End If

            ' Parameters, @@IDENTITY and text concatenation with "+".
            Dim keys As New List(Of String)(order)
            Dim anonymous As Integer = 0
            For i = 0 To tokens.Count - 1
                Dim t = tokens(i)
                If t.Kind = TokenKind.Parameter Then
                    Dim key As String
                    If t.Text = "?" Then
                        anonymous += 1
                        key = "?" & anonymous.ToString()
                    Else
                        key = ParameterKey(t)
                    End If
                    Dim index = keys.IndexOf(key)
                    If index < 0 Then
                        keys.Add(key)
                        index = keys.Count - 1
                    End If
                    tokens(i) = New Token(TokenKind.Word, "@p" & index.ToString())
                ElseIf t.IsWord("@@IDENTITY") Then
                    tokens(i) = New Token(TokenKind.Word, "last_insert_rowid()")
                ElseIf t.IsSymbol("+") AndAlso (Neighbour(tokens, i, -1) = TokenKind.Literal OrElse Neighbour(tokens, i, 1) = TokenKind.Literal) Then
                    ' Jet joins text with "+"; in SQLite "+" adds numbers, "||" joins text.
                    tokens(i) = New Token(TokenKind.Symbol, "||")
                End If
            Next
            result.Sql = Join(tokens)
            result.ParameterCount = keys.Count
            Return result
        End Function

        Private Shared Function ParameterKey(t As Token) As String
            Return t.Name.ToLowerInvariant()
        End Function

        Private Shared Function Neighbour(tokens As List(Of Token), i As Integer, direction As Integer) As TokenKind?
            Dim j = i + direction
            While j >= 0 AndAlso j < tokens.Count
                If tokens(j).Kind <> TokenKind.Space Then Return tokens(j).Kind
                j += direction
            End While
            Return Nothing
        End Function

        ''' <summary>SELECT TOP n ... becomes SELECT ... LIMIT n; SELECT ... INTO t FROM ... becomes CREATE TABLE t AS SELECT ... FROM ...</summary>
        Private Shared Function TranslateSelect(tokens As List(Of Token)) As List(Of Token)
            Dim result As New List(Of Token)(tokens)
            Dim limit As String = Nothing
            Dim positions = Enumerable.Range(0, result.Count).Where(Function(i) result(i).Kind <> TokenKind.Space).ToList()
            Dim p As Integer = 1
            If p < positions.Count AndAlso result(positions(p)).IsWord("DISTINCT") Then p += 1
            ' LIMIT n returns exactly n rows, while Jet's TOP n also returns rows that tie with
            ' the last one on ORDER BY. TOP n PERCENT becomes LIMIT n and leaves PERCENT in the
            ' select list.
            If p + 1 < positions.Count AndAlso result(positions(p)).IsWord("TOP") Then
                limit = result(positions(p + 1)).Text
                result(positions(p)) = New Token(TokenKind.Space, "")
                result(positions(p + 1)) = New Token(TokenKind.Space, "")
            End If

            Dim depth As Integer = 0
            Dim into As Integer = -1
            For i = 0 To result.Count - 1
                If result(i).IsSymbol("(") Then depth += 1
                If result(i).IsSymbol(")") Then depth -= 1
                If depth = 0 AndAlso result(i).IsWord("FROM") Then Exit For
                If depth = 0 AndAlso result(i).IsWord("INTO") Then
                    into = i
                    Exit For
                End If
            Next
            If into >= 0 Then
                Dim nameAt = into + 1
                While result(nameAt).Kind = TokenKind.Space
                    nameAt += 1
                End While
                Dim table = result(nameAt)
                result(into) = New Token(TokenKind.Space, "")
                result(nameAt) = New Token(TokenKind.Space, "")
                result.InsertRange(0, Tokenize("CREATE TABLE " & table.Text & " AS "))
            End If
            If limit IsNot Nothing Then result.AddRange(Tokenize(" LIMIT " & limit))
            Return result
        End Function

        ''' <summary>
        ''' CREATE TABLE with its column types translated. An IDENTITY or Counter column becomes
        ''' INTEGER PRIMARY KEY AUTOINCREMENT, and a table constraint naming it as primary key is
        ''' dropped.
        ''' </summary>
        Private Shared Function TranslateCreateTable(s As List(Of Token)) As List(Of Token)
            Dim open = s.FindIndex(Function(t) t.IsSymbol("("))
            Dim close = Closing(s, open)
            Dim head = String.Join(" ", s.Take(open).Select(Function(t) t.Text))
            Dim defs = SplitTopLevel(s.Skip(open + 1).Take(close - open - 1).ToList())
            Dim identity As New List(Of String)
            Dim columns As New List(Of String)
            For Each d In defs
                If d.Count = 0 Then Continue For
                If IsTableConstraint(d) Then Continue For
                columns.Add(TranslateColumn(d, identity))
            Next
            For Each d In defs
                If d.Count = 0 OrElse Not IsTableConstraint(d) Then Continue For
                Dim pk = d.FindIndex(Function(t) t.IsWord("PRIMARY"))
                If pk >= 0 Then
                    Dim keyColumns = d.Skip(pk).Where(Function(t) t.Kind = TokenKind.Word OrElse t.Kind = TokenKind.Bracketed).Skip(2).Select(Function(t) t.Name).ToList()
                    If keyColumns.Count = 1 AndAlso identity.Contains(keyColumns(0).ToLowerInvariant()) Then Continue For
                End If
                columns.Add(Compose(d))
            Next
            Return Tokenize(head & " (" & String.Join(", ", columns) & ")" & If(close + 1 < s.Count, " " & Compose(s.Skip(close + 1)), ""))
        End Function

        Private Shared Function IsTableConstraint(d As List(Of Token)) As Boolean
            Return d(0).IsWord("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK")
        End Function

        ''' <summary>One column definition: name, translated type, then its constraints as written.</summary>
        Private Shared Function TranslateColumn(d As List(Of Token), identity As List(Of String)) As String
            Dim name = d(0)
            Dim typeTokens = d.Skip(1).ToList()
            Dim translated = TranslateType(typeTokens, Nothing)
            If translated.Count > 0 AndAlso translated(0).Text = "INTEGER PRIMARY KEY AUTOINCREMENT" AndAlso identity IsNot Nothing Then
                identity.Add(name.Name.ToLowerInvariant())
            End If
            Return name.Text & " " & Compose(translated)
        End Function

        ''' <summary>
        ''' A Jet type with what follows it. MEMO and the text types become text compared without
        ''' regard to case, as Jet compares text; Counter and "int IDENTITY" become SQLite's
        ''' autoincrementing key; the rest keep their names.
        ''' </summary>
        Friend Shared Function TranslateType(tokens As List(Of Token), ByRef rest As List(Of Token)) As List(Of Token)
            Dim result As New List(Of Token)
            If tokens.Count = 0 Then Return result
            Dim typeName = tokens(0)
            Dim i As Integer = 1
            Dim size As String = String.Empty
            If i < tokens.Count AndAlso tokens(i).IsSymbol("(") Then
                Dim c = Closing(tokens, i)
                size = String.Concat(tokens.Skip(i).Take(c - i + 1).Select(Function(t) t.Text))
                i = c + 1
            End If
            Dim after = tokens.Skip(i).ToList()
            ' COLLATE written by an earlier translation is replaced, not doubled.
            If after.Count >= 2 AndAlso after(0).IsWord("COLLATE") Then after.RemoveRange(0, 2)
            Dim identityAt = after.FindIndex(Function(t) t.IsWord("IDENTITY"))
            If typeName.IsWord("COUNTER", "AUTOINCREMENT") OrElse identityAt >= 0 Then
                If identityAt >= 0 Then
                    Dim e = identityAt
                    If e + 1 < after.Count AndAlso after(e + 1).IsSymbol("(") Then e = Closing(after, e + 1)
                    after.RemoveRange(identityAt, e - identityAt + 1)
                End If
                ' The seed and step of COUNTER(seed, step) or IDENTITY(seed, step) are dropped, so
                ' numbering starts at 1 and goes up by 1 where Jet would follow them. The column
                ' also becomes the primary key, which a Jet counter does not imply.
                result.Add(New Token(TokenKind.Word, "INTEGER PRIMARY KEY AUTOINCREMENT"))
            ElseIf typeName.IsWord("MEMO", "LONGTEXT", "NOTE", "LONGCHAR", "TEXT") AndAlso size = String.Empty Then
                ' SQLite's NOCASE folds only ASCII letters, so é and É compare unequal here, while
                ' Jet's text comparison ignores their case too.
                result.Add(New Token(TokenKind.Word, "TEXT COLLATE NOCASE"))
            ElseIf typeName.IsWord("VARCHAR", "CHAR", "NVARCHAR", "NCHAR", "TEXT", "CHARACTER", "STRING") Then
                ' SQLite records the size but does not enforce it, so text longer than the field,
                ' which Jet refuses, is stored whole.
                result.Add(New Token(TokenKind.Word, typeName.Text & size & " COLLATE NOCASE"))
            Else
                ' Other Jet type names, such as YESNO, CURRENCY and DATETIME, are kept as written.
                ' SQLite only derives a column affinity from the name and checks no values, so the
                ' column takes values Jet would refuse.
                result.Add(New Token(TokenKind.Word, typeName.Text & size))
            End If
            result.AddRange(after)
            rest = after
            Return result
        End Function

        ''' <summary>
        ''' The CREATE TABLE text of a table with one column's type replaced, its other parts as
        ''' they were; Nothing when the column is not found.
        ''' </summary>
        Friend Shared Function ReplaceColumnType(createSql As String, newName As String, column As String, newType As String) As String
            Dim s = Solid(Tokenize(createSql))
            Dim open = s.FindIndex(Function(t) t.IsSymbol("("))
            Dim close = Closing(s, open)
            Dim defs = SplitTopLevel(s.Skip(open + 1).Take(close - open - 1).ToList())
            Dim found As Boolean = False
            Dim columns As New List(Of String)
            For Each d In defs
                If d.Count = 0 Then Continue For
                If Not IsTableConstraint(d) AndAlso String.Equals(d(0).Name, column, StringComparison.OrdinalIgnoreCase) Then
                    Dim rest As List(Of Token) = Nothing
                    TranslateType(d.Skip(1).ToList(), rest)
                    columns.Add(Compose({d(0)}) & " " & newType & If(rest.Count > 0, " " & Compose(rest), ""))
                    found = True
                Else
                    columns.Add(Compose(d))
                End If
            Next
            If Not found Then Return Nothing
            Return String.Format("CREATE TABLE [{0}] ({1})", newName, String.Join(", ", columns))
        End Function

    End Class

End Namespace
