' Stands in for Microsoft SQL Server: rewrites T-SQL where it differs from SQLite's dialect.

''' <summary>
''' Splits a T-SQL batch into statements and rewrites each one where SQLite's dialect differs:
''' TOP, IDENTITY columns, GETDATE/GETUTCDATE/SYSDATETIME/SYSUTCDATETIME/CURRENT_TIMESTAMP, SCOPE_IDENTITY/@@IDENTITY,
''' @@ROWCOUNT, ISNULL, LEN, NEWID, DB_NAME(), N'...' strings, 0x... binary literals, (max) sizes, the dbo schema,
''' CLUSTERED/NONCLUSTERED, ON [PRIMARY], TRUNCATE TABLE and sys.databases. [Brackets] and @parameters are SQLite's too.
''' </summary>
Friend NotInheritable Class TSqlTranslator

    ''' <summary>The temporary table that stands for sys.databases in the session's SQLite connection.</summary>
    Public Const DatabasesTable As String = "temp.sys_databases"

    ''' <summary>Date and time as the stand-in stores them: text that sorts and compares in time order.</summary>
    Public Const DateTimeFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

    Private Const LocalNow As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
    Private Const UtcNow As String = "strftime('%Y-%m-%d %H:%M:%f','now')"

    Private Sub New()
    End Sub

#Region "tokens"

    Friend Enum TokenKind
        Space
        Word
        Bracketed
        Quoted
        Text
        Number
        Symbol
    End Enum

    ''' <summary>One lexical token; comments become a Space.</summary>
    Friend Class Token
        Public ReadOnly Kind As TokenKind
        Public ReadOnly Text As String

        Public Sub New(kind As TokenKind, text As String)
            Me.Kind = kind
            Me.Text = text
        End Sub

        ''' <summary>The identifier without its brackets or quotes.</summary>
        Public ReadOnly Property Name As String
            Get
                If Kind = TokenKind.Bracketed Then Return Text.Substring(1, Text.Length - 2).Replace("]]", "]")
                If Kind = TokenKind.Quoted Then Return Text.Substring(1, Text.Length - 2).Replace("""""", """")
                Return Text
            End Get
        End Property

        Public Function IsWord(word As String) As Boolean
            Return Kind = TokenKind.Word AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>A word or a [bracketed] / "quoted" identifier with this name.</summary>
        Public Function IsName(word As String) As Boolean
            Return (Kind = TokenKind.Word OrElse Kind = TokenKind.Bracketed OrElse Kind = TokenKind.Quoted) AndAlso
                String.Equals(Name, word, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function IsSymbol(symbol As String) As Boolean
            Return Kind = TokenKind.Symbol AndAlso Text = symbol
        End Function
    End Class

    Friend Shared Function Tokenize(sql As String) As List(Of Token)
        Dim tokens As New List(Of Token)
        Dim i As Integer = 0
        Dim n As Integer = sql.Length
        While i < n
            Dim c As Char = sql(i)
            Dim start As Integer = i
            Dim nextChar As Char = If(i + 1 < n, sql(i + 1), ControlChars.NullChar)
            If Char.IsWhiteSpace(c) Then
                While i < n AndAlso Char.IsWhiteSpace(sql(i))
                    i += 1
                End While
                tokens.Add(New Token(TokenKind.Space, sql.Substring(start, i - start)))
            ElseIf c = "-"c AndAlso nextChar = "-"c Then
                While i < n AndAlso sql(i) <> ControlChars.Lf
                    i += 1
                End While
                tokens.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "/"c AndAlso nextChar = "*"c Then
                ' A block comment ends at the first closing mark here, so nested comments end
                ' early, unlike SQL Server, which lets block comments nest.
                Dim close As Integer = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(close < 0, n, close + 2)
                tokens.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "["c Then
                i = ScanQuoted(sql, i, "]"c)
                tokens.Add(New Token(TokenKind.Bracketed, sql.Substring(start, i - start)))
            ElseIf c = """"c Then
                i = ScanQuoted(sql, i, """"c)
                tokens.Add(New Token(TokenKind.Quoted, sql.Substring(start, i - start)))
            ElseIf c = "'"c Then
                i = ScanQuoted(sql, i, "'"c)
                tokens.Add(New Token(TokenKind.Text, sql.Substring(start, i - start)))
            ElseIf (c = "N"c OrElse c = "n"c) AndAlso nextChar = "'"c Then
                ' N'...' is a Unicode string in T-SQL; SQLite's strings are all Unicode.
                i = ScanQuoted(sql, i + 1, "'"c)
                tokens.Add(New Token(TokenKind.Text, sql.Substring(start + 1, i - start - 1)))
            ElseIf c = "0"c AndAlso (nextChar = "x"c OrElse nextChar = "X"c) Then
                i += 2
                While i < n AndAlso Uri.IsHexDigit(sql(i))
                    i += 1
                End While
                tokens.Add(New Token(TokenKind.Number, "X'" & sql.Substring(start + 2, i - start - 2) & "'"))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nextChar)) Then
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c)
                    i += 1
                End While
                If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) Then
                    i += 1
                    If i < n AndAlso (sql(i) = "+"c OrElse sql(i) = "-"c) Then i += 1
                    While i < n AndAlso Char.IsDigit(sql(i))
                        i += 1
                    End While
                End If
                tokens.Add(New Token(TokenKind.Number, sql.Substring(start, i - start)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_@#$".IndexOf(sql(i)) >= 0)
                    i += 1
                End While
                tokens.Add(New Token(TokenKind.Word, sql.Substring(start, i - start)))
            Else
                i += 1
                tokens.Add(New Token(TokenKind.Symbol, c.ToString()))
            End If
        End While
        Return tokens
    End Function

    ''' <summary>The index after a quoted run that starts at <paramref name="start"/>; a doubled closing quote stays inside.</summary>
    Private Shared Function ScanQuoted(sql As String, start As Integer, closing As Char) As Integer
        Dim i As Integer = start + 1
        While i < sql.Length
            If sql(i) = closing Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = closing Then
                    i += 2
                    Continue While
                End If
                Return i + 1
            End If
            i += 1
        End While
        Return sql.Length
    End Function

    ''' <summary>The statements of a batch, split at semicolons; empty ones are left out.</summary>
    Friend Shared Function SplitStatements(sql As String) As List(Of List(Of Token))
        ' Statements are split only at semicolons. SQL Server also takes statements with no
        ' semicolon between them, such as SELECT 1 SELECT 2, which stays one statement here.
        Dim statements As New List(Of List(Of Token))
        Dim current As New List(Of Token)
        For Each t As Token In Tokenize(sql)
            If t.IsSymbol(";") Then
                If current.Any(Function(x) x.Kind <> TokenKind.Space) Then statements.Add(current)
                current = New List(Of Token)
            Else
                current.Add(t)
            End If
        Next
        If current.Any(Function(x) x.Kind <> TokenKind.Space) Then statements.Add(current)
        Return statements
    End Function

    ''' <summary>The tokens that are not spaces.</summary>
    Friend Shared Function Significant(tokens As List(Of Token)) As List(Of Token)
        Return tokens.Where(Function(t) t.Kind <> TokenKind.Space).ToList()
    End Function

#End Region

#Region "rewriting"

    ''' <summary>The statement in SQLite's dialect.</summary>
    ''' <param name="databaseName">The session's database, for DB_NAME().</param>
    Friend Shared Function Translate(statement As List(Of Token), databaseName As String) As String
        Dim tokens As List(Of Token) = RewriteWords(statement, databaseName)
        tokens = RewriteTop(tokens)
        Dim words = Significant(tokens)
        If words.Count > 2 AndAlso words(0).IsWord("CREATE") AndAlso words(1).IsWord("TABLE") Then tokens = RewriteIdentity(tokens)
        Return String.Concat(tokens.Select(Function(t) t.Text))
    End Function

    ''' <summary>The rewrites of single words and short runs of tokens.</summary>
    Private Shared Function RewriteWords(tokens As List(Of Token), databaseName As String) As List(Of Token)
        Dim result As New List(Of Token)
        Dim i As Integer = 0
        While i < tokens.Count
            Dim t As Token = tokens(i)
            Dim skip As Integer

            ' [master.]sys.databases
            skip = MatchNames(tokens, i, "master", ".", "sys", ".", "databases")
            If skip = 0 Then skip = MatchNames(tokens, i, "sys", ".", "databases")
            If skip > 0 Then
                result.Add(New Token(TokenKind.Word, DatabasesTable))
                i += skip
                Continue While
            End If

            ' The dbo schema: SQLite has one namespace per database.
            skip = MatchNames(tokens, i, "dbo", ".")
            If skip > 0 Then
                i += skip
                Continue While
            End If

            ' nvarchar(max), varbinary(max)
            skip = MatchNames(tokens, i, "(", "max", ")")
            If skip > 0 Then
                i += skip
                Continue While
            End If

            ' ON [PRIMARY], TEXTIMAGE_ON [PRIMARY]: filegroups
            If t.IsWord("ON") OrElse t.IsWord("TEXTIMAGE_ON") Then
                Dim nextIndex As Integer = NextSignificant(tokens, i)
                If nextIndex > 0 AndAlso tokens(nextIndex).IsName("PRIMARY") Then
                    Dim after As Integer = NextSignificant(tokens, nextIndex)
                    If after < 0 OrElse Not tokens(after).IsWord("KEY") Then
                        i = nextIndex + 1
                        Continue While
                    End If
                End If
            End If

            If t.Kind = TokenKind.Word Then
                Dim nextIndex As Integer = NextSignificant(tokens, i)
                Dim isCall As Boolean = nextIndex > 0 AndAlso tokens(nextIndex).IsSymbol("(")
                Dim isEmptyCall As Boolean = isCall AndAlso MatchNames(tokens, nextIndex, "(", ")") > 0
                Dim replacement As String = Nothing
                Select Case t.Text.ToUpperInvariant()
                    Case "CLUSTERED", "NONCLUSTERED"
                        i += 1
                        Continue While
                    Case "GETDATE", "SYSDATETIME"
                        ' These functions become local or UTC time as text in the stub's
                        ' DateTimeFormat, with milliseconds. SQL Server returns a datetime value.
                        If isEmptyCall Then replacement = LocalNow
                    Case "GETUTCDATE", "SYSUTCDATETIME"
                        If isEmptyCall Then replacement = UtcNow
                    Case "SCOPE_IDENTITY"
                        If isEmptyCall Then replacement = "last_insert_rowid()"
                    Case "NEWID"
                        ' NEWID gives a blob of 16 random bytes in this stub, where SQL Server
                        ' gives a uniqueidentifier value.
                        If isEmptyCall Then replacement = "randomblob(16)"
                    Case "DB_NAME"
                        If isEmptyCall Then replacement = "'" & databaseName.Replace("'", "''") & "'"
                    Case "CURRENT_TIMESTAMP"
                        result.Add(New Token(TokenKind.Word, "(" & LocalNow & ")"))
                        i += 1
                        Continue While
                    Case "@@IDENTITY"
                        result.Add(New Token(TokenKind.Word, "last_insert_rowid()"))
                        i += 1
                        Continue While
                    Case "@@ROWCOUNT"
                        ' SQLite's changes() counts only the rows changed by the last INSERT,
                        ' UPDATE or DELETE. SQL Server's @@ROWCOUNT is also set by a SELECT, to
                        ' the number of rows it returned.
                        result.Add(New Token(TokenKind.Word, "changes()"))
                        i += 1
                        Continue While
                    Case "ISNULL"
                        If isCall Then t = New Token(TokenKind.Word, "IFNULL")
                    Case "LEN"
                        ' SQLite's LENGTH counts trailing spaces, while SQL Server's LEN leaves
                        ' them out. So LEN('ab  ') gives 2 in SQL Server but 4 here.
                        If isCall Then t = New Token(TokenKind.Word, "LENGTH")
                    Case "TRUNCATE"
                        If nextIndex > 0 AndAlso tokens(nextIndex).IsWord("TABLE") Then
                            ' DELETE FROM keeps SQLite's AUTOINCREMENT counter, so new rows go on
                            ' from the old highest id. SQL Server's TRUNCATE TABLE resets the
                            ' identity column to its seed.
                            result.Add(New Token(TokenKind.Word, "DELETE FROM"))
                            i = nextIndex + 1
                            Continue While
                        End If
                End Select
                If replacement IsNot Nothing Then
                    ' In parentheses, as SQLite takes a function call after DEFAULT only so.
                    result.Add(New Token(TokenKind.Word, "(" & replacement & ")"))
                    i = nextIndex + MatchNames(tokens, nextIndex, "(", ")")
                    Continue While
                End If
            End If

            result.Add(t)
            i += 1
        End While
        Return result
    End Function

    ''' <summary>
    ''' The number of tokens, spaces included, that spell out <paramref name="parts"/> from <paramref name="start"/>
    ''' (names in any case, with or without brackets; symbols as they are), or 0.
    ''' </summary>
    Private Shared Function MatchNames(tokens As List(Of Token), start As Integer, ParamArray parts As String()) As Integer
        Dim i As Integer = start
        For p As Integer = 0 To parts.Length - 1
            If p > 0 Then
                While i < tokens.Count AndAlso tokens(i).Kind = TokenKind.Space
                    i += 1
                End While
            End If
            If i >= tokens.Count Then Return 0
            Dim isSymbol As Boolean = Not Char.IsLetter(parts(p)(0))
            If isSymbol AndAlso Not tokens(i).IsSymbol(parts(p)) Then Return 0
            If Not isSymbol AndAlso Not tokens(i).IsName(parts(p)) Then Return 0
            i += 1
        Next
        Return i - start
    End Function

    Private Shared Function NextSignificant(tokens As List(Of Token), index As Integer) As Integer
        For i As Integer = index + 1 To tokens.Count - 1
            If tokens(i).Kind <> TokenKind.Space Then Return i
        Next
        Return -1
    End Function

    ''' <summary>SELECT [DISTINCT] TOP n / TOP (n) ... becomes SELECT [DISTINCT] ... LIMIT n, at the end of that SELECT's level.</summary>
    Private Shared Function RewriteTop(tokens As List(Of Token)) As List(Of Token)
        Dim result As New List(Of Token)
        Dim limits As New Dictionary(Of Integer, String)
        Dim depth As Integer = 0
        Dim i As Integer = 0
        While i < tokens.Count
            Dim t As Token = tokens(i)
            If t.IsSymbol("(") Then
                depth += 1
            ElseIf t.IsSymbol(")") Then
                If limits.ContainsKey(depth) Then
                    result.Add(New Token(TokenKind.Word, " LIMIT " & limits(depth)))
                    limits.Remove(depth)
                End If
                depth -= 1
            ElseIf t.IsWord("SELECT") Then
                result.Add(t)
                Dim topIndex As Integer = NextSignificant(tokens, i)
                If topIndex > 0 AndAlso (tokens(topIndex).IsWord("DISTINCT") OrElse tokens(topIndex).IsWord("ALL")) Then
                    result.AddRange(tokens.GetRange(i + 1, topIndex - i))
                    i = topIndex
                    topIndex = NextSignificant(tokens, i)
                End If
                If topIndex > 0 AndAlso tokens(topIndex).IsWord("TOP") Then
                    Dim valueIndex As Integer = NextSignificant(tokens, topIndex)
                    Dim valueEnd As Integer = valueIndex
                    If valueIndex > 0 AndAlso tokens(valueIndex).IsSymbol("(") Then
                        Dim level As Integer = 0
                        Do
                            If tokens(valueEnd).IsSymbol("(") Then level += 1
                            If tokens(valueEnd).IsSymbol(")") Then level -= 1
                            valueEnd += 1
                        Loop While level > 0 AndAlso valueEnd < tokens.Count
                    ElseIf valueIndex > 0 Then
                        valueEnd = valueIndex + 1
                    End If
                    If valueIndex > 0 Then
                        limits(depth) = String.Concat(tokens.GetRange(valueIndex, valueEnd - valueIndex).Select(Function(x) x.Text))
                        i = valueEnd
                        Continue While
                    End If
                End If
                i += 1
                Continue While
            End If
            result.Add(t)
            i += 1
        End While
        If limits.ContainsKey(0) Then result.Add(New Token(TokenKind.Word, " LIMIT " & limits(0)))
        Return result
    End Function

    ''' <summary>
    ''' CREATE TABLE: a column with IDENTITY becomes SQLite's <c>INTEGER PRIMARY KEY AUTOINCREMENT</c>, and a table
    ''' PRIMARY KEY constraint on that column alone goes, as SQLite's column already is the key.
    ''' </summary>
    Private Shared Function RewriteIdentity(tokens As List(Of Token)) As List(Of Token)
        Dim open As Integer = tokens.FindIndex(Function(t) t.IsSymbol("("))
        If open < 0 Then Return tokens
        ' The column definitions, split at the commas of the first level.
        Dim elements As New List(Of List(Of Token)) From {New List(Of Token)}
        Dim depth As Integer = 0
        Dim close As Integer = tokens.Count
        For i As Integer = open + 1 To tokens.Count - 1
            Dim t As Token = tokens(i)
            If t.IsSymbol("(") Then depth += 1
            If t.IsSymbol(")") Then
                If depth = 0 Then
                    close = i
                    Exit For
                End If
                depth -= 1
            End If
            If depth = 0 AndAlso t.IsSymbol(",") Then
                elements.Add(New List(Of Token))
            Else
                elements(elements.Count - 1).Add(t)
            End If
        Next

        Dim identityColumn As String = Nothing
        For e As Integer = 0 To elements.Count - 1
            Dim words = Significant(elements(e))
            If words.Count > 1 AndAlso words.Any(Function(w) w.IsWord("IDENTITY")) Then
                identityColumn = words(0).Name
                ' The whole column definition is replaced by the name alone. The declared type,
                ' IDENTITY's seed and increment, and other column constraints are dropped, and ids
                ' start at 1 and step by 1. SQL Server keeps the type and honours the seed and
                ' increment.
                elements(e) = New List(Of Token) From {New Token(TokenKind.Space, " "), words(0),
                    New Token(TokenKind.Word, " INTEGER PRIMARY KEY AUTOINCREMENT")}
            End If
        Next
        If identityColumn Is Nothing Then Return tokens
        elements.RemoveAll(Function(element)
                               Dim words = Significant(element)
                               Dim keyAt As Integer = words.FindIndex(Function(w) w.IsWord("PRIMARY"))
                               If keyAt < 0 OrElse Not (words(0).IsWord("PRIMARY") OrElse words(0).IsWord("CONSTRAINT")) Then Return False
                               Dim columns = words.Skip(keyAt).SkipWhile(Function(w) Not w.IsSymbol("(")).Skip(1).
                                   TakeWhile(Function(w) Not w.IsSymbol(")")).Where(Function(w) Not w.IsWord("ASC") AndAlso Not w.IsWord("DESC")).ToList()
                               Return columns.Count = 1 AndAlso columns(0).IsName(identityColumn)
                           End Function)

        Dim result As New List(Of Token)(tokens.GetRange(0, open + 1))
        For e As Integer = 0 To elements.Count - 1
            If e > 0 Then result.Add(New Token(TokenKind.Symbol, ","))
            result.AddRange(elements(e))
        Next
        result.AddRange(tokens.Skip(close))
        Return result
    End Function

#End Region

End Class
