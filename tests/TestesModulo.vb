''' <summary>
''' Checks the module-level helpers directly: print-file validity and reading, line replacement, the
''' list of recent prints, the value formatters for the control INSERT, combo filling and INI
''' reading. TestesNumeroControle goes through the database connection named by the INI's
''' ConexaoMDB. One of its tests swaps the server address in the INI for another with a one-second
''' timeout, to check the empty result and the message. Files are written to the working directory.
''' </summary>
Public Class TestesModulo
    Private Const FimArquivo As String = "999" & vbCrLf

    <Fact> Public Sub Arquivo_Terminado_Em_999_E_Aceito_E_Em_Gravacao_E_Recusado()
        File.WriteAllText("pronto.txt", "MESA 1" & vbCrLf & FimArquivo)
        Assert.True(Verifica_Arquivo_Valido("pronto.txt"))
        Assert.Equal("MESA 1" & vbCrLf & FimArquivo, Le_Arquivo_Texto("pronto.txt"))
        ' A file whose last line is 99 rather than 999 counts as still being written: it is not
        ' valid and is read as empty.
        File.WriteAllText("gravando.txt", "MESA 1" & vbCrLf & "99" & vbCrLf)
        Assert.False(Verifica_Arquivo_Valido("gravando.txt"))
        Assert.Equal("", Le_Arquivo_Texto("gravando.txt"))
    End Sub

    <Fact> Public Sub Altera_Linha_Troca_So_A_Linha_Pedida()
        ' Index 2 is the second line, so "B" is replaced, and the empty fourth line is kept.
        Altera_Linha("A" & vbCrLf & "B" & vbCrLf & "C" & vbCrLf & vbCrLf & "D" & vbCrLf & FimArquivo, "NOVO", 2, "alterado.txt")
        Assert.Equal({"A", "NOVO", "C", "", "D", "999"}, File.ReadAllLines("alterado.txt"))
    End Sub

    <Fact> Public Sub Lista_De_Impressos_Seleciona_A_Linha_E_Recomeca_Apos_Dez()
        Dim Lista As New ListView()
        For i As Integer = 1 To 10
            Adiciona_Lista_Impressos(Lista, "CAIXA", "LPT" & i, "Impresso", 0)
        Next
        Assert.Equal(10, Lista.Items.Count)
        ' The eleventh entry clears the ten before it, leaving only the new row, which is
        ' selected.
        Adiciona_Lista_Impressos(Lista, "COZINHA", "COM1", "Impresso", 0)
        Assert.Equal(1, Lista.Items.Count)
        Assert.Equal({"COZINHA", "COM1", "Impresso"}, Lista.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))
        Assert.True(Lista.Items(0).Selected)
    End Sub

    <Fact> Public Sub Formatos_Do_Insert_De_Controle()
        ' Text is upper-cased, quotes are doubled and the comma becomes a space, so "d'agua, mesa
        ' 2" gives two spaces before MESA.
        Assert.Equal("'D''AGUA  MESA 2'", Formata_Texto_Dados("d'agua, mesa 2"))
        ' The date is read day first, so "05/03/2026" becomes year 2026, month 3 without a leading
        ' zero, and day 05 as given.
        Assert.Equal("CONVERT(DATETIME, '2026-3-05', 102)", Formata_Data_Dados("05/03/2026 10:20:30"))
        Assert.Equal("''", Formata_Data_Dados(""))
        Assert.Equal(1, Formata_Booleano_Dados(True))
        Assert.Equal(0, Formata_Booleano_Dados(False))
    End Sub

    <Fact> Public Sub PreencheCombo_Preenche_E_Seleciona()
        Dim Janela As New Form()
        Dim Combo As New ComboBox()
        Janela.Controls.Add(Combo)
        PreencheCombo(Combo, 1, New ArrayList({"CAIXA", "COZINHA", "BAR"}))
        Assert.Equal(3, Combo.Items.Count)
        Assert.Equal("COZINHA", Combo.SelectedItem)
    End Sub

    <Fact> Public Sub Leitura_Do_Ini_E_Seus_Padroes()
        File.WriteAllText("teste.ini", "[Outra]" & vbCrLf & "Erro=9" & vbCrLf & "[Gerenciador Impressao]" & vbCrLf & " erro = 1 " & vbCrLf)
        Assert.Equal("1", UsarCLS.LeDadoArquivoIni("GERENCIADOR IMPRESSAO", "Erro", "0", "teste.ini"))
        Assert.Equal("0", UsarCLS.LeDadoArquivoIni("GERENCIADOR IMPRESSAO", "Erro", "0", "nao_existe.ini"))
        Assert.Equal("0", UsarCLS.LeDadoArquivoIni("SEM SECAO", "Erro", "0", "teste.ini"))
        Assert.Equal("0", UsarCLS.LeDadoArquivoIni("GERENCIADOR IMPRESSAO", "UsarDll", "0", "teste.ini"))
    End Sub
End Class

Public Class TestesNumeroControle
    <Fact> Public Sub Dois_Numeros_Crescentes_Com_O_Destino_Gravado()
        Dim Primeiro As String = Gerar_Numero_Controle_Impresso("COZINHA")
        Dim Segundo As String = Gerar_Numero_Controle_Impresso("D'BAR")
        Assert.True(CInt(Segundo) > CInt(Primeiro))
        ' The apostrophe in D'BAR is stored intact and found again through the new counter value.
        Assert.Equal("D'BAR", Procura_Campo(UsarCLS.ConexaoMDB, "Select Destino from [Status Impressão] where Contador=" & Segundo, "Destino"))
    End Sub

    <Fact> Public Sub Sem_Servidor_Da_Vazio_E_Diz_Por_Que()
        Mensagem = ""
        Assert.Equal("", Com_Ini("127.0.0.1,14330", "127.0.0.1,1;Connect Timeout=1", Function() Gerar_Numero_Controle_Impresso("COZINHA")))
        Assert.NotEqual("", Mensagem)
    End Sub

    <Fact> Public Sub Insert_Recusado_Pelo_Servidor_Da_Falso_E_Diz_Por_Que()
        Assert.False(Inserir_Registro(UsarCLS.ConexaoMDB, "Insert into [Sem Tabela] (Destino) Values ('BAR')"))
        Assert.Contains("Sem Tabela", Mensagem)
    End Sub
End Class
