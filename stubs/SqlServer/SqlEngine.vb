' Stand-in for SQL Server: runs the T-SQL that the library sends on SQLite (Mono.Data.Sqlite), one
' in-memory database shared by every connection. Only the T-SQL forms that the library's own SQL uses
' are rewritten; anything else goes to SQLite as it is, and SQLite's error comes back as the error.
Imports System.Globalization
Imports System.Text
Imports Mono.Data.Sqlite

''' <summary>A statement's result: a result set (Columns and Rows), or a row count for other statements.</summary>
Public Class StatementResult
    Public Columns As List(Of ResultColumn)
    Public Rows As New List(Of Object())
    Public RowCount As Integer
    ''' <summary>The statement's first keyword, for the DONE token's current command.</summary>
    Public Command As String
End Class

''' <summary>A result column with its SQL Server type: the column's declared type, or the type of its values.</summary>
Public Class ResultColumn
    Public Name As String
    Public SqlType As String
    Public Precision As Byte = 18
    Public Scale As Byte
End Class

''' <summary>An error that goes back to the client as a SQL Server error.</summary>
Public Class SqlServerError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Public Class SqlEngine
    Friend Const DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss.fffffff"
    Private Shared ReadOnly Starters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE", "BEGIN", "END", "CREATE", "DROP",
        "WITH", "PRINT", "ALTER", "EXEC", "EXECUTE", "TRUNCATE", "RETURN", "WHILE"}

    Private ReadOnly m_Connection As SqliteConnection
    Public ReadOnly SyncRoot As New Object
    ''' <summary>
    ''' One flag serves the single SQLite connection that every client shares, so a transaction
    ''' begun by any client takes in every other client's statements until it ends. In SQL Server,
    ''' each session has its own transaction.
    ''' </summary>
    Private m_InTransaction As Boolean

    Public Sub New()
        ' The database lives only in memory on this one connection, so its tables and rows are
        ' gone when the process ends. SQL Server keeps them in its database files.
        m_Connection = New SqliteConnection("Data Source=:memory:;Version=3")
        m_Connection.Open()
    End Sub

#Region " Transactions "

    Public Sub BeginTransaction()
        ' A second BEGIN before COMMIT or ROLLBACK throws here, whereas SQL Server lets
        ' transactions nest and counts them in @@TRANCOUNT.
        If m_InTransaction Then Throw New SqlServerError(3902, "A transaction is already open on the stand-in's database.")
        RunOnSqlite("BEGIN")
        m_InTransaction = True
    End Sub

    Public Sub EndTransaction(commit As Boolean)
        ' A ROLLBACK with no open transaction also gets number 3902 and the COMMIT message here.
        ' SQL Server reports that case as 3903 with a ROLLBACK message.
        If Not m_InTransaction Then Throw New SqlServerError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        m_InTransaction = False
        RunOnSqlite(If(commit, "COMMIT", "ROLLBACK"))
    End Sub

    Private Sub RunOnSqlite(sql As String)
        Using cmd As New SqliteCommand(sql, m_Connection)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region " Tokens "

    Friend Enum TokenKind
        Word
        Ident
        Str
        Var
        Num
        Sym
    End Enum

    Friend Class Token
        Public Kind As TokenKind
        Public Text As String
        Public Sub New(kind As TokenKind, text As String)
            Me.Kind = kind
            Me.Text = text
        End Sub
        Public Function [Is](ParamArray words() As String) As Boolean
            Return (Kind = TokenKind.Word OrElse Kind = TokenKind.Sym) AndAlso words.Any(Function(w) String.Equals(w, Text, StringComparison.OrdinalIgnoreCase))
        End Function
        ''' <summary>An identifier without its brackets.</summary>
        Public ReadOnly Property Name As String
            Get
                Return If(Kind = TokenKind.Ident, Text.Substring(1, Text.Length - 2).Replace("]]", "]"), Text)
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Friend Shared Function Tokenize(sql As String) As List(Of Token)
        Dim tokens As New List(Of Token)
        Dim i As Integer = 0
        Dim isWordChar = Function(ch As Char) Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "$"c OrElse ch = "#"c OrElse ch = "@"c
        Do While i < sql.Length
            Dim ch = sql(i)
            Dim start = i
            If Char.IsWhiteSpace(ch) Then
                i += 1
            ElseIf ch = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                i = sql.IndexOf(vbLf, i)
                If i < 0 Then i = sql.Length
            ElseIf ch = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                i = sql.IndexOf("*/", i + 2)
                i = If(i < 0, sql.Length, i + 2)
            ElseIf ch = "'"c OrElse ((ch = "N"c OrElse ch = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c) Then
                If ch <> "'"c Then i += 1
                start = i
                i += 1
                Do While i < sql.Length AndAlso Not (sql(i) = "'"c AndAlso (i + 1 >= sql.Length OrElse sql(i + 1) <> "'"c))
                    i += If(sql(i) = "'"c, 2, 1)
                Loop
                i += 1
                ' A string with no closing quote runs to the end of the batch without an error,
                ' where SQL Server rejects it with error 105.
                tokens.Add(New Token(TokenKind.Str, sql.Substring(start, Math.Min(i, sql.Length) - start)))
            ElseIf ch = "["c OrElse ch = """"c Then
                Dim close As Char = If(ch = "["c, "]"c, """"c)
                ' The identifier ends at the first closing bracket, so a doubled ]] inside
                ' brackets is not read as a single ], as SQL Server reads it.
                i = sql.IndexOf(close, i + 1)
                If i < 0 Then Throw New SqlServerError(105, "Unclosed quotation mark after the character string '" & sql.Substring(start) & "'.")
                i += 1
                tokens.Add(New Token(TokenKind.Ident, "[" & sql.Substring(start + 1, i - start - 2) & "]"))
            ElseIf ch = "@"c Then
                i += 1
                Do While i < sql.Length AndAlso isWordChar(sql(i))
                    i += 1
                Loop
                tokens.Add(New Token(TokenKind.Var, sql.Substring(start, i - start)))
            ElseIf ch = "#"c Then
                Do While i < sql.Length AndAlso isWordChar(sql(i))
                    i += 1
                Loop
                tokens.Add(New Token(TokenKind.Ident, "[" & sql.Substring(start, i - start) & "]"))
            ElseIf Char.IsDigit(ch) OrElse (ch = "."c AndAlso i + 1 < sql.Length AndAlso Char.IsDigit(sql(i + 1))) Then
                Do While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c OrElse
                    ((sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso i + 1 < sql.Length AndAlso (Char.IsDigit(sql(i + 1)) OrElse sql(i + 1) = "-"c)))
                    i += If(sql(i) = "e"c OrElse sql(i) = "E"c, 2, 1)
                Loop
                tokens.Add(New Token(TokenKind.Num, sql.Substring(start, i - start)))
            ElseIf Char.IsLetter(ch) OrElse ch = "_"c Then
                Do While i < sql.Length AndAlso isWordChar(sql(i))
                    i += 1
                Loop
                tokens.Add(New Token(TokenKind.Word, sql.Substring(start, i - start)))
            Else
                Dim two = If(i + 1 < sql.Length, sql.Substring(i, 2), Nothing)
                Dim isTwo = two IsNot Nothing AndAlso {"<=", ">=", "<>", "!=", "||"}.Contains(two)
                i += If(isTwo, 2, 1)
                tokens.Add(New Token(TokenKind.Sym, sql.Substring(start, i - start)))
            End If
        Loop
        Return tokens
    End Function

    ''' <summary>Drops the table hint WITH (NOLOCK), the schema dbo, and the words CLUSTERED and NONCLUSTERED; (MAX) becomes a length.</summary>
    Private Shared Function RemoveSqlServerWords(tokens As List(Of Token)) As List(Of Token)
        Dim result As New List(Of Token)
        Dim i As Integer = 0
        Do While i < tokens.Count
            Dim t = tokens(i)
            Dim nextIs = Function(offset As Integer, word As String) i + offset < tokens.Count AndAlso tokens(i + offset).Is(word)
            If t.Is("WITH") AndAlso nextIs(1, "(") AndAlso nextIs(2, "NOLOCK") AndAlso nextIs(3, ")") Then
                i += 4
            ElseIf (t.Is("dbo") OrElse (t.Kind = TokenKind.Ident AndAlso t.Name.Equals("dbo", StringComparison.OrdinalIgnoreCase))) AndAlso nextIs(1, ".") Then
                i += 2
            ElseIf t.Is("CLUSTERED", "NONCLUSTERED") Then
                i += 1
            ElseIf t.Is("(") AndAlso nextIs(1, "MAX") AndAlso nextIs(2, ")") Then
                result.Add(t) : result.Add(New Token(TokenKind.Num, Integer.MaxValue.ToString)) : result.Add(tokens(i + 2))
                i += 3
            Else
                result.Add(t)
                i += 1
            End If
        Loop
        Return result
    End Function

#End Region

#Region " Statements "

    Private Class Statement
        Public Tokens As List(Of Token)
        Public Condition As List(Of Token)
        Public ThenPart As Statement
        Public ElsePart As Statement
        Public Block As List(Of Statement)
    End Class

    Private Class TokenReader
        Public ReadOnly Tokens As List(Of Token)
        Public Position As Integer
        Public Sub New(tokens As List(Of Token))
            Me.Tokens = tokens
        End Sub
        Public ReadOnly Property Current As Token
            Get
                Return If(Position < Tokens.Count, Tokens(Position), Nothing)
            End Get
        End Property
        Public Function Peek(offset As Integer) As Token
            Return If(Position + offset < Tokens.Count, Tokens(Position + offset), Nothing)
        End Function
    End Class

    Private Function ParseBlock(reader As TokenReader, untilEnd As Boolean) As List(Of Statement)
        Dim statements As New List(Of Statement)
        Do While reader.Current IsNot Nothing
            If reader.Current.Is(";") Then
                reader.Position += 1
            ElseIf reader.Current.Is("END") Then
                If Not untilEnd Then Throw New SqlServerError(156, "Incorrect syntax near the keyword 'END'.")
                reader.Position += 1
                Return statements
            Else
                statements.Add(ParseStatement(reader))
            End If
        Loop
        If untilEnd Then Throw New SqlServerError(102, "Incorrect syntax: BEGIN without END.")
        Return statements
    End Function

    Private Function ParseStatement(reader As TokenReader) As Statement
        Dim first = reader.Current
        If first.Is("BEGIN") AndAlso Not (reader.Peek(1) IsNot Nothing AndAlso reader.Peek(1).Is("TRAN", "TRANSACTION")) Then
            reader.Position += 1
            Return New Statement With {.Block = ParseBlock(reader, True)}
        End If
        If first.Is("IF") Then
            reader.Position += 1
            Dim condition = ReadUntilStarter(reader, Nothing)
            Dim result As New Statement With {.Condition = condition, .ThenPart = ParseStatement(reader)}
            Do While reader.Current IsNot Nothing AndAlso reader.Current.Is(";")
                reader.Position += 1
            Loop
            If reader.Current IsNot Nothing AndAlso reader.Current.Is("ELSE") Then
                reader.Position += 1
                result.ElsePart = ParseStatement(reader)
            End If
            Return result
        End If
        reader.Position += 1
        Dim tokens As New List(Of Token) From {first}
        tokens.AddRange(ReadUntilStarter(reader, first))
        Return New Statement With {.Tokens = tokens}
    End Function

    ''' <summary>Reads a statement's tokens up to the keyword that starts the next statement, at the top level.</summary>
    Private Function ReadUntilStarter(reader As TokenReader, first As Token) As List(Of Token)
        Dim tokens As New List(Of Token)
        Dim depth As Integer = 0
        Dim kind As String = If(first Is Nothing, "IF", first.Text.ToUpperInvariant)
        Do While reader.Current IsNot Nothing
            Dim t = reader.Current
            If depth = 0 Then
                If t.Is(";") OrElse t.Is("END", "ELSE") Then Exit Do
                If t.Kind = TokenKind.Word AndAlso Starters.Contains(t.Text) Then
                    Dim previous = If(tokens.Count > 0, tokens.Last, first)
                    Dim continues As Boolean =
                        (t.Is("SELECT") AndAlso (kind = "INSERT" OrElse (previous IsNot Nothing AndAlso previous.Is("UNION", "ALL", "EXCEPT", "INTERSECT")))) OrElse
                        (t.Is("SET") AndAlso kind = "UPDATE") OrElse
                        (kind = "WITH" AndAlso t.Is("SELECT", "INSERT", "UPDATE", "DELETE"))
                    If Not continues Then Exit Do
                    If kind = "WITH" Then kind = t.Text.ToUpperInvariant
                End If
            End If
            If t.Is("(") Then depth += 1
            If t.Is(")") Then depth -= 1
            tokens.Add(t)
            reader.Position += 1
        Loop
        Return tokens
    End Function

#End Region

#Region " Execution "

    ''' <summary>Runs a batch. Parameters (with their @) and the batch's own variables are bound by name.</summary>
    Public Function Execute(sql As String, parameters As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim results As New List(Of StatementResult)
        Dim variables As New Dictionary(Of String, Object)(parameters, StringComparer.OrdinalIgnoreCase)
        SyncLock SyncRoot
            Dim statements = ParseBlock(New TokenReader(RemoveSqlServerWords(Tokenize(sql))), False)
            For Each s In statements
                Run(s, variables, results)
            Next
        End SyncLock
        Return results
    End Function

    Private Sub Run(statement As Statement, variables As Dictionary(Of String, Object), results As List(Of StatementResult))
        If statement.Block IsNot Nothing Then
            statement.Block.ForEach(Sub(s) Run(s, variables, results))
        ElseIf statement.Condition IsNot Nothing Then
            Dim test As New List(Of Token)(Tokenize("SELECT CASE WHEN"))
            test.AddRange(statement.Condition)
            test.AddRange(Tokenize("THEN 1 ELSE 0 END"))
            Dim chosen = If(CLng(Query(test, variables).Rows(0)(0)) = 1, statement.ThenPart, statement.ElsePart)
            If chosen IsNot Nothing Then Run(chosen, variables, results)
        Else
            Dim tokens = statement.Tokens
            Dim first = tokens(0)
            If first.Is("DECLARE") Then
                DeclareVariables(tokens, variables)
            ElseIf first.Is("SET") Then
                ' A SET that does not assign a variable, such as SET NOCOUNT ON, is dropped
                ' without effect, whereas SQL Server applies the option.
                If tokens.Count > 2 AndAlso tokens(1).Kind = TokenKind.Var AndAlso tokens(2).Is("=") Then
                    variables(tokens(1).Text) = Evaluate(tokens.Skip(3).ToList, variables)
                End If
            ElseIf first.Is("SELECT") AndAlso tokens.Count > 2 AndAlso tokens(1).Kind = TokenKind.Var AndAlso tokens(2).Is("=") Then
                AssignFromSelect(tokens, variables)
            ElseIf first.Is("CREATE") AndAlso tokens.Count > 2 AndAlso tokens(1).Is("TABLE") Then
                CreateTable(tokens, variables, results)
            Else
                results.Add(Query(tokens, variables))
            End If
        End If
    End Sub

    Private Sub DeclareVariables(tokens As List(Of Token), variables As Dictionary(Of String, Object))
        Dim depth As Integer = 0
        For i = 1 To tokens.Count - 1
            If tokens(i).Is("(") Then depth += 1
            If tokens(i).Is(")") Then depth -= 1
            If depth = 0 AndAlso tokens(i).Kind = TokenKind.Var Then
                variables(tokens(i).Text) = DBNull.Value
                Dim equals = tokens.FindIndex(i, Function(t) t.Is("=", ","))
                If equals > 0 AndAlso tokens(equals).Is("=") Then
                    Dim valueEnd = tokens.FindIndex(equals, Function(t) t.Is(","))
                    ' The value is kept as the expression gives it, with no conversion to the
                    ' declared type. So DECLARE @n INT = 2.7 holds 2.7 here but 2 in SQL Server,
                    ' which converts it.
                    variables(tokens(i).Text) = Evaluate(tokens.GetRange(equals + 1, If(valueEnd < 0, tokens.Count, valueEnd) - equals - 1), variables)
                End If
            End If
        Next
    End Sub

    Private Function Evaluate(expression As List(Of Token), variables As Dictionary(Of String, Object)) As Object
        Dim tokens As New List(Of Token) From {New Token(TokenKind.Word, "SELECT")}
        tokens.AddRange(expression)
        Dim result = Query(tokens, variables)
        Return If(result.Rows.Count = 0, DBNull.Value, If(result.Rows(0)(0), DBNull.Value))
    End Function

    ''' <summary>SELECT @a = x, @b = y FROM ...: the variables take the last row's values, and keep theirs when there is none.</summary>
    Private Sub AssignFromSelect(tokens As List(Of Token), variables As Dictionary(Of String, Object))
        Dim names As New List(Of String)
        Dim query As New List(Of Token) From {tokens(0)}
        Dim depth As Integer = 0
        Dim i As Integer = 1
        Do While i < tokens.Count
            Dim t = tokens(i)
            If t.Is("(") Then depth += 1
            If t.Is(")") Then depth -= 1
            If depth = 0 AndAlso t.Kind = TokenKind.Var AndAlso i + 1 < tokens.Count AndAlso tokens(i + 1).Is("=") AndAlso (tokens(i - 1).Is("SELECT", ",")) Then
                names.Add(t.Text)
                i += 2
            Else
                query.Add(t)
                i += 1
            End If
        Loop
        Dim result = Me.Query(query, variables)
        If result.Rows.Any Then
            For c = 0 To names.Count - 1
                variables(names(c)) = If(result.Rows.Last()(c), DBNull.Value)
            Next
        End If
    End Sub

    ''' <summary>
    ''' An IDENTITY column loses its IDENTITY and NOT NULL, and a trigger gives a row that comes without it
    ''' its rowid, so that the column keeps its declared type.
    ''' </summary>
    Private Sub CreateTable(tokens As List(Of Token), variables As Dictionary(Of String, Object), results As List(Of StatementResult))
        Dim table = tokens(2)
        Dim identityColumn As Token = Nothing
        Dim kept As New List(Of Token)
        Dim depth As Integer = 0
        Dim columnStart As Integer = -1
        Dim i As Integer = 0
        Do While i < tokens.Count
            Dim t = tokens(i)
            If t.Is("(") Then depth += 1
            If t.Is(")") Then depth -= 1
            If depth = 1 AndAlso (t.Is("(") OrElse t.Is(",")) Then columnStart = kept.Count + 1
            If depth = 1 AndAlso t.Is("IDENTITY") Then
                identityColumn = kept(columnStart)
                i += 1
                ' The seed and increment in IDENTITY(seed, increment) are skipped, and the trigger
                ' fills the column from rowid. So IDENTITY(100, 5) still gives 1, 2, 3 on a new
                ' table, where SQL Server would give 100, 105, 110.
                If i < tokens.Count AndAlso tokens(i).Is("(") Then i = tokens.FindIndex(i, Function(x) x.Is(")")) + 1
                Continue Do
            End If
            If identityColumn IsNot Nothing AndAlso kept.Count > columnStart AndAlso kept(columnStart) Is identityColumn AndAlso
                depth = 1 AndAlso t.Is("NOT") AndAlso i + 1 < tokens.Count AndAlso tokens(i + 1).Is("NULL") Then
                i += 2
                Continue Do
            End If
            kept.Add(t)
            i += 1
        Loop
        results.Add(Query(kept, variables))
        If identityColumn IsNot Nothing Then
            Dim tableName = "[" & table.Name & "]"
            Dim columnName = "[" & identityColumn.Name & "]"
            RunOnSqlite(String.Format("CREATE TRIGGER [{0}_identity] AFTER INSERT ON {1} WHEN NEW.{2} IS NULL BEGIN UPDATE {1} SET {2} = NEW.rowid WHERE rowid = NEW.rowid; END", table.Name, tableName, columnName))
        End If
    End Sub

    Private Function Query(tokens As List(Of Token), variables As Dictionary(Of String, Object)) As StatementResult
        Dim rewritten = Rewrite(tokens)
        ' Variables go to SQLite as @v0, @v1 ...: T-SQL names may hold characters (#) that SQLite's don't.
        Dim names = rewritten.Where(Function(t) t.Kind = TokenKind.Var).Select(Function(t) t.Text).Distinct(StringComparer.OrdinalIgnoreCase).ToList
        Dim sql = String.Join(" ", rewritten.Select(Function(t) If(t.Kind = TokenKind.Var, "@v" & names.FindIndex(Function(n) n.Equals(t.Text, StringComparison.OrdinalIgnoreCase)), t.Text)))
        Dim result As New StatementResult With {.Command = tokens(0).Text.ToUpperInvariant}
        If result.Command = "WITH" Then result.Command = If(tokens.FirstOrDefault(Function(t) t.Is("INSERT", "UPDATE", "DELETE")), tokens(0)).Text.ToUpperInvariant
        Try
            Using cmd As New SqliteCommand(sql, m_Connection)
                For i = 0 To names.Count - 1
                    Dim value As Object = Nothing
                    If Not variables.TryGetValue(names(i), value) Then Throw New SqlServerError(137, "Must declare the scalar variable """ & names(i) & """.")
                    cmd.Parameters.Add(New SqliteParameter("@v" & i, ToSqlite(value)))
                Next
                Using reader = cmd.ExecuteReader()
                    If reader.FieldCount > 0 Then
                        ReadResultSet(reader, result)
                    Else
                        result.RowCount = Math.Max(reader.RecordsAffected, 0)
                    End If
                End Using
            End Using
        Catch ex As SqliteException
            ' Only a missing table gets a SQL Server number, 208. Every other SQLite error comes
            ' back as 50000, where SQL Server gives each kind of error its own number.
            Throw New SqlServerError(If(ex.Message.Contains("no such table"), 208, 50000), ex.Message.Replace(vbLf, ": ") & " (SQL: " & sql & ")")
        End Try
        Return result
    End Function

    Private Shared Sub ReadResultSet(reader As SqliteDataReader, result As StatementResult)
        Dim declared = Enumerable.Range(0, reader.FieldCount).Select(Function(i) NormaliseType(reader.GetDataTypeName(i))).ToList
        result.Columns = Enumerable.Range(0, reader.FieldCount).Select(Function(i) New ResultColumn With {.Name = reader.GetName(i), .SqlType = declared(i).Item1, .Precision = declared(i).Item2, .Scale = declared(i).Item3}).ToList
        Dim raw As New List(Of Object())
        Do While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            For i = 0 To reader.FieldCount - 1
                Try
                    values(i) = reader.GetValue(i)
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException
                    values(i) = reader.GetString(i)
                End Try
            Next
            raw.Add(values)
        Loop
        For c = 0 To result.Columns.Count - 1
            Dim column = result.Columns(c)
            If column.SqlType Is Nothing Then column.SqlType = TypeOfValues(raw.Select(Function(r) r(c)))
        Next
        result.Rows = raw.Select(Function(r) r.Select(Function(v, c) FromSqlite(v, result.Columns(c))).ToArray).ToList
        result.RowCount = result.Rows.Count
    End Sub

    ''' <summary>A declared type as (SQL Server type, precision, scale); Nothing for an expression's column.</summary>
    Private Shared Function NormaliseType(declared As String) As Tuple(Of String, Byte, Byte)
        If String.IsNullOrEmpty(declared) OrElse {"INTEGER", "REAL", "TEXT", "BLOB", "NULL", "NUMERIC"}.Contains(declared) Then Return Tuple.Create(Of String, Byte, Byte)(Nothing, 18, 0)
        Dim text = declared.Replace("[", "").Replace("]", "").ToLowerInvariant
        Dim open = text.IndexOf("("c)
        Dim name = If(open < 0, text, text.Substring(0, open)).Trim
        Dim args = If(open < 0, {}, text.Substring(open + 1).TrimEnd(")"c, " "c).Split(","c).Select(Function(a) a.Trim).ToArray)
        Select Case name
            Case "money" : Return Tuple.Create(Of String, Byte, Byte)("decimal", 19, 4)
            Case "smallmoney" : Return Tuple.Create(Of String, Byte, Byte)("decimal", 10, 4)
            Case "decimal", "numeric"
                Return Tuple.Create(Of String, Byte, Byte)("decimal", If(args.Length > 0, CByte(args(0)), CByte(18)), If(args.Length > 1, CByte(args(1)), CByte(0)))
            Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "xml", "sysname" : Return Tuple.Create(Of String, Byte, Byte)("nvarchar", 0, 0)
            Case "binary", "varbinary", "image", "rowversion", "timestamp" : Return Tuple.Create(Of String, Byte, Byte)("varbinary", 0, 0)
            Case "smalldatetime" : Return Tuple.Create(Of String, Byte, Byte)("datetime", 0, 0)
            Case Else : Return Tuple.Create(Of String, Byte, Byte)(name, 0, 0)
        End Select
    End Function

    Private Shared Function TypeOfValues(values As IEnumerable(Of Object)) As String
        Dim present = values.Where(Function(v) v IsNot Nothing AndAlso v IsNot DBNull.Value).ToList
        If Not present.Any Then Return "int"
        If present.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer) Then
            Return If(present.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), "int", "bigint")
        End If
        If present.All(Function(v) TypeOf v Is Double OrElse TypeOf v Is Long OrElse TypeOf v Is Integer) Then Return "float"
        If present.All(Function(v) TypeOf v Is Byte()) Then Return "varbinary"
        If present.All(Function(v) TypeOf v Is Boolean) Then Return "bit"
        If present.All(Function(v) TypeOf v Is DateTime) Then Return "datetime2"
        Return "nvarchar"
    End Function

    ''' <summary>A parameter's value as SQLite stores it: dates and GUIDs as text in one fixed form.</summary>
    Friend Shared Function ToSqlite(value As Object) As Object
        If value Is Nothing OrElse value Is DBNull.Value Then Return DBNull.Value
        If TypeOf value Is Boolean Then Return If(CBool(value), 1L, 0L)
        If TypeOf value Is DateTime Then Return DirectCast(value, DateTime).ToString(DATE_FORMAT, CultureInfo.InvariantCulture)
        If TypeOf value Is DateTimeOffset Then Return DirectCast(value, DateTimeOffset).DateTime.ToString(DATE_FORMAT, CultureInfo.InvariantCulture)
        If TypeOf value Is Guid Then Return DirectCast(value, Guid).ToString("D")
        If TypeOf value Is Decimal OrElse TypeOf value Is Single Then Return Convert.ToDouble(value)
        If TypeOf value Is Byte OrElse TypeOf value Is Short OrElse TypeOf value Is Integer Then Return Convert.ToInt64(value)
        Return value
    End Function

    ''' <summary>A value read from SQLite, as the column's SQL Server type gives it.</summary>
    Private Shared Function FromSqlite(value As Object, column As ResultColumn) As Object
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
        Dim invariant = CultureInfo.InvariantCulture
        Select Case column.SqlType
            Case "int" : Return Convert.ToInt32(value, invariant)
            Case "bigint" : Return Convert.ToInt64(value, invariant)
            Case "smallint" : Return Convert.ToInt16(value, invariant)
            Case "tinyint" : Return Convert.ToByte(value, invariant)
            Case "bit" : Return If(TypeOf value Is String, Boolean.Parse(CStr(value)), Convert.ToInt64(value, invariant) <> 0)
            Case "decimal" : Return Math.Round(Convert.ToDecimal(value, invariant), column.Scale)
            Case "float" : Return Convert.ToDouble(value, invariant)
            Case "real" : Return Convert.ToSingle(value, invariant)
            Case "datetime", "datetime2", "date"
                Dim result = If(TypeOf value Is DateTime, DirectCast(value, DateTime), DateTime.Parse(CStr(value), invariant))
                Return If(column.SqlType = "date", result.Date, result)
            Case "uniqueidentifier"
                If TypeOf value Is Guid Then Return value
                If TypeOf value Is Byte() Then Return New Guid(DirectCast(value, Byte()))
                Return New Guid(CStr(value))
            Case "varbinary" : Return If(TypeOf value Is Byte(), value, Encoding.UTF8.GetBytes(Convert.ToString(value, invariant)))
            Case Else
                column.SqlType = "nvarchar"
                If TypeOf value Is DateTime Then Return DirectCast(value, DateTime).ToString(DATE_FORMAT, invariant)
                Return Convert.ToString(value, invariant)
        End Select
    End Function

#End Region

#Region " Rewriting "

    ''' <summary>Rewrites the T-SQL forms that SQLite lacks into SQLite's own.</summary>
    Private Function Rewrite(tokens As List(Of Token)) As List(Of Token)
        Dim result As New List(Of Token)(tokens)
        Dim i As Integer = 0
        Do While i < result.Count
            Dim t = result(i)
            Dim callEnd = If(i + 1 < result.Count AndAlso result(i + 1).Is("("), MatchingParen(result, i + 1), -1)
            If t.Is("TOP") AndAlso i > 0 AndAlso result(i - 1).Is("SELECT", "DISTINCT") Then
                Dim countEnd = If(result(i + 1).Is("("), MatchingParen(result, i + 1), i + 1)
                Dim count = result.GetRange(i + 1, countEnd - i).ToList
                result.RemoveRange(i, countEnd - i + 1)
                Dim depth As Integer = 0
                Dim groupEnd As Integer = i
                Do While groupEnd < result.Count AndAlso Not (depth = 0 AndAlso result(groupEnd).Is(")"))
                    If result(groupEnd).Is("(") Then depth += 1
                    If result(groupEnd).Is(")") Then depth -= 1
                    groupEnd += 1
                Loop
                result.InsertRange(groupEnd, {New Token(TokenKind.Word, "LIMIT")}.Concat(count))
                Continue Do
            ElseIf t.Is("CAST") AndAlso callEnd > 0 AndAlso result(callEnd - 2).Is("AS") AndAlso result(callEnd - 1).Is("UniqueIdentifier", "DateTime", "BIT") Then
                Dim inner = result.GetRange(i + 2, callEnd - i - 4)
                Dim target = result(callEnd - 1).Text.ToUpperInvariant
                Dim replacement As List(Of Token)
                If inner.Count = 1 AndAlso inner(0).Kind = TokenKind.Str Then
                    Dim text = inner(0).Text.Substring(1, inner(0).Text.Length - 2).Replace("''", "'")
                    Dim value As Object = If(target = "BIT", CObj(Boolean.Parse(text)), If(target = "DATETIME", CObj(DateTime.Parse(text, CultureInfo.InvariantCulture)), CObj(New Guid(text))))
                    replacement = New List(Of Token) From {Literal(ToSqlite(value))}
                ElseIf target = "BIT" Then
                    replacement = Tokenize("CAST(").Concat(inner).Concat(Tokenize("AS INTEGER)")).ToList
                Else
                    replacement = inner
                End If
                result.RemoveRange(i, callEnd - i + 1)
                result.InsertRange(i, replacement)
            ElseIf t.Is("OBJECT_ID") AndAlso callEnd > 0 Then
                Dim name = result(i + 2).Text.Trim("'"c).Replace("tempdb..", "").Split("."c).Last.Trim("["c, "]"c)
                result.RemoveRange(i, callEnd - i + 1)
                result.InsertRange(i, Tokenize("(SELECT rowid FROM sqlite_master WHERE type IN ('table', 'view') AND lower(name) = lower(" & Literal(name).Text & "))"))
            ElseIf t.Is("IDENT_CURRENT") AndAlso callEnd > 0 Then
                Dim name = result(i + 2).Text.Trim("'"c).Split("."c).Last.Trim("["c, "]"c)
                result.RemoveRange(i, callEnd - i + 1)
                ' MAX(rowid) counts only the rows still present, so it drops after the newest rows
                ' are deleted. SQL Server's IDENT_CURRENT keeps the last value it generated.
                result.InsertRange(i, Tokenize("(SELECT MAX(rowid) FROM [" & name & "])"))
            ElseIf t.Is("SCOPE_IDENTITY") AndAlso callEnd > 0 Then
                result.RemoveRange(i, callEnd - i + 1)
                ' last_insert_rowid() covers the whole shared connection and any table. It gives
                ' the rowid of whichever client inserted last, even into a table without IDENTITY,
                ' and @@IDENTITY below maps the same way. SQL Server's SCOPE_IDENTITY gives only
                ' the session's own identity values, and NULL otherwise.
                result.InsertRange(i, Tokenize("last_insert_rowid()"))
            ElseIf t.Kind = TokenKind.Var AndAlso t.Text.Equals("@@IDENTITY", StringComparison.OrdinalIgnoreCase) Then
                result.RemoveAt(i)
                result.InsertRange(i, Tokenize("last_insert_rowid()"))
            ElseIf t.Is("GETDATE", "GETUTCDATE") AndAlso callEnd > 0 Then
                Dim modifier = If(t.Is("GETDATE"), ", 'localtime'", "")
                result.RemoveRange(i, callEnd - i + 1)
                result.InsertRange(i, Tokenize("(strftime('%Y-%m-%d %H:%M:%f', 'now'" & modifier & ") || '0000')"))
            ElseIf t.Is("+") AndAlso ((i > 0 AndAlso result(i - 1).Kind = TokenKind.Str) OrElse (i + 1 < result.Count AndAlso result(i + 1).Kind = TokenKind.Str)) Then
                result(i) = New Token(TokenKind.Sym, "||")
            End If
            i += 1
        Loop
        Return result
    End Function

    Private Shared Function MatchingParen(tokens As List(Of Token), open As Integer) As Integer
        Dim depth As Integer = 0
        For i = open To tokens.Count - 1
            If tokens(i).Is("(") Then depth += 1
            If tokens(i).Is(")") Then depth -= 1
            If depth = 0 Then Return i
        Next
        Throw New SqlServerError(102, "Incorrect syntax: unclosed parenthesis.")
    End Function

    Private Shared Function Literal(value As Object) As Token
        If TypeOf value Is String Then Return New Token(TokenKind.Str, "'" & CStr(value).Replace("'", "''") & "'")
        Return New Token(TokenKind.Num, Convert.ToString(value, CultureInfo.InvariantCulture))
    End Function

#End Region

End Class
