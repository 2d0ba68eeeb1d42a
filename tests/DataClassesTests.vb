Imports System.Net
Imports System.Net.Sockets

''' <summary>Connection and Recordset against the SQL Server replacement.</summary>
Public Class DataClassesTests

    ''' <summary>
    ''' Rebuilds TesteDados on every call, so each test starts from the same five rows: Codigo 1 to
    ''' 5, Nome "Nome i", Valor i.5 and Data 2026-12-0i at 10:00. Chave and Foto stay null.
    ''' </summary>
    Private Function Preparar() As Connection
        Dim db = Abrir()
        ' The DROP fails when the table does not exist yet, as on a first run. That error is
        ' swallowed so the CREATE below still runs.
        Try
            db.Execute("DROP TABLE TesteDados")
        Catch ex As Exception
        End Try
        db.Execute("CREATE TABLE TesteDados (Codigo INT NOT NULL PRIMARY KEY, Nome VARCHAR(50) NULL, Valor MONEY NULL, Data DATETIME NULL, Chave UNIQUEIDENTIFIER NULL, Foto VARBINARY(MAX) NULL)")
        For i = 1 To 5
            ' The day is built by writing a "0" before i, so the literal is a valid date only
            ' while i stays a single digit.
            db.Execute("INSERT INTO TesteDados (Codigo, Nome, Valor, Data) VALUES (" & i & ", 'Nome " & i & "', " & i & ".5, '2026/12/0" & i & " 10:00:00')")
        Next
        Return db
    End Function

    <Fact>
    Public Sub ConnectionOpensExecutesAndCloses()
        Dim db = Preparar()
        ' State 1 means open and 0 means closed, as the assert after Close shows.
        Assert.Equal(CByte(1), db.State)
        ' Execute on its own connection is outside this instance's transaction and sees only what
        ' was committed.
        db.BeginTrans()
        db.Execute("UPDATE TesteDados SET Nome = 'Alterado' WHERE Codigo = 1")
        db.Execute("UPDATE TesteDados SET Nome = 'Outra' WHERE Codigo = 2", False)
        db.CommitTrans()
        ' Both updates are read back after CommitTrans, so each way of calling Execute ends with
        ' its change committed.
        Assert.Equal("Alterado", Valor(db, "SELECT Nome FROM TesteDados WHERE Codigo = 1"))
        Assert.Equal("Outra", Valor(db, "SELECT Nome FROM TesteDados WHERE Codigo = 2"))
        ' A statement that fails reaches the caller, and the connection goes on.
        Assert.ThrowsAny(Of Exception)(Sub() db.Execute("DROP TABLE TabelaQueNaoExiste"))
        ' The failed DROP left TesteDados and its five rows in place.
        Assert.Equal(5, CInt(Valor(db, "SELECT COUNT(*) FROM TesteDados")))
        db.Close()
        Assert.Equal(CByte(0), db.State)
    End Sub

    <Fact>
    Public Sub ConnectionWorksThroughItsInterface()
        ' Declared as ConnectionX, so every call below goes through that type rather than through
        ' Connection directly.
        Dim db As ConnectionX = New Connection
        ' The connection string comes from the DRANOLIX_CONNECTION environment variable, so this
        ' test needs the server named there.
        db.NetConnectionString = Environment.GetEnvironmentVariable("DRANOLIX_CONNECTION")
        db.Open()
        db.BeginTrans()
        ' Deleting the entry first makes the INSERT repeatable across runs. BuscaEntradaPadrao
        ' then has to find the committed "x" through this same open connection.
        db.Execute("DELETE FROM GERAL..EntradaPadrao WHERE Entrada = 'TesteInterface'")
        db.Execute("INSERT INTO GERAL..EntradaPadrao (Entrada, Valor) VALUES ('TesteInterface', 'x')")
        db.CommitTrans()
        Assert.Equal(CByte(1), db.State)
        Assert.Equal("x", New Commander().BuscaEntradaPadrao("TesteInterface", db))
        db.Close()
        Assert.Equal(CByte(0), db.State)
    End Sub

    <Fact>
    Public Sub OpenThreadOpensOrGivesTheTimeoutMessage()
        Dim db As New Connection
        db.NetConnectionString = Environment.GetEnvironmentVariable("DRANOLIX_CONNECTION")
        db.OpenThread()
        Assert.Equal(CByte(1), db.State)
        db.Close()

        ' A server that takes the connection and never answers.
        Dim mudo As New TcpListener(IPAddress.Loopback, 0)
        mudo.Start()
        Try
            db.NetConnectionString = "server=127.0.0.1," & CType(mudo.LocalEndpoint, IPEndPoint).Port & ";uid=a;pwd=b;database=GERAL"
            db.ConnectionTimeout = 1
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() db.OpenThread())
            Assert.Equal("Tempo para conexão exedido.", ex.Message)
        Finally
            mudo.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ExecuteWithTableNameInsertsTheControleItIssues()
        Dim db = Abrir()
        ' Resetting terminal 7's UltimoControle to 0 makes the asserted Controle values the same
        ' on every run.
        db.Execute("DELETE FROM GERAL..Terminal WHERE Codigo = 7")
        db.Execute("INSERT INTO GERAL..Terminal (Codigo, UltimoControle) VALUES (7, 0)")
        Dim rs As New Recordset
        rs.Add("")
        rs.Add("Forcli", 1, Recordset.TP.Inteiro_1)
        rs.Add("Descricao", "Contato", Recordset.TP.Texto_2)
        Dim controle = db.Execute("ForcliContatos", rs, 7)
        ' The expected values fit the terminal's counter times 1000 plus the terminal code:
        ' counter 1 gives 1007, and the second call, counter 2, gives 2007.
        Assert.Equal(1007L, controle)
        Assert.Equal(2007L, db.Execute("ForcliContatos", rs, 7, "GERAL"))
        Assert.Equal("Contato", Valor(db, "SELECT Descricao FROM ForcliContatos WHERE Controle = 1007"))
    End Sub

    <Fact>
    Public Sub RecordsetMovesAndReadsFields()
        Dim db = Preparar()
        Dim rs As New Recordset
        rs.Open("SELECT Codigo, Nome, Valor, Data FROM TesteDados ORDER BY Codigo", db)
        ' Fields are reached by name or by their index written as a string, counting from 0.
        ' FieldsName(1) is Nome, "2" is Valor and "3" is Data.
        Assert.Equal(4, rs.FieldsCount)
        Assert.Equal("Nome", rs.FieldsName(1))
        Assert.Equal("Int32", rs.FieldsType("Codigo"))
        Assert.Equal("DateTime", rs.FieldsType("3"))
        Assert.Equal("Nome 1", rs("Nome"))
        Assert.Equal(1.5D, CDec(rs("2")))
        rs.MoveLast()
        Assert.Equal(5, rs("Codigo"))
        rs.MoveNext()
        ' Stepping past the last row makes EOF and BOF both true at once, not EOF alone. MoveFirst
        ' clears both again.
        Assert.True(rs.EOF And rs.BOF)
        rs.MoveFirst()
        Assert.False(rs.EOF Or rs.BOF)
        rs.MovePrevious()
        Assert.True(rs.BOF)
        rs.MoveFirst()
        rs.MoveNext()
        ' The second row is Codigo 2, whose Data was inserted as '2026/12/02 10:00:00'.
        Assert.Equal(New Date(2026, 12, 2, 10, 0, 0), rs("Data"))

        db.Execute("DELETE FROM TesteDados WHERE Codigo > 2")
        ' Requery reruns the same SELECT. After rows 3 to 5 are deleted, only Codigo 1 and 2
        ' remain, giving 2.
        rs.Requery()
        Assert.Equal(2, rs.RecordCount)
    End Sub

    <Fact>
    Public Sub RecordsetOpensOnePageWithTheRowCount()
        Dim db = Preparar()
        Dim rs As New Recordset, total As Long
        ' The third argument is the page and the fourth the page size. Page 2 of size 2 over
        ' Codigo 2 to 5 holds Codigo 4 and 5. total gets the full count, 4, while RecordCount has
        ' only the page's 2.
        rs.Open("SELECT Codigo, Nome FROM TesteDados WHERE Codigo > 1 ORDER BY Codigo", db, True, 2, 2, total)
        Assert.Equal(4L, total)
        Assert.Equal(2, rs.RecordCount)
        Assert.Equal(4, rs("Codigo"))
        ' When a count query is given, total comes from it (SELECT 9 gives 9). Page 3 of size 2
        ' over Codigo 1 to 5 holds only Codigo 5.
        rs.Open("SELECT Codigo FROM TesteDados ORDER BY Codigo", db, False, 3, 2, total, "SELECT 9")
        Assert.Equal(9L, total)
        Assert.Equal(5, rs("Codigo"))
        ' Inside a transaction, with a subquery after the main FROM: the count runs in the
        ' transaction and counts the main query's rows.
        db.BeginTrans()
        ' Valor > 2 holds for 2.5 through 5.5, which are Codigo 2 to 5. So the count is 4 and page
        ' 1 starts at Codigo 2.
        rs.Open("SELECT Codigo FROM TesteDados WHERE Codigo IN (SELECT Codigo FROM TesteDados WHERE Valor > 2) ORDER BY Codigo", db, True, 1, 2, total)
        db.CommitTrans()
        Assert.Equal(4L, total)
        Assert.Equal(2, rs("Codigo"))
    End Sub

    <Fact>
    Public Sub AddNewThenEndAddBuildsTheInsert()
        Dim db = Preparar()
        Dim rs As New Recordset
        ' SELECT * gives AddNew all six columns, so Foto can be set even though Preparar never
        ' filled it.
        rs.AddNew("SELECT * FROM TesteDados", db)
        rs("Codigo") = 6
        rs("Nome") = "Novo"
        rs("Valor") = 2.25
        rs("Data") = New Date(2026, 12, 6)
        rs("Foto") = New Byte() {1, 254}
        ' Chave, a uniqueidentifier, stays null.
        rs.EndAdd()
        ' Insert yields only the part after the table name, so the test supplies "INSERT INTO
        ' TesteDados" itself.
        db.Execute("INSERT INTO TesteDados " & rs.Insert())
        Assert.Equal("Novo", Valor(db, "SELECT Nome FROM TesteDados WHERE Codigo = 6"))
        Assert.Equal(2.25D, CDec(Valor(db, "SELECT Valor FROM TesteDados WHERE Codigo = 6")))
        Assert.Equal(New Byte() {1, 254}, Valor(db, "SELECT Foto FROM TesteDados WHERE Codigo = 6"))
        Assert.True(IsDBNull(Valor(db, "SELECT Chave FROM TesteDados WHERE Codigo = 6")))
    End Sub

End Class
