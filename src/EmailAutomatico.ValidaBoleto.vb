' Checks that a query returns rows and that every row qualifies for a boleto whose PDF exists
' under the given folder, appending each found PDF path to the caller's attachment string. Text
' comparison makes string comparisons in this file case-insensitive.
Option Compare Text

Partial Public Class EmailAutomatico

    Private Function ValidaBoleto(bySql As String, byCaminho As String, ByRef byAnexo As String) As Boolean
        Dim M_Valida As Boolean
        Dim DbGenerico As New Recordset

        M_Valida = False
        ' An empty query skips the lookup entirely and returns False.
        If bySql <> "" Then
            DbGenerico.Open(bySql, db, True, 0, 10, 0, "")
            If DbGenerico.EOF = False Then
                M_Valida = True
                Do Until DbGenerico.EOF
                    ' And binds tighter than Or, so this reads (count = QtdBoletosTitulo) Or
                    ' (count = 1 And Carne = 1); VB And/Or evaluate every operand.
                    If DbGenerico.RecordCount = fCommander.ValNull(DbGenerico("QtdBoletosTitulo"), "**") Or DbGenerico.RecordCount = 1 And fCommander.ValNull(DbGenerico("Carne"), "**") = 1 Then

                        ' A hybrid row passes only with a non-empty qrcode, while a non-hybrid row
                        ' always passes.
                        If DbGenerico("Hibrido") = 1 And fCommander.ValNull(DbGenerico("qrcode"), "") <> "" Or DbGenerico("Hibrido") = 0 Then
                            ' ControleOrigem is padded to seven digits, so 42 gives
                            ' Boleto0000042.pdf in the Boleto subfolder.
                            If IO.File.Exists(byCaminho & "\Boleto\Boleto" & Format(DbGenerico("ControleOrigem"), "0000000") & ".pdf") = True Then
                                ' Paths are newline-separated, and entries the caller already
                                ' placed in byAnexo are kept.
                                If byAnexo = "" Then
                                    byAnexo = byAnexo & byCaminho & "\Boleto\Boleto" & Format(DbGenerico("ControleOrigem"), "0000000") & ".pdf"
                                Else
                                    byAnexo = byAnexo & vbNewLine & byCaminho & "\Boleto\Boleto" & Format(DbGenerico("ControleOrigem"), "0000000") & ".pdf"
                                End If
                            Else
                                ' A failing row clears the result without stopping the loop, so
                                ' later rows' files are still appended.
                                M_Valida = False
                            End If
                        Else
                            M_Valida = False
                        End If
                    Else
                        M_Valida = False
                    End If
                    DbGenerico.MoveNext()
                Loop
                DbGenerico.MoveFirst()
            Else
                M_Valida = False
            End If
        End If

        Return M_Valida
    End Function

    Public Enum ProcessandoEvento As Integer
        PontosFidelizacao = 0
    End Enum
End Class
