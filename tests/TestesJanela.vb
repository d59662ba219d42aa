''' <summary>
''' Drives the print form end to end. Arquivo_Impressao builds a print file, and Imprime_Pela_Janela
''' writes it into a fresh, uniquely named folder and runs one pass of Imprime_Pasta with the timer
''' stopped. The assertions then read what the port object wrote to a file named after the port.
''' Each test takes a new port name from Porta_Nova, so output never mixes between tests. Com_Ini
''' rewrites the shared INI file for the length of one action and restores it afterwards, even when
''' the action throws.
''' </summary>
Public Module Arquivos_De_Teste
    ' Arquivo de impressão: 1 origem, 3 porta, 4 modelo, 5 checagem, 16 em diante as linhas, 999 no fim.
    Public Function Arquivo_Impressao(ByVal Porta As String, ByVal Modelo As String, ByVal Checagem As String, ByVal ParamArray Linhas As String()) As String
        Return String.Join(vbCrLf, {"CAIXA", "", Porta, Modelo, Checagem, "", "", "", "", "", "", "", "0", "0", ""}.Concat(Linhas)) & vbCrLf & "999" & vbCrLf
    End Function

    Public Function Imprime_Pela_Janela(ByVal Texto As String) As Frm_Gerenciador_Impressao
        Dim Janela As New Frm_Gerenciador_Impressao()
        ' The timer is stopped before the folder is swapped, so only the explicit Imprime_Pasta
        ' call below touches the file.
        Janela.Relogio.Stop()
        Janela.Pasta_Impressao = Directory.CreateDirectory("Impressao_" & Guid.NewGuid.ToString("N")).FullName
        File.WriteAllText(Path.Combine(Janela.Pasta_Impressao, "pedido.txt"), Texto)
        Janela.Imprime_Pasta()
        Return Janela
    End Function

    ' O arquivo fica na pasta e a lista diz que não imprimiu.
    Public Sub Confere_Nao_Impresso(ByVal Janela As Frm_Gerenciador_Impressao)
        Assert.Single(Directory.GetFiles(Janela.Pasta_Impressao))
        Assert.StartsWith("Não impresso", Janela.Lista_Impressos.Items(0).SubItems(2).Text)
    End Sub

    Public Function Com_Ini(Of T)(ByVal De As String, ByVal Para As String, ByVal Acao As Func(Of T)) As T
        Dim Ini As String = File.ReadAllText(UsarCLS.arqConfig)
        Try
            ' Replace changes every occurrence of De; when De is absent, the action runs against
            ' the unchanged INI.
            File.WriteAllText(UsarCLS.arqConfig, Ini.Replace(De, Para))
            Return Acao()
        Finally
            File.WriteAllText(UsarCLS.arqConfig, Ini)
        End Try
    End Function

    Public Function Porta_Nova() As String
        Return "COM_" & Guid.NewGuid.ToString("N")
    End Function
End Module

Public Class TestesJanela
    <Fact> Public Sub Arquivo_Da_Pasta_E_Impresso_Na_Porta_Apagado_E_Listado()
        Dim Porta As String = Porta_Nova()
        Dim Janela = Imprime_Pela_Janela(Arquivo_Impressao(Porta, "EPSON TM200", "1", "<27>E1PEDIDO", "99702", "998<27>m"))
        ' Output is read back as Windows-1252, the encoding the port object writes in.
        Assert.Equal(Chr(27) & "E1PEDIDO" & vbLf & vbCrLf & vbCrLf & Chr(27) & "m" & vbLf, File.ReadAllText(Porta, Text.Encoding.GetEncoding(1252)))
        Assert.Empty(Directory.GetFiles(Janela.Pasta_Impressao))
        Assert.Equal("Impresso", Janela.Lista_Impressos.Items(0).SubItems(2).Text)
    End Sub

    <Fact> Public Sub Codigos_Com_Nome_Viram_Bytes()
        Dim Porta As String = Porta_Nova()
        Imprime_Pela_Janela(Arquivo_Impressao(Porta, "EPSON TM200", "0", "A<ESC>a1B<GS>V0C<LF>D<27>E"))
        Assert.Equal("A" & Chr(27) & "a1B" & Chr(29) & "V0C" & Chr(10) & "D" & Chr(27) & "E" & vbLf, File.ReadAllText(Porta))
    End Sub

    <Fact> Public Sub Porta_Que_Nao_Abre_Deixa_O_Arquivo_E_Lista_Nao_Impresso()
        ' A port path under a folder that does not exist cannot be opened.
        Confere_Nao_Impresso(Imprime_Pela_Janela(Arquivo_Impressao("nao_existe/LPT1", "EPSON TM200", "0", "PEDIDO")))
    End Sub
End Class

Public Class TestesDll
    Private Function Imprime_Pela_Dll(ByVal Texto As String) As Frm_Gerenciador_Impressao
        ' Turns UsarDll=0 into UsarDll=1 only while the print runs; an INI without that text
        ' leaves the setting as it was.
        Return Com_Ini("UsarDll=0", "UsarDll=1", Function() Imprime_Pela_Janela(Texto))
    End Function

    <Fact> Public Sub Bematech_4000_Imprime_Pela_Dll_Com_Margem_Avanco_E_Corte()
        Dim Porta As String = Porta_Nova()
        Dim Janela = Imprime_Pela_Dll(Arquivo_Impressao(Porta, "BEMATECH 4000 TH", "0", "PEDIDO", "99702", "998"))
        Dim Fim As String = Chr(27) & "W0"
        Assert.Equal("     PEDIDO" & vbLf & vbCr & Fim & vbCrLf & vbCrLf & Fim & Chr(27) & "i", File.ReadAllText(Porta))
        Assert.Empty(Directory.GetFiles(Janela.Pasta_Impressao))
    End Sub

    <Fact> Public Sub Bematech_4000_Com_Checagem_E_Porta_Que_Nao_Abre_Nao_Imprime()
        Confere_Nao_Impresso(Imprime_Pela_Dll(Arquivo_Impressao("nao_existe/COM1", "BEMATECH 4000 TH", "1", "PEDIDO")))
    End Sub
End Class
