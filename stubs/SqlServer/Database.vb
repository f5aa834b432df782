' Stand-in for SQL Server, for running this project here: runs the rewritten statements on the
' SQLite file through System.Data.SQLite and gives back what each one returned, with the SQL
' Server type that each result column goes out as.

Public Class Column
    Public Name As String
    Public Type As String      ' int bigint smallint tinyint bit float decimal datetime nvarchar varbinary guid
    Public Scale As Integer
End Class

Public Class StatementResult
    Public Columns As List(Of Column)     ' Nothing when the statement returns no rows
    Public Rows As New List(Of Object())
    Public Count As Long
    Public Command As Integer             ' the DONE token's CurCmd: SELECT C1, INSERT C3, DELETE C4, UPDATE C5, else 0
End Class

Public Module Database

    Public ReadOnly Lock As New Object
    Public Path As String
    ''' <summary>
    ''' Unlike SQL Server's datetime, which rounds to steps of 1/300 second, values written in this
    ''' form keep any millisecond exactly.
    ''' </summary>
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
    ReadOnly DatePattern As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")
    ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Public Function Open() As SQLiteConnection
        Dim c As New SQLiteConnection("Data Source=" & Path & ";BinaryGUID=False")
        c.Open()
        Return c
    End Function

    ' Runs a batch. Results of the statements before a failing one are kept; the error message
    ' is Nothing when every statement ran.
    Public Function Execute(conn As SQLiteConnection, sql As String, params As Dictionary(Of String, Object), ByRef errorMessage As String) As List(Of StatementResult)
        Dim results As New List(Of StatementResult)
        Dim stmt As String = Nothing
        errorMessage = Nothing
        Try
            For Each stmt In TSqlRewriter.Rewrite(sql)
                results.Add(Run(conn, stmt, params))
            Next
        Catch ex As Exception
            errorMessage = If(TypeOf ex Is SQLiteException, CType(ex, SQLiteException).Message.Replace(vbCrLf, " ").Replace(vbLf, " "), ex.Message)
            Console.Error.WriteLine("error: " & errorMessage & vbLf & "  sent: " & sql & vbLf & "  ran:  " & stmt)
        End Try
        Return results
    End Function

    Function Run(conn As SQLiteConnection, stmt As String, params As Dictionary(Of String, Object)) As StatementResult
        Dim res As New StatementResult
        Dim first = stmt.Split(" "c, "("c)(0).ToUpperInvariant()
        If ColumnTypes.Count = 0 Then LoadColumnTypes(conn)
        Dim targets = ParamTargets(stmt)
        Dim later = TSqlRewriter.LaterSelects(stmt)
        Using cmd As New SQLiteCommand(stmt, conn)
            For Each p In params
                If Regex.IsMatch(stmt, Regex.Escape(p.Key) & "(?![\w@#$])") Then cmd.Parameters.AddWithValue(p.Key, ToSqlite(Coerce(p.Value, If(targets.ContainsKey(p.Key), targets(p.Key), Nothing))))
            Next
            Using r = cmd.ExecuteReader()
                If first = "CREATE" OrElse first = "DROP" OrElse first = "ALTER" Then ColumnTypes.Clear()
                If r.FieldCount = 0 Then
                    res.Command = If(first = "INSERT", &HC3, If(first = "DELETE", &HC4, If(first = "UPDATE", &HC5, 0)))
                    res.Count = Math.Max(r.RecordsAffected, 0)
                    Return res
                End If
                res.Command = &HC1
                res.Columns = New List(Of Column)
                For i = 0 To r.FieldCount - 1
                    res.Columns.Add(New Column With {.Name = r.GetName(i), .Type = Declared(r.GetDataTypeName(i), res.Columns.Count)})
                    If res.Columns(i).Type = "decimal" Then res.Columns(i).Scale = DeclaredScale(r.GetDataTypeName(i))
                Next
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    For i = 0 To r.FieldCount - 1
                        ' In a UNION, values go as stored, not converted to the first SELECT's column type.
                        Dim a = If(later.Count = 0, TypeAffinity.Null, r.GetFieldAffinity(i))
                        Try
                            row(i) = If(a = TypeAffinity.Null OrElse a = TypeAffinity.Blob, r.GetValue(i), If(a = TypeAffinity.Text, r.GetString(i), If(a = TypeAffinity.Int64, CObj(r.GetInt64(i)), r.GetDouble(i))))
                        Catch
                            row(i) = r.GetString(i)
                        End Try
                    Next
                    res.Rows.Add(row)
                End While
                res.Count = res.Rows.Count
            End Using
            ' A UNION's column takes the type of highest precedence among its SELECTs' columns.
            For Each arm In later
                cmd.CommandText = arm
                Using r = cmd.ExecuteReader(Data.CommandBehavior.SchemaOnly)
                    For i = 0 To res.Columns.Count - 1
                        Dim t = Declared(r.GetDataTypeName(i), i)
                        If Array.IndexOf(Precedence, t) > Array.IndexOf(Precedence, res.Columns(i).Type) Then res.Columns(i).Type = t : res.Columns(i).Scale = DeclaredScale(r.GetDataTypeName(i))
                    Next
                End Using
            Next
        End Using
        For i = 0 To res.Columns.Count - 1
            If res.Columns(i).Type Is Nothing Then FromValues(res, i)
        Next
        Return res
    End Function

    ' SQL Server's data type precedence, lowest first.
    ReadOnly Precedence As String() = {"varbinary", "nvarchar", "guid", "bit", "tinyint", "smallint", "int", "bigint", "decimal", "float", "datetime"}

    ' Declared types by "table.column" and by "column" (empty when tables differ), from the file.
    ReadOnly ColumnTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub LoadColumnTypes(conn As SQLiteConnection)
        Dim tables As New List(Of String)
        Using cmd As New SQLiteCommand("SELECT name FROM sqlite_master WHERE type = 'table'", conn), r = cmd.ExecuteReader()
            While r.Read() : tables.Add(r.GetString(0)) : End While
        End Using
        ColumnTypes("") = ""
        For Each t In tables
            Using cmd As New SQLiteCommand("PRAGMA table_info([" & t & "])", conn), r = cmd.ExecuteReader()
                While r.Read()
                    Dim col = r.GetString(1), type = If(Declared(r.GetString(2), 0), "")
                    ColumnTypes(t & "." & col) = type
                    ColumnTypes(col) = If(ColumnTypes.ContainsKey(col) AndAlso ColumnTypes(col) <> type, "", type)
                End While
            End Using
        Next
    End Sub

    ReadOnly Compared As New Regex("(?<c>[\w\[\]\.]+)\s*(=|<>|!=|<=|>=|<|>)\s*(?<p>@[\w@#$]+)|(?<p>@[\w@#$]+)\s*(=|<>|!=|<=|>=|<|>)\s*(?<c>[\w\[\]\.]+)")
    ReadOnly Inserted As New Regex("^INSERT\s+INTO\s+(?<t>\S+)\s*\((?<c>[^)]*)\)\s*VALUES\s*\((?<v>[^()]*)\)", RegexOptions.IgnoreCase)

    ' The declared type of the column each parameter is compared with, set into or inserted into:
    ' SQL Server converts such a value to the column's type, SQLite does not.
    Function ParamTargets(stmt As String) As Dictionary(Of String, String)
        Dim targets As New Dictionary(Of String, String)
        For Each m As Match In Compared.Matches(stmt)
            targets(m.Groups("p").Value) = ColumnType(m.Groups("c").Value)
        Next
        Dim ins = Inserted.Match(stmt)
        If ins.Success Then
            Dim cols = ins.Groups("c").Value.Split(","c), vals = ins.Groups("v").Value.Split(","c)
            For k = 0 To Math.Min(cols.Length, vals.Length) - 1
                If vals(k).Trim().StartsWith("@") Then targets(vals(k).Trim()) = ColumnType(ins.Groups("t").Value & "." & cols(k).Trim())
            Next
        End If
        Return targets
    End Function

    Function ColumnType(name As String) As String
        Dim parts = name.Replace("[", "").Replace("]", "").Split("."c)
        Dim col = parts(parts.Length - 1)
        Dim full = If(parts.Length > 1, parts(parts.Length - 2) & "." & col, col)
        If ColumnTypes.ContainsKey(full) Then Return ColumnTypes(full)
        Return If(ColumnTypes.ContainsKey(col), ColumnTypes(col), "")
    End Function

    ' Text for a bit or datetime column as SQL Server would convert it.
    Function Coerce(v As Object, type As String) As Object
        If Not TypeOf v Is String Then Return v
        Dim s = CStr(v).Trim()
        Dim d As DateTime
        If type = "bit" AndAlso s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
        If type = "bit" AndAlso s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0L
        If type = "datetime" AndAlso DateTime.TryParse(s, Inv, DateTimeStyles.None, d) Then Return d
        Return v
    End Function

    ' Parameter values as SQLite keeps them: dates as sortable text, GUIDs as text, bits as 1/0.
    Function ToSqlite(v As Object) As Object
        If TypeOf v Is DateTime Then Return CDate(v).ToString(DateFormat, Inv)
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).DateTime.ToString(DateFormat, Inv)
        If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        ' Decimal parameters become Double, so a value such as 0.1 loses the exactness that SQL
        ' Server's decimal keeps.
        If TypeOf v Is Decimal Then Return CDbl(v)
        If TypeOf v Is TimeSpan Then Return v.ToString()
        Return If(v, DBNull.Value)
    End Function

    ' The SQL Server type for a column's declared type, or Nothing when it has none we know.
    Function Declared(decl As String, i As Integer) As String
        Dim d = decl.Split("("c)(0).Trim().Trim("["c, "]"c).ToLowerInvariant()
        Select Case d
            Case "int", "integer", "mediumint" : Return "int"
            Case "bigint", "smallint", "tinyint", "bit", "decimal", "datetime", "varbinary", "nvarchar" : Return d
            Case "boolean" : Return "bit"
            Case "float", "real", "double" : Return "float"
            Case "numeric", "money", "smallmoney" : Return "decimal"
            ' date, datetime2 and smalldatetime columns all go out as datetime, although SQL
            ' Server reports them as separate types.
            Case "datetime2", "smalldatetime", "date" : Return "datetime"
            Case "binary", "image", "blob", "rowversion", "timestamp" : Return "varbinary"
            Case "uniqueidentifier" : Return "guid"
            Case "varchar", "nchar", "char", "ntext", "text", "sysname", "xml", "clob" : Return "nvarchar"
        End Select
        Return Nothing
    End Function

    Function DeclaredScale(decl As String) As Integer
        If decl.ToLowerInvariant().Contains("money") Then Return 4
        Dim m = Regex.Match(decl, ",\s*(\d+)")
        Return If(m.Success, CInt(m.Groups(1).Value), 0)
    End Function

    ' A column with no declared type (an expression) goes out as the type of its values.
    Sub FromValues(res As StatementResult, i As Integer)
        Dim col = res.Columns(i)
        Dim kinds As New HashSet(Of String)
        For Each row In res.Rows
            Dim v = row(i)
            If v Is DBNull.Value OrElse v Is Nothing Then Continue For
            If TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then
                kinds.Add(If(CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue, "bigint", "int"))
            ElseIf TypeOf v Is Double OrElse TypeOf v Is Single Then
                kinds.Add("float")
            ElseIf TypeOf v Is Decimal Then
                kinds.Add("decimal")
                col.Scale = Math.Max(col.Scale, (Decimal.GetBits(CDec(v))(3) >> 16) And &HFF)
            ElseIf TypeOf v Is Boolean Then
                kinds.Add("bit")
            ElseIf TypeOf v Is DateTime Then
                kinds.Add("datetime")
            ElseIf TypeOf v Is Byte() Then
                kinds.Add("varbinary")
            ElseIf TypeOf v Is Guid Then
                kinds.Add("guid")
            ElseIf DatePattern.IsMatch(v.ToString()) Then
                kinds.Add("datetime")
            Else
                kinds.Add("nvarchar")
            End If
        Next
        If kinds.SetEquals({"int", "bigint"}) Then kinds.Remove("int")
        If kinds.SetEquals({"int", "float"}) OrElse kinds.SetEquals({"bigint", "float"}) Then kinds.Clear() : kinds.Add("float")
        ' The type comes from the values in the rows. SQL Server instead types an expression
        ' column from the expression itself. So here a column with no non-null value goes out as
        ' int, and one that mixes numbers and text goes out as nvarchar.
        col.Type = If(kinds.Count = 1, kinds.First(), If(kinds.Count = 0, "int", "nvarchar"))
    End Sub

    ' Functions that T-SQL has and SQLite lacks, under the names TSqlRewriter gives them.
    Public Sub RegisterFunctions()
        For Each f In {"DATEADD:3", "DATEDIFF:3", "CONVERT:-1", "MONTH:1", "YEAR:1", "DAY:1",
                       "CHARINDEX:-1", "TSQL_LEN:1", "TSQL_LEFT:2", "TSQL_RIGHT:2", "NEWID:0", "TSQL_LEVEL:1"}
            Dim parts = f.Split(":"c)
            SQLiteFunction.RegisterFunction(parts(0), CInt(parts(1)), FunctionType.Scalar, Nothing, New SQLiteInvokeDelegate(Function(unused, args) Invoke(parts(0), args)), Nothing)
        Next
    End Sub

    Function Invoke(name As String, args As Object()) As Object
        Dim isNull = args.Any(Function(a) a Is Nothing OrElse a Is DBNull.Value)
        Select Case name.ToUpperInvariant()
            Case "NEWID" : Return Guid.NewGuid().ToString().ToUpperInvariant()
            Case "TSQL_LEVEL" : Return If(CLng(args(0)) > 100, CObj(New Exception("The statement terminated. The maximum recursion 100 has been exhausted before statement completion.")), args(0))
            Case "DATEADD"
                If isNull Then Return DBNull.Value
                Dim d = ToDate(args(2)), n = CLng(Math.Truncate(CDbl(args(1))))
                Select Case Unit(args(0))
                    Case "year" : d = d.AddYears(CInt(n))
                    Case "quarter" : d = d.AddMonths(CInt(n) * 3)
                    Case "month" : d = d.AddMonths(CInt(n))
                    Case "week" : d = d.AddDays(n * 7)
                    Case "day" : d = d.AddDays(n)
                    Case "hour" : d = d.AddHours(n)
                    Case "minute" : d = d.AddMinutes(n)
                    Case "second" : d = d.AddSeconds(n)
                    Case "millisecond" : d = d.AddMilliseconds(n)
                End Select
                Return d.ToString(DateFormat, Inv)
            Case "DATEDIFF"
                If isNull Then Return DBNull.Value
                Dim a = ToDate(args(1)), b = ToDate(args(2))
                Select Case Unit(args(0))
                    Case "year" : Return CLng(b.Year - a.Year)
                    Case "quarter" : Return CLng((b.Year * 4 + (b.Month - 1) \ 3) - (a.Year * 4 + (a.Month - 1) \ 3))
                    Case "month" : Return CLng((b.Year * 12 + b.Month) - (a.Year * 12 + a.Month))
                    Case "week" : Return CLng((b.Date.AddDays(-b.DayOfWeek) - a.Date.AddDays(-a.DayOfWeek)).Days \ 7)
                    Case "day" : Return CLng((b.Date - a.Date).Days)
                    Case "hour" : Return CLng((Trunc(b, TimeSpan.TicksPerHour) - Trunc(a, TimeSpan.TicksPerHour)) \ TimeSpan.TicksPerHour)
                    Case "minute" : Return CLng((Trunc(b, TimeSpan.TicksPerMinute) - Trunc(a, TimeSpan.TicksPerMinute)) \ TimeSpan.TicksPerMinute)
                    Case "second" : Return CLng((Trunc(b, TimeSpan.TicksPerSecond) - Trunc(a, TimeSpan.TicksPerSecond)) \ TimeSpan.TicksPerSecond)
                    Case Else : Return CLng((b - a).TotalMilliseconds)
                End Select
            Case "MONTH" : Return If(isNull, DBNull.Value, CObj(CLng(ToDate(args(0)).Month)))
            Case "YEAR" : Return If(isNull, DBNull.Value, CObj(CLng(ToDate(args(0)).Year)))
            Case "DAY" : Return If(isNull, DBNull.Value, CObj(CLng(ToDate(args(0)).Day)))
            Case "CONVERT"
                If args(1) Is Nothing OrElse args(1) Is DBNull.Value Then Return DBNull.Value
                ' The style argument is ignored. CONVERT(varchar, d, 103) gives the stored text
                ' unchanged, where SQL Server formats the date by style 103.
                Select Case CStr(args(0))
                    Case "date" : Return ToDate(args(1)).Date.ToString(DateFormat, Inv)
                    Case "datetime", "datetime2", "smalldatetime" : Return ToDate(args(1)).ToString(DateFormat, Inv)
                    ' Text such as '1.5' is truncated to 1 here, whereas SQL Server fails to
                    ' convert that text to an integer type.
                    Case "int", "bigint", "smallint", "tinyint" : Return CLng(Math.Truncate(CDbl(args(1))))
                    Case "bit" : Return If(CDbl(args(1)) <> 0, 1L, 0L)
                    Case "float", "real", "decimal", "numeric", "money" : Return CDbl(args(1))
                    Case Else : Return CStr(args(1))
                End Select
            Case "CHARINDEX"
                If isNull Then Return DBNull.Value
                Dim start = If(args.Length > 2, Math.Max(CInt(args(2)) - 1, 0), 0)
                Dim s = CStr(args(1))
                If start > s.Length Then Return 0L
                Return CLng(s.IndexOf(CStr(args(0)), start, StringComparison.OrdinalIgnoreCase) + 1)
            Case "TSQL_LEN" : Return If(isNull, DBNull.Value, CObj(CLng(Convert.ToString(args(0), Inv).TrimEnd(" "c).Length)))
            Case "TSQL_LEFT"
                If isNull Then Return DBNull.Value
                Dim s = CStr(args(0))
                ' A negative length gives an empty string here, where SQL Server raises an invalid
                ' length error. TSQL_RIGHT clamps the same way.
                Return s.Substring(0, Math.Min(Math.Max(CInt(args(1)), 0), s.Length))
            Case "TSQL_RIGHT"
                If isNull Then Return DBNull.Value
                Dim s = CStr(args(0)), k = Math.Min(Math.Max(CInt(args(1)), 0), s.Length)
                Return s.Substring(s.Length - k)
        End Select
        Return DBNull.Value
    End Function

    ' T-SQL's date part names and abbreviations, as one name each.
    Function Unit(u As Object) As String
        Select Case CStr(u).ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "year"
            Case "quarter", "qq", "q" : Return "quarter"
            Case "month", "mm", "m" : Return "month"
            Case "week", "wk", "ww" : Return "week"
            Case "day", "dd", "d", "dayofyear", "dy", "y", "weekday", "dw", "w" : Return "day"
            Case "hour", "hh" : Return "hour"
            Case "minute", "mi", "n" : Return "minute"
            Case "second", "ss", "s" : Return "second"
        End Select
        ' Any name not matched above counts as milliseconds, so microsecond, nanosecond or a
        ' misspelt unit still gives a result here, where SQL Server rejects the statement.
        Return "millisecond"
    End Function

    Function Trunc(d As DateTime, unitTicks As Long) As Long
        Return d.Ticks - d.Ticks Mod unitTicks
    End Function

    ' A date as SQLite hands it over: our text form, other date text, or a number of days since 1900.
    Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        If TypeOf v Is Long OrElse TypeOf v Is Double OrElse TypeOf v Is Integer Then Return New DateTime(1900, 1, 1).AddDays(CDbl(v))
        Dim s = CStr(v)
        Dim days As Double
        If Double.TryParse(s, NumberStyles.Float, Inv, days) Then Return New DateTime(1900, 1, 1).AddDays(days)
        Return DateTime.Parse(s, Inv)
    End Function

End Module
