Public Class ConnectionTests

    <Fact>
    Public Sub ReadsNetConnectionStringKeysInAnyCase()
        Dim cn As New Connection
        cn.NetConnectionString = "Connection Timeout=5;SERVER=127.0.0.1,1433;Uid=app;PWD=segredo;database=GERAL"
        Assert.Equal("127.0.0.1,1433", cn.Server)
        Assert.Equal("app", cn.uid)
        Assert.Equal("segredo", cn.pwd)
        Assert.Equal("GERAL", cn.Database)
        ' The string stays as given until a setter rebuilds it; the timeout key is not read.
        Assert.Equal("Connection Timeout=5;SERVER=127.0.0.1,1433;Uid=app;PWD=segredo;database=GERAL", cn.NetConnectionString)
        Assert.Equal(10L, cn.ConnectionTimeout)
    End Sub

    <Fact>
    Public Sub ReadsAdoConnectionStringAndSettersRebuildTheNetString()
        Dim cn As New Connection
        cn.ConnectionString = "Data Source=SERVIDOR;User ID=sa;Password=x;Initial Catalog=CRP0001"
        Assert.Equal("", cn.NetConnectionString)
        cn.Server = "S"
        Assert.Equal("Pooling=false;Connection Timeout=10;server=S;uid=sa;pwd=x;Database=CRP0001", cn.NetConnectionString)
    End Sub

    <Fact>
    Public Sub OpenFlagsShapeTheRebuiltString()
        ' Count, pooling and test flag are kept from the last Open; the open itself fails here
        ' (nothing listens on that port), after the string was rebuilt.
        Dim cn As New Connection
        cn.NetConnectionString = "server=127.0.0.1,1;uid=app;pwd=p;database=D"
        cn.ConnectionTimeout = 1
        Assert.ThrowsAny(Of Exception)(Sub() cn.Open(2, True, True))
        Assert.Equal("Connection Timeout=1;server=127.0.0.1,1;uid=app2;pwd=p;", cn.NetConnectionString)
        Assert.ThrowsAny(Of Exception)(Sub() cn.Open())
        Assert.Equal("Pooling=false;Connection Timeout=1;server=127.0.0.1,1;uid=app;pwd=p;Database=D", cn.NetConnectionString)
    End Sub

End Class
