Namespace ClassesMisterChefNet
    Public Class ClasseFuncoesGerais
        ''' <summary>
        ''' Fixed INI path; being a public field, any caller can point it elsewhere.
        ''' </summary>
        Public arqConfig As String = "C:\Ms\MisterChefNet\misterchefnet.ini"

        Public ReadOnly Property ConexaoMDB() As String
            Get
                ' Read anew from the INI file on every access; empty when the key or file is
                ' absent.
                Return LeDadoArquivoIni("GERENCIADOR IMPRESSAO", "ConexaoMDB", "", arqConfig)
            End Get
        End Property

        Public Function CBool2(ByVal Valor As String) As Boolean
            ' Only the exact text "1" gives True; " 1", "true" or an empty string give False.
            Return Valor = "1"
        End Function

        ''' <summary>
        ''' Scans the file line by line, matching section and key case-insensitively; the first
        ''' matching key returns its trimmed text after the first "=" ("k = b=c" gives "b=c"),
        ''' otherwise Padrao.
        ''' </summary>
        Public Function LeDadoArquivoIni(ByVal Secao As String, ByVal Chave As String, ByVal Padrao As String, ByVal Arquivo As String) As String
            If Not IO.File.Exists(Arquivo) Then Return Padrao
            Dim Secao_Atual As String = ""
            For Each Linha As String In IO.File.ReadAllLines(Arquivo)
                Linha = Trim(Linha)
                If Left(Linha, 1) = "[" And Right(Linha, 1) = "]" Then
                    Secao_Atual = Mid(Linha, 2, Len(Linha) - 2)
                ElseIf InStr(Linha, "=") > 0 And StrComp(Secao_Atual, Secao, CompareMethod.Text) = 0 Then
                    If StrComp(Trim(Left(Linha, InStr(Linha, "=") - 1)), Chave, CompareMethod.Text) = 0 Then
                        Return Trim(Mid(Linha, InStr(Linha, "=") + 1))
                    End If
                End If
            Next
            Return Padrao
        End Function
    End Class
End Namespace
