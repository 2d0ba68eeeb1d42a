' Stand-in for SQL Server (T-SQL over PostgreSQL): turns the T-SQL statements the program sends
' into PostgreSQL. Databases are schemas; the helper schema tsql holds the functions, operators
' and the case-insensitive collation that keep T-SQL's meaning.
Friend Module TSql

    Private Const LitOpen As Char = ChrW(&HE000), LitClose As Char = ChrW(&HE001)
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private ReadOnly Lit As String = LitOpen & "\d+" & LitClose
    Friend Const SetupVersion = "T-SQL stand-in 2"

    ''' <summary>A batch with its string literals set aside as placeholders, so that rewriting never
    ''' touches them.</summary>
    Friend Class Masked
        Public Literals As New List(Of String)

        Public Function Add(text As String) As String
            Literals.Add(text)
            Return LitOpen & (Literals.Count - 1).ToString() & LitClose
        End Function

        Public Function Unmask(code As String) As String
            Return Regex.Replace(code, Lit, Function(x) "'" & Literals(CInt(x.Value.Substring(1, x.Length - 2))).Replace("'", "''") & "'")
        End Function
    End Class

    ''' <summary>The code of a batch: literals (also N'...') as placeholders, comments dropped,
    ''' [names] unbracketed (quoted in lower case when they are no plain word).</summary>
    Friend Function Mask(sql As String, m As Masked) As String
        Dim sb As New StringBuilder, i = 0
        While i < sql.Length
            Dim c = sql(i), nxt = If(i + 1 < sql.Length, sql(i + 1), ControlChars.NullChar)
            If c = "-"c AndAlso nxt = "-"c Then
                While i < sql.Length AndAlso sql(i) <> ControlChars.Lf
                    i += 1
                End While
                sb.Append(" "c)
            ElseIf c = "/"c AndAlso nxt = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, sql.Length, e + 2)
                sb.Append(" "c)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nxt = "'"c AndAlso (i = 0 OrElse Not IsWord(sql(i - 1)))) Then
                i += If(c = "'"c, 1, 2)
                Dim text As New StringBuilder
                ' An unclosed literal takes the rest of the batch here, where SQL Server reports
                ' an unclosed quotation mark.
                While i < sql.Length AndAlso Not (sql(i) = "'"c AndAlso (i + 1 = sql.Length OrElse sql(i + 1) <> "'"c))
                    text.Append(sql(i))
                    i += If(sql(i) = "'"c, 2, 1)
                End While
                i += 1
                sb.Append(m.Add(text.ToString()))
            ElseIf c = "["c OrElse c = """"c Then
                ' The first closing bracket ends the name, so [a]]b] gives the name a followed by
                ' ]b] as code; SQL Server reads ]] inside brackets as one ] of the name.
                Dim e = sql.IndexOf(If(c = "["c, "]"c, """"c), i + 1)
                If e < 0 Then e = sql.Length
                Dim name = sql.Substring(i + 1, e - i - 1)
                sb.Append(If(Regex.IsMatch(name, "^[^\W\d]\w*$"), name, """" & name.ToLowerInvariant() & """"))
                i = e + 1
            Else
                sb.Append(c)
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Function IsWord(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c
    End Function

    Private ReadOnly StartWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "EXEC", "EXECUTE", "SET", "USE", "CREATE", "DROP",
        "BEGIN", "END", "COMMIT", "ROLLBACK"}

    ''' <summary>The statements of a masked batch: they end at ";" or where a statement keyword
    ''' starts another one at the outer level (T-SQL needs no separator).</summary>
    Friend Function SplitStatements(code As String) As List(Of String)
        Dim list As New List(Of String), start = 0, depth = 0, cases = 0
        Dim first = "", prev = "", hasSet = False, hasRows = False
        For Each t As Match In Regex.Matches(code, "[@#]*\w+|[();]")
            Dim w = t.Value.ToUpperInvariant(), caseEnd = False
            If w = "CASE" Then cases += 1
            If w = "END" AndAlso cases > 0 Then
                cases -= 1
                caseEnd = True
            End If
            If w = "(" Then depth += 1
            If w = ")" Then depth -= 1
            If depth > 0 OrElse w = ")" OrElse w = "(" Then Continue For
            Dim cut = w = ";"
            If Not caseEnd AndAlso first <> "" AndAlso StartWords.Contains(w) Then
                Dim continues = (w = "SELECT" AndAlso (prev = "UNION" OrElse prev = "ALL" OrElse prev = "EXCEPT" OrElse
                                                      prev = "INTERSECT" OrElse (first = "INSERT" AndAlso Not hasRows))) OrElse
                                (w = "SET" AndAlso first = "UPDATE" AndAlso Not hasSet)
                cut = Not continues
            End If
            If cut Then
                list.Add(code.Substring(start, t.Index - start))
                start = If(w = ";", t.Index + 1, t.Index)
                first = ""
                hasSet = False
                hasRows = False
                If w = ";" Then Continue For
            End If
            If first = "" Then first = w
            If w = "SET" Then hasSet = True
            If w = "VALUES" OrElse w = "SELECT" Then hasRows = True
            prev = w
        Next
        list.Add(code.Substring(start))
        Return list.Where(Function(s) s.Trim() <> "").ToList()
    End Function

    ''' <summary>A general statement (SELECT, INSERT, UPDATE, DELETE, DROP ...) in PostgreSQL, still
    ''' masked and with its @variables.</summary>
    Friend Function Translate(code As String, m As Masked) As String
        ' Binary literals (0x0102) as bytea.
        code = Regex.Replace(code, "(?<![\w.$])0x([0-9A-Fa-f]*)(?!\w)", Function(x) "decode(" & m.Add(x.Groups(1).Value) & ", " & m.Add("hex") & ")")
        ' T-SQL ends a number at a letter ("= 3AND"); PostgreSQL wants a space there.
        code = Regex.Replace(code, "(?<![\w.$])(\d+(?:\.\d+)?)(?=[A-Za-z_])(?![eExX])", "$1 ")
        Dim s = Level(Names(code), m)
        ' LIKE can't use the case-insensitive (nondeterministic) collation: ILIKE under the default one.
        Return Regex.Replace(s, "\bLIKE\s+(" & Lit & ")", "ILIKE $1 COLLATE ""default""", Opts)
    End Function

    ''' <summary>db..name and db.dbo.name become schema.name; dbo.name is the current database's.</summary>
    Friend Function Names(s As String) As String
        s = Regex.Replace(s, "\b(\w+)\s*\.\s*(?:dbo\s*)?\.\s*(\w+)", "$1.$2", RegexOptions.IgnoreCase)
        Return Regex.Replace(s, "(?<![\w.])dbo\s*\.\s*(?=\w)", "", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>One parenthesis level: the groups inside first (function calls rewritten on the
    ''' way), then the forms of this level.</summary>
    Private Function Level(s As String, m As Masked) As String
        Dim out As New StringBuilder, i = 0
        While i < s.Length
            If s(i) <> "("c Then
                out.Append(s(i))
                i += 1
                Continue While
            End If
            Dim j = Matching(s, i)
            Dim inner = Level(s.Substring(i + 1, j - i - 1), m)
            Dim fn = Regex.Match(out.ToString(), "(?<![\w.])([A-Za-z]\w*)\s*$")
            Dim rewritten = If(fn.Success, FunctionCall(fn.Groups(1).Value.ToLowerInvariant(), inner, m), Nothing)
            If rewritten Is Nothing Then
                out.Append("(").Append(inner).Append(")")
            Else
                out.Length = fn.Index
                out.Append(rewritten)
            End If
            i = j + 1
        End While
        Return Rules(out.ToString(), m)
    End Function

    Private Function FunctionCall(name As String, inner As String, m As Masked) As String
        Select Case name
            ' ISNULL becomes COALESCE, whose result type follows both arguments; SQL Server's
            ' ISNULL takes the type of its first argument, so there a longer replacement can be
            ' cut short, which does not happen here.
            Case "isnull" : Return "COALESCE(" & inner & ")"
            Case "getdate" : Return "tsql.getdate()"
            ' tsql.replace matches case-insensitively whatever the collation of its arguments; SQL
            ' Server's REPLACE follows the input's collation, so under a case-sensitive one it
            ' replaces only exact-case matches.
            Case "stuff", "replace" : Return "tsql." & name & "(" & inner & ")"
            Case "count" : Return "CAST(count(" & inner & ") AS integer)"
            Case "datediff", "dateadd", "datepart"
                Dim args = SplitTop(inner)
                args(0) = m.Add(args(0).Trim().ToLowerInvariant())
                Return "tsql." & name & "(" & String.Join(",", args) & ")"
            Case "convert"
                Dim args = SplitTop(inner)
                If args.Count = 3 AndAlso args(2).Trim() = "102" Then Return "to_char(" & args(1) & ", " & m.Add("YYYY.MM.DD") & ")"
                ' Any other style number is dropped: SQL Server formats a date by its style (103
                ' as dd/mm/yyyy, for instance), while this cast gives PostgreSQL's own text form
                ' of the value.
                Return "CAST(" & args(1) & " AS " & MapType(args(0)) & ")"
            Case "cast"
                Dim x = Regex.Match(inner, "^(.*)\bAS\s+(\w+\s*(?:\([^)]*\))?)\s*$", Opts)
                If x.Success Then Return "CAST(" & x.Groups(1).Value & "AS " & MapType(x.Groups(2).Value) & ")"
        End Select
        Return Nothing
    End Function

    ''' <summary>The forms of one level, whose inner groups are done: APPLY, ORDER BY (NULLs sort
    ''' low, as in SQL Server), FOR XML PATH(''), TOP, OFFSET.</summary>
    Private Function Rules(s As String, m As Masked) As String
        Do
            Dim x = FindTop(s, "\b(OUTER|CROSS)\s+APPLY\s*\(")
            If x Is Nothing Then Exit Do
            Dim open = x.Index + x.Length - 1, close = Matching(s, open)
            Dim name = Regex.Match(s.Substring(close + 1), "^\s*(?:AS\s+)?(\w+)", RegexOptions.IgnoreCase)
            Dim outer = x.Groups(1).Value.ToUpperInvariant() = "OUTER"
            s = s.Substring(0, x.Index) & If(outer, "LEFT", "CROSS") & " JOIN LATERAL " & s.Substring(open, close - open + 1) &
                " AS " & name.Groups(1).Value & If(outer, " ON TRUE", "") & s.Substring(close + 1 + name.Length)
        Loop

        Dim o = FindTop(s, "\bORDER\s+BY\b")
        While o IsNot Nothing
            Dim start = o.Index + o.Length
            Dim e = FindTop(s, "\b(OFFSET|FETCH|LIMIT|FOR|UNION)\b", start)
            Dim finish = If(e Is Nothing, s.Length, e.Index)
            Dim items = SplitTop(s.Substring(start, finish - start)).Select(Function(it) SqlServerNulls(it.Trim()))
            Dim list = " " & String.Join(", ", items) & " "
            s = s.Substring(0, start) & list & s.Substring(finish)
            o = FindTop(s, "\bORDER\s+BY\b", start + list.Length)
        End While

        Dim xml = FindTop(s, "\bFOR\s+XML\s+PATH\s*\(\s*" & Lit & "\s*\)\s*$")
        If xml IsNot Nothing Then s = XmlPath(s.Substring(0, xml.Index), m)

        ' Only a TOP with a number is rewritten; SQL Server also takes TOP (@n), TOP n PERCENT and
        ' WITH TIES, which are left as written here.
        Dim top = FindTop(s, "\bSELECT\s+(DISTINCT\s+)?TOP\s*(?:\(\s*(\d+)\s*\)|(\d+))\s*")
        If top IsNot Nothing Then
            Dim n = top.Groups(2).Value & top.Groups(3).Value
            s = s.Substring(0, top.Index) & "SELECT " & top.Groups(1).Value & s.Substring(top.Index + top.Length)
            Dim union = FindTop(s, "\bUNION\b", top.Index)
            s = If(union Is Nothing, s & " LIMIT " & n, s.Substring(0, union.Index) & "LIMIT " & n & " " & s.Substring(union.Index))
        End If

        Return Regex.Replace(s, "\bOFFSET\s+(.+?)\s+ROWS?\b", "OFFSET ($1) ROWS", Opts)
    End Function

    Private Function SqlServerNulls(item As String) As String
        If item = "" OrElse Regex.IsMatch(item, "\bNULLS\s+(FIRST|LAST)$", RegexOptions.IgnoreCase) Then Return item
        Return item & If(Regex.IsMatch(item, "\bDESC$", RegexOptions.IgnoreCase), " NULLS LAST", " NULLS FIRST")
    End Function

    ''' <summary>SELECT list FROM ... FOR XML PATH(''): the rows' elements (named columns as
    ''' &lt;Name&gt;value&lt;/Name&gt;, values escaped) joined into one string, NULL without rows.</summary>
    Private Function XmlPath(body As String, m As Masked) As String
        Dim sel = Regex.Match(body, "^\s*SELECT\s+", Opts)
        Dim from = FindTop(body, "\bFROM\b", sel.Length)
        Dim listEnd = If(from Is Nothing, body.Length, from.Index)
        Dim rest = body.Substring(listEnd), order = ""
        Dim ob = FindTop(rest, "\bORDER\s+BY\b")
        If ob IsNot Nothing Then
            order = " " & rest.Substring(ob.Index)
            rest = rest.Substring(0, ob.Index)
        End If
        Dim parts As New List(Of String)
        For Each item In SplitTop(body.Substring(sel.Length, listEnd - sel.Length))
            Dim t = item.Trim(), name = ""
            Dim a = Regex.Match(t, "^(.*\S)\s+AS\s+(\w+)$", Opts)
            If a.Success Then
                t = a.Groups(1).Value
                name = a.Groups(2).Value
            Else
                Dim c = Regex.Match(t, "^(?:\w+\.)*([^\W\d]\w*)$")
                If c.Success Then name = c.Groups(1).Value
            End If
            Dim v = "tsql.xmlesc(CAST(" & t & " AS text))"
            If name <> "" Then v = m.Add("<" & name & ">") & " || " & v & " || " & m.Add("</" & name & ">")
            parts.Add("COALESCE(" & v & ", " & m.Add("") & ")")
        Next
        Return "SELECT string_agg(" & String.Join(" || ", parts) & ", " & m.Add("") & order & ") " & rest
    End Function

    ''' <summary>The names SQL Server gives the columns of a SELECT: alias, column name or none;
    ''' Nothing when the list holds a *.</summary>
    Friend Function ColumnNames(code As String) As List(Of String)
        Dim sel = Regex.Match(code, "^\s*SELECT\s+(?:DISTINCT\b\s*)?(?:TOP\s*(?:\(\s*\d+\s*\)|\d+)\s+)?", Opts)
        If Not sel.Success Then Return Nothing
        Dim e = FindTop(code, "\b(FROM|INTO|UNION|WHERE|ORDER|GROUP|FOR)\b", sel.Length)
        Dim names As New List(Of String)
        For Each item In SplitTop(code.Substring(sel.Length, If(e Is Nothing, code.Length, e.Index) - sel.Length))
            Dim t = item.Trim()
            If t.EndsWith("*") Then Return Nothing
            Dim a = Regex.Match(t, "^.*\S\s+AS\s+([^\W\d]\w*)$", Opts)
            If Not a.Success Then a = Regex.Match(t, "^.*[\w)" & LitClose & "]\s+(?!END$)([^\W\d]\w*)$", Opts)
            If Not a.Success Then a = Regex.Match(t, "^\(?\s*(?:\w+\.)*([^\W\d]\w*)\s*\)?$")
            names.Add(If(a.Success, a.Groups(1).Value, ""))
        Next
        Return names
    End Function

    ''' <summary>CREATE TABLE with SQL Server's types mapped (text columns case-insensitive), and
    ''' each column's name as written kept as its comment, to name result columns.</summary>
    Friend Function CreateTable(code As String, m As Masked, columns As List(Of String)) As List(Of String)
        Dim x = Regex.Match(code, "^\s*CREATE\s+TABLE\s+([\w.""]+)\s*\(", Opts)
        Dim open = x.Index + x.Length - 1, close = Matching(code, open)
        Dim table = Names(x.Groups(1).Value)
        Dim defs As New List(Of String), commands As New List(Of String)
        For Each d In SplitTop(code.Substring(open + 1, close - open - 1))
            d = Regex.Replace(d, "\b(NON)?CLUSTERED\b", "", RegexOptions.IgnoreCase)
            Dim c = Regex.Match(d, "^\s*([^\W\d]\w*)\s+(\w+(?:\s*\([^)]*\))?)(.*)$", Opts)
            If Not c.Success OrElse Regex.IsMatch(c.Groups(1).Value, "^(CONSTRAINT|PRIMARY|UNIQUE|FOREIGN|CHECK)$", RegexOptions.IgnoreCase) Then
                defs.Add(Translate(d, m))
                Continue For
            End If
            Dim textual As Boolean
            Dim type = MapType(c.Groups(2).Value, textual)
            Dim rest = Regex.Replace(c.Groups(3).Value, "\bIDENTITY\s*\(\s*(\d+)\s*,\s*(\d+)\s*\)",
                                     "GENERATED BY DEFAULT AS IDENTITY (START WITH $1 INCREMENT BY $2)", RegexOptions.IgnoreCase)
            defs.Add(c.Groups(1).Value & " " & type & If(textual, " COLLATE tsql.ci", "") & " " & Translate(rest, m))
            commands.Add("COMMENT ON COLUMN " & table & "." & c.Groups(1).Value & " IS " & m.Add(c.Groups(1).Value))
            columns.Add(c.Groups(1).Value)
        Next
        commands.Insert(0, "CREATE TABLE " & table & " (" & String.Join(", ", defs) & ")")
        Return commands
    End Function

    ''' <summary>CREATE PROCEDURE name @p type [OUTPUT], ... AS [BEGIN] statements [END] as a
    ''' PL/pgSQL function in the procedure's database (OUTPUT parameters INOUT); its names
    ''' resolve in that database, as in SQL Server.</summary>
    Friend Function CreateProcedure(code As String, m As Masked, database As String) As String
        Dim x = Regex.Match(code, "^\s*CREATE\s+PROC(?:EDURE)?\s+([\w.]+)\s*(.*?)\bAS\b(.*)$", Opts)
        If Not x.Success Then Throw New Exception("Incorrect syntax in CREATE PROCEDURE.")
        Dim name = Names(x.Groups(1).Value)
        If Not name.Contains("."c) Then name = Quote(database) & "." & name
        Dim schema = name.Substring(0, name.IndexOf("."c))
        Dim list = x.Groups(2).Value.Trim()
        If list.StartsWith("(") AndAlso list.EndsWith(")") Then list = list.Substring(1, list.Length - 2)
        Dim params As New List(Of String), hasOut = False
        For Each p In SplitTop(list).Where(Function(it) it.Trim() <> "")
            Dim pm = Regex.Match(p, "^\s*@(\w+)\s+(?:AS\s+)?(\w+\s*(?:\([^)]*\))?)\s*(?:=\s*(.*?))?\s*\b(OUT|OUTPUT)?\s*$", Opts)
            If Not pm.Success Then Throw New Exception("Incorrect syntax near '" & p.Trim() & "'.")
            Dim isOut = pm.Groups(4).Success
            hasOut = hasOut OrElse isOut
            params.Add(If(isOut, "INOUT ", "") & "v_" & pm.Groups(1).Value.ToLowerInvariant() & " " & MapType(pm.Groups(2).Value) &
                       If(pm.Groups(3).Success AndAlso pm.Groups(3).Value <> "", " DEFAULT " & Translate(pm.Groups(3).Value, m), ""))
        Next
        Dim body = x.Groups(3).Value
        Dim block = Regex.Match(body, "^\s*BEGIN\b(.*)\bEND\s*;?\s*$", Opts)
        If block.Success Then body = block.Groups(1).Value
        Dim lines As New List(Of String)
        For Each st In SplitStatements(body)
            Dim setVar = Regex.Match(st, "^\s*SET\s+(@\w+)\s*=(.*)$", Opts)
            If setVar.Success Then
                lines.Add(setVar.Groups(1).Value & " := " & Translate(setVar.Groups(2).Value, m))
            ElseIf Regex.IsMatch(st, "^\s*SELECT\s+@\w+\s*=", Opts) Then
                Dim assignment = Assignments(st)
                Dim sql = Translate("SELECT " & String.Join(", ", assignment.Item2) & " " & assignment.Item3, m)
                Dim target = " INTO " & String.Join(", ", assignment.Item1.Select(Function(v) "@" & v)) & " "
                Dim f = FindTop(sql, "\bFROM\b")
                lines.Add(If(f Is Nothing, sql & target, sql.Substring(0, f.Index) & target & sql.Substring(f.Index)))
            Else
                lines.Add(Translate(st, m))
            End If
        Next
        body = Regex.Replace(String.Join(";" & vbLf, lines) & ";", "@(\w+)", Function(v) "v_" & v.Groups(1).Value.ToLowerInvariant())
        ' CREATE OR REPLACE overwrites a procedure of the same name without an error; SQL Server's
        ' CREATE PROCEDURE fails when the name already exists.
        Return "CREATE OR REPLACE FUNCTION " & name & "(" & String.Join(", ", params) & ")" & If(hasOut, "", " RETURNS void") &
               " LANGUAGE plpgsql SET search_path = " & schema & ", tsql AS $tsql$ BEGIN" & vbLf & body & vbLf & "END $tsql$"
    End Function

    ''' <summary>SELECT @a = e1, @b = e2 [FROM ...]: the variables, the expressions and the rest.</summary>
    Friend Function Assignments(code As String) As Tuple(Of List(Of String), List(Of String), String)
        Dim sel = Regex.Match(code, "^\s*SELECT\s+", Opts)
        Dim f = FindTop(code, "\bFROM\b", sel.Length)
        Dim listEnd = If(f Is Nothing, code.Length, f.Index)
        Dim vars As New List(Of String), exprs As New List(Of String)
        For Each item In SplitTop(code.Substring(sel.Length, listEnd - sel.Length))
            Dim a = Regex.Match(item, "^\s*@(\w+)\s*=(.*)$", Opts)
            If Not a.Success Then Throw New Exception("A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.")
            vars.Add(a.Groups(1).Value)
            exprs.Add(a.Groups(2).Value)
        Next
        Return Tuple.Create(vars, exprs, code.Substring(listEnd))
    End Function

    ''' <summary>A SQL Server type as PostgreSQL's; textual tells the string types.</summary>
    Friend Function MapType(decl As String, Optional ByRef textual As Boolean = False) As String
        Dim x = Regex.Match(decl, "^\s*(\w+)\s*(?:\(\s*([^)]*?)\s*\))?\s*$")
        If Not x.Success Then Throw New Exception("Incorrect type '" & decl.Trim() & "'.")
        Dim args = x.Groups(2).Value, n = If(args = "", "", "(" & args & ")")
        textual = False
        Select Case x.Groups(1).Value.ToLowerInvariant()
            Case "int", "integer" : Return "integer"
            Case "bigint" : Return "bigint"
            ' tinyint and bit become smallint, so such a column takes any value from -32768 to
            ' 32767 and comes back as Short; SQL Server keeps tinyint to 0 through 255 and turns
            ' any nonzero bit into 1.
            Case "smallint", "tinyint", "bit" : Return "smallint"
            Case "float" : Return If(args <> "" AndAlso Val(args) <= 24, "real", "double precision")
            Case "real" : Return "real"
            Case "money" : Return "numeric(19,4)"
            Case "smallmoney" : Return "numeric(10,4)"
            Case "decimal", "numeric" : Return "numeric" & If(n = "", "(18,0)", n)
            ' datetime keeps whole milliseconds here, while SQL Server rounds it to steps of .000,
            ' .003 and .007 seconds; smalldatetime below keeps whole seconds, where SQL Server
            ' rounds to the minute.
            Case "datetime" : Return "timestamp(3)"
            Case "datetime2" : Return "timestamp"
            Case "smalldatetime" : Return "timestamp(0)"
            Case "date" : Return "date"
            Case "uniqueidentifier" : Return "uuid"
            Case "image", "varbinary", "binary" : Return "bytea"
        End Select
        textual = True
        Select Case x.Groups(1).Value.ToLowerInvariant()
            Case "char", "nchar" : Return "char" & n
            ' varchar or nvarchar without a length has no limit here; SQL Server reads a missing
            ' length as 1 in a declaration and as 30 in CAST or CONVERT.
            Case "varchar", "nvarchar" : Return If(args = "" OrElse args.ToLowerInvariant() = "max", "varchar", "varchar" & n)
            Case "text", "ntext" : Return "text"
        End Select
        Throw New Exception("Column, parameter, or variable: cannot find data type " & x.Groups(1).Value & ".")
    End Function

    Friend Function Quote(name As String) As String
        Return """" & name.ToLowerInvariant().Replace("""", """""") & """"
    End Function

    ''' <summary>The index of the parenthesis closing the one at open.</summary>
    Friend Function Matching(s As String, open As Integer) As Integer
        Dim depth = 0
        For i = open To s.Length - 1
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then
                depth -= 1
                If depth = 0 Then Return i
            End If
        Next
        Throw New Exception("Incorrect syntax: '(' is not closed.")
    End Function

    ''' <summary>The parts of s between commas outside parentheses.</summary>
    Friend Function SplitTop(s As String) As List(Of String)
        Dim parts As New List(Of String), depth = 0, start = 0
        For i = 0 To s.Length - 1
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then depth -= 1
            If s(i) = ","c AndAlso depth = 0 Then
                parts.Add(s.Substring(start, i - start))
                start = i + 1
            End If
        Next
        parts.Add(s.Substring(start))
        Return parts
    End Function

    ''' <summary>The first match of pattern from index on that lies outside parentheses.</summary>
    Friend Function FindTop(s As String, pattern As String, Optional from As Integer = 0) As Match
        For Each x As Match In Regex.Matches(s, pattern, Opts)
            If x.Index < from Then Continue For
            Dim depth = 0
            For i = 0 To x.Index - 1
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then depth -= 1
            Next
            If depth = 0 Then Return x
        Next
        Return Nothing
    End Function

    ''' <summary>The helper schema: T-SQL's functions, + on strings and on a datetime and days, a
    ''' number, datetime or uniqueidentifier compared with a string (the string converted, as SQL
    ''' Server does), and the case-insensitive collation of text columns.</summary>
    Friend Function SetupCommands() As List(Of String)
        ' The date functions know year, month, day, weekday, hour, minute and second with their
        ' abbreviations; any other unit SQL Server accepts, such as quarter, week, dayofyear or
        ' millisecond, gives NULL here through a CASE with no ELSE. datepart's weekday always
        ' counts Sunday as 1, which is SQL Server's us_english default, and SET DATEFIRST, ignored
        ' with the other SET options, does not change it.
        Dim c As New List(Of String) From {
            "CREATE SCHEMA IF NOT EXISTS tsql",
            "CREATE COLLATION IF NOT EXISTS tsql.ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false)",
            "CREATE OR REPLACE FUNCTION tsql.getdate() RETURNS timestamp LANGUAGE sql STABLE AS $$ SELECT statement_timestamp()::timestamp(3) $$",
            "CREATE OR REPLACE FUNCTION tsql.datediff(u text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql STABLE AS $$ SELECT (CASE
               WHEN u IN ('year','yy','yyyy') THEN extract(year FROM b) - extract(year FROM a)
               WHEN u IN ('month','mm','m') THEN extract(year FROM b) * 12 + extract(month FROM b) - extract(year FROM a) * 12 - extract(month FROM a)
               WHEN u IN ('day','dd','d','weekday','dw','w') THEN b::date - a::date
               WHEN u IN ('hour','hh') THEN (extract(epoch FROM date_trunc('hour', b)) - extract(epoch FROM date_trunc('hour', a))) / 3600
               WHEN u IN ('minute','mi','n') THEN (extract(epoch FROM date_trunc('minute', b)) - extract(epoch FROM date_trunc('minute', a))) / 60
               WHEN u IN ('second','ss','s') THEN extract(epoch FROM date_trunc('second', b)) - extract(epoch FROM date_trunc('second', a))
               END)::integer $$",
            "CREATE OR REPLACE FUNCTION tsql.datediff(u text, a text, b timestamp) RETURNS integer LANGUAGE sql STABLE AS $$ SELECT tsql.datediff(u, a::timestamp, b) $$",
            "CREATE OR REPLACE FUNCTION tsql.datediff(u text, a timestamp, b text) RETURNS integer LANGUAGE sql STABLE AS $$ SELECT tsql.datediff(u, a, b::timestamp) $$",
            "CREATE OR REPLACE FUNCTION tsql.datediff(u text, a text, b text) RETURNS integer LANGUAGE sql STABLE AS $$ SELECT tsql.datediff(u, a::timestamp, b::timestamp) $$",
            "CREATE OR REPLACE FUNCTION tsql.dateadd(u text, n double precision, d timestamp) RETURNS timestamp LANGUAGE sql STABLE AS $$ SELECT d + trunc(n)::integer * CASE
               WHEN u IN ('year','yy','yyyy') THEN interval '1 year'
               WHEN u IN ('month','mm','m') THEN interval '1 month'
               WHEN u IN ('day','dd','d','weekday','dw','w') THEN interval '1 day'
               WHEN u IN ('hour','hh') THEN interval '1 hour'
               WHEN u IN ('minute','mi','n') THEN interval '1 minute'
               WHEN u IN ('second','ss','s') THEN interval '1 second' END $$",
            "CREATE OR REPLACE FUNCTION tsql.datepart(u text, d timestamp) RETURNS integer LANGUAGE sql STABLE AS $$ SELECT (CASE
               WHEN u IN ('year','yy','yyyy') THEN extract(year FROM d)
               WHEN u IN ('month','mm','m') THEN extract(month FROM d)
               WHEN u IN ('day','dd','d') THEN extract(day FROM d)
               WHEN u IN ('weekday','dw','w') THEN extract(dow FROM d) + 1
               WHEN u IN ('hour','hh') THEN extract(hour FROM d)
               WHEN u IN ('minute','mi','n') THEN extract(minute FROM d)
               WHEN u IN ('second','ss','s') THEN floor(extract(second FROM d)) END)::integer $$",
            "CREATE OR REPLACE FUNCTION tsql.stuff(s text, st integer, n integer, r text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
               SELECT CASE WHEN st < 1 OR st > length(s) OR n < 0 THEN NULL ELSE overlay(s PLACING coalesce(r, '') FROM st FOR n) END $$",
            "CREATE OR REPLACE FUNCTION tsql.replace(s text, f text, r text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$
               SELECT CASE WHEN f = '' THEN s ELSE regexp_replace(s COLLATE ""default"", regexp_replace(f COLLATE ""default"", '([^[:alnum:]_ ])', '\\\1', 'g'),
                      replace(r COLLATE ""default"", '\', '\\'), 'gi') END $$",
            "CREATE OR REPLACE FUNCTION tsql.xmlesc(s text) RETURNS text LANGUAGE sql IMMUTABLE STRICT AS $$
               SELECT replace(replace(replace(s COLLATE ""default"", '&', '&amp;'), '<', '&lt;'), '>', '&gt;') $$",
            "CREATE OR REPLACE FUNCTION tsql.num(s text) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN btrim(s) = '' THEN 0 ELSE btrim(s)::numeric END $$",
            "CREATE OR REPLACE FUNCTION tsql.textadd(a text, b text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT a || b $$",
            "CREATE OR REPLACE FUNCTION tsql.dayadd(a timestamp, n integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT a + n * interval '1 day' $$",
            "CREATE OR REPLACE FUNCTION tsql.daysub(a timestamp, n integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT a - n * interval '1 day' $$"}
        AddOperator(c, "+", "text", "text", "tsql.textadd")
        AddOperator(c, "+", "timestamp", "integer", "tsql.dayadd")
        AddOperator(c, "-", "timestamp", "integer", "tsql.daysub")
        For Each t In {"integer", "bigint", "double precision", "numeric", "timestamp", "uuid"}
            ' A blank string compares as 0 with every number type here, while SQL Server converts
            ' a blank string to 0 for int and float but refuses it for decimal and numeric; a
            ' datetime compared with a blank string fails here, where SQL Server reads it as
            ' 1900-01-01.
            Dim k = t.Split(" "c)(0), conv = If(t = "timestamp" OrElse t = "uuid", "{0}::" & t, "tsql.num({0})")
            For Each op In {"=", "<>", "<", ">", "<=", ">="}
                Dim f = "tsql.cmp_" & k & "_" & Array.IndexOf({"=", "<>", "<", ">", "<=", ">="}, op)
                c.Add("CREATE OR REPLACE FUNCTION " & f & "(a " & t & ", b text) RETURNS boolean LANGUAGE sql STABLE AS $$ SELECT a " & op & " " & String.Format(conv, "b") & " $$")
                c.Add("CREATE OR REPLACE FUNCTION " & f & "(a text, b " & t & ") RETURNS boolean LANGUAGE sql STABLE AS $$ SELECT " & String.Format(conv, "a") & " " & op & " b $$")
                AddOperator(c, op, t, "text", f)
                AddOperator(c, op, "text", t, f)
            Next
        Next
        c.Add("COMMENT ON SCHEMA tsql IS '" & SetupVersion & "'")
        Return c
    End Function

    Private Sub AddOperator(c As List(Of String), op As String, left As String, right As String, f As String)
        c.Add("DROP OPERATOR IF EXISTS tsql." & op & " (" & left & ", " & right & ")")
        c.Add("CREATE OPERATOR tsql." & op & " (LEFTARG = " & left & ", RIGHTARG = " & right & ", FUNCTION = " & f & ")")
    End Sub

End Module
