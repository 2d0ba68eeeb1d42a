<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The database the tests share, through the SQL Server replacement that scripts/test.sh starts.</summary>
Public Module Servidor

    Public Function Abrir() As Connection
        Dim db As New Connection
        db.NetConnectionString = Environment.GetEnvironmentVariable("DRANOLIX_CONNECTION")
        db.Open()
        Return db
    End Function

    ''' <summary>The first column of the first row, or Nothing.</summary>
    Public Function Valor(ByVal db As Connection, ByVal sql As String) As Object
        Dim rs As New Recordset
        rs.Open(sql, db)
        Return If(rs.EOF, Nothing, rs(0))
    End Function

End Module
