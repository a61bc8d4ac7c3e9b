' Stand-in for Jet's SQL dialect: rewrites the Jet SQL the callers send (#dates#, wildcards, TOP, joined UPDATE/DELETE,
' IN 'file' and pbs./pbo. prefixes through ATTACH, &, Jet functions, PARAMETERS, TRANSFORM…PIVOT, Jet DDL) into SQLite SQL.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Access.Dao

    Public NotInheritable Class JetSql

        Friend Class Tok
            Public Kind As Char   ' s string, d date, b [name], w word, n number, o operator, " " space
            Public Text As String
            Public Sub New(k As Char, t As String)
                Kind = k : Text = t
            End Sub
            Public Function IsWord(ParamArray w() As String) As Boolean
                If Kind <> "w"c Then Return False
                For Each x In w
                    If String.Equals(Text, x, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
                Return False
            End Function
            Public Function IsOp(o As String) As Boolean
                Return Kind = "o"c AndAlso Text = o
            End Function
            Public ReadOnly Property Name As String
                Get
                    If Kind = "b"c Then Return Text.Substring(1, Text.Length - 2)
                    If Kind = "s"c Then Return Text.Substring(1, Text.Length - 2).Replace("''", "'")
                    Return Text
                End Get
            End Property
        End Class

        Public Shared Function Lit(s As String) As String
            Return "'" & s.Replace("'", "''") & "'"
        End Function

        Friend Shared Function Tokenize(sql As String) As List(Of Tok)
            Dim r As New List(Of Tok)
            Dim i = 0, n = sql.Length
            While i < n
                Dim ch = sql(i)
                Dim j = i + 1
                If Char.IsWhiteSpace(ch) Then
                    While j < n AndAlso Char.IsWhiteSpace(sql(j)) : j += 1 : End While
                    r.Add(New Tok(" "c, " "))
                ElseIf ch = "'"c OrElse ch = """"c Then
                    Dim sb As New StringBuilder()
                    While j < n
                        If sql(j) = ch Then
                            If j + 1 < n AndAlso sql(j + 1) = ch Then sb.Append(ch) : j += 2 : Continue While
                            Exit While
                        End If
                        sb.Append(sql(j)) : j += 1
                    End While
                    j = Math.Min(j + 1, n)
                    r.Add(New Tok("s"c, Lit(sb.ToString())))
                ElseIf ch = "#"c AndAlso Regex.IsMatch(sql.Substring(i), "^#[^#\r\n]{1,40}#") Then
                    j = sql.IndexOf("#"c, i + 1) + 1
                    r.Add(New Tok("d"c, sql.Substring(i, j - i)))
                ElseIf ch = "["c Then
                    j = sql.IndexOf("]"c, i + 1) + 1
                    If j = 0 Then j = n
                    r.Add(New Tok("b"c, sql.Substring(i, j - i)))
                ElseIf Char.IsLetter(ch) OrElse ch = "_"c OrElse ch = "@"c Then
                    While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c) : j += 1 : End While
                    r.Add(New Tok("w"c, sql.Substring(i, j - i)))
                ElseIf Regex.IsMatch(sql.Substring(i), "^\d+[A-Za-z_]") AndAlso If(r.LastOrDefault(Function(x) x.Kind <> " "c)?.IsWord("AS"), False) Then
                    ' an alias that begins with digits (Name AS 1_CoLastName), as Jet takes it: bracketed for SQLite
                    While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c) : j += 1 : End While
                    r.Add(New Tok("b"c, "[" & sql.Substring(i, j - i) & "]"))
                ElseIf Char.IsDigit(ch) OrElse (ch = "."c AndAlso j < n AndAlso Char.IsDigit(sql(j)) AndAlso (r.Count = 0 OrElse Not (r.Last.Kind = "w"c OrElse r.Last.Kind = "b"c))) Then
                    While j < n AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c OrElse ((sql(j) = "e"c OrElse sql(j) = "E"c) AndAlso j + 1 < n AndAlso (Char.IsDigit(sql(j + 1)) OrElse sql(j + 1) = "-"c))) : j += 1 : End While
                    r.Add(New Tok("n"c, sql.Substring(i, j - i)))
                Else
                    If j < n AndAlso {"<>", "<=", ">=", "||", "!="}.Contains(sql.Substring(i, 2)) Then j += 1
                    r.Add(New Tok("o"c, sql.Substring(i, j - i)))
                End If
                i = j
            End While
            Return r
        End Function

        Friend Shared Function Join(t As IEnumerable(Of Tok)) As String
            Dim sb As New StringBuilder()
            For Each x In t
                sb.Append(x.Text)
            Next
            Return sb.ToString().Trim()
        End Function

        ''' <summary>Tokens without the spaces (the translation works on these and puts single spaces back).</summary>
        Friend Shared Function Words(sql As String) As List(Of Tok)
            Return Tokenize(sql).Where(Function(x) x.Kind <> " "c).ToList()
        End Function

        Friend Shared Function Text(t As IList(Of Tok), Optional from As Integer = 0, Optional upto As Integer = -1) As String
            If upto < 0 Then upto = t.Count
            Dim sb As New StringBuilder()
            For i = from To upto - 1
                If i > from AndAlso Not (t(i).IsOp(".") OrElse t(i - 1).IsOp(".") OrElse t(i).IsOp(",") OrElse t(i).IsOp(")") OrElse t(i - 1).IsOp("(") OrElse (t(i).IsOp("(") AndAlso t(i - 1).Kind = "w"c AndAlso Not IsKeyword(t(i - 1)))) Then sb.Append(" ")
                sb.Append(t(i).Text)
            Next
            Return sb.ToString()
        End Function

        Private Shared Function IsKeyword(t As Tok) As Boolean
            Return t.IsWord("IN", "AND", "OR", "NOT", "ON", "FROM", "WHERE", "SELECT", "VALUES", "AS", "JOIN", "EXISTS", "SET", "INTO", "BY", "THEN", "ELSE", "WHEN", "LIKE", "HAVING", "TABLE", "UNION")
        End Function

        ''' <summary>Jet date literal (#m/d/yyyy#, #dd/MMM/yyyy#, #yyyy-mm-dd# …) as the stored 'yyyy-MM-dd HH:mm:ss' text.</summary>
        Friend Shared Function DateLiteral(s As String) As String
            s = s.Trim("#"c).Trim()
            ' Mono's en-AU short month names end with a dot (01/Jan./2024)
            s = Global.System.Text.RegularExpressions.Regex.Replace(s, "([A-Za-z]{3,})\.", "$1")
            Dim forms = {"M/d/yyyy", "M/d/yyyy H:mm", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt", "M/d/yyyy h:mm tt", "yyyy-M-d", "yyyy-M-d H:mm:ss", "yyyy-M-d H:mm",
                         "yyyy/M/d", "yyyy/M/d H:mm:ss", "d/MMM/yyyy", "d-MMM-yyyy", "d MMM yyyy", "d/MMM/yyyy H:mm:ss", "d-MMM-yyyy H:mm:ss", "MMM d yyyy", "MMM d, yyyy",
                         "d/M/yyyy", "M/d/yy", "d/MMMM/yyyy", "d MMMM yyyy", "MMMM d, yyyy", "H:mm:ss", "H:mm", "h:mm:ss tt", "h:mm tt"}
            Dim d As Date
            ' Time-only literals such as #10:30# come out on 0001-01-01 here, because
            ' NoCurrentDateDefault sets that date, whereas Jet stores a bare time on its zero
            ' date, 30 December 1899.
            If Not Date.TryParseExact(s, forms, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces Or DateTimeStyles.NoCurrentDateDefault, d) Then
                d = Date.Parse(s, CultureInfo.InvariantCulture)
            End If
            Return Lit(d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        End Function

        ''' <summary>Rewrites one Jet statement to SQLite. paramNames gets the PARAMETERS names (bound as @p0, @p1 …).</summary>
        ''' ansi: OleDb's ANSI-92 mode, where "*" and "?" in LIKE are plain characters.
        Public Shared Function Translate(c As JetConnection, sql As String, Optional paramNames As List(Of String) = Nothing, Optional ansi As Boolean = False) As String
            Dim t = Words(sql)
            While t.Count > 0 AndAlso t.Last.IsOp(";")
                t.RemoveAt(t.Count - 1)
            End While
            ' PARAMETERS a Text(255), [b] Long;
            If t.Count > 0 AndAlso t(0).IsWord("PARAMETERS") Then
                Dim semi = t.FindIndex(Function(x) x.IsOp(";"))
                Dim expectName = True, depth = 0
                For i = 1 To semi - 1
                    If t(i).IsOp("(") Then depth += 1
                    If t(i).IsOp(")") Then depth -= 1
                    If expectName AndAlso (t(i).Kind = "w"c OrElse t(i).Kind = "b"c) Then
                        If paramNames IsNot Nothing Then paramNames.Add(t(i).Name)
                        expectName = False
                    ElseIf depth = 0 AndAlso t(i).IsOp(",") Then
                        expectName = True
                    End If
                Next
                t.RemoveRange(0, semi + 1)
            End If
            If t.Count = 0 Then Return ""
            If t(0).IsWord("CREATE", "DROP", "ALTER") Then Return Ddl(c, t)

            Dim i2 = 0
            While i2 < t.Count
                Dim x = t(i2)
                Dim nxt As Tok = If(i2 + 1 < t.Count, t(i2 + 1), Nothing)
                Dim prv As Tok = If(i2 > 0, t(i2 - 1), Nothing)
                Dim afterDot = prv IsNot Nothing AndAlso prv.IsOp(".")
                If x.Kind = "d"c Then
                    t(i2) = New Tok("s"c, DateLiteral(x.Text))
                ElseIf paramNames IsNot Nothing AndAlso (x.Kind = "w"c OrElse x.Kind = "b"c) AndAlso Not afterDot AndAlso paramNames.FindIndex(Function(p) String.Equals(p, x.Name, StringComparison.OrdinalIgnoreCase)) >= 0 Then
                    t(i2) = New Tok("w"c, "@p" & paramNames.FindIndex(Function(p) String.Equals(p, x.Name, StringComparison.OrdinalIgnoreCase)))
                ElseIf x.Kind = "w"c AndAlso Not afterDot AndAlso nxt IsNot Nothing AndAlso nxt.IsOp("(") AndAlso JetFunctions.Names.Contains(x.Text) Then
                    t(i2) = New Tok("w"c, "Jet" & If(x.IsWord("CVDate"), "CDate", x.Text))
                ElseIf x.IsWord("TRUE") AndAlso Not afterDot Then
                    ' True becomes 1 here, while Jet's True is -1, so comparisons with -1 or sums
                    ' over Yes/No expressions give other results than in Jet.
                    t(i2) = New Tok("n"c, "1")
                ElseIf x.IsWord("FALSE") AndAlso Not afterDot Then
                    t(i2) = New Tok("n"c, "0")
                ElseIf x.IsWord("GROUP") AndAlso Not (nxt IsNot Nothing AndAlso nxt.IsWord("BY")) Then
                    ' a bare Group column (CustPrce.Group): a keyword in SQLite
                    t(i2) = New Tok("b"c, "[Group]")
                ElseIf x.IsWord("MOD") Then
                    t(i2) = New Tok("o"c, "%")
                ElseIf x.IsWord("DISTINCTROW") Then
                    ' DISTINCTROW is simply dropped, so no rows are left out, whereas Jet omits
                    ' rows that repeat whole underlying records.
                    t.RemoveAt(i2) : Continue While
                ElseIf x.IsWord("LIKE") AndAlso Not ansi Then
                    Dim depth = 0
                    For k = i2 + 1 To t.Count - 1
                        If t(k).IsOp("(") Then depth += 1
                        If t(k).IsOp(")") Then depth -= 1
                        If depth < 0 OrElse (depth = 0 AndAlso (t(k).IsWord("AND", "OR", "ORDER", "GROUP", "HAVING", "WHERE", "UNION") OrElse t(k).IsOp(","))) Then Exit For
                        ' Only * and ? are changed, to % and _; Jet's # for one digit and its [ ]
                        ' character lists stay literal text here, and SQLite's LIKE has neither.
                        If t(k).Kind = "s"c Then t(k) = New Tok("s"c, t(k).Text.Replace("*", "%").Replace("?", "_"))
                    Next
                ElseIf (x.Kind = "w"c OrElse x.Kind = "b"c) AndAlso nxt IsNot Nothing AndAlso nxt.IsWord("IN") AndAlso i2 + 4 < t.Count AndAlso t(i2 + 2).Kind = "w"c AndAlso t(i2 + 3).IsOp(".") AndAlso t(i2 + 4).IsWord("mdb") Then
                    ' table IN name.mdb, unquoted: Jet finds it from the current folder
                    t(i2 + 2) = New Tok("s"c, "'" & t(i2 + 2).Text & ".mdb'")
                    t.RemoveRange(i2 + 3, 2) : Continue While
                ElseIf (x.Kind = "w"c OrElse x.Kind = "b"c) AndAlso nxt IsNot Nothing AndAlso nxt.IsWord("IN") AndAlso i2 + 2 < t.Count AndAlso t(i2 + 2).Kind = "s"c Then
                    ' table IN 'file' → alias.table
                    Dim file = t(i2 + 2).Name
                    t.RemoveRange(i2 + 1, 2)
                    If i2 + 1 < t.Count AndAlso t(i2 + 1).Kind = "b"c AndAlso t(i2 + 1).Text.StartsWith("[;") Then t.RemoveAt(i2 + 1)
                    If file <> "" Then
                        t.Insert(i2, New Tok("w"c, c.Attach(file)))
                        t.Insert(i2 + 1, New Tok("o"c, "."))
                        i2 += 2
                    End If
                ElseIf x.Kind = "b"c AndAlso nxt IsNot Nothing AndAlso nxt.IsOp(".") AndAlso x.Text.ToUpperInvariant().Contains("DATABASE=") Then
                    Dim m = Regex.Match(x.Name, "DATABASE=([^;]*)", RegexOptions.IgnoreCase)
                    t(i2) = New Tok("w"c, c.Attach(m.Groups(1).Value))
                ElseIf x.IsWord("pbs", "pbo") AndAlso Not afterDot AndAlso nxt IsNot Nothing AndAlso nxt.IsOp(".") AndAlso
                       Not t.Any(Function(y) y IsNot x AndAlso y.IsWord(x.Text) AndAlso t.IndexOf(y) + 1 < t.Count AndAlso Not t(t.IndexOf(y) + 1).IsOp(".")) Then
                    t(i2) = New Tok("w"c, c.Attach(IO.Path.Combine(IO.Path.GetDirectoryName(c.Path), x.Text & ".mdb")))
                End If
                i2 += 1
            End While
            Qualify(c, t)
            Top(t)
            Concat(t)
            UnionOrder(t)
            If t(0).IsWord("DELETE") Then Return Delete(t)
            If t(0).IsWord("UPDATE") Then Return Update(t)
            If t(0).IsWord("INSERT") Then InsertColumns(c, t)
            Return Text(t)
        End Function

        ''' <summary>Names the tables the statement reads or writes (after FROM, JOIN, UPDATE, INTO and in FROM lists) by
        ''' the schema of their file, as every file of a thread is attached to one SQLite connection. Names no file of the
        ''' session holds (aliases, subquery names) stay as they are.</summary>
        Private Shared Sub Qualify(c As JetConnection, t As List(Of Tok))
            Dim i = 0
            While i < t.Count
                Dim x = t(i)
                If (x.Kind = "w"c OrElse x.Kind = "b"c) AndAlso Not (i > 0 AndAlso t(i - 1).IsOp(".")) AndAlso Not (i + 1 < t.Count AndAlso t(i + 1).IsOp(".")) AndAlso
                   IsTablePlace(t, i) AndAlso (c.HasTable(x.Name) OrElse c.Session.Files.Values.Any(Function(f) f.HasTable(x.Name))) Then
                    t.Insert(i, New Tok("w"c, c.Schema))
                    t.Insert(i + 1, New Tok("o"c, "."))
                    i += 2
                End If
                i += 1
            End While
        End Sub

        Private Shared Function IsTablePlace(t As List(Of Tok), i As Integer) As Boolean
            Dim k = i - 1
            While k >= 0 AndAlso t(k).IsOp("(")
                k -= 1
            End While
            If k < 0 Then Return False
            If t(k).IsWord("FROM", "JOIN") Then Return True
            If k < i - 1 Then Return False
            If t(k).IsWord("UPDATE", "INTO") Then Return True
            If Not t(k).IsOp(",") Then Return False
            ' after a comma: a table when the comma is in a FROM list
            Dim depth = 0
            For j = k - 1 To 0 Step -1
                If t(j).IsOp(")") Then depth += 1
                If t(j).IsOp("(") Then
                    If depth = 0 Then Return False
                    depth -= 1
                End If
                If depth = 0 AndAlso t(j).IsWord("FROM") Then Return True
                If depth = 0 AndAlso t(j).IsWord("SELECT", "WHERE", "SET", "ON", "BY", "HAVING", "VALUES", "JOIN") Then Return False
            Next
            Return False
        End Function

        ''' <summary>INSERT INTO t SELECT … without a column list: Jet fills the fields named as the SELECT's columns.</summary>
        Private Shared Sub InsertColumns(c As JetConnection, t As List(Of Tok))
            Dim s = FindWord(t, 0, "SELECT")
            If s < 3 OrElse Not t(1).IsWord("INTO") OrElse t.GetRange(2, s - 2).Any(Function(x) x.IsOp("(")) Then Return
            Dim cols As New List(Of String)
            Using cmd = JetEngine.MakeCommand(c, "SELECT * FROM (" & Text(t, s) & ") LIMIT 0", Nothing)
                Using r = cmd.ExecuteReader()
                    For i = 0 To r.FieldCount - 1
                        cols.Add(JetEngine.Quote(r.GetName(i)))
                    Next
                End Using
            End Using
            t.Insert(s, New Tok("w"c, "(" & String.Join(", ", cols) & ")"))
        End Sub

        ''' <summary>SELECT TOP n … → SELECT … LIMIT n (also inside subqueries).</summary>
        Private Shared Sub Top(t As List(Of Tok))
            For i = 0 To t.Count - 2
                If Not (t(i).IsWord("TOP") AndAlso t(i + 1).Kind = "n"c AndAlso i > 0 AndAlso t(i - 1).IsWord("SELECT", "DISTINCT")) Then Continue For
                Dim n = t(i + 1).Text
                ' PERCENT is dropped and n taken as a row count, so TOP 10 PERCENT yields ten rows
                ' where Jet yields a tenth of them; LIMIT also cuts ties at the last ORDER BY
                ' value, which Jet's TOP keeps.
                Dim cnt = If(i + 2 < t.Count AndAlso t(i + 2).IsWord("PERCENT"), 3, 2)
                t.RemoveRange(i, cnt)
                Dim depth = 0, k = i
                While k < t.Count
                    If t(k).IsOp("(") Then depth += 1
                    If t(k).IsOp(")") Then depth -= 1
                    If depth < 0 Then Exit While
                    k += 1
                End While
                t.Insert(k, New Tok("w"c, "LIMIT " & n))
            Next
        End Sub

        ''' <summary>a &amp; b &amp; c → JetConcat(a, b, c): Jet's &amp; binds looser than arithmetic and takes Null as "".</summary>
        Private Shared Sub Concat(t As List(Of Tok))
            Dim stops = Function(x As Tok) x.IsOp("=") OrElse x.IsOp("<>") OrElse x.IsOp("<") OrElse x.IsOp(">") OrElse x.IsOp("<=") OrElse x.IsOp(">=") OrElse
                            x.IsOp(",") OrElse x.IsOp(";") OrElse x.IsWord("AND", "OR", "NOT", "SELECT", "DISTINCT", "FROM", "WHERE", "SET", "THEN", "ELSE", "WHEN", "END", "CASE", "ON", "AS",
                            "LIKE", "BETWEEN", "IN", "IS", "ORDER", "GROUP", "BY", "HAVING", "UNION", "JOIN", "INTO", "VALUES", "LIMIT", "ASC", "DESC")
            Dim i = t.FindIndex(Function(x) x.IsOp("&"))
            While i >= 0
                Dim st = i, depth = 0
                While st > 0
                    Dim x = t(st - 1)
                    If x.IsOp(")") Then depth += 1
                    If x.IsOp("(") Then
                        If depth = 0 Then Exit While
                        depth -= 1
                    End If
                    If depth = 0 AndAlso stops(x) Then Exit While
                    st -= 1
                End While
                Dim args As New List(Of Tok)
                Dim k = st, opStart = st
                depth = 0
                Do
                    Dim x = If(k < t.Count, t(k), Nothing)
                    If x IsNot Nothing AndAlso x.IsOp("(") Then depth += 1
                    If x IsNot Nothing AndAlso x.IsOp(")") Then depth -= 1
                    If x Is Nothing OrElse depth < 0 OrElse (depth = 0 AndAlso (x.IsOp("&") OrElse stops(x))) Then
                        If args.Count > 0 Then args.Add(New Tok("o"c, ","))
                        args.AddRange(t.GetRange(opStart, k - opStart))
                        If x Is Nothing OrElse Not x.IsOp("&") OrElse depth < 0 Then Exit Do
                        opStart = k + 1
                    End If
                    k += 1
                Loop
                t.RemoveRange(st, k - st)
                args.Insert(0, New Tok("o"c, "("))
                args.Insert(0, New Tok("w"c, "JetConcat"))
                args.Add(New Tok("o"c, ")"))
                t.InsertRange(st, args)
                i = t.FindIndex(Function(x) x.IsOp("&"))
            End While
        End Sub

        ''' <summary>Jet takes an ORDER BY in a SELECT before UNION; SQLite only after the last: such a SELECT becomes SELECT * FROM (…).</summary>
        Private Shared Sub UnionOrder(t As List(Of Tok))
            Dim st = 0, u = FindWord(t, 0, "UNION")
            While u >= 0
                Dim o = FindWord(t, st, "ORDER")
                If o >= 0 AndAlso o < u Then
                    t.Insert(u, New Tok("o"c, ")"))
                    t.InsertRange(st, {New Tok("w"c, "SELECT"), New Tok("o"c, "*"), New Tok("w"c, "FROM"), New Tok("o"c, "(")})
                    u += 5
                End If
                st = If(u + 1 < t.Count AndAlso t(u + 1).IsWord("ALL"), u + 2, u + 1)
                u = FindWord(t, st, "UNION")
            End While
        End Sub

        Private Shared Function FindWord(t As List(Of Tok), from As Integer, ParamArray w() As String) As Integer
            Dim depth = 0
            For i = from To t.Count - 1
                If t(i).IsOp("(") Then depth += 1
                If t(i).IsOp(")") Then depth -= 1
                If depth = 0 AndAlso t(i).IsWord(w) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>DELETE [*|t.*] FROM …: joined deletes become DELETE FROM t WHERE rowid IN (SELECT t.rowid FROM …).</summary>
        Private Shared Function Delete(t As List(Of Tok)) As String
            Dim f = FindWord(t, 0, "FROM")
            Dim target As String = Nothing
            If f > 1 AndAlso (t(1).Kind = "w"c OrElse t(1).Kind = "b"c) Then target = t(1).Text
            Dim rest = t.GetRange(f + 1, t.Count - f - 1)
            If Not rest.Any(Function(x) x.IsWord("JOIN")) AndAlso Not (rest.Count > 1 AndAlso FindWord(rest, 0, "WHERE") > 0 AndAlso rest.Take(FindWord(rest, 0, "WHERE")).Any(Function(x) x.IsOp(","))) Then
                Return "DELETE FROM " & Text(rest)
            End If
            If target Is Nothing Then target = rest.First(Function(x) x.Kind = "w"c OrElse x.Kind = "b"c).Text
            Dim tbl = rest.FindIndex(Function(x) String.Equals(x.Text, target, StringComparison.OrdinalIgnoreCase))
            Dim real = target
            If tbl >= 0 AndAlso tbl > 0 AndAlso rest(tbl - 1).IsWord("AS") Then real = rest(tbl - 2).Text
            If tbl >= 0 AndAlso tbl > 0 AndAlso rest(tbl - 1).Kind = "w"c AndAlso Not rest(tbl - 1).IsWord("JOIN", "FROM", "AS") AndAlso Not rest(tbl - 1).IsOp("(") Then real = rest(tbl - 1).Text
            Dim schemaPrefix = ""
            If tbl >= 2 AndAlso rest(tbl - 1).IsOp(".") Then schemaPrefix = rest(tbl - 2).Text & "."
            Return "DELETE FROM " & schemaPrefix & real & " WHERE rowid IN (SELECT " & target & ".rowid FROM " & Text(rest) & ")"
        End Function

        ''' <summary>UPDATE t SET t.x = … (qualified targets) and joined UPDATE a INNER JOIN b ON … SET a.x = b.y WHERE …
        ''' → UPDATE a AS __u SET x = b.y FROM a INNER JOIN b ON … WHERE __u.rowid = a.rowid AND (…).</summary>
        Private Shared Function Update(t As List(Of Tok)) As String
            Dim s = FindWord(t, 0, "SET")
            Dim w = FindWord(t, s, "WHERE")
            Dim spec = t.GetRange(1, s - 1)
            Dim sets = t.GetRange(s + 1, If(w < 0, t.Count, w) - s - 1)
            Dim where = If(w < 0, Nothing, t.GetRange(w + 1, t.Count - w - 1))
            Dim qual As String = Nothing
            Dim depth = 0
            Dim k = 0
            While k < sets.Count
                If sets(k).IsOp("(") Then depth += 1
                If sets(k).IsOp(")") Then depth -= 1
                If depth = 0 AndAlso (k = 0 OrElse sets(k - 1).IsOp(",")) AndAlso k + 3 < sets.Count AndAlso sets(k + 1).IsOp(".") AndAlso sets(k + 3).IsOp("=") Then
                    If qual Is Nothing Then qual = sets(k).Name
                    sets.RemoveRange(k, 2)
                End If
                k += 1
            End While
            Dim joined = spec.Any(Function(x) x.IsWord("JOIN")) OrElse spec.Any(Function(x) x.IsOp(","))
            If Not joined Then Return "UPDATE " & Text(spec) & " SET " & Text(sets) & If(where Is Nothing, "", " WHERE " & Text(where))
            ' find the target table (by the SET qualifier: a table name or its alias) in the join
            Dim refName As String = Nothing, real As String = Nothing
            For i = 0 To spec.Count - 1
                Dim x = spec(i)
                If Not (x.Kind = "w"c OrElse x.Kind = "b"c) OrElse x.IsWord("INNER", "LEFT", "RIGHT", "OUTER", "JOIN", "ON", "AS", "AND", "OR") Then Continue For
                If i > 0 AndAlso Not (spec(i - 1).IsWord("JOIN") OrElse spec(i - 1).IsOp("(") OrElse spec(i - 1).IsOp(",") OrElse (spec(i - 1).IsOp(".") AndAlso i > 1)) AndAlso i <> 0 Then Continue For
                If i + 1 < spec.Count AndAlso spec(i + 1).IsOp(".") Then Continue For
                Dim tname = x.Text
                If i >= 2 AndAlso spec(i - 1).IsOp(".") Then tname = spec(i - 2).Text & "." & x.Text
                Dim aliasName = x.Name
                Dim j = i + 1
                If j < spec.Count AndAlso spec(j).IsWord("AS") Then j += 1
                If j < spec.Count AndAlso (spec(j).Kind = "w"c OrElse spec(j).Kind = "b"c) AndAlso Not spec(j).IsWord("INNER", "LEFT", "RIGHT", "JOIN", "ON") Then aliasName = spec(j).Name
                If qual Is Nothing OrElse String.Equals(qual, aliasName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(qual, x.Name, StringComparison.OrdinalIgnoreCase) Then
                    real = tname : refName = If(aliasName = x.Name, x.Text, aliasName)
                    Exit For
                End If
            Next
            ' the new values are worked out in a subquery over the join, then written to the target rows by rowid
            Dim assigns As New List(Of String), exprs As New List(Of String)
            Dim st = 0
            depth = 0
            For k2 = 0 To sets.Count
                If k2 < sets.Count AndAlso sets(k2).IsOp("(") Then depth += 1
                If k2 < sets.Count AndAlso sets(k2).IsOp(")") Then depth -= 1
                If k2 = sets.Count OrElse (depth = 0 AndAlso sets(k2).IsOp(",")) Then
                    assigns.Add(sets(st).Text & " = __j.__v" & exprs.Count)
                    exprs.Add(Text(sets, st + 2, k2) & " AS __v" & exprs.Count)
                    st = k2 + 1
                End If
            Next
            Return "UPDATE " & real & " AS __u SET " & String.Join(", ", assigns) & " FROM (SELECT " & refName & ".rowid AS __rid, " & String.Join(", ", exprs) &
                   " FROM " & Text(spec) & If(where Is Nothing, "", " WHERE " & Text(where)) & ") AS __j WHERE __u.rowid = __j.__rid"
        End Function

        ''' <summary>Jet DDL type (TEXT(n), LONG, COUNTER, YESNO …) as the storage contract declares it.</summary>
        Private Shared Function DdlType(t As List(Of Tok), ByRef i As Integer) As String
            Dim name = t(i).Text.ToUpperInvariant()
            i += 1
            Dim size = 0
            If i < t.Count AndAlso t(i).IsOp("(") Then
                If t(i + 1).Kind = "n"c Then size = CInt(Val(t(i + 1).Text))
                While i < t.Count AndAlso Not t(i).IsOp(")") : i += 1 : End While
                i += 1
            End If
            ' COUNTER and AUTOINCREMENT become SQLite's rowid primary key, so such a column is
            ' always the key here and a table can hold only one, while in Jet an AutoNumber field
            ' need not be the key.
            If name = "COUNTER" OrElse name = "AUTOINCREMENT" Then Return "INTEGER PRIMARY KEY AUTOINCREMENT"
            If name = "DOUBLE" AndAlso i < t.Count AndAlso t(i).IsWord("PRECISION") Then i += 1
            Dim dt = JetEngine.TypeOfDecl(name)
            If dt = 0 Then Return name
            If (name = "TEXT" OrElse name = "CHAR" OrElse name = "VARCHAR") AndAlso size = 0 Then size = 255
            Return JetEngine.DeclOfType(dt, size)
        End Function

        Private Shared Function Ddl(c As JetConnection, t As List(Of Tok)) As String
            Dim u = Function(i As Integer) If(i < t.Count, t(i).Text.ToUpperInvariant(), "")
            If u(0) = "DROP" AndAlso u(1) = "INDEX" Then
                ' DROP INDEX i ON t
                Return "DROP INDEX " & c.Q(t(4).Name & "." & t(2).Name)
            End If
            If u(0) = "CREATE" AndAlso (u(1) = "INDEX" OrElse (u(1) = "UNIQUE" AndAlso u(2) = "INDEX")) Then
                Dim p = If(u(1) = "UNIQUE", 3, 2)
                Dim unique = u(1) = "UNIQUE" OrElse t.Any(Function(x) x.IsWord("PRIMARY"))
                Dim tbl = t(p + 2).Name
                Dim close = t.FindIndex(Function(x) x.IsOp(")"))
                Return "CREATE " & If(unique, "UNIQUE ", "") & "INDEX " & c.Q(tbl & "." & t(p).Name) & " ON " & JetEngine.Quote(tbl) & " " & Text(t, p + 3, close + 1)
            End If
            If u(0) = "CREATE" AndAlso u(1) = "TABLE" Then
                Dim tbl = t(2).Name
                Dim extra As New List(Of String)
                Dim cols As New List(Of String)
                Dim i = 4
                While i < t.Count AndAlso Not t(i).IsOp(")")
                    Dim cons As String = Nothing
                    If t(i).IsWord("CONSTRAINT") Then cons = t(i + 1).Name : i += 2
                    If t(i).IsWord("PRIMARY", "UNIQUE") Then
                        Dim uq = True
                        i += If(t(i).IsWord("PRIMARY"), 2, 1)
                        Dim st = i
                        While Not t(i).IsOp(")") : i += 1 : End While
                        ' A primary key is kept only as a unique index, which in SQLite lets
                        ' several rows hold Null in the key columns, whereas Jet's primary key
                        ' refuses Null.
                        extra.Add("CREATE UNIQUE INDEX " & c.Q(tbl & "." & If(cons, "PrimaryKey")) & " ON " & JetEngine.Quote(tbl) & " " & Text(t, st, i + 1))
                        i += 1
                    Else
                        Dim col = t(i).Text : i += 1
                        Dim decl = DdlType(t, i)
                        Dim more As New StringBuilder()
                        While i < t.Count AndAlso Not t(i).IsOp(",") AndAlso Not (t(i).IsOp(")") AndAlso i = t.Count - 1)
                            If t(i).IsWord("CONSTRAINT") Then
                                Dim cn = t(i + 1).Name : i += 2
                                If t(i).IsWord("PRIMARY", "UNIQUE") Then
                                    If Not decl.Contains("PRIMARY KEY") Then extra.Add("CREATE UNIQUE INDEX " & c.Q(tbl & "." & cn) & " ON " & JetEngine.Quote(tbl) & " (" & col & ")")
                                    i += If(t(i).IsWord("PRIMARY"), 2, 1)
                                Else
                                    ' Other column constraints, such as REFERENCES, are skipped,
                                    ' so no foreign key is kept where Jet would enforce one.
                                    While i < t.Count AndAlso Not t(i).IsOp(",") AndAlso Not (t(i).IsOp(")") AndAlso i = t.Count - 1) : i += 1 : End While
                                End If
                            ElseIf t(i).IsWord("PRIMARY") Then
                                If Not decl.Contains("PRIMARY KEY") Then extra.Add("CREATE UNIQUE INDEX " & c.Q(tbl & ".PrimaryKey") & " ON " & JetEngine.Quote(tbl) & " (" & col & ")")
                                i += 2
                            ElseIf t(i).IsWord("NOT", "NULL", "DEFAULT") OrElse t(i).Kind = "n"c OrElse t(i).Kind = "s"c OrElse t(i).IsOp("-") Then
                                more.Append(" " & t(i).Text) : i += 1
                            Else
                                i += 1
                            End If
                        End While
                        cols.Add(col & " " & decl & more.ToString())
                    End If
                    If i < t.Count AndAlso t(i).IsOp(",") Then i += 1
                End While
                Return "CREATE TABLE " & c.Q(tbl) & " (" & String.Join(", ", cols) & ")" & If(extra.Count > 0, "; " & String.Join("; ", extra), "")
            End If
            If u(0) = "ALTER" AndAlso u(1) = "TABLE" Then
                Dim tbl = t(2).Name
                Dim i = 4
                If t(i).IsWord("COLUMN") Then i += 1
                If u(3) = "ADD" AndAlso t(i).IsWord("CONSTRAINT") Then
                    Dim st = t.FindIndex(Function(x) x.IsOp("("))
                    Return "CREATE UNIQUE INDEX " & c.Q(tbl & "." & t(i + 1).Name) & " ON " & JetEngine.Quote(tbl) & " " & Text(t, st)
                End If
                If u(3) = "ADD" Then
                    Dim col = t(i).Text : i += 1
                    Dim decl = DdlType(t, i)
                    ' An AutoNumber column added by ALTER TABLE becomes a plain Long with no
                    ' numbering here, unlike Jet, which numbers the new column.
                    If decl.Contains("PRIMARY KEY") Then decl = "LONG"
                    Return "ALTER TABLE " & c.Q(tbl) & " ADD COLUMN " & col & " " & decl & " " & Text(t, i)
                End If
                If u(3) = "DROP" Then
                    If t(i).IsWord("CONSTRAINT") Then Return "DROP INDEX " & c.Q(tbl & "." & t(i + 1).Name)
                    Return "ALTER TABLE " & c.Q(tbl) & " DROP COLUMN " & t(i).Text
                End If
            End If
            If u(0) = "DROP" AndAlso u(1) = "TABLE" Then
                Dim k = If(u(2) = "IF", 4, 2)
                Return "DROP TABLE " & If(k = 4, "IF EXISTS ", "") & c.Q(t(k).Name)
            End If
            Return Text(t)
        End Function

        ''' <summary>SELECT … INTO target [IN 'file'] FROM …: returns the target (schema.table) and the SELECT without INTO, or Nothing.</summary>
        Friend Shared Function SplitSelectInto(sql As String, ByRef target As String) As String
            Dim t = Words(sql)
            If t.Count = 0 OrElse Not t(0).IsWord("SELECT") Then Return Nothing
            Dim i = FindWord(t, 0, "INTO")
            If i < 0 Then Return Nothing
            Dim f = FindWord(t, i, "FROM")
            target = Text(t, i + 1, f)
            t.RemoveRange(i, f - i)
            Return Text(t)
        End Function

        ''' <summary>TRANSFORM agg SELECT … PIVOT expr [IN (…)] → a grouped SELECT with one column per pivot value.</summary>
        Friend Shared Function Transform(c As JetConnection, sql As String, args() As Object, ByRef outArgs As List(Of Object)) As String
            Dim t = Words(sql)
            Dim s = FindWord(t, 0, "SELECT")
            Dim p = FindWord(t, s, "PIVOT")
            Dim agg = t.GetRange(1, s - 1)
            Dim asAt = FindWord(agg, 0, "AS")
            If asAt > 0 Then agg = agg.GetRange(0, asAt)
            Dim sel = t.GetRange(s, p - s)
            Dim pin = FindWord(t, p, "IN")
            Dim pivot = t.GetRange(p + 1, If(pin < 0, t.Count, pin) - p - 1)
            Dim values As New List(Of Object)
            If pin >= 0 Then
                For Each x In t.GetRange(pin + 1, t.Count - pin - 1)
                    If x.Kind = "s"c Then values.Add(x.Name)
                    If x.Kind = "n"c Then values.Add(Val(x.Text))
                Next
            Else
                Dim f = FindWord(sel, 0, "FROM")
                Dim g = FindWord(sel, f, "GROUP")
                Dim q = Translate(c, "SELECT DISTINCT " & Text(pivot) & " " & Text(sel, f, If(g < 0, sel.Count, g)) & " ORDER BY 1")
                Dim names As List(Of String) = Nothing, types As List(Of String) = Nothing
                For Each r In JetEngine.Query(c, q, args, names, types)
                    values.Add(JetEngine.ToStorage(r(0)))
                Next
            End If
            outArgs = If(args Is Nothing, New List(Of Object), args.ToList())
            Dim ai = agg.FindIndex(Function(x) x.IsWord("SUM", "COUNT", "AVG", "MIN", "MAX", "FIRST", "LAST", "JETFIRST", "JETLAST"))
            Dim cols As New List(Of String)
            For Each v In values
                Dim pn = "@p" & outArgs.Count
                outArgs.Add(v)
                Dim a = agg.ToList()
                Dim close = ai + 1, depth = 0
                Do
                    If a(close).IsOp("(") Then depth += 1
                    If a(close).IsOp(")") Then depth -= 1
                    If depth = 0 Then Exit Do
                    close += 1
                Loop
                Dim inner = Text(a, ai + 2, close)
                If inner.Trim() = "*" Then inner = "1"
                Dim cased = "CASE WHEN (" & Text(pivot) & ") = " & pn & " THEN " & inner & " END"
                Dim colName = If(TypeOf v Is DBNull, "<>", Convert.ToString(JetEngine.FromStorage(v, ""), CultureInfo.CurrentCulture))
                cols.Add(Text(a, 0, ai + 2) & " " & cased & " " & Text(a, close) & " AS " & JetEngine.Quote(colName))
            Next
            Dim fi = FindWord(sel, 0, "FROM")
            Dim body = Text(sel, 0, fi) & If(cols.Count > 0, ", " & String.Join(", ", cols), "") & " " & Text(sel, fi)
            Return Translate(c, body)
        End Function

        ''' <summary>A one-table SELECT with the table's rowid in front (so its rows can be written back), or Nothing.</summary>
        Friend Shared Function Updatable(q As String, ByRef table As String) As String
            Dim t = Words(q)
            If t.Count < 4 OrElse Not t(0).IsWord("SELECT") OrElse t(1).IsWord("DISTINCT") Then Return Nothing
            Dim f = FindWord(t, 0, "FROM")
            If f < 0 OrElse FindWord(t, 0, "GROUP") >= 0 OrElse FindWord(t, 0, "UNION") >= 0 OrElse FindWord(t, 0, "HAVING") >= 0 Then Return Nothing
            For i = 1 To f - 1
                If t(i).IsWord("SUM", "COUNT", "AVG", "MIN", "MAX", "JETFIRST", "JETLAST") AndAlso i + 1 < f AndAlso t(i + 1).IsOp("(") Then Return Nothing
            Next
            Dim k = f + 1
            If k >= t.Count OrElse Not (t(k).Kind = "w"c OrElse t(k).Kind = "b"c) Then Return Nothing
            Dim schema = ""
            If k + 2 < t.Count AndAlso t(k + 1).IsOp(".") Then schema = t(k).Text & "." : k += 2
            Dim name = t(k).Name
            Dim refName = schema & t(k).Text
            k += 1
            If k < t.Count AndAlso t(k).IsWord("AS") Then k += 1
            If k < t.Count AndAlso (t(k).Kind = "w"c OrElse t(k).Kind = "b"c) AndAlso Not t(k).IsWord("WHERE", "ORDER", "LIMIT") Then refName = t(k).Text : k += 1
            If k < t.Count AndAlso Not t(k).IsWord("WHERE", "ORDER", "LIMIT") Then Return Nothing
            table = schema & name
            Return "SELECT " & refName & ".rowid AS __rid, " & Text(t, 1)
        End Function

        ''' <summary>The SQL name of a SELECT … INTO target (after IN 'file' is attached).</summary>
        Friend Shared Function TargetName(c As JetConnection, target As String) As String
            Dim t = Words(target)
            Dim name = t(0).Name
            If t.Count >= 3 AndAlso t(1).IsWord("IN") AndAlso t(2).Kind = "s"c AndAlso t(2).Name <> "" Then Return c.Attach(t(2).Name) & "." & JetEngine.Quote(name)
            If t.Count >= 3 AndAlso t(1).IsOp(".") Then
                If t(0).IsWord("pbs", "pbo") Then Return c.Attach(IO.Path.Combine(IO.Path.GetDirectoryName(c.Path), t(0).Text & ".mdb")) & "." & JetEngine.Quote(t(2).Name)
                Return Text(t)
            End If
            Return c.Q(name)
        End Function

    End Class

End Namespace
