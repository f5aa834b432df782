' Stand-in for SQL Server, for running this project here: turns the T-SQL that the code sends
' into SQLite statements, one statement at a time. Not a T-SQL parser: it covers the constructs
' that the code's own SQL and the schema use.
Public Class Tok
    Public Kind As Char   ' s string, i quoted name, w word, n number, o operator, " " space
    Public Text As String
    Public Sub New(k As Char, t As String)
        Kind = k : Text = t
    End Sub
    Public Function Is_(w As String) As Boolean
        Return (Kind = "w"c OrElse Kind = "o"c) AndAlso String.Equals(Text, w, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

Public Module TSqlRewriter

    ''' <summary>
    ''' GETDATE, SYSDATETIME and CURRENT_TIMESTAMP all become this one text value with millisecond
    ''' precision from SQLite's strftime. In SQL Server, GETDATE and CURRENT_TIMESTAMP return
    ''' datetime values and SYSDATETIME returns a datetime2 value.
    ''' </summary>
    Public Const Now As String = "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))"

    ' Function names that become other names (the new names are SQLite's or ours, see Database.vb).
    ReadOnly Renames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"ISNULL", "IFNULL"}, {"LEN", "TSQL_LEN"}, {"LEFT", "TSQL_LEFT"}, {"RIGHT", "TSQL_RIGHT"}}
    ' Function calls without arguments that become an expression.
    ReadOnly Niladic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"GETDATE", Now}, {"SYSDATETIME", Now}, {"CURRENT_TIMESTAMP", Now},
        {"GETUTCDATE", "(strftime('%Y-%m-%d %H:%M:%f','now'))"},
        {"SCOPE_IDENTITY", "last_insert_rowid()"}, {"NEWID", "(NEWID())"}}
    ' Functions whose first argument is a bare word (a unit or a type): it goes as a string.
    ReadOnly WordFirst As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "DATEADD", "DATEDIFF", "CONVERT"}
    ' Functions whose result is a string, for telling string + from number +.
    ReadOnly StringFns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "REPLACE", "SUBSTRING", "LOWER", "UPPER", "LTRIM", "RTRIM", "LEFT", "RIGHT", "TSQL_LEFT", "TSQL_RIGHT", "STR"}
    ' Table hints and statement options that SQLite has no use for.
    ReadOnly Hints As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "NOLOCK", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "READPAST", "READUNCOMMITTED", "PAGLOCK", "TABLOCK", "TABLOCKX", "XLOCK"}
    ' Words that start a statement.
    ReadOnly Starts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "WITH", "DECLARE", "CREATE", "DROP", "ALTER",
        "EXEC", "EXECUTE", "BEGIN", "COMMIT", "ROLLBACK", "TRUNCATE", "PRINT", "USE", "GO"}
    ' Statements that are dropped (session settings and the like).
    ReadOnly Dropped As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SET", "USE", "PRINT", "GO", "BEGIN", "COMMIT", "ROLLBACK", "DECLARE"}
    ' Declared types that get a case-insensitive collation, as SQL Server's default collation is.
    ReadOnly TextTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "nvarchar", "varchar", "nchar", "char", "ntext", "text", "uniqueidentifier", "sysname"}

    ' The batch as SQLite statements, in order.
    Public Function Rewrite(sql As String) As List(Of String)
        Dim result As New List(Of String)
        For Each stmt In Split(Tokenize(sql))
            ' Statements that begin with BEGIN, COMMIT, ROLLBACK or DECLARE are skipped whole, so
            ' transactions and variable declarations have no effect here. SQL Server runs them.
            If stmt.Count = 0 OrElse Dropped.Contains(stmt(0).Text) Then Continue For
            RewriteTokens(stmt)
            If stmt(0).Is_("WITH") Then LimitRecursion(stmt)
            If stmt(0).Is_("CREATE") AndAlso stmt.Count > 2 AndAlso Sig(stmt, 0, 1) >= 0 AndAlso stmt(Sig(stmt, 0, 1)).Is_("TABLE") Then CreateTable(stmt)
            Dim sb As New Text.StringBuilder
            For Each t In stmt
                sb.Append(t.Text)
            Next
            result.Add(sb.ToString().Trim())
        Next
        Return result
    End Function

    Function Tokenize(sql As String) As List(Of Tok)
        Dim toks As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            Dim j = i + 1
            If Char.IsWhiteSpace(c) Then
                While j < n AndAlso Char.IsWhiteSpace(sql(j)) : j += 1 : End While
                toks.Add(New Tok(" "c, " "))
            ElseIf c = "-"c AndAlso j < n AndAlso sql(j) = "-"c Then
                While j < n AndAlso sql(j) <> vbLf(0) : j += 1 : End While
                toks.Add(New Tok(" "c, " "))
            ElseIf c = "/"c AndAlso j < n AndAlso sql(j) = "*"c Then
                j = sql.IndexOf("*/", j + 1)
                j = If(j < 0, n, j + 2)
                toks.Add(New Tok(" "c, " "))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < n AndAlso sql(j) = "'"c) Then
                Dim start = If(c = "'"c, i, j)
                j = start + 1
                Do
                    While j < n AndAlso sql(j) <> "'"c : j += 1 : End While
                    If j + 1 < n AndAlso sql(j + 1) = "'"c Then j += 2 Else Exit Do
                Loop
                j = Math.Min(j + 1, n)
                toks.Add(New Tok("s"c, sql.Substring(start, j - start)))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c)
                While j < n AndAlso sql(j) <> close : j += 1 : End While
                j = Math.Min(j + 1, n)
                toks.Add(New Tok("i"c, sql.Substring(i, j - i)))
            ElseIf c = "0"c AndAlso j < n AndAlso (sql(j) = "x"c OrElse sql(j) = "X"c) Then
                j += 1
                While j < n AndAlso Uri.IsHexDigit(sql(j)) : j += 1 : End While
                toks.Add(New Tok("n"c, "X'" & sql.Substring(i + 2, j - i - 2) & "'"))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < n AndAlso Char.IsDigit(sql(j))) Then
                While j < n AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c) : j += 1 : End While
                If j < n AndAlso (sql(j) = "e"c OrElse sql(j) = "E"c) AndAlso j + 1 < n AndAlso (Char.IsDigit(sql(j + 1)) OrElse sql(j + 1) = "-"c OrElse sql(j + 1) = "+"c) Then
                    j += 2
                    While j < n AndAlso Char.IsDigit(sql(j)) : j += 1 : End While
                End If
                toks.Add(New Tok("n"c, sql.Substring(i, j - i)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse "_@#$".IndexOf(sql(j)) >= 0) : j += 1 : End While
                Dim w = sql.Substring(i, j - i)
                If w.StartsWith("@") AndAlso Not w.StartsWith("@@") Then w = w.ToLowerInvariant()
                toks.Add(New Tok("w"c, w))
            Else
                If j < n AndAlso Array.IndexOf({"<=", ">=", "<>", "!=", "||", "!<", "!>"}, sql.Substring(i, 2)) >= 0 Then j += 1
                toks.Add(New Tok("o"c, sql.Substring(i, j - i)))
            End If
            i = j
        End While
        Return toks
    End Function

    ' Index of the next (dir 1) or previous (dir -1) token that is not a space, or -1.
    Function Sig(toks As List(Of Tok), i As Integer, dir As Integer) As Integer
        i += dir
        While i >= 0 AndAlso i < toks.Count
            If toks(i).Kind <> " "c Then Return i
            i += dir
        End While
        Return -1
    End Function

    ' Index of the parenthesis that matches the one at i (either way), or -1.
    Function Match(toks As List(Of Tok), i As Integer) As Integer
        Dim dir = If(toks(i).Text = "(", 1, -1), depth = 0
        While i >= 0 AndAlso i < toks.Count
            If toks(i).Text = "(" AndAlso toks(i).Kind = "o"c Then depth += dir
            If toks(i).Text = ")" AndAlso toks(i).Kind = "o"c Then depth -= dir
            If depth = 0 Then Return i
            i += dir
        End While
        Return -1
    End Function

    ' Cuts the tokens into statements: at ";" and at a word that starts a statement at depth 0.
    Function Split(toks As List(Of Tok)) As List(Of List(Of Tok))
        Dim stmts As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth = 0, hasValues = False, mainSeen = False
        For ti = 0 To toks.Count - 1
            Dim t = toks(ti)
            If t.Kind = "o"c AndAlso t.Text = "(" Then depth += 1
            If t.Kind = "o"c AndAlso t.Text = ")" Then depth -= 1
            Dim first = cur.FirstOrDefault(Function(x) x.Kind <> " "c)
            Dim prev = cur.LastOrDefault(Function(x) x.Kind <> " "c)
            Dim cut = False
            If depth = 0 AndAlso t.Kind = "o"c AndAlso t.Text = ";" Then
                stmts.Add(cur) : cur = New List(Of Tok) : hasValues = False : mainSeen = False
                Continue For
            End If
            If depth = 0 AndAlso t.Kind = "w"c AndAlso first IsNot Nothing AndAlso Starts.Contains(t.Text) Then
                cut = True
                If prev.Is_("UNION") OrElse prev.Is_("ALL") OrElse prev.Is_("EXCEPT") OrElse prev.Is_("INTERSECT") OrElse prev.Is_("AS") Then cut = False
                If t.Is_("SELECT") AndAlso first.Is_("INSERT") AndAlso Not hasValues Then cut = False
                If t.Is_("SET") AndAlso first.Is_("UPDATE") Then cut = False
                If t.Is_("WITH") AndAlso Sig(toks, ti, 1) >= 0 AndAlso toks(Sig(toks, ti, 1)).Text = "(" Then cut = False   ' a table hint
                If first.Is_("WITH") AndAlso Not mainSeen AndAlso Not t.Is_("WITH") Then cut = False : mainSeen = True
            End If
            If cut Then
                stmts.Add(cur) : cur = New List(Of Tok) : hasValues = False : mainSeen = False
            End If
            If depth = 0 AndAlso t.Is_("VALUES") Then hasValues = True
            If cur.Count > 0 OrElse t.Kind <> " "c Then cur.Add(t)
        Next
        stmts.Add(cur)
        For Each s In stmts
            While s.Count > 0 AndAlso s(s.Count - 1).Kind = " "c : s.RemoveAt(s.Count - 1) : End While
        Next
        Return stmts
    End Function

    Sub RewriteTokens(toks As List(Of Tok))
        Dim i = 0
        While i < toks.Count
            Dim t = toks(i)
            Dim nx = Sig(toks, i, 1)
            Dim nextIsParen = nx >= 0 AndAlso toks(nx).Text = "("
            If t.Kind = "w"c AndAlso t.Is_("@@IDENTITY") Then
                ' SCOPE_IDENTITY() also becomes last_insert_rowid(). SQLite's function gives 0 on
                ' a connection that has not yet inserted a row, where SQL Server's @@IDENTITY and
                ' SCOPE_IDENTITY() give NULL.
                t.Text = "last_insert_rowid()"
            ElseIf t.Is_("CLUSTERED") OrElse t.Is_("NONCLUSTERED") Then
                toks.RemoveAt(i)
                Continue While
            ElseIf (t.Is_("dbo") OrElse t.Text.Equals("[dbo]", StringComparison.OrdinalIgnoreCase)) AndAlso nx >= 0 AndAlso toks(nx).Text = "." Then
                toks.RemoveRange(i, nx - i + 1)
                Continue While
            ElseIf t.Kind = "w"c AndAlso Niladic.ContainsKey(t.Text) AndAlso (nextIsParen OrElse t.Is_("CURRENT_TIMESTAMP")) Then
                Dim expr = Niladic(t.Text)
                If nextIsParen Then toks.RemoveRange(i + 1, Match(toks, nx) - i)
                t.Kind = "n"c : t.Text = expr
            ElseIf t.Kind = "w"c AndAlso nextIsParen AndAlso Renames.ContainsKey(t.Text) Then
                t.Text = Renames(t.Text)
            ElseIf t.Kind = "w"c AndAlso nextIsParen AndAlso WordFirst.Contains(t.Text) Then
                Dim a = Sig(toks, nx, 1)
                If a >= 0 AndAlso toks(a).Kind = "w"c AndAlso Not toks(a).Text.StartsWith("@") Then
                    toks(a).Kind = "s"c : toks(a).Text = "'" & toks(a).Text.ToLowerInvariant() & "'"
                    Dim p = Sig(toks, a, 1)
                    If p >= 0 AndAlso toks(p).Text = "(" Then toks.RemoveRange(a + 1, Match(toks, p) - a)
                End If
            ElseIf (t.Is_("WITH") OrElse t.Is_("OPTION")) AndAlso nextIsParen Then
                Dim a = Sig(toks, nx, 1)
                If t.Is_("OPTION") OrElse (a >= 0 AndAlso Hints.Contains(toks(a).Text)) Then
                    ' Lock hints and whole OPTION clauses are removed, so NOLOCK-style reads and
                    ' settings such as OPTION (MAXRECURSION 0) change nothing here. In SQL Server,
                    ' MAXRECURSION 0 lifts the recursion limit, but the 100-level check added by
                    ' LimitRecursion stays in place.
                    toks.RemoveRange(i, Match(toks, nx) - i + 1)
                    Continue While
                End If
            ElseIf t.Is_("TOP") AndAlso Sig(toks, i, -1) >= 0 AndAlso (toks(Sig(toks, i, -1)).Is_("SELECT") OrElse toks(Sig(toks, i, -1)).Is_("DISTINCT")) Then
                Top(toks, i)
                Continue While
            ElseIf t.Is_("max") AndAlso Sig(toks, i, -1) >= 0 AndAlso toks(Sig(toks, i, -1)).Text = "(" AndAlso nx >= 0 AndAlso toks(nx).Text = ")" Then
                ' varchar(max) and the like: SQLite's type names take numbers only.
                Dim p = Sig(toks, i, -1)
                toks.RemoveRange(p, nx - p + 1)
                i = p
                Continue While
            End If
            i += 1
        End While
        ' String + becomes ||: first where a side is plainly a string, then along the chains.
        Dim marked As New HashSet(Of Tok)
        For i = 0 To toks.Count - 1
            If toks(i).Kind = "o"c AndAlso toks(i).Text = "+" AndAlso (IsStringLeft(toks, i) OrElse IsStringRight(toks, i)) Then marked.Add(toks(i))
        Next
        Dim changed = True
        While changed
            changed = False
            For i = 0 To toks.Count - 1
                If toks(i).Kind = "o"c AndAlso toks(i).Text = "+" AndAlso Not marked.Contains(toks(i)) Then
                    Dim r = AfterOperand(toks, i), l = BeforeOperand(toks, i)
                    If (r >= 0 AndAlso marked.Contains(toks(r))) OrElse (l >= 0 AndAlso marked.Contains(toks(l))) Then marked.Add(toks(i)) : changed = True
                End If
            Next
        End While
        For Each t In marked
            t.Text = "||"
        Next
        OrderByNames(toks)
    End Sub

    ' ORDER BY: SQL Server takes a bare name as the (first) SELECT's output column of that name;
    ' SQLite resolves it in the FROM tables (ambiguous when several have it) or, after a UNION,
    ' wants the same expression. So a name that the SELECT lists as Table.Name is written so.
    Sub OrderByNames(toks As List(Of Tok))
        Dim depth = 0, order = -1, from = -1
        For k = 0 To toks.Count - 1
            If toks(k).Text = "(" AndAlso toks(k).Kind = "o"c Then depth += 1
            If toks(k).Text = ")" AndAlso toks(k).Kind = "o"c Then depth -= 1
            If depth <> 0 Then Continue For
            If toks(k).Is_("FROM") AndAlso from < 0 Then from = k
            If toks(k).Is_("ORDER") Then order = k
        Next
        If order < 0 OrElse from < 0 Then Return
        Dim names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        depth = 0
        For k = 2 To from - 1
            If toks(k).Text = "(" AndAlso toks(k).Kind = "o"c Then depth += 1
            If toks(k).Text = ")" AndAlso toks(k).Kind = "o"c Then depth -= 1
            Dim after = Sig(toks, k, 1)
            If depth = 0 AndAlso toks(k).Kind = "w"c AndAlso toks(k - 1).Text = "." AndAlso toks(k - 2).Kind = "w"c AndAlso (after = from OrElse toks(after).Text = ",") AndAlso Not names.ContainsKey(toks(k).Text) Then
                names(toks(k).Text) = toks(k - 2).Text & "." & toks(k).Text
            End If
        Next
        For k = order + 1 To toks.Count - 1
            Dim before = Sig(toks, k, -1), after = Sig(toks, k, 1)
            If toks(k).Kind = "w"c AndAlso names.ContainsKey(toks(k).Text) AndAlso (toks(before).Text = "," OrElse toks(before).Is_("BY")) AndAlso
               (after < 0 OrElse toks(after).Text = "," OrElse toks(after).Is_("ASC") OrElse toks(after).Is_("DESC")) Then toks(k).Text = names(toks(k).Text)
        Next
    End Sub

    ' SELECT TOP n ... becomes SELECT ... LIMIT n, the LIMIT at the end of that SELECT; a SELECT of a
    ' UNION, EXCEPT or INTERSECT goes into a subquery, as a LIMIT there would limit them all.
    Sub Top(toks As List(Of Tok), i As Integer)
        Dim a = Sig(toks, i, 1), last = a, n As String
        If toks(a).Text = "(" Then
            last = Match(toks, a)
            n = String.Concat(toks.Skip(a + 1).Take(last - a - 1).Select(Function(x) x.Text))
        Else
            n = toks(a).Text
        End If
        toks.RemoveRange(i, last - i + 1)
        Dim s = Sig(toks, i, -1)
        If toks(s).Is_("DISTINCT") Then s = Sig(toks, s, -1)
        Dim b = Sig(toks, s, -1)
        Dim inSet = b >= 0 AndAlso (toks(b).Is_("UNION") OrElse toks(b).Is_("ALL") OrElse toks(b).Is_("EXCEPT") OrElse toks(b).Is_("INTERSECT"))
        Dim depth = 0, j = i
        While j < toks.Count
            If toks(j).Kind = "o"c AndAlso toks(j).Text = "(" Then depth += 1
            If toks(j).Kind = "o"c AndAlso toks(j).Text = ")" Then
                depth -= 1
                If depth < 0 Then Exit While
            End If
            If depth = 0 AndAlso (toks(j).Is_("UNION") OrElse toks(j).Is_("EXCEPT") OrElse toks(j).Is_("INTERSECT") OrElse (inSet AndAlso toks(j).Is_("ORDER"))) Then
                inSet = True
                Exit While
            End If
            j += 1
        End While
        toks.Insert(j, New Tok("w"c, " LIMIT " & n & If(inSet, ") ", " ")))
        If inSet Then toks.Insert(s, New Tok("w"c, "SELECT * FROM ("))
    End Sub

    ' A recursive CTE stops after 100 levels with the message of SQL Server's error 530, as by its
    ' MAXRECURSION default (OPTION goes): each row carries its level in one more column, which
    ' TSQL_LEVEL checks.
    Sub LimitRecursion(toks As List(Of Tok))
        Dim k = 0
        While k >= 0 AndAlso k < toks.Count AndAlso (toks(k).Is_("WITH") OrElse toks(k).Text = ",")
            Dim name = Sig(toks, k, 1), cols = Sig(toks, name, 1)
            Dim open = Sig(toks, If(toks(cols).Text = "(", Sig(toks, Match(toks, cols), 1), cols), 1), close = Match(toks, open)
            Dim depth = 0, union = -1, ref = -1, froms As New List(Of Integer)
            For m = open + 1 To close - 1
                If toks(m).Kind = "o"c AndAlso toks(m).Text = "(" Then depth += 1
                If toks(m).Kind = "o"c AndAlso toks(m).Text = ")" Then depth -= 1
                If depth = 0 AndAlso toks(m).Is_("FROM") Then froms.Add(m)
                If depth = 0 AndAlso toks(m).Is_("UNION") Then union = m
                If union >= 0 AndAlso ref < 0 AndAlso toks(m).Text.Trim("["c, "]"c).Equals(toks(name).Text.Trim("["c, "]"c), StringComparison.OrdinalIgnoreCase) Then ref = m
            Next
            k = Sig(toks, close, 1)
            Dim count = toks.Count
            If ref >= 0 Then
                Dim a = Sig(toks, ref, 1)
                toks.Insert(froms.First(Function(f) f > union), New Tok("w"c, ", TSQL_LEVEL(" & If(toks(a).Is_("AS"), toks(Sig(toks, a, 1)).Text, toks(ref).Text) & ".tsql_level + 1) AS tsql_level "))
                toks.Insert(Math.Min(froms(0), union), New Tok("w"c, ", 0 AS tsql_level "))
                If toks(cols).Text = "(" Then toks.Insert(Match(toks, cols), New Tok("w"c, ", tsql_level"))
            End If
            k += toks.Count - count
        End While
    End Sub

    ' The SELECTs after the first of a UNION, EXCEPT or INTERSECT in a SELECT statement, the last
    ' without the ORDER BY and LIMIT that belong to the whole.
    Public Function LaterSelects(stmt As String) As List(Of String)
        Dim arms As New List(Of String), depth = 0
        Dim toks = Tokenize(stmt)
        If toks.Count = 0 OrElse Not toks(0).Is_("SELECT") Then Return arms
        For Each t In toks
            If t.Kind = "o"c AndAlso t.Text = "(" Then depth += 1
            If t.Kind = "o"c AndAlso t.Text = ")" Then depth -= 1
            If depth = 0 AndAlso (t.Is_("ORDER") OrElse t.Is_("LIMIT")) Then Exit For
            If depth = 0 AndAlso (t.Is_("UNION") OrElse t.Is_("EXCEPT") OrElse t.Is_("INTERSECT")) Then
                arms.Add("")
            ElseIf arms.Count > 0 AndAlso Not (t.Is_("ALL") AndAlso arms.Last().Trim() = "") Then
                arms(arms.Count - 1) &= t.Text
            End If
        Next
        Return arms
    End Function

    Function IsStringExpr(toks As List(Of Tok), first As Integer, last As Integer) As Boolean
        ' tokens first..last form one operand
        If first = last Then Return toks(first).Kind = "s"c
        If toks(first).Kind <> "w"c OrElse toks(last).Text <> ")" Then Return False
        Dim fn = toks(first).Text
        If StringFns.Contains(fn) Then Return True
        Dim before = Sig(toks, last, -1)
        If (fn.Equals("IFNULL", StringComparison.OrdinalIgnoreCase) OrElse fn.Equals("ISNULL", StringComparison.OrdinalIgnoreCase) OrElse fn.Equals("COALESCE", StringComparison.OrdinalIgnoreCase)) Then Return toks(before).Kind = "s"c
        If fn.Equals("CAST", StringComparison.OrdinalIgnoreCase) OrElse fn.Equals("CONVERT", StringComparison.OrdinalIgnoreCase) Then
            For k = first To last
                If toks(k).Text.ToLowerInvariant().Contains("char") OrElse toks(k).Text.ToLowerInvariant().Contains("text") Then Return True
            Next
        End If
        Return False
    End Function

    Function IsStringLeft(toks As List(Of Tok), i As Integer) As Boolean
        Dim last = Sig(toks, i, -1)
        If last < 0 Then Return False
        Dim first = last
        If toks(last).Text = ")" Then
            first = Sig(toks, Match(toks, last), -1)
            If first < 0 OrElse toks(first).Kind <> "w"c Then Return False
        End If
        Return IsStringExpr(toks, first, last)
    End Function

    Function IsStringRight(toks As List(Of Tok), i As Integer) As Boolean
        Dim first = Sig(toks, i, 1)
        If first < 0 Then Return False
        Dim last = first
        Dim p = Sig(toks, first, 1)
        If toks(first).Kind = "w"c AndAlso p >= 0 AndAlso toks(p).Text = "(" Then last = Match(toks, p)
        If last < 0 Then Return False
        Return IsStringExpr(toks, first, last)
    End Function

    ' The operator token right after the operand that follows the operator at i, or -1.
    Function AfterOperand(toks As List(Of Tok), i As Integer) As Integer
        Dim j = Sig(toks, i, 1)
        If j < 0 Then Return -1
        If toks(j).Text = "(" Then
            j = Match(toks, j)
        Else
            Do
                Dim k = Sig(toks, j, 1)
                If k < 0 Then Return -1
                If toks(k).Text = "." OrElse toks(j).Text = "." Then
                    j = k
                ElseIf toks(k).Text = "(" AndAlso toks(j).Kind = "w"c Then
                    j = Match(toks, k)
                    Exit Do
                Else
                    Exit Do
                End If
            Loop
        End If
        If j < 0 Then Return -1
        Return Sig(toks, j, 1)
    End Function

    ' The operator token right before the operand that precedes the operator at i, or -1.
    Function BeforeOperand(toks As List(Of Tok), i As Integer) As Integer
        Dim j = Sig(toks, i, -1)
        If j < 0 Then Return -1
        If toks(j).Text = ")" Then
            j = Match(toks, j)
            Dim k = Sig(toks, j, -1)
            If k >= 0 AndAlso toks(k).Kind = "w"c Then j = k
        End If
        Do
            Dim k = Sig(toks, j, -1)
            If k < 0 Then Return -1
            If toks(k).Text = "." OrElse toks(j).Text = "." Then j = k Else Return k
        Loop
    End Function

    ' CREATE TABLE: IDENTITY columns become SQLite's INTEGER PRIMARY KEY AUTOINCREMENT, text
    ' columns get NOCASE, nothing after the column list is kept. Declared type names stay.
    Sub CreateTable(toks As List(Of Tok))
        Dim open = toks.FindIndex(Function(x) x.Kind = "o"c AndAlso x.Text = "(")
        Dim close = Match(toks, open)
        If close < toks.Count - 1 Then toks.RemoveRange(close + 1, toks.Count - close - 1)
        ' the column definitions, split at top-level commas
        Dim defs As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth = 0
        For k = open + 1 To close - 1
            Dim t = toks(k)
            If t.Text = "(" AndAlso t.Kind = "o"c Then depth += 1
            If t.Text = ")" AndAlso t.Kind = "o"c Then depth -= 1
            If depth = 0 AndAlso t.Text = "," AndAlso t.Kind = "o"c Then
                defs.Add(cur) : cur = New List(Of Tok)
            Else
                cur.Add(t)
            End If
        Next
        defs.Add(cur)
        Dim identityCol As String = Nothing
        For Each d In defs
            d.RemoveAll(Function(x) x.Kind = " "c)
            ' index options (WITH (...), ON [PRIMARY]) go
            Dim cutAt = d.FindIndex(Function(x) x.Is_("WITH") OrElse x.Is_("ON"))
            If cutAt > 0 AndAlso cutAt + 1 < d.Count AndAlso (d(cutAt + 1).Text = "(" OrElse d(cutAt + 1).Text.Trim("["c, "]"c).Equals("PRIMARY", StringComparison.OrdinalIgnoreCase)) Then d.RemoveRange(cutAt, d.Count - cutAt)
            If d.Count < 2 OrElse d(0).Is_("CONSTRAINT") OrElse d(0).Is_("PRIMARY") OrElse d(0).Is_("UNIQUE") Then Continue For
            Dim id = d.FindIndex(Function(x) x.Is_("IDENTITY"))
            If id > 0 Then
                identityCol = d(0).Text.Trim("["c, "]"c, """"c)
                d.RemoveRange(1, d.Count - 1)
                ' The column's declared type, the IDENTITY seed and increment, and any NOT NULL or
                ' DEFAULT are all replaced. SQLite's AUTOINCREMENT numbers rows from 1 upward in
                ' steps of 1, so IDENTITY(100,10) gives 1, 2, 3, where SQL Server would give 100,
                ' 110, 120.
                d.Add(New Tok("w"c, "INTEGER PRIMARY KEY AUTOINCREMENT"))
            ElseIf d(1).Text.Trim("["c, "]"c).Equals("bit", StringComparison.OrdinalIgnoreCase) Then
                For Each x In d.Where(Function(y) y.Kind = "s"c)   ' DEFAULT ('true'): SQLite would keep the text
                    x.Text = If(x.Text.Equals("'true'", StringComparison.OrdinalIgnoreCase), "1", If(x.Text.Equals("'false'", StringComparison.OrdinalIgnoreCase), "0", x.Text))
                Next
            ElseIf TextTypes.Contains(d(1).Text.Trim("["c, "]"c)) Then
                Dim after = 2
                If d.Count > 2 AndAlso d(2).Text = "(" Then after = Match(d, 2) + 1
                ' SQLite's NOCASE folds only the ASCII letters A to Z. Non-ASCII letters such as
                ' 'É' and 'é' therefore compare as different here, whereas SQL Server's
                ' case-insensitive default collation treats them as equal.
                d.Insert(after, New Tok("w"c, "COLLATE NOCASE"))
            End If
        Next
        If identityCol IsNot Nothing Then
            ' a table PRIMARY KEY on the identity column would be a second one
            defs.RemoveAll(Function(d) d.Count > 0 AndAlso d.Any(Function(x) x.Is_("PRIMARY")) AndAlso (d(0).Is_("CONSTRAINT") OrElse d(0).Is_("PRIMARY")) AndAlso
                               d.Any(Function(x) x.Text.Trim("["c, "]"c, """"c).Equals(identityCol, StringComparison.OrdinalIgnoreCase)))
        End If
        toks.RemoveRange(open + 1, close - open - 1)
        toks.Insert(open + 1, New Tok("w"c, String.Join(", ", defs.Select(Function(d) String.Join(" ", d.Select(Function(x) x.Text))))))
    End Sub

End Module
