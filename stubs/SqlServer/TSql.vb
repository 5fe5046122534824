' The T-SQL side of the stand-in: a SQLite database, a batch splitter and the rewrites of the
' T-SQL forms the e-invoice program sends, so that SQLite runs them.

''' <summary>What one statement gave: a result set (Names set), a row count (Count >= 0), or nothing.</summary>
Class Result
    Public Names As List(Of String)
    Public Types As List(Of String) ' int, bigint, float, bit, datetime, varbinary, nvarchar
    Public Rows As New List(Of Object())
    Public Count As Long = -1
    Public Cmd As Integer = &HC1 ' DONE CurCmd: SELECT C1, INSERT C3, DELETE C4, UPDATE C5

    Function Col(name As String) As Integer
        Return Names.FindIndex(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

''' <summary>One SQLite file. Callers lock it for a whole request.</summary>
Class Db
    Public ReadOnly Name As String
    Private ReadOnly Conn As SqliteConnection

    Sub New(file As String, tables As String())
        Name = Path.GetFileNameWithoutExtension(file)
        Conn = New SqliteConnection("Data Source=" & file)
        Conn.Open()
        For Each t In tables
            Run("CREATE TABLE IF NOT EXISTS " & t, Nothing)
        Next
    End Sub

    ''' <summary>Runs one statement with its parameters bound; a result set when it has columns.</summary>
    Function Run(sql As String, params As IDictionary(Of String, Object)) As Result
        Using cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            If params IsNot Nothing Then
                For Each kv In params
                    cmd.Parameters.Add(New SqliteParameter(kv.Key, ToSqlite(kv.Value)))
                Next
            End If
            Using r = cmd.ExecuteReader()
                Dim res As New Result()
                If r.FieldCount = 0 Then
                    res.Count = r.RecordsAffected
                    Return res
                End If
                res.Names = New List(Of String)
                Dim decl As New List(Of String)
                For i = 0 To r.FieldCount - 1
                    res.Names.Add(r.GetName(i))
                    decl.Add(r.GetDataTypeName(i))
                Next
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    For i = 0 To r.FieldCount - 1
                        Try
                            row(i) = r.GetValue(i)
                        Catch ex As FormatException ' a DATETIME column holding text that is no date
                            row(i) = DBNull.Value
                        End Try
                    Next
                    res.Rows.Add(row)
                End While
                res.Types = Enumerable.Range(0, decl.Count).Select(Function(i) TdsType(decl(i), res.Rows.Select(Function(row) row(i)))).ToList()
                Return res
            End Using
        End Using
    End Function

    Function Scalar(sql As String, params As IDictionary(Of String, Object)) As Object
        Dim r = Run(sql, params)
        Return If(r.Rows.Count = 0, DBNull.Value, r.Rows(0)(0))
    End Function

    ''' <summary>The TDS type of a column: from its declared SQLite type, else from its values.</summary>
    Private Shared Function TdsType(decl As String, values As IEnumerable(Of Object)) As String
        Dim d = decl.ToUpperInvariant(), present = values.Where(Function(v) Not IsDBNull(v)).ToList()
        Dim bigInts = present.Any(Function(v) (TypeOf v Is Long) AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue))
        If d = "" Then
            Dim kinds = present.Select(Function(v) If(TypeOf v Is Integer, GetType(Long), v.GetType())).Distinct().ToList()
            If kinds.Count <> 1 Then Return "nvarchar"
            Select Case kinds(0)
                Case GetType(Long) : d = "INT"
                Case GetType(Double) : d = "FLOAT"
                Case GetType(Byte()) : d = "BLOB"
                Case GetType(Boolean) : d = "BIT"
                Case GetType(DateTime) : d = "DATETIME"
                Case Else : Return "nvarchar"
            End Select
        End If
        If d.Contains("DATE") OrElse d.Contains("TIME") Then Return "datetime"
        If d.Contains("BIT") OrElse d.Contains("BOOL") Then Return "bit"
        If d.Contains("BIGINT") OrElse (d.Contains("INT") AndAlso bigInts) Then Return "bigint"
        If d.Contains("INT") Then Return "int"
        ' DECIMAL, NUMERIC and MONEY columns are sent as float, so clients get a Double where SQL
        ' Server sends an exact decimal or money value.
        If {"FLOA", "REAL", "DOUB", "DEC", "NUM", "MONEY"}.Any(Function(k) d.Contains(k)) Then Return "float"
        If d.Contains("BINARY") OrElse d.Contains("BLOB") OrElse d.Contains("IMAGE") Then Return "varbinary"
        Return "nvarchar"
    End Function

    ''' <summary>Values as SQLite stores them: dates as 'yyyy-MM-dd HH:mm:ss' text, bits as 0/1.</summary>
    Private Shared Function ToSqlite(v As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
        If TypeOf v Is Guid OrElse TypeOf v Is TimeSpan Then Return v.ToString()
        Return v
    End Function
End Class

''' <summary>A token of T-SQL: s string (Text re-quoted for SQLite), w word, v @variable, n number, x binary, p punctuation.</summary>
Class Tok
    Public Kind As Char
    Public Text As String
    Public Value As String

    Sub New(kind As Char, text As String, Optional value As String = Nothing)
        Me.Kind = kind : Me.Text = text : Me.Value = value
    End Sub

    Shared Function Literal(s As String) As Tok
        Return New Tok("s"c, "'" & s.Replace("'", "''") & "'", s)
    End Function

    Function Is_(s As String) As Boolean
        Return Kind <> "s"c AndAlso String.Equals(Text, s, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

''' <summary>A statement: plain tokens, or IF Cond Then_ [ELSE Else_].</summary>
Class Stmt
    Public Toks As New List(Of Tok)
    Public Cond As List(Of Tok)
    Public Then_ As Stmt
    Public Else_ As Stmt
End Class

''' <summary>Runs one request: its statements in order, collecting Results; the first failure throws.</summary>
Class Runner
    Public ReadOnly Db As Db
    Public ReadOnly Params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Results As New List(Of Result)
    Private Shared ReadOnly Starters As New HashSet(Of String)({"select", "insert", "update", "delete", "exec", "execute", "if", "create", "drop", "alter", "with"}, StringComparer.OrdinalIgnoreCase)

    Sub New(db As Db)
        Me.Db = db
    End Sub

    Sub RunBatch(sql As String)
        Dim t = Rewrite(Tokenize(sql)), i = 0
        Do
            Dim s = ParseStmt(t, i)
            If s Is Nothing Then Exit Do
            RunStmt(s)
        Loop
    End Sub

    Private Sub RunStmt(s As Stmt)
        If s Is Nothing Then Return
        If s.Cond IsNot Nothing Then
            Dim yes = CLng(Db.Scalar("select case when " & Render(s.Cond) & " then 1 else 0 end", Params)) = 1
            RunStmt(If(yes, s.Then_, s.Else_))
            Return
        End If
        Dim first = s.Toks(0)
        If first.Is_("exec") OrElse first.Is_("execute") Then
            ExecStatement(s.Toks)
        ElseIf first.Is_("set") Then
            ' SET statements have no effect here. After SET NOCOUNT ON, later statements still
            ' report their row counts, which SQL Server would leave out.
            Results.Add(New Result()) ' SET NOCOUNT ON and the like: nothing to do
        Else
            Dim r = Db.Run(Render(If(first.Is_("select"), TopToLimit(s.Toks), s.Toks)), Params)
            Dim cmd = Array.IndexOf({"insert", "delete", "update"}, first.Text.ToLowerInvariant())
            If r.Names Is Nothing Then
                If cmd < 0 Then r.Count = -1 Else r.Cmd = &HC3 + cmd
            Else
                r.Count = r.Rows.Count
            End If
            Results.Add(r)
        End If
    End Sub

    ''' <summary>EXEC name arg, ... where an arg is [@name =] a literal, NULL or an @parameter of the request.</summary>
    Private Sub ExecStatement(t As List(Of Tok))
        Dim i = 1
        Dim name = t(i).Text
        While i + 2 < t.Count AndAlso t(i + 1).Is_(".")
            i += 2 : name = t(i).Text
        End While
        Dim positional As New List(Of Object), named As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each arg In SplitCommas(t.Skip(i + 1).ToList())
            If arg.Count = 0 Then Continue For
            If arg.Count > 2 AndAlso arg(0).Kind = "v"c AndAlso arg(1).Is_("=") Then
                named(arg(0).Text) = ArgValue(arg.Skip(2).ToList())
            Else
                positional.Add(ArgValue(arg))
            End If
        Next
        CallProc(name.Trim("["c, "]"c, """"c), positional, named)
    End Sub

    Private Function ArgValue(a As List(Of Tok)) As Object
        If a.Count > 1 AndAlso (a.Last().Is_("output") OrElse a.Last().Is_("out")) Then a.RemoveAt(a.Count - 1)
        Dim neg = a.Count = 2 AndAlso a(0).Is_("-")
        If neg Then a.RemoveAt(0)
        If a.Count <> 1 Then Throw New Exception("Incorrect syntax near '" & Render(a) & "'.")
        Dim k = a(0)
        Select Case k.Kind
            Case "s"c : Return k.Value
            ' An @variable the request did not supply gives NULL here, where SQL Server fails with
            ' a must-declare-the-variable error.
            Case "v"c : Return If(Params.ContainsKey(k.Text), Params(k.Text), DBNull.Value)
            Case "x"c : Return Enumerable.Range(0, (k.Text.Length - 3) \ 2).Select(Function(j) Convert.ToByte(k.Text.Substring(2 + 2 * j, 2), 16)).ToArray()
            Case "n"c
                If k.Text.Contains(".") OrElse k.Text.ToLowerInvariant().Contains("e") Then Return If(neg, -1, 1) * Double.Parse(k.Text, CultureInfo.InvariantCulture)
                Return If(neg, -1, 1) * Long.Parse(k.Text, CultureInfo.InvariantCulture)
        End Select
        If k.Is_("null") OrElse k.Is_("default") Then Return DBNull.Value
        Return k.Text ' a bare word, as T-SQL takes it for a string
    End Function

    ''' <summary>Calls one of the stand-in's procedures; positional args fill its parameters in order.</summary>
    Sub CallProc(name As String, positional As List(Of Object), named As Dictionary(Of String, Object))
        Dim p As Proc = Nothing
        If Not Procedures.All.TryGetValue(name, p) Then Throw New Exception("Could not find stored procedure '" & name & "'.")
        Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To p.Names.Length - 1
            args(p.Names(i)) = If(i < positional.Count, positional(i), DBNull.Value)
        Next
        For Each kv In named
            args(If(kv.Key.StartsWith("@"), kv.Key, "@" & kv.Key)) = kv.Value
        Next
        p.Body(Db, args, Results)
    End Sub

    ' ---- tokens ----

    Private Shared Function At(s As String, i As Integer) As Char
        Return If(i < s.Length, s(i), ChrW(0))
    End Function

    Shared Function Tokenize(s As String) As List(Of Tok)
        Dim t As New List(Of Tok), i = 0
        While i < s.Length
            Dim c = s(i), j = i + 1
            If Char.IsWhiteSpace(c) Then
            ElseIf c = "-"c AndAlso At(s, j) = "-"c Then
                While j < s.Length AndAlso s(j) <> vbLf : j += 1 : End While
            ElseIf c = "/"c AndAlso At(s, j) = "*"c Then
                j = s.IndexOf("*/", j + 1) : j = If(j < 0, s.Length, j + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso At(s, j) = "'"c) Then
                If c <> "'"c Then j += 1
                Dim sb As New StringBuilder()
                While j < s.Length AndAlso Not (s(j) = "'"c AndAlso At(s, j + 1) <> "'"c)
                    sb.Append(s(j))
                    j += If(s(j) = "'"c, 2, 1)
                End While
                t.Add(Tok.Literal(sb.ToString()))
                j += 1
            ElseIf c = "0"c AndAlso (At(s, j) = "x"c OrElse At(s, j) = "X"c) Then
                j += 1
                While j < s.Length AndAlso Uri.IsHexDigit(s(j)) : j += 1 : End While
                Dim hex = s.Substring(i + 2, j - i - 2)
                t.Add(New Tok("x"c, "x'" & If(hex.Length Mod 2 = 1, "0", "") & hex & "'"))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(At(s, j))) Then
                While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c OrElse
                    ((s(j) = "e"c OrElse s(j) = "E"c) AndAlso (Char.IsDigit(At(s, j + 1)) OrElse ((At(s, j + 1) = "-"c OrElse At(s, j + 1) = "+"c) AndAlso Char.IsDigit(At(s, j + 2))))))
                    j += If(Char.IsDigit(s(j)) OrElse s(j) = "."c OrElse Char.IsDigit(s(j + 1)), 1, 2)
                End While
                t.Add(New Tok("n"c, s.Substring(i, j - i)))
            ElseIf c = "["c OrElse c = """"c Then
                j = s.IndexOf(If(c = "["c, "]"c, """"c), j) + 1
                If j = 0 Then j = s.Length
                t.Add(New Tok("w"c, s.Substring(i, j - i)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".IndexOf(s(j)) >= 0) : j += 1 : End While
                t.Add(New Tok(If(c = "@"c, "v"c, "w"c), s.Substring(i, j - i)))
            Else
                Dim two = s.Substring(i, Math.Min(2, s.Length - i))
                If {"<>", "<=", ">=", "!=", "||", "!<", "!>"}.Contains(two) Then j += 1
                t.Add(New Tok("p"c, s.Substring(i, j - i)))
            End If
            i = j
        End While
        Return t
    End Function

    Shared Function Render(t As IEnumerable(Of Tok)) As String
        Return String.Join(" ", t.Select(Function(k) k.Text))
    End Function

    ''' <summary>The T-SQL forms turned into SQLite ones.</summary>
    Shared Function Rewrite(t As List(Of Tok)) As List(Of Tok)
        ' GETDATE() and SYSDATETIME() become the local time to whole seconds, while SQL Server
        ' returns fractions of a second.
        Dim now = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        For i = t.Count - 1 To 0 Step -1
            If i >= t.Count Then Continue For
            Dim nx = If(i + 1 < t.Count, t(i + 1), New Tok("p"c, ""))
            If t(i).Is_("(") AndAlso i + 2 < t.Count AndAlso t(i + 1).Is_("nolock") AndAlso t(i + 2).Is_(")") Then
                t.RemoveRange(i, 3) ' with(nolock), (nolock)
                If i > 0 AndAlso t(i - 1).Is_("with") Then t.RemoveAt(i - 1)
            ElseIf (t(i).Is_("dbo") OrElse t(i).Is_("[dbo]")) AndAlso nx.Is_(".") Then
                t.RemoveRange(i, 2)
            ElseIf (t(i).Is_("getdate") OrElse t(i).Is_("sysdatetime")) AndAlso nx.Is_("(") AndAlso i + 2 < t.Count AndAlso t(i + 2).Is_(")") Then
                t.RemoveRange(i, 3)
                t.Insert(i, Tok.Literal(now))
            ElseIf t(i).Is_("isnull") AndAlso nx.Is_("(") Then
                t(i) = New Tok("w"c, "ifnull")
            ElseIf t(i).Is_("len") AndAlso nx.Is_("(") Then
                ' SQLite's length counts trailing spaces, which SQL Server's LEN leaves out, so
                ' results can differ for padded strings.
                t(i) = New Tok("w"c, "length")
            ElseIf t(i).Is_("convert") AndAlso nx.Is_("(") Then
                ConvertToCast(t, i)
            ElseIf t(i).Is_("+") AndAlso (nx.Kind = "s"c OrElse (i > 0 AndAlso t(i - 1).Kind = "s"c)) Then
                t(i) = New Tok("p"c, "||")
            End If
        Next
        Return t
    End Function

    ''' <summary>convert(type, expr [, style]) at i becomes cast(expr as type).</summary>
    Private Shared Sub ConvertToCast(t As List(Of Tok), i As Integer)
        Dim close = Match(t, i + 1)
        Dim parts = SplitCommas(t.GetRange(i + 2, close - i - 2))
        If parts.Count < 2 OrElse parts(0).Count = 0 Then Return
        Dim ty = parts(0)(0).Text.Trim("["c, "]"c).ToLowerInvariant()
        ' The style argument of CONVERT is dropped, and every type except the integer and real
        ' ones becomes text, so date formats chosen by a style are not applied.
        Dim sqliteType = If(ty.Contains("int") OrElse ty = "bit", "integer", If({"float", "real", "decimal", "numeric", "money"}.Contains(ty), "real", "text"))
        Dim repl As New List(Of Tok) From {New Tok("w"c, "cast"), New Tok("p"c, "(")}
        repl.AddRange(parts(1))
        repl.Add(New Tok("w"c, "as")) : repl.Add(New Tok("w"c, sqliteType)) : repl.Add(New Tok("p"c, ")"))
        t.RemoveRange(i, close - i + 1)
        t.InsertRange(i, repl)
    End Sub

    ''' <summary>The index of the parenthesis closing the one at open.</summary>
    Private Shared Function Match(t As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For j = open To t.Count - 1
            If t(j).Is_("(") Then depth += 1
            If t(j).Is_(")") Then depth -= 1
            If depth = 0 Then Return j
        Next
        Return t.Count - 1
    End Function

    Private Shared Function SplitCommas(t As List(Of Tok)) As List(Of List(Of Tok))
        Dim parts As New List(Of List(Of Tok)) From {New List(Of Tok)}, depth = 0
        For Each k In t
            If k.Is_("(") Then depth += 1
            If k.Is_(")") Then depth -= 1
            If depth = 0 AndAlso k.Is_(",") Then parts.Add(New List(Of Tok)) Else parts.Last().Add(k)
        Next
        Return parts
    End Function

    ''' <summary>SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n.</summary>
    Private Shared Function TopToLimit(t As List(Of Tok)) As List(Of Tok)
        Dim i = If(t.Count > 1 AndAlso t(1).Is_("distinct"), 2, 1)
        If i + 1 >= t.Count OrElse Not t(i).Is_("top") Then Return t
        Dim r = New List(Of Tok)(t)
        Dim paren = r(i + 1).Is_("(")
        Dim n = r(i + If(paren, 2, 1))
        r.RemoveRange(i, If(paren, 4, 2))
        r.Add(New Tok("w"c, "limit")) : r.Add(n)
        Return r
    End Function

    ' ---- statements ----

    Private Shared Function IsStarter(t As List(Of Tok), i As Integer) As Boolean
        Return t(i).Kind = "w"c AndAlso Starters.Contains(t(i).Text) AndAlso Not (t(i).Is_("with") AndAlso i + 1 < t.Count AndAlso t(i + 1).Is_("("))
    End Function

    ''' <summary>The next statement from i: it ends at ';', at a statement keyword outside parentheses, or at the ELSE of an IF.</summary>
    Private Shared Function ParseStmt(t As List(Of Tok), ByRef i As Integer) As Stmt
        While i < t.Count AndAlso (t(i).Is_(";") OrElse t(i).Is_("else"))
            i += 1
        End While
        If i >= t.Count Then Return Nothing
        Dim s As New Stmt()
        Dim depth = 0
        If t(i).Is_("if") Then
            s.Cond = New List(Of Tok)
            i += 1
            While i < t.Count AndAlso Not (depth = 0 AndAlso s.Cond.Count > 0 AndAlso IsStarter(t, i))
                If t(i).Is_("(") Then depth += 1
                If t(i).Is_(")") Then depth -= 1
                s.Cond.Add(t(i)) : i += 1
            End While
            s.Then_ = ParseStmt(t, i)
            If i < t.Count AndAlso t(i).Is_("else") Then
                i += 1
                s.Else_ = ParseStmt(t, i)
            End If
            Return s
        End If
        Dim caseDepth = 0
        Dim absorb = t(i).Is_("insert") OrElse t(i).Is_("create") OrElse t(i).Is_("with") ' INSERT ... SELECT, WITH x AS (...) SELECT
        While i < t.Count
            Dim k = t(i)
            If depth = 0 AndAlso s.Toks.Count > 0 Then
                If k.Is_(";") OrElse (caseDepth = 0 AndAlso k.Is_("else")) Then Exit While
                If k.Is_("values") Then absorb = False
                If IsStarter(t, i) Then
                    Dim prev = s.Toks.Last()
                    If prev.Is_("union") OrElse prev.Is_("all") OrElse prev.Is_("except") OrElse prev.Is_("intersect") Then
                    ElseIf absorb AndAlso (k.Is_("select") OrElse s.Toks(0).Is_("with")) Then
                        absorb = False
                    Else
                        Exit While
                    End If
                End If
            End If
            If k.Is_("(") Then depth += 1
            If k.Is_(")") Then depth -= 1
            If k.Is_("case") Then caseDepth += 1
            If k.Is_("end") AndAlso caseDepth > 0 Then caseDepth -= 1
            s.Toks.Add(k) : i += 1
        End While
        Return s
    End Function
End Class
