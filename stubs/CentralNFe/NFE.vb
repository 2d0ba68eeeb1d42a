' Stand-in for the maker's invoice renderer (not to be had here): writes the XML and a placeholder
' PDF of a document where the program then looks for them, and logs Imprime's messages.
' It takes the program's Commander and Connection late-bound, so no project reference runs in a circle.
Imports System.Data.SqlClient
Imports System.IO

Namespace Net

    Public Class NFE

        Private fCommander As Object
        Private db As Object

        Public Sub New(ByVal byCommander As Object, ByVal byDB As Object)
            fCommander = byCommander
            db = byDB
        End Sub

        ''' <summary>Writes the message to the day's CentralNFe log in the program's log folder.</summary>
        Public Sub Imprime(ByVal byMSG As String, ByVal byControle As Object, ByVal byCodigo As Object, ByVal byMostrar As Boolean, ByVal byErro As Boolean, ByVal byGravar As Boolean, ByVal byTipo As Object)
            Directory.CreateDirectory(fCommander.Caminho & "log")
            File.AppendAllText(fCommander.Caminho & "log\CentralNFe " & Format(Today, "yyyy-MM-dd") & ".txt", "(" & Now & ") [" & byControle & "] " & byMSG & vbCrLf)
        End Sub

        ''' <summary>
        ''' Writes Chave.xml (the authorized XML from NFE..NFE, when the database holds one) and
        ''' Chave.pdf into the folder, for the NF-e or MDF-e of that Controle.
        ''' </summary>
        Public Sub SalvarNFE(ByVal byPasta As String, ByVal byControle As Object, ByVal byImprimir As Boolean)
            Dim chave As String = "", xml As String = ""
            Using cmd As New SqlCommand("SELECT M.Chave, N.XMLDistribuicao FROM (SELECT Controle, Chave FROM GERAL..MovimentoNFE UNION ALL SELECT Controle, Chave FROM GERAL..MovimentoMDFe) AS M LEFT JOIN NFE..NFE AS N ON N.Controle = M.Controle WHERE M.Controle = @Controle", db.NetConnection, db.NetTransaction)
                cmd.Parameters.AddWithValue("@Controle", CDbl(byControle))
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Exit Sub
                    chave = rd("Chave") & ""
                    xml = DranolixHelpers.ValNull(rd("XMLDistribuicao"), "")
                End Using
            End Using
            Salvar(byPasta, chave, If(xml <> "", xml, "<nfeProc><chave>" & chave & "</chave></nfeProc>"))
        End Sub

        ''' <summary>
        ''' Writes Chave-CCe.xml and Chave-CCe.pdf into the repository folder that the key names:
        ''' issuer's document, year and month, and NF-e or NFC-e by its model.
        ''' </summary>
        Public Sub SalvarPDFCCe(ByVal byChave As String)
            Dim pasta As String = fCommander.BuscaEntradaPadrao("XMLRepositorio1", db) & Mid(byChave, 7, 14) & "\20" & Mid(byChave, 3, 2) & "-" & Mid(byChave, 5, 2) & If(Mid(byChave, 21, 2) = "55", "\NF-e\", "\NFC-e\")
            Salvar(pasta, byChave & "-CCe", "<procEventoNFe><chNFe>" & byChave & "</chNFe><tpEvento>110110</tpEvento></procEventoNFe>")
        End Sub

        Private Sub Salvar(ByVal byPasta As String, ByVal byNome As String, ByVal byXML As String)
            Directory.CreateDirectory(byPasta)
            File.WriteAllText(byPasta & byNome & ".xml", byXML, New System.Text.UTF8Encoding(False))
            File.WriteAllText(byPasta & byNome & ".pdf", "%PDF-1.4" & vbLf & "% " & byNome & vbLf & "%%EOF" & vbLf)
        End Sub

    End Class

End Namespace
