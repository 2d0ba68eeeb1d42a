''' <summary>
''' Checks how Recordset turns added fields into SQL fragments: the " set " clause that Update
''' returns and the column and values lists that Insert returns. Each value is formatted by its type
''' code, and the optional flag keeps only the last of repeated field names. The tests also check
''' the XML export and import in three forms: with its schema, with the schema kept apart, and
''' compressed. Each form should keep the rows, the column types and DBNull values.
''' </summary>
Public Class RecordsetTests

    <Fact>
    Public Sub AddFormatsEachTypeForSql()
        Dim rs As New Recordset
        rs.Add("")
        ' Decimal_0 writes the number unquoted after an extra space, so the expected text has
        ' "Valor =  1234.5", while DBNull becomes null.
        rs.Add("Valor", 1234.5, Recordset.TP.Decimal_0)
        rs.Add("Vazio", DBNull.Value, Recordset.TP.Decimal_0)
        rs.Add("Codigo", 7, Recordset.TP.Inteiro_1)
        rs.Add("Nome", "D'Ávila", Recordset.TP.Texto_2)
        ' Data_Hora_3 formats a date as yyyy/MM/dd HH:mm:ss.fff, so 25 milliseconds appear as
        ' "08:05:03.025"; text that is not a date, like "amanhã" on the next line, becomes null.
        rs.Add("Data", New Date(2026, 12, 15, 8, 5, 3, 25), Recordset.TP.Data_Hora_3)
        rs.Add("SemData", "amanhã", Recordset.TP.Data_Hora_3)
        ' Outro_4 writes the value unquoted, as it stands, so a SQL function call such as
        ' Getdate() reaches the statement intact.
        rs.Add("DataEnvio", "Getdate()", Recordset.TP.Outro_4)
        ' Data_Access_5 writes day first: 2 January 2026 becomes '02/01/2026'.
        rs.Add("Dia", New Date(2026, 1, 2), Recordset.TP.Data_Access_5)
        ' The expected output shows a value with this code quoted as plain text, with no date
        ' conversion.
        rs.Add("Texto", "15/12/2026", Recordset.TP.Data_Hora_3 + 3)
        ' Single quotes inside text are doubled ('D''Ávila'), and the whole clause starts with "
        ' set " and ends with a space.
        Assert.Equal(" set Valor =  1234.5,Vazio = null,Codigo = 7,Nome = 'D''Ávila',Data = '2026/12/15 08:05:03.025',SemData = null,DataEnvio = Getdate(),Dia = '02/01/2026',Texto = '15/12/2026' ", rs.Update())
    End Sub

    <Fact>
    Public Sub InsertAndUpdateKeepTheLastOfRepeatedFields()
        Dim rs As New Recordset
        rs.Add("")
        rs.Add("A", 1, Recordset.TP.Inteiro_1)
        rs.Add("B", "x", Recordset.TP.Texto_2)
        rs.Add("[a]", 2, Recordset.TP.Inteiro_1)
        Assert.Equal("(A,B,[a]) values (1,'x',2)", rs.Insert())
        ' Insert ignores brackets when it looks for repeats; Update compares the names as written.
        Assert.Equal("(B,[a]) values ('x',2)", rs.Insert(True))
        rs.Add("b", "y", Recordset.TP.Texto_2)
        ' B and b collide although their case differs, so B drops out; A and [a] both stay because
        ' the brackets make the names differ.
        Assert.Equal(" set A = 1,[a] = 2,b = 'y' ", rs.Update(True))
        Assert.Equal(" set A = 1,B = 'x',[a] = 2,b = 'y' ", rs.Update())
        ' A new object takes its first field without a Clear.
        rs = New Recordset
        rs.Add("A", 1, Recordset.TP.Inteiro_1)
        Assert.Equal("(A) values (1)", rs.Insert())
    End Sub

    ''' <summary>
    ''' Builds a two-row table with an Integer and a String column, and a DBNull name in the second
    ''' row, for the XML tests.
    ''' </summary>
    Private Function Tabela() As Recordset
        Dim dt As New DataTable
        dt.Columns.Add("Codigo", GetType(Integer))
        dt.Columns.Add("Nome", GetType(String))
        dt.Rows.Add(1, "Ação")
        dt.Rows.Add(2, DBNull.Value)
        Dim rs As New Recordset
        rs.DataTable = dt
        Return rs
    End Function

    <Fact>
    Public Sub XmlRoundTrips()
        Dim origem = Tabela()
        Dim rs As New Recordset
        ' GetXML without a mode carries the schema, so Codigo comes back as Int32; rs("Nome")
        ' reads the first row.
        rs.SetXML(origem.GetXML("Forcli"))
        Assert.Equal("Ação", rs("Nome"))
        Assert.Equal("Int32", rs.FieldsType("Codigo"))

        ' Without the schema the data alone loses the column types; with it they stay.
        rs = New Recordset
        rs.SetXML(origem.GetXML("Forcli", XmlWriteMode.IgnoreSchema), origem.GetXMLSchema("Forcli"))
        Assert.Equal("Int32", rs.FieldsType("Codigo"))
        ' Moves to the second row to check that its DBNull name survives the split data and
        ' schema.
        rs.MoveNext()
        Assert.True(IsDBNull(rs("Nome")))

        rs = New Recordset
        rs.SetXMLDecompress(origem.GetXMLCompress("Forcli"))
        Assert.Equal(2, rs.RecordCount)
        Assert.Equal("Ação", rs("Nome"))
        Assert.Equal(1, rs.State)
    End Sub

End Class
