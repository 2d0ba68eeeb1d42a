Option Compare Text

Imports System.Data.SqlClient

''' <summary>
''' The program's helpers shared by the senders: settings read and written in
''' GERAL..EntradaPadrao, null handling, the log and the program's folder.
''' </summary>
Public Class Commander

    Private _Caminho As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>The program's folder, ending in a path separator.</summary>
    Public Property Caminho() As String
        Get
            Return _Caminho
        End Get
        Set(ByVal value As String)
            _Caminho = value
        End Set
    End Property

    ''' <summary>This terminal's number, handed to RetornaIDTerminal.</summary>
    Public Property IDTerminal() As Long = 1

    ''' <summary>
    ''' The value when it holds one; the default for Nothing, DBNull or "". A default of "**"
    ''' gives 0: the rule of the ValNull that EmailAutomatico.NFe.vb calls bare.
    ''' </summary>
    Public Function ValNull(ByVal byValor As Object, ByVal byPadrao As Object) As Object
        Return DranolixHelpers.ValNull(byValor, byPadrao)
    End Function

    Public Function BuscaEntradaPadrao(ByVal byEntrada As String, ByVal byDB As Connection) As String
        Using cmd As New SqlCommand("SELECT Valor FROM GERAL..EntradaPadrao WHERE Entrada = @Entrada", byDB.NetConnection, byDB.NetTransaction)
            cmd.Parameters.AddWithValue("@Entrada", byEntrada)
            Return ValNull(cmd.ExecuteScalar(), "")
        End Using
    End Function

    Public Sub GravaEntradaPadrao(ByVal byEntrada As String, ByVal byValor As String, ByVal byDB As Connection, Optional ByVal byTipo As Integer = 0)
        Using cmd As New SqlCommand("UPDATE GERAL..EntradaPadrao SET Valor = @Valor WHERE Entrada = @Entrada", byDB.NetConnection, byDB.NetTransaction)
            cmd.Parameters.AddWithValue("@Entrada", byEntrada)
            cmd.Parameters.AddWithValue("@Valor", byValor)
            If cmd.ExecuteNonQuery() = 0 Then
                cmd.CommandText = "INSERT INTO GERAL..EntradaPadrao (Entrada, Valor) VALUES (@Entrada, @Valor)"
                cmd.ExecuteNonQuery()
            End If
        End Using
    End Sub

    ''' <summary>Appends a dated line to the day's log in Caminho's log folder.</summary>
    Public Sub GravarLog(ByVal byMensagem As String, ByVal byErro As Boolean, ByVal byOrigem As String, ByVal byComplemento As String)
        Dim Numfile As Integer = FreeFile()
        Try
            System.IO.Directory.CreateDirectory(_Caminho & "log")
            FileOpen(Numfile, _Caminho & "log\Log " & Format(Today, "yyyy-MM-dd") & ".txt", OpenMode.Append, OpenAccess.ReadWrite, OpenShare.Shared)
            PrintLine(Numfile, "(" & Now & ") " & Trim(byOrigem & " " & byComplemento & " " & byMensagem))
        Finally
            FileClose(Numfile)
        End Try
    End Sub

    ''' <summary>The digits of the text; the default when there are none.</summary>
    Public Function SoNumeros(ByVal byTexto As Object, ByVal byPadrao As String) As String
        Dim ret As String = ""
        For Each c As Char In CStr(ValNull(byTexto, ""))
            If Char.IsDigit(c) Then ret &= c
        Next
        Return If(ret = "", byPadrao, ret)
    End Function

    ''' <summary>Adds the date-of-change and operator fields to a Recordset built for an INSERT or UPDATE.</summary>
    Public Sub AtribuirDataOperador(ByVal byRS As Recordset)
        byRS.Add("DataAlteracao", Now, Recordset.TP.Data_Hora_3)
        byRS.Add("OperadorAlteracao", Environment.UserName, Recordset.TP.Texto_2)
    End Sub

End Class
