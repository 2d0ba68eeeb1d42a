' Keeps the server, login, password, timeout and database of one SqlConnection in fields, and
' rebuilds a .NET connection string from them whenever one of those properties is set and again on
' every Open. The two string properties work the other way: setting ConnectionString or
' NetConnectionString parses known keys back into the fields. Open or OpenThread closes the
' current connection, applies its counter, test and pooling arguments, rebuilds the string, opens,
' and creates the single command object that Execute reuses, so an Open must come before Execute.
' BeginTrans stores a transaction that each Execute attaches to that command. Option Compare Text
' makes every = string comparison here case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Threading


''' <summary>
''' ClassInterfaceType.None gives COM clients no generated class interface, so they reach this class
''' only through ConnectionX.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class Connection
    Implements ConnectionX

    ''' <summary>
    ''' _Command stays Nothing until Open or OpenThread runs, and Execute(Source) uses it without a
    ''' check.
    ''' </summary>
    Private _NetConnection As New SqlConnection , _
            _Command As SqlCommand , _
            _Transaction As SqlTransaction

#Region "ENUMs"
    Public Enum enumTypeConnection As Byte
        Online = 0
        OFFline = 1
    End Enum
#End Region

#Region "Variáveis"
    Private _TypeConnection As enumTypeConnection

    ''' <summary>
    ''' _ConnectionTimeout is in seconds: it becomes "Connection Timeout=" in the string and
    ''' OpenThread's wait limit, 10 giving 10000 ms.
    ''' </summary>
    Private _Server As String = "" , _
            _uid As String = "", _
            _pwd As String = "", _
            _ConnectionTimeout As Long = 10, _
            _Database As String = ""

    Private _ConnectionString As String = "", _
            _NetConnectionString As String = ""

    Private _State As Byte = 0 '0=Fechado, 1=Aberto

    ''' <summary>
    ''' Above zero, MontarConexao appends this number to the user id: uid "user" with count 2 gives
    ''' "uid=user2".
    ''' </summary>
    Private _ConnectionCount As Int16 = 0 'Controle de multiplas conexões

    ''' <summary>
    ''' Both are set only by Open and OpenThread: pooling off adds a "Pooling=false;" prefix, and
    ''' test mode leaves out the Database key.
    ''' </summary>
    Private _Pooling As Boolean = False , _
            _Test As Boolean = False

#End Region


#Region "Propriedades"


    Public Property TypeConnection() As enumTypeConnection
        Get
            TypeConnection = _TypeConnection
        End Get
        Set(ByVal AutoValue As enumTypeConnection)
            _TypeConnection = AutoValue
        End Set
    End Property

    Public Property NetTransaction() As SqlTransaction Implements ConnectionX.NetTransaction
        Get
            NetTransaction = _Transaction
        End Get
        Set(ByVal SqlTransactionValue As SqlTransaction)
            _Transaction = SqlTransactionValue
        End Set
    End Property

    Public Property NetConnection() As SqlConnection Implements ConnectionX.NetConnection
        Get
            NetConnection = _NetConnection
        End Get
        Set(ByVal SqlConnectionValue As SqlConnection)
            _NetConnection = SqlConnectionValue
        End Set
    End Property

    Public Property Server() As String Implements ConnectionX.Server
        Get
            Server = _Server
        End Get
        Set(ByVal pNome As String)
            _Server = pNome
            ' Each setter rebuilds the string at once, so NetConnectionString reflects the latest
            ' field values even before Open.
            MontarConexao()
        End Set
    End Property


    Public Property uid() As String Implements ConnectionX.uid
        Get
            uid = _uid
        End Get
        Set(ByVal pNome As String)
            _uid = pNome
            MontarConexao()
        End Set
    End Property


    Public Property pwd() As String Implements ConnectionX.pwd
        Get
            pwd = _pwd
        End Get
        Set(ByVal pNome As String)
            _pwd = pNome
            MontarConexao()
        End Set
    End Property


    Public Property ConnectionTimeout() As Long Implements ConnectionX.ConnectionTimeout
        Get
            ConnectionTimeout = _ConnectionTimeout
        End Get
        Set(ByVal pNome As Long)
            _ConnectionTimeout = pNome
            MontarConexao()
        End Set
    End Property


    Public Property Database() As String Implements ConnectionX.Database
        Get
            Database = _Database
        End Get
        Set(ByVal pNome As String)
            _Database = pNome
            MontarConexao()
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds from scratch, so any key set directly through NetConnectionString that is not one
    ''' of the fields is lost. Example: timeout 10, server "srv", uid "u", pwd "p", count 0, pooling
    ''' off, database "db" gives "Pooling=false;Connection
    ''' Timeout=10;server=srv;uid=u;pwd=p;Database=db", with no semicolon after the database.
    ''' </summary>
    Private Sub MontarConexao()
        'Monta a string de conexão
        'NO MODELO DO NET
        _NetConnectionString = "Connection Timeout=" & _ConnectionTimeout & ";"

        'Login e Host
        If _ConnectionCount > 0 Then 'Conexão "única"(json)
            _NetConnectionString = _NetConnectionString & "server=" & _Server & ";" & _
                                                          "uid=" & _uid & _ConnectionCount.ToString & ";" & _
                                                          "pwd=" & _pwd & ";"
        Else
            _NetConnectionString = _NetConnectionString & "server=" & _Server & ";" & _
                                                          "uid=" & _uid & ";" & _
                                                          "pwd=" & _pwd & ";"
        End If

        'Desabilita poolings
        If Not _Pooling Then
            _NetConnectionString = "Pooling=false;" & _NetConnectionString
        End If

        ' An empty database or test mode leaves the key out, so the login's default database is
        ' used.
        If Not _Test And _Database <> "" Then
            _NetConnectionString = _NetConnectionString & "Database=" & _Database
        End If

    End Sub

    ''' <summary>
    ''' The setter only parses into the fields and does not call MontarConexao, so
    ''' NetConnectionString keeps its old text until another property is set or Open runs.
    ''' </summary>
    Public Property ConnectionString() As String Implements ConnectionX.ConnectionString
        Get
            ConnectionString = _ConnectionString
        End Get
        Set(ByVal pValue As String)
            _ConnectionString = pValue
            CarregarConnectionString()
        End Set
    End Property

    ''' <summary>
    ''' Stores the raw text and copies server, uid, pwd and database into the fields; the timeout
    ''' field is left as it was, and the next rebuild replaces this raw text.
    ''' </summary>
    Public Property NetConnectionString() As String Implements ConnectionX.NetConnectionString
        Get
            NetConnectionString = _NetConnectionString
        End Get
        Set(ByVal pValue As String)
            _NetConnectionString = pValue
            CarregarNetConnectionString()
        End Set
    End Property

    ''' <summary>
    ''' Each ";"-separated part is matched by its prefix, and Mid, which counts from 1, takes the
    ''' rest: "uid=sa" gives "sa". Parts with other keys, empty parts and prefixes with leading
    ''' spaces are ignored.
    ''' </summary>
    Private Sub CarregarNetConnectionString()
        Dim Param() As String , Y As Long
        'Retorno = ConnectionTimeout=0;Server=SERVIDOR;uid=SA;pwd=;
        Param = Split(_NetConnectionString, ";", , CompareMethod.Text)
        'FOR
        For Y = 0 To UBound(Param)
            If LCase(Left(Param(Y), 7)) = "server=" Then
                _Server = Mid(Param(Y), 8)
            End If

            If LCase(Left(Param(Y), 4)) = "uid=" Then
                _uid = Mid(Param(Y), 5)
            End If

            If LCase(Left(Param(Y), 4)) = "pwd=" Then
                _pwd = Mid(Param(Y), 5)
            End If

            If LCase(Left(Param(Y), 9)) = "database=" Then
                _Database = Mid(Param(Y), 10)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the Data Source, User ID, Password and Initial Catalog keys; Option Compare Text lets
    ''' "data source=" match as well. A value that itself contains ";" is cut at that character.
    ''' </summary>
    Private Sub CarregarConnectionString()
        'Data Source=SERVIDOR;User ID=sa;Password=;Initial Catalog=BANCO
        Dim Param() As String , Y As Long
        Param = Split(_ConnectionString, ";", , CompareMethod.Text)
        'FOR
        For Y = 0 To UBound(Param)
            If Left(Param(Y), 12) = "Data Source=" Then
                _Server = Mid(Param(Y), 13)
            End If

            If Left(Param(Y), 8) = "User ID=" Then
                _uid = Mid(Param(Y), 9)
            End If

            If Left(Param(Y), 9) = "Password=" Then
                _pwd = Mid(Param(Y), 10)
            End If

            If Left(Param(Y), 16) = "Initial Catalog=" Then
                _Database = Mid(Param(Y), 17)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the live SqlConnection rather than _State: Open gives 1, and every other state, or an
    ''' exception, gives 0.
    ''' </summary>
    Public ReadOnly Property State() As Byte Implements ConnectionX.State
        Get
            Try
                If _NetConnection.State = ConnectionState.Open Then
                    Return 1
                Else
                    Return 0
                End If
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property


#End Region

#Region "Métodos e funções"

    Public Sub Open(Optional ByVal byContador As Int16 = 0, _
                    Optional ByVal byTeste As Boolean = False, _
                    Optional ByVal byPooling As Boolean = False) Implements ConnectionX.Open
        If _NetConnectionString = "" Then MsgBox("Conection string vazio para comando: open")
        ' SqlConnection only accepts a new ConnectionString while closed, so closing first lets
        ' Open be called again to reconnect with new settings. Closing an already closed
        ' connection does not throw.
        _NetConnection.Close()
        _ConnectionCount = byContador
        _Pooling = byPooling
        _Test = byTeste
        MontarConexao() 'Remonta a conexão
        _NetConnection.ConnectionString = _NetConnectionString
        _NetConnection.Open()
        _Command = _NetConnection.CreateCommand()
        _Command.Connection = _NetConnection
        _State = 1
    End Sub

    ''' <summary>
    ''' Does the same as Open, but opens through QuickOpen, so the wait is bounded by
    ''' _ConnectionTimeout. It is not part of ConnectionX.
    ''' </summary>
    Public Sub OpenThread(Optional ByVal byContador As Int16 = 0, _
                          Optional ByVal byTeste As Boolean = False, _
                          Optional ByVal byPooling As Boolean = False)
        If _NetConnectionString = "" Then MsgBox("Conection string vazio para comando: open")
        _NetConnection.Close()
        _ConnectionCount = byContador
        _Pooling = byPooling
        _Test = byTeste
        MontarConexao() 'Remonta a conexão
        _NetConnection.ConnectionString = _NetConnectionString
        'FAZENDO CONEXÃO COM TIMEOUT
        Dim nQOpen As New QuickOpen
        nQOpen.Open(_NetConnection, _ConnectionTimeout)
        _Command = _NetConnection.CreateCommand()
        _Command.Connection = _NetConnection
        _State = 1
    End Sub
    ''' <summary>
    ''' A new instance is used for each call, and its fields are shared between the calling thread
    ''' and the worker. The worker starts the stopwatch, so the caller's clock reads 0 until the
    ''' worker has begun.
    ''' </summary>
    Private Class QuickOpen
        Private sw As New Stopwatch
        Private connectSuccess As Boolean = False
        Private connectError As Exception
        Private conn As SqlConnection
        ''' <summary>
        ''' The Long timeout from OpenThread is narrowed to Integer here. With 10, the caller polls
        ''' for up to 10000 ms.
        ''' </summary>
        Public Sub Open(ByVal byConn As SqlConnection, timeout As Integer)
            ' prepare a background thread to open the connection
            conn = byConn
            Dim worker As New Thread(New ThreadStart(AddressOf ThreadQuickOpen))
            worker.IsBackground = True
            worker.Start()

            ' wait for the connection to open, or fail, before timeout
            While timeout * 1000 > sw.ElapsedMilliseconds
                ' Join(1) returns True as soon as the worker has ended, whether the open succeeded
                ' or failed.
                If worker.Join(1) Then Exit While ' thread ended
            End While

            ' Any failure, not only a timeout, leaves connectSuccess False and raises the same
            ' timeout message, with the failure, if any, as its inner exception. A timeout of 0
            ' skips the wait, so the call throws unless the worker has already succeeded. After a
            ' timeout the worker may still finish opening the connection.
            If connectSuccess = False Then
                Throw New System.Exception("Tempo para conexão exedido.", connectError)
            End If

        End Sub

        ''' <summary>
        ''' Catching every exception keeps it from going unhandled on the worker thread; the caller
        ''' reports it as the inner exception.
        ''' </summary>
        Public Sub ThreadQuickOpen()
            Try
                sw.Start()
                conn.Open()
                connectSuccess = True
            Catch ex As Exception
                connectError = ex
            End Try
        End Sub

    End Class
    Public Sub Close() Implements ConnectionX.Close
        _NetConnection.Close()
        _State = 0
    End Sub

    ''' <summary>
    ''' Attaches the current transaction on every call, because SqlCommand needs it whenever the
    ''' connection has a pending local transaction; with Nothing the statement runs outside any
    ''' transaction. CommandTimeout 0 means no time limit.
    ''' </summary>
    Public Sub Execute(ByVal Source As String) Implements ConnectionX.Execute
        If _NetConnectionString = "" Then MsgBox("Conection string vazio para comando: " & Source)
        _Command.Transaction = _Transaction
        _Command.CommandText = Source
        'Para Memória Principal - Liberar o timeout
        _Command.CommandTimeout = 0
        _Command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' With Connection False, the statement runs on a separate connection opened from the current
    ''' NetConnectionString and disposed afterwards, outside _Transaction and the shared command.
    ''' </summary>
    Public Sub Execute(ByVal Source As String, ByVal Connection As Boolean)
        If Connection Then
            Execute(Source)
        Else
            Using cn As New SqlConnection(NetConnectionString)
                Using cmd As New SqlCommand(Source, cn)
                    cn.Open()
                    'Para Memória Principal - Liberar o timeout
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
    End Sub

    Public Function Execute(ByVal TableName As String, _
                            ByVal Source As Recordset, _
                            ByVal IDTerminal As Long, _
                            Optional ByVal DatabaseTerminal As String = "", _
                            Optional ByVal Connection As Boolean = True _
                            ) As Long
        Dim RsDC As New Recordset , _
            strSql As String , _
            StrDatabase As String = ""

        'TABELAS SEM LOCK NODATA
        If DatabaseTerminal <> "" Then StrDatabase = DatabaseTerminal & ".dbo."
        ' The Controle entry referring to @CONTROLE is added before Source.Insert(True) builds the
        ' insert text, so the batch's variable is in Source at that point.
        Source.Add("Controle", "@CONTROLE", Recordset.TP.Inteiro_1)
        strSql = "BEGIN"
        strSql = strSql & "   DECLARE @CONTROLE FLOAT"
        ' With DatabaseTerminal "Loja" and IDTerminal 3, this gives "EXEC
        ' Loja.dbo.RetornaIDTerminal 3,@CONTROLE OUTPUT"; with it empty, the procedure name is
        ' resolved in the connection's database.
        strSql = strSql & "   EXEC " & StrDatabase & "RetornaIDTerminal " & IDTerminal & ",@CONTROLE OUTPUT"
        strSql = strSql & "   INSERT INTO " & TableName & Source.Insert(True)

        strSql = strSql & "   SELECT @CONTROLE "
        strSql = strSql & "END"

        'Retorno
        RsDC.Open(strSql, Me, Connection, 0, 10, 0, "")
        If RsDC.EOF = False Then
            Return RsDC(0)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Needs an open connection; later Execute(Source) calls run inside this transaction through
    ''' _Command.
    ''' </summary>
    Public Sub BeginTrans() Implements ConnectionX.BeginTrans
        _Transaction = _NetConnection.BeginTransaction()
    End Sub

    Public Sub CommitTrans() Implements ConnectionX.CommitTrans
        _Transaction.Commit()
    End Sub

#End Region

End Class
