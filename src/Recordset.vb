Option Compare Text

Imports System.Data.SqlClient
Public Class Recordset

    ''' <summary>
    ''' Holds the rows the cursor walks over; Open, AddNew and Close reset it in place, while the
    ''' DataTable setter and SetXML replace it with a different instance.
    ''' </summary>
    Private _Tabela As New DataTable
    ''' <summary>
    ''' Detached row created by AddNew, or the current row copied in by EndAdd; Fields only reads
    ''' and writes it while _NewRow is True.
    ''' </summary>
    Private _Row As DataRow
    ''' <summary>
    ''' When True, Fields targets _Row instead of the table row at _X; AddNew sets it, and Open and
    ''' Close clear it.
    ''' </summary>
    Private _NewRow As Boolean = False
    ''' <summary>
    ''' 0 after Close, 1 after any Open, AddNew or table load.
    ''' </summary>
    Private _State As Byte = 0
    ''' <summary>
    ''' Zero-based index of the current row, exposed as AbsolutePosition and moved by the Move
    ''' methods.
    ''' </summary>
    Private _X As Long = 0
    ''' <summary>
    ''' Connection and flag remembered by Open so Requery can repeat the same call; StartDataTable
    ''' and Close forget both.
    ''' </summary>
    Private _ActiveConnection As Connection
    Private _Connection As Boolean = False
    ''' <summary>
    ''' Index of the last filled slot in Campo and Value; -1 means both arrays are empty.
    ''' </summary>
    Private x As Integer = -1
    ''' <summary>
    ''' Campo and Value are parallel arrays: slot N holds a column name and its value already
    ''' rendered as SQL literal text.
    ''' </summary>
    Private Campo() As String
    Private Value() As String

    ''' <summary>
    ''' Picks how Add renders a value into SQL text.
    ''' </summary>
    Enum TP As Byte
        Decimal_0 = 0
        Inteiro_1 = 1
        Texto_2 = 2
        Data_Hora_3 = 3
        Outro_4 = 4
        Data_Access_5 = 5
    End Enum

    ''' <summary>
    ''' Empties the field list that Add builds, so the next Add starts again at slot 0.
    ''' </summary>
    Public Sub Clear()
        Campo = Nothing
        Value = Nothing
        x = -1
    End Sub


    ''' <summary>
    ''' Appends one name/value pair, growing both arrays by one slot. An empty byCampo clears the
    ''' list instead of appending, exactly as Clear does.
    ''' </summary>
    Public Sub Add(Optional byCampo As String = "",
                   Optional byValue As Object = Nothing,
                   Optional byTipo As TP = TP.Decimal_0)
        ' This local shadows the Value field, so the array is reached through Me.Value below.
        Dim Value As String = ""

        If byCampo = "" Then
            Campo = Nothing
            Me.Value = Nothing
            x = -1
            Exit Sub
        End If

        ' ReDim Preserve keeps the earlier pairs; each call copies both arrays, so cost grows with
        ' the list length.
        x = x + 1
        ReDim Preserve Campo(x)
        ReDim Preserve Me.Value(x)

        Select Case byTipo
            Case TP.Decimal_0
                ' DBNull becomes the bare SQL keyword null, unquoted.
                If IsDBNull(byValue) Then
                    Value = "null"
                Else
                    ' Str always writes a period as the decimal point, whatever the culture, and
                    ' puts a leading space before non-negative numbers, so 3.5 becomes " 3.5".
                    Value = Str(CDbl(byValue))
                End If
            Case TP.Inteiro_1
                If IsDBNull(byValue) Then
                    Value = "null"
                Else
                    Value = CStr(byValue)
                End If
            Case TP.Texto_2
                If IsDBNull(byValue) Then
                    Value = "null"
                Else
                    ' Doubles embedded single quotes so the text stays one literal, e.g. O'Neil
                    ' becomes 'O''Neil'.
                    Value = "'" & Replace(byValue, "'", "''") & "'"
                End If
            Case TP.Data_Hora_3
                If Not IsDate(byValue) Then
                    Value = "null"
                Else
                    ' Unlike the other cases, a value that is not a date, DBNull included, becomes
                    ' null here instead of raising an error.
                    Value = "'" & Format(CDate(byValue), "yyyy/MM/dd HH:mm:ss.fff") & "'"
                End If
            Case TP.Outro_4
                ' Inserted verbatim with no quoting, so the caller must pass ready SQL text such
                ' as a hex literal or an expression.
                Value = "" & byValue & ""
            Case TP.Data_Access_5
                If Not IsDate(byValue) Then
                    Value = "null"
                Else
                    Value = "'" & Format(byValue, "dd/MM/yyyy") & "'"
                End If

            ' Matches type code 6, one past the named members; a date-like value is quoted as
            ' given, with no reformatting.
            Case TP.Data_Hora_3 + 3
                If Not IsDate(byValue) Then
                    Value = "null"
                Else
                    Value = "'" & byValue & "'"
                End If

        End Select

        ' The name is stored exactly as passed, brackets included; Insert compares names with
        ' brackets stripped, Update does not.
        Campo(x) = byCampo
        Me.Value(x) = Value

    End Sub

    ''' <summary>
    ''' Builds the "(columns) values (values)" part of an INSERT from the pairs collected by Add or
    ''' EndAdd; at least one Add must have run, since Campo(0) and UBound need a filled array.
    ''' </summary>
    Public Function Insert(Optional byRemove As Boolean = False) As String

        Dim ret As String
        Dim X, Y As Integer
        Dim temp, temp2 As String
        Dim tem As Boolean

        temp = ""
        temp2 = ""

        ' Without byRemove every pair is emitted in order, so duplicate names reach the SQL
        ' unchanged.
        If byRemove = False Then
            temp = "(" & Campo(0)
            temp2 = "(" & Value(0)
            For X = 1 To UBound(Campo)
                temp = temp & "," & Campo(X)
                temp2 = temp2 & "," & Me.Value(X)
            Next
        Else
            ' With byRemove only the last occurrence of each name survives, compared
            ' case-insensitively with brackets removed; this first loop finds the first slot with
            ' no later duplicate.
            For X = 0 To UBound(Campo)
                tem = False
                ' Example: names [A], [B], A. Slot 0 matches slot 2, so it is dropped; [B] starts
                ' the list and A follows, giving "([B],A)".
                For Y = X + 1 To UBound(Campo)
                    If UCase(Replace(Replace(Campo(X), "[", ""), "]", "")) = UCase(Replace(Replace(Campo(Y), "[", ""), "]", "")) Then tem = True
                Next
                If tem = False Then
                    temp = "(" & Campo(X)
                    temp2 = "(" & Value(X)
                    Exit For
                End If
            Next

            ' Resumes one past the slot that opened the list; the last slot can never have a later
            ' duplicate, so the list is never empty.
            For X = X + 1 To UBound(Campo)
                tem = False
                For Y = X + 1 To UBound(Campo)
                    If UCase(Replace(Replace(Campo(X), "[", ""), "]", "")) = UCase(Replace(Replace(Campo(Y), "[", ""), "]", "")) Then tem = True
                Next
                If tem = False Then
                    temp = temp & "," & Campo(X)
                    temp2 = temp2 & "," & Me.Value(X)
                End If
            Next
        End If

        ' The caller prefixes "insert into Table" or similar; only the parenthesised lists are
        ' produced here.
        ret = temp & ") values " & temp2 & ")"

        Return ret

    End Function

    ''' <summary>
    ''' Builds the " set a = 1,b = 'x' " fragment of an UPDATE from the collected pairs; it needs at
    ''' least one Add, and the caller appends the WHERE clause.
    ''' </summary>
    Public Function Update(Optional byRemove As Boolean = False) As String

        Dim ret As String
        Dim X, Y As Integer
        Dim temp As String
        Dim tem As Boolean

        temp = ""

        ' Same single pass as Insert when duplicates are kept.
        If byRemove = False Then
            temp = Campo(0) & " = " & Value(0)
            For X = 1 To UBound(Campo)
                temp = temp & "," & Campo(X) & " = " & Me.Value(X)
            Next
        Else
            For X = 0 To UBound(Campo)
                tem = False
                For Y = X + 1 To UBound(Campo)
                    ' Names are compared case-insensitively but brackets are kept, so "[A]" and
                    ' "A" both survive here although Insert would merge them.
                    If UCase(Campo(X)) = UCase(Campo(Y)) Then tem = True
                Next
                If tem = False Then
                    temp = Campo(X) & " = " & Value(X)
                    Exit For
                End If
            Next

            ' Continues after the first kept slot, keeping only the last occurrence of each name.
            For X = X + 1 To UBound(Campo)
                tem = False
                For Y = X + 1 To UBound(Campo)
                    If UCase(Campo(X)) = UCase(Campo(Y)) Then tem = True
                Next
                If tem = False Then temp = temp & "," & Campo(X) & " = " & Me.Value(X)
            Next
        End If

        ' Padded with spaces on both sides so it can be pasted between the table name and the
        ' WHERE clause.
        ret = " set " & temp & " "

        Return ret

    End Function

    ''' <summary>
    ''' Assigning a table makes it the cursor source and runs StartDataTable, which rewinds to row 0
    ''' and detaches any connection.
    ''' </summary>
    Public Property DataTable() As DataTable
        Get
            Return _Tabela
        End Get
        Set(ByVal value As DataTable)
            _Tabela = value

            StartDataTable()

        End Set
    End Property

    ''' <summary>
    ''' Loads the first table of a DataSet read from optional schema text and optional data text; if
    ''' neither produces a table, the current table is kept untouched.
    ''' </summary>
    Public Sub SetXML(Optional ByVal Xml As String = "", Optional ByVal XmlSchema As String = "")

        Dim dt As New DataSet

        If XmlSchema <> "" Then
            dt.ReadXmlSchema(New System.IO.StringReader(XmlSchema))
        End If

        If Xml <> "" Then
            dt.ReadXml(New System.IO.StringReader(Xml))
        End If

        ' An Integer used as a condition is True for any non-zero count.
        If dt.Tables.Count Then
            _Tabela = dt.Tables(0)
            StartDataTable()
        End If

    End Sub


    ''' <summary>
    ''' Reverses GetXMLCompress: the string carries one gzip byte per character in code page 1252
    ''' and is turned back into bytes with the same code page.
    ''' </summary>
    Public Sub SetXMLDecompress(ByVal compressString As String)

        Dim _Array() As Byte = Nothing

        ' Close resets the existing table, so ReadXml rebuilds columns and rows from the schema
        ' written into the stream.
        Me.Close()

        ' Must stay the same code page as GetXMLCompress; any other encoding would change the
        ' bytes and break the gzip data.
        _Array = System.Text.Encoding.GetEncoding(1252).GetBytes(compressString)
        Using ms = New System.IO.MemoryStream(_Array)
            Using gZip = New System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Decompress, True)
                Me._Tabela.ReadXml(gZip)
            End Using
        End Using

        StartDataTable()

    End Sub

    Public Function GetBytes(ByVal text As String) As Byte()
        Dim ret() As Byte
        ret = System.Text.Encoding.Default.GetBytes(text)
        Return ret
    End Function

    Public Function GetString(ByVal bytes() As Byte) As String
        Dim ret As String
        ret = System.Text.Encoding.Default.GetString(bytes)
        Return ret
    End Function

    ''' <summary>
    ''' Serialises the table with its schema, gzips it and carries the bytes in a string, one
    ''' character per byte, for SetXMLDecompress to read back.
    ''' </summary>
    Public Function GetXMLCompress(ByVal TableName As String) As String

        Dim ret As String = ""
        Dim Buffer() As Byte = Nothing

        ' The table name becomes the element name in the XML, and DataTable serialisation needs
        ' one to be set.
        Me._Tabela.TableName = TableName

        Using ms = New System.IO.MemoryStream()
            ' The inner Using must close before ToArray, because the gzip footer is written only
            ' when the GZipStream is disposed; leaveOpen keeps the MemoryStream usable.
            Using gZip = New System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Compress, True)
                Me._Tabela.WriteXml(gZip, XmlWriteMode.WriteSchema)
            End Using
            Buffer = ms.ToArray
        End Using

        ' A single-byte code page keeps the string length equal to the byte count, so no bytes are
        ' merged or split.
        ret = System.Text.Encoding.GetEncoding(1252).GetString(Buffer)
        Return ret

    End Function

    ''' <summary>
    ''' Returns the table as XML text, by default with the schema inline so another table can be
    ''' rebuilt from it.
    ''' </summary>
    Public Function GetXML(ByVal TableName As String,
                           Optional ByVal mode As XmlWriteMode = XmlWriteMode.WriteSchema) As String

        Dim ret As String
        Dim stringWriter As New System.IO.StringWriter()

        Me._Tabela.TableName = TableName

        _Tabela.WriteXml(
                stringWriter,
                mode)

        ret = stringWriter.ToString()

        Return ret

    End Function

    Public Function GetXMLSchema(ByVal TableName As String) As String

        Dim ret As String
        Dim stringWriter As New System.IO.StringWriter()

        Me._Tabela.TableName = TableName

        _Tabela.WriteXmlSchema(stringWriter)

        ret = stringWriter.ToString()
        Return ret

    End Function

    ''' <summary>
    ''' Shared setup after loading data from a table or XML: rewinds to row 0, sets BOF and EOF only
    ''' when there are no rows, and marks the recordset open.
    ''' </summary>
    Private Sub StartDataTable()

        _X = 0
        If _Tabela.Rows.Count = 0 Then
            _EOF = True
            _BOF = True
        Else
            _EOF = False
            _BOF = False
        End If
        ' The data did not come from a query, so the stored source and connection are cleared and
        ' Requery has nothing to repeat.
        _ActiveConnection = Nothing
        Source = ""
        _Connection = False
        _State = 1

    End Sub

    Public ReadOnly Property State() As Byte
        Get
            Return _State
        End Get
    End Property

    ''' <summary>
    ''' Starts True so a recordset that was never opened reads as empty.
    ''' </summary>
    Private _EOF As Boolean = True
    Public Property EOF() As Boolean
        Get
            Return _EOF
        End Get
        Set(ByVal value As Boolean)
            _EOF = value
        End Set
    End Property

    Public Property AbsolutePosition() As Integer
        Get
            Return _X
        End Get
        Set(ByVal value As Integer)
            _X = value
        End Set
    End Property
    ''' <summary>
    ''' Counts every row in the table, including rows beyond the current page.
    ''' </summary>
    Public ReadOnly Property RecordCount() As Integer
        Get
            Return _Tabela.Rows.Count
        End Get
    End Property

    Private _BOF As Boolean = True
    Public Property BOF() As Boolean
        Get
            Return _BOF
        End Get
        Set(ByVal value As Boolean)
            _BOF = value
        End Set
    End Property

    ''' <summary>
    ''' Advances one row. At the last row the position stays put and both BOF and EOF become True,
    ''' which is how loops detect the end.
    ''' </summary>
    Public Sub MoveNext()

        If _Tabela Is Nothing Then
            _BOF = True
            _EOF = True
            Exit Sub
        End If

        If _Tabela.Rows.Count = 0 Then
            _BOF = True
            _EOF = True
            Exit Sub
        End If

        ' Example: with 3 rows and _X = 2, 3 > 2 so the move is refused.
        If _X + 1 > _Tabela.Rows.Count - 1 Then
            _BOF = True
            _EOF = True
            Exit Sub
        End If

        _X = _X + 1
        _EOF = False
        _BOF = False

    End Sub

    ''' <summary>
    ''' Steps back one row; past row 0 the position stays at 0 and both flags become True, the same
    ''' signal MoveNext gives at the end.
    ''' </summary>
    Public Sub MovePrevious()

        If _Tabela Is Nothing Then
            _BOF = True
            _EOF = True
            Exit Sub
        End If

        If _Tabela.Rows.Count = 0 Then
            _BOF = True
            _EOF = True
            Exit Sub
        End If

        If _X - 1 < 0 Then
            _BOF = True
            _EOF = True
            Exit Sub
        End If

        _X = _X - 1
        _BOF = False
        _EOF = False

    End Sub

    ''' <summary>
    ''' Jumps to the last row; on an empty or missing table both flags are set and the position is
    ''' left unchanged.
    ''' </summary>
    Public Sub MoveLast()

        If _Tabela Is Nothing Then
            _BOF = True
            _EOF = True
            Exit Sub
        End If

        If _Tabela.Rows.Count = 0 Then
            _BOF = True
            _EOF = True
            Exit Sub
        End If

        _BOF = False
        _EOF = False
        _X = _Tabela.Rows.Count - 1

    End Sub

    ''' <summary>
    ''' The position is reset to 0 even when the table is empty, before the flags are checked.
    ''' </summary>
    Public Sub MoveFirst()
        _X = 0
        If _Tabela Is Nothing Then
            _BOF = True
            _EOF = True
            Exit Sub
        End If

        If _Tabela.Rows.Count = 0 Then
            _BOF = True
            _EOF = True
            Exit Sub
        End If

        _BOF = False
        _EOF = False

    End Sub

    ''' <summary>
    ''' Default property, so rs("Name") works. A numeric string is taken as a zero-based column
    ''' index, so rs("2") reads the third column rather than a column named "2".
    ''' </summary>
    Default Public Property Fields(ByVal Column As String) As Object
        Get

            ' During AddNew this addresses the detached row; otherwise it needs a row at
            ' AbsolutePosition and fails on an empty table.
            If _NewRow Then
                If IsNumeric(Column) Then
                    Return _Row.Item(CInt(Column))
                Else
                    Return _Row.Item(Column)
                End If
            Else
                If IsNumeric(Column) Then
                    Return _Tabela.Rows(CInt(_X)).Item(CInt(Column))
                Else
                    Return _Tabela.Rows(CInt(_X)).Item(Column)
                End If
            End If

        End Get
        Set(ByVal value As Object)
            If _NewRow Then
                If IsNumeric(Column) Then
                    _Row.Item(CInt(Column)) = value
                Else
                    _Row.Item(Column) = value
                End If
            Else
                If IsNumeric(Column) Then
                    _Tabela.Rows(CInt(_X)).Item(CInt(Column)) = value
                Else
                    _Tabela.Rows(CInt(_X)).Item(Column) = value
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Returns the .NET type name of a column, such as Int32 or String, with the same numeric-index
    ''' rule as Fields.
    ''' </summary>
    Public ReadOnly Property FieldsType(Column As String) As String
        Get
            Dim ret As String
            If IsNumeric(Column) Then
                ret = _Tabela.Columns(CInt(Column)).DataType.Name
            Else
                ret = _Tabela.Columns(Column).DataType.Name
            End If
            Return ret
        End Get
    End Property
    Public ReadOnly Property FieldsName(Index As Short) As String
        Get
            Return _Tabela.Columns(CInt(Index)).ColumnName
        End Get
    End Property

    Public ReadOnly Property FieldsCount() As Short
        Get
            Return _Tabela.Columns.Count
        End Get
    End Property

    ''' <summary>
    ''' Reset drops rows, columns and constraints but keeps the same table instance, so code holding
    ''' a reference sees it emptied.
    ''' </summary>
    Public Sub Close()

        _Tabela.Reset()
        _ActiveConnection = Nothing
        Source = ""
        _Connection = False
        _State = 0
        _Row = Nothing
        _NewRow = False

    End Sub

    ''' <summary>
    ''' Repeats the last Open with its stored source, which already contains any OFFSET clause, so
    ''' it reloads the same page without recounting.
    ''' </summary>
    Public Sub Requery()
        Me.Open(Source, _ActiveConnection, _Connection)
    End Sub

    Private _Source As String = ""

    ''' <summary>
    ''' Comando Select
    ''' </summary>
    ''' <returns>String</returns>
    Public Property Source() As String
        Get
            Return _Source
        End Get
        Set(ByVal value As String)
            _Source = value
        End Set
    End Property

    Private _TableService As String
    Public Property TableService() As String
        Get
            Return _TableService
        End Get
        Set(ByVal value As String)
            _TableService = value
        End Set
    End Property

    Private _DatabaseService As String
    Public Property DatabaseService() As String
        Get
            Return _DatabaseService
        End Get
        Set(ByVal value As String)
            _DatabaseService = value
        End Set
    End Property

    Private _waitCursorService As Boolean = False
    Public Property waitCursorService() As Boolean
        Get
            Return _waitCursorService
        End Get
        Set(ByVal value As Boolean)
            _waitCursorService = value
        End Set
    End Property

    Private _msgService As Boolean = True
    Public Property msgService() As Boolean
        Get
            Return _msgService
        End Get
        Set(ByVal value As Boolean)
            _msgService = value
        End Set
    End Property

    ''' <summary>
    ''' MemberwiseClone is shallow: the copy has its own position and flags but shares the same
    ''' DataTable and connection.
    ''' </summary>
    Public ReadOnly Property Clone() As Recordset
        Get
            Return Me.MemberwiseClone()
        End Get
    End Property


    ''' <summary>
    ''' Runs a query and fills the table. Connection False gives the adapter its own connection from
    ''' the connection string; True reuses the shared open connection and its transaction. Page
    ''' greater than 0 also fetches the total count into RowCount and returns only that page.
    ''' </summary>
    Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection,
                    Optional ByVal Connection As Boolean = True, Optional ByVal Page As Long = 0,
                    Optional ByVal Rows As Long = 10, Optional ByRef RowCount As Long = 0,
                    Optional ByVal SourceCount As String = "")

        Dim adpt As SqlDataAdapter
        Dim Conta As DataTable = New DataTable

        RowCount = 0

        ' Reset clears the previous schema too, so the new query defines the columns afresh.
        _Tabela.Reset()

        If Page > 0 Then
            Dim sqlCount As String

            If SourceCount = "" Then
                Dim ini, fim As Long

                ' Searches for the first FROM whose preceding text has as many opening as closing
                ' parentheses, skipping FROMs inside subqueries in the select list. Example:
                ' "select a,(select max(b) from t2) m from t1" skips the first FROM (two opens,
                ' one close) and stops at the second.
                fim = 1
                Do
                    If InStr(fim + 1, Source, "FROM", CompareMethod.Text) > fim Then
                        fim = InStr(fim + 1, Source, "FROM", CompareMethod.Text)
                        ' The match is case-insensitive, so "from" and "FROM" are found alike.
                        If Len(Left(Source, fim)) - Len(Replace(Left(Source, fim), "(", "")) = Len(Left(Source, fim)) - Len(Replace(Left(Source, fim), ")", "")) Then Exit Do
                    Else
                        Exit Do
                    End If
                Loop
                ' Keeps everything from that FROM on, so the WHERE clause and joins carry into the
                ' count.
                sqlCount = "select count(0) " & Mid(Source, fim)
                ' The last ORDER BY is cut off; a count query does not need it.
                ini = InStrRev(sqlCount, "ORDER BY", , CompareMethod.Text)
                If ini > 1 Then
                    sqlCount = Mid(sqlCount, 1, ini - 1)
                End If
            Else
                sqlCount = SourceCount
            End If

            If ActiveConnection.NetConnectionString = "" Then
                Throw New Exception("Conection string vazio para comando: " & Source)
            End If

            ' CommandTimeout 0 lets the count run without a time limit, the same as the main query
            ' below.
            If Not Connection Then
                adpt = New SqlDataAdapter(sqlCount, ActiveConnection.NetConnectionString)
                adpt.SelectCommand.CommandTimeout = 0

                adpt.Fill(Conta)
                If Conta.Rows.Count > 0 Then
                    RowCount = Conta.Rows(0).Item(0)
                End If
            Else
                adpt = New SqlDataAdapter(sqlCount, ActiveConnection.NetConnection)
                adpt.SelectCommand.Transaction = ActiveConnection.NetTransaction
                adpt.SelectCommand.CommandTimeout = 0

                adpt.Fill(Conta)
                If Conta.Rows.Count > 0 Then
                    RowCount = Conta.Rows(0).Item(0)
                End If
            End If

            ' Example: Page 3 with Rows 10 appends " OFFSET (3-1)*10 ROWS FETCH NEXT 10 ROWS ONLY
            ' ", skipping 20 rows and returning rows 21 to 30. SQL Server accepts OFFSET only
            ' after an ORDER BY, so Source must end with one.
            Source &= " OFFSET ("
            Source &= Page & "-1)*"
            Source &= Rows
            Source &= " ROWS FETCH NEXT "
            Source &= Rows
            Source &= " ROWS ONLY "
        End If

        If Not Connection Then
            adpt = New SqlDataAdapter(Source, ActiveConnection.NetConnectionString)
            adpt.SelectCommand.CommandTimeout = 0
        Else
            adpt = New SqlDataAdapter(Source, ActiveConnection.NetConnection)
            adpt.SelectCommand.Transaction = ActiveConnection.NetTransaction
            adpt.SelectCommand.CommandTimeout = 0
        End If

        ' Fill adds rows to the table that was reset above, starting again from the first row.
        _X = 0
        adpt.Fill(_Tabela)

        If _Tabela.Rows.Count = 0 Then
            _EOF = True
            _BOF = True
        Else
            _EOF = False
            _BOF = False
        End If

        _ActiveConnection = ActiveConnection
        ' The stored source includes the paging clause appended above.
        Me.Source = Source
        _Connection = Connection
        _State = 1
        _NewRow = False


    End Sub

    Public Sub Open(ByVal ActiveConnection As Connection, ByVal Source As String)
        Me.Open(Source, ActiveConnection)
    End Sub

    Public Sub Open(ByVal ActiveConnection As Connection, ByVal Source As String, ByVal Connection As Boolean)
        Me.Open(Source, ActiveConnection, Connection)
    End Sub

    ''' <summary>
    ''' Opens an empty recordset for a new row: loads only the column schema of the query, then
    ''' starts a detached row that Fields fills and EndAdd converts to SQL pairs.
    ''' </summary>
    Public Sub AddNew(ByVal Source As String, ByVal ActiveConnection As Connection, Optional ByVal Connection As Boolean = True)

        Dim adpt As SqlDataAdapter

        _Tabela.Reset()
        If Not Connection Then
            adpt = New SqlDataAdapter(Source, ActiveConnection.NetConnectionString)
        Else
            adpt = New SqlDataAdapter(Source, ActiveConnection.NetConnection)
            adpt.SelectCommand.Transaction = ActiveConnection.NetTransaction
        End If

        _X = 0
        ' FillSchema reads columns and keys without fetching any rows.
        adpt.FillSchema(_Tabela, SchemaType.Mapped)
        _ActiveConnection = ActiveConnection
        Me.Source = Source
        _Connection = Connection
        _State = 1
        ' NewRow gives a row with the table's columns that is not yet in its Rows collection, so
        ' RecordCount stays 0.
        _Row = _Tabela.NewRow
        _NewRow = True
        _EOF = False
        _BOF = False

    End Sub

    ''' <summary>
    ''' Turns the row being added, or else the current row, into Add pairs so Insert or Update can
    ''' produce SQL from it. The list is cleared first, so earlier Add calls are lost.
    ''' </summary>
    Public Sub EndAdd()

        ' When not adding and not at EOF, the current row replaces _Row, making it the row that
        ' gets converted.
        If _NewRow = False And _EOF = False Then
            _Row = _Tabela.Rows(CInt(_X))
        End If

        If Not _Row Is Nothing Then

            Clear()

            Dim X As Integer
            ' One pair per column in table order, each name wrapped in brackets, with the
            ' rendering chosen by the column's .NET type.
            For X = 0 To _Row.Table.Columns.Count - 1
                Select Case _Row.Table.Columns(X).DataType.FullName
                    Case "System.DateTime"
                        Add("[" & _Row.Table.Columns(X).ColumnName & "]", _Row(X), TP.Data_Hora_3)
                    Case "System.String"
                        Add("[" & _Row.Table.Columns(X).ColumnName & "]", _Row(X), TP.Texto_2)
                    Case "System.Guid"
                        ' A Guid is passed as text so it is quoted; DBNull is passed through and
                        ' becomes null.
                        Add("[" & _Row.Table.Columns(X).ColumnName & "]", If(IsDBNull(_Row(X)), _Row(X), _Row(X).ToString), TP.Texto_2)
                    Case "System.Byte[]"
                        ' Bytes become a hex literal, e.g. {1, 171} gives "0x01AB" after the
                        ' dashes from BitConverter are removed, and go in unquoted.
                        Add("[" & _Row.Table.Columns(X).ColumnName & "]", If(IsDBNull(_Row(X)), "null", "0x" & BitConverter.ToString(_Row(X)).Replace("-", "")), TP.Outro_4)
                    Case "System.Object"
                        Add("[" & _Row.Table.Columns(X).ColumnName & "]", _Row(X), TP.Texto_2)
                    Case Else
                        ' Any other type, numeric or Boolean alike, goes through CDbl and Str, so
                        ' the value must convert to Double.
                        Add("[" & _Row.Table.Columns(X).ColumnName & "]", _Row(X), TP.Decimal_0)
                End Select
            Next

        End If

    End Sub


End Class
