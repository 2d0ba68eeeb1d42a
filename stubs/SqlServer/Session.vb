' Stand-in for SQL Server (T-SQL over PostgreSQL): one client's session. Runs each T-SQL batch
' statement by statement on its own PostgreSQL connection (Npgsql), keeping the batch's
' variables, the current database (a schema on the search path) and the transaction.
Public Class Session
    Implements IDisposable

    ''' <summary>Base Npgsql connection string (Host/Port/Database); the login adds user and password.</summary>
    Public Shared PgConnectionString As String

    Private Class Variable
        Public Type As String
        Public Value As Object = DBNull.Value
    End Class

    Private Shared ReadOnly SetupLock As New Object
    Private Shared _setUp As Boolean
    ''' <summary>Column names as CREATE TABLE wrote them, by their lower-case form.</summary>
    Private Shared ReadOnly ColumnCase As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly _connection As NpgsqlConnection
    Private _transaction As NpgsqlTransaction
    Private _transactionCount As Integer
    Private _current As NpgsqlCommand
    Private _database As String
    Private _formatOnly As Boolean
    Private _variables As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Opens the PostgreSQL connection as that user (PostgreSQL checks the login); the
    ''' session's clock is this process's time zone.</summary>
    Public Sub New(user As String, password As String, database As String)
        Dim builder As New NpgsqlConnectionStringBuilder(PgConnectionString) With {.Username = user, .Password = password}
        _connection = New NpgsqlConnection(builder.ConnectionString)
        _connection.Open()
        Try
            SetUp()
            Run("SET DateStyle = 'ISO, MDY'")
            Try
                Run("SET TimeZone = '" & TimeZoneInfo.Local.Id.Replace("'", "''") & "'")
            Catch ex As PostgresException
                ' A zone PostgreSQL doesn't know by that name: its offset now.
                Dim offset = TimeZoneInfo.Local.GetUtcOffset(DateTime.Now)
                ' The fixed offset is read once, when the session opens, so a session that lasts
                ' past a daylight-saving change keeps the old offset; SQL Server's GETDATE follows
                ' the machine's clock as it changes.
                Run("SET TIME ZONE INTERVAL '" & If(offset < TimeSpan.Zero, "-", "+") & offset.Duration().ToString("hh\:mm") & "' HOUR TO MINUTE")
            End Try
            Using cmd As New NpgsqlCommand("SELECT d.description FROM pg_description d JOIN pg_attribute a ON a.attrelid = d.objoid AND a.attnum = d.objsubid WHERE d.classoid = 'pg_class'::regclass AND d.objsubid > 0", _connection)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ColumnCase.TryAdd(rd.GetString(0), rd.GetString(0))
                    End While
                End Using
            End Using
            ' A login that names no database starts in GERAL; SQL Server starts it in the login's
            ' own default database.
            Me.Database = If(String.IsNullOrEmpty(database), "GERAL", database)
        Catch
            _connection.Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>The helper schema, made once per PostgreSQL database (under a lock, for sessions
    ''' that start together).</summary>
    Private Sub SetUp()
        SyncLock SetupLock
            If _setUp Then Return
            Using tx = _connection.BeginTransaction()
                Run("SELECT pg_advisory_xact_lock(1433)")
                Using cmd As New NpgsqlCommand("SELECT obj_description(oid, 'pg_namespace') FROM pg_namespace WHERE nspname = 'tsql'", _connection)
                    If Not TSql.SetupVersion.Equals(cmd.ExecuteScalar()) Then
                        For Each sqlText In TSql.SetupCommands()
                            Run(sqlText)
                        Next
                    End If
                End Using
                tx.Commit()
            End Using
            _setUp = True
        End SyncLock
    End Sub

    ''' <summary>The current database; names without one resolve in it.</summary>
    Public Property Database As String
        Get
            Return _database
        End Get
        Set(value As String)
            Run("SET search_path = " & TSql.Quote(value) & ", tsql")
            _database = value
        End Set
    End Property

    ''' <summary>Runs one batch; stops at the first error, as SQL Server does for the errors the
    ''' program meets. Inside a transaction a failed statement is undone alone.</summary>
    Public Function Execute(sql As String, parameters As IList(Of KeyValuePair(Of String, Object))) As List(Of Object)
        Dim results As New List(Of Object)
        _variables.Clear()
        If parameters IsNot Nothing Then
            For Each p In parameters
                _variables(p.Key.TrimStart("@"c)) = New Variable With {.Value = If(p.Value, DBNull.Value)}
            Next
        End If
        Try
            Dim m As New TSql.Masked
            Dim code = TSql.Mask(sql, m)
            Dim statements = If(Regex.IsMatch(code, "^\s*CREATE\s+PROC(EDURE)?\b", RegexOptions.IgnoreCase),
                                New List(Of String) From {code}, TSql.SplitStatements(code))
            For Each statement In statements
                RunStatement(statement, m, results)
            Next
        Catch ex As Exception
            ' Every error keeps ResultError's number 50000 and severity 16, and only the message
            ' is filled in; SQL Server reports each error with its own number and severity, 50000
            ' being what RAISERROR gives a plain message text.
            results.Add(New ResultError With {.Message = If(TypeOf ex Is PostgresException, DirectCast(ex, PostgresException).MessageText, ex.Message)})
        End Try
        Return results
    End Function

    Private Sub RunStatement(code As String, m As TSql.Masked, results As List(Of Object))
        Dim words = Regex.Matches(code, "@?\w+").Cast(Of Match)().Select(Function(x) x.Value.ToUpperInvariant()).Take(3).ToList()
        If words.Count = 0 Then Throw New Exception("Incorrect syntax near '" & code.Trim() & "'.")
        Dim w0 = words(0), w1 = If(words.Count > 1, words(1), "")
        Select Case w0
            Case "BEGIN"
                ' BEGIN alone opens a block: nothing to do.
                If w1 = "TRAN" OrElse w1 = "TRANSACTION" Then BeginTransaction()
                Return
            Case "END" : Return
            Case "COMMIT" : Commit() : Return
            Case "ROLLBACK" : Rollback() : Return
            Case "SET"
                If w1 = "FMTONLY" Then _formatOnly = words.Count > 2 AndAlso words(2) = "ON"
                ' Every other SET option is accepted and ignored: after SET NOCOUNT ON, SQL Server
                ' stops reporting row counts, but Query still adds a ResultCount for each INSERT,
                ' UPDATE or DELETE.
                If Not w1.StartsWith("@") Then Return
        End Select
        ' Under FMTONLY an EXEC is skipped and adds nothing to the results, whereas SQL Server
        ' describes the result sets of the procedure it names.
        If _formatOnly AndAlso Not {"SELECT", "SET", "DECLARE", "USE"}.Contains(w0) Then Return

        If _transaction IsNot Nothing Then _transaction.Save("tsql")
        Try
            Select Case w0
                Case "USE"
                    Dim name = Regex.Match(code, "^\s*USE\s+(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
                    If Scalar("SELECT 1 FROM pg_namespace WHERE nspname = '" & name.ToLowerInvariant() & "'") Is Nothing Then
                        Throw New Exception("Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
                    End If
                    Database = name
                Case "SET"
                    Dim x = Regex.Match(code, "^\s*SET\s+@(\w+)\s*=(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                    Assign({x.Groups(1).Value}, "SELECT " & x.Groups(2).Value, m)
                Case "DECLARE"
                    For Each d In TSql.SplitTop(Regex.Replace(code, "^\s*DECLARE\s+", "", RegexOptions.IgnoreCase))
                        Dim x = Regex.Match(d, "^\s*@(\w+)\s+(?:AS\s+)?(\w+\s*(?:\([^)]*\))?)\s*(?:=(.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                        If Not x.Success Then Throw New Exception("Incorrect syntax near '" & d.Trim() & "'.")
                        _variables(x.Groups(1).Value) = New Variable With {.Type = TSql.MapType(x.Groups(2).Value)}
                        If x.Groups(3).Success Then Assign({x.Groups(1).Value}, "SELECT " & x.Groups(3).Value, m)
                    Next
                Case "EXEC", "EXECUTE" : Exec(code, m)
                Case "CREATE"
                    If w1 = "DATABASE" Then
                        ' An existing schema is kept without an error; SQL Server refuses CREATE
                        ' DATABASE for a name already in use.
                        Run("CREATE SCHEMA IF NOT EXISTS " & TSql.Quote(words(2)))
                    ElseIf w1 = "TABLE" Then
                        Dim columns As New List(Of String)
                        For Each sqlText In TSql.CreateTable(code, m, columns)
                            Run(m.Unmask(sqlText))
                        Next
                        For Each c In columns
                            ColumnCase.TryAdd(c, c)
                        Next
                    ElseIf w1 = "PROC" OrElse w1 = "PROCEDURE" Then
                        Run(m.Unmask(TSql.CreateProcedure(code, m, _database)))
                    Else
                        Query(code, m, results)
                    End If
                Case Else
                    If w0 = "SELECT" AndAlso Regex.IsMatch(code, "^\s*SELECT\s+@\w+\s*=", RegexOptions.IgnoreCase) Then
                        If _formatOnly Then Exit Select
                        Dim a = TSql.Assignments(code)
                        Assign(a.Item1, "SELECT " & String.Join(", ", a.Item2) & " " & a.Item3, m)
                    Else
                        Query(code, m, results)
                    End If
            End Select
            If _transaction IsNot Nothing Then _transaction.Release("tsql")
        Catch
            If _transaction IsNot Nothing Then _transaction.Rollback("tsql")
            Throw
        End Try
    End Sub

    ''' <summary>Runs a SELECT and puts the last row's values into the variables, in order.</summary>
    Private Sub Assign(names As IList(Of String), code As String, m As TSql.Masked)
        Using cmd = Command()
            cmd.CommandText = Bind(TSql.Translate(code, m), m, cmd)
            Using rd = Reader(cmd, Data.CommandBehavior.Default)
                While rd.Read()
                    For i = 0 To names.Count - 1
                        Dim v As Variable = Nothing
                        If Not _variables.TryGetValue(names(i), v) Then Throw New Exception("Must declare the scalar variable ""@" & names(i) & """.")
                        v.Value = rd.GetValue(i)
                    Next
                End While
            End Using
        End Using
    End Sub

    ''' <summary>EXEC [db.dbo.]name args: the procedure's function; OUTPUT arguments get its
    ''' INOUT values back.</summary>
    Private Sub Exec(code As String, m As TSql.Masked)
        Dim x = Regex.Match(code, "^\s*EXEC(?:UTE)?\s+([\w.]+)(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim args As New List(Of String), outputs As New List(Of String)
        For Each a In TSql.SplitTop(x.Groups(2).Value).Where(Function(it) it.Trim() <> "")
            Dim o = Regex.Match(a, "^\s*@(\w+)\s+OUT(PUT)?\s*$", RegexOptions.IgnoreCase)
            If o.Success Then outputs.Add(o.Groups(1).Value)
            args.Add(If(o.Success, "@" & o.Groups(1).Value, a))
        Next
        Dim sql = "SELECT * FROM " & TSql.Names(x.Groups(1).Value) & "(" & String.Join(", ", args) & ")"
        If outputs.Count = 0 Then
            Using cmd = Command()
                cmd.CommandText = Bind(TSql.Translate(sql, m), m, cmd)
                ' EXEC adds nothing to the results, because the function returns no rows; under
                ' SQL Server each SELECT a procedure runs reaches the client as a result set.
                Reader(cmd, Data.CommandBehavior.Default).Dispose()
            End Using
        Else
            Assign(outputs, sql, m)
        End If
    End Sub

    ''' <summary>A general statement: SELECT gives a table (only its columns under FMTONLY),
    ''' INSERT, UPDATE and DELETE the rows they touched.</summary>
    Private Sub Query(code As String, m As TSql.Masked, results As List(Of Object))
        Using cmd = Command()
            cmd.CommandText = Bind(TSql.Translate(code, m), m, cmd)
            Using rd = Reader(cmd, If(_formatOnly, Data.CommandBehavior.SchemaOnly, Data.CommandBehavior.Default))
                If rd.FieldCount > 0 Then
                    results.Add(Table(rd, code))
                Else
                    rd.Close()
                    If Regex.IsMatch(code, "^\s*(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase) Then
                        results.Add(New ResultCount With {.Count = rd.RecordsAffected})
                    End If
                End If
            End Using
        End Using
    End Sub

    Private Function Table(rd As NpgsqlDataReader, code As String) As ResultTable
        Dim t As New ResultTable
        Dim names = TSql.ColumnNames(code)
        If names IsNot Nothing AndAlso names.Count <> rd.FieldCount Then names = Nothing
        ' Otherwise the query's own spelling of a name, then CREATE TABLE's.
        Dim spelled As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each w As Match In Regex.Matches(code, "[^\W\d]\w*")
            spelled.TryAdd(w.Value, w.Value)
        Next
        Dim schema = rd.GetColumnSchema()
        For i = 0 To rd.FieldCount - 1
            Dim name = rd.GetName(i), type = rd.GetFieldType(i)
            If names IsNot Nothing Then
                name = names(i)
            ElseIf name = "?column?" Then
                name = ""
            ElseIf Not spelled.TryGetValue(name, name) AndAlso Not ColumnCase.TryGetValue(rd.GetName(i), name) Then
                name = rd.GetName(i)
            End If
            If type Is GetType(DateOnly) Then type = GetType(DateTime)
            ' Columns of other PostgreSQL types, time or interval for instance, go out as strings;
            ' SQL Server sends a time column as its own type.
            If Not {GetType(Integer), GetType(Long), GetType(Short), GetType(Byte), GetType(Boolean), GetType(Double), GetType(Single),
                    GetType(Decimal), GetType(String), GetType(DateTime), GetType(Byte()), GetType(Guid)}.Contains(type) Then type = GetType(String)
            Dim c As New ResultColumn With {.Name = name, .ClrType = type}
            If type Is GetType(Decimal) Then
                c.Precision = CByte(If(schema(i).NumericPrecision, 38))
                c.Scale = CByte(If(schema(i).NumericScale, 0))
            End If
            t.Columns.Add(c)
        Next
        While rd.Read()
            Dim row(rd.FieldCount - 1) As Object
            For i = 0 To rd.FieldCount - 1
                Dim v = rd.GetValue(i), c = t.Columns(i)
                If TypeOf v Is DateOnly Then
                    v = DirectCast(v, DateOnly).ToDateTime(TimeOnly.MinValue)
                ElseIf c.ClrType Is GetType(String) AndAlso Not IsDBNull(v) Then
                    v = Convert.ToString(v, CultureInfo.InvariantCulture)
                ElseIf TypeOf v Is Decimal AndAlso schema(i).NumericScale Is Nothing Then
                    ' A numeric without a declared scale (SUM, products): the scale its values need.
                    c.Scale = CByte(Math.Max(c.Scale, (Decimal.GetBits(DirectCast(v, Decimal))(3) >> 16) And &HFF))
                End If
                row(i) = v
            Next
            t.Rows.Add(row)
        End While
        Return t
    End Function

    ''' <summary>The statement with its @variables as PostgreSQL parameters ($n, cast to their
    ''' declared type) and its literals back.</summary>
    Private Function Bind(code As String, m As TSql.Masked, cmd As NpgsqlCommand) As String
        Dim index As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        code = Regex.Replace(code, "@(\w+)",
            Function(x)
                Dim v As Variable = Nothing, n As Integer
                If Not _variables.TryGetValue(x.Groups(1).Value, v) Then Throw New Exception("Must declare the scalar variable """ & x.Value & """.")
                If Not index.TryGetValue(x.Groups(1).Value, n) Then
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = v.Value})
                    n = cmd.Parameters.Count
                    index(x.Groups(1).Value) = n
                End If
                Return If(v.Type Is Nothing, "$" & n, "CAST($" & n & " AS " & v.Type & ")")
            End Function)
        Return m.Unmask(code)
    End Function

    Private Function Command() As NpgsqlCommand
        Return New NpgsqlCommand With {.Connection = _connection, .Transaction = _transaction, .CommandTimeout = 0}
    End Function

    ''' <summary>Runs a command that Cancel can stop.</summary>
    Private Function Reader(cmd As NpgsqlCommand, behavior As Data.CommandBehavior) As NpgsqlDataReader
        _current = cmd
        Try
            Return cmd.ExecuteReader(behavior)
        Finally
            _current = Nothing
        End Try
    End Function

    Private Sub Run(sql As String)
        Using cmd = Command()
            cmd.CommandText = sql
            _current = cmd
            Try
                cmd.ExecuteNonQuery()
            Finally
                _current = Nothing
            End Try
        End Using
    End Sub

    Private Function Scalar(sql As String) As Object
        Using cmd = Command()
            cmd.CommandText = sql
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Transactions nest as in SQL Server: only the outermost commit commits.</summary>
    Public Sub BeginTransaction()
        If _transaction Is Nothing Then _transaction = _connection.BeginTransaction()
        _transactionCount += 1
    End Sub

    Public Sub Commit()
        If _transaction Is Nothing Then Throw New InvalidOperationException("The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        _transactionCount -= 1
        If _transactionCount > 0 Then Return
        Dim tx = _transaction
        _transaction = Nothing
        tx.Commit()
    End Sub

    ''' <summary>Rolls the whole transaction back; the current database stays (PostgreSQL would
    ''' undo the search path set inside it).</summary>
    Public Sub Rollback()
        If _transaction Is Nothing Then Throw New InvalidOperationException("The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        Dim tx = _transaction
        _transaction = Nothing
        _transactionCount = 0
        tx.Rollback()
        Database = _database
    End Sub

    ''' <summary>Cancels the command running now, if any.</summary>
    Public Sub Cancel()
        Dim cmd = _current
        If cmd IsNot Nothing Then cmd.Cancel()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _connection.Dispose()
    End Sub

End Class
