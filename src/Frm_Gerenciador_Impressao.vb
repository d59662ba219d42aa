''' <summary>
''' Polls the print folder once a second and prints each file that Verifica_Arquivo_Valido accepts.
''' The file's text is loaded into Texto_Arquivo, and Imprime_Arquivo then receives the port object,
''' the progress bar, the eight labels and that text box. The texts of lblOrigem and lblPorta are
''' then read back into a new list row, whose status is "Impresso" or "Não impresso." followed by
''' Mensagem. Only printed files are deleted, so a failed file stays in the folder and is tried
''' again on every later tick, adding a new row each time.
''' </summary>
Public Class Frm_Gerenciador_Impressao
    Inherits Form
    Friend lblOrigem, lblPorta, lblModelo, lblRetorno, lblTipoRetorno, lbldestinoAuxiliar, lblPortaAuxiliar, lblModeloAuxiliar As Label
    Friend Texto_Arquivo As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}
    Friend Lista_Impressos As New ListView With {.View = View.Details, .FullRowSelect = True, .Height = 180, .Dock = DockStyle.Bottom}
    Friend BarraProgresso As New Barra_Progresso With {.Height = 20, .Dock = DockStyle.Bottom, .Visible = False}
    Friend WithEvents Relogio As New Timer With {.Interval = 1000}
    Friend Ferramenta As Object = CreateObject("PortaIO.Porta")
    ''' <summary>
    ''' Folder comes from the INI's PastaImpressao key; when that key is missing, it is the relative
    ''' "Impressao" under the working directory.
    ''' </summary>
    Friend Pasta_Impressao As String = UsarCLS.LeDadoArquivoIni("GERENCIADOR IMPRESSAO", "PastaImpressao", "Impressao", UsarCLS.arqConfig)

    Public Sub New()
        Text = "Gerenciador de Impressão"
        Size = New Drawing.Size(720, 520)
        Dim Painel As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 28}
        Dim Rotulos As Label() = Array.ConvertAll(New Label(7) {}, Function(l) New Label With {.Width = 80, .BorderStyle = BorderStyle.Fixed3D})
        lblOrigem = Rotulos(0) : lblPorta = Rotulos(1) : lblModelo = Rotulos(2) : lblRetorno = Rotulos(3)
        lblTipoRetorno = Rotulos(4) : lbldestinoAuxiliar = Rotulos(5) : lblPortaAuxiliar = Rotulos(6) : lblModeloAuxiliar = Rotulos(7)
        Painel.Controls.AddRange(Rotulos)
        Lista_Impressos.Columns.Add("Origem", 200)
        Lista_Impressos.Columns.Add("Porta", 150)
        Lista_Impressos.Columns.Add("Situação", 340)
        Controls.AddRange(New Control() {Texto_Arquivo, Lista_Impressos, BarraProgresso, Painel})
        Relogio.Start()
    End Sub

    Private Sub Relogio_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Relogio.Tick
        ' Restarting only after the folder is processed puts the next poll a full second after the
        ' pass ends, however long printing takes.
        Relogio.Stop()
        Imprime_Pasta()
        Relogio.Start()
    End Sub

    Friend Sub Imprime_Pasta()
        For Each Arquivo As String In IO.Directory.GetFiles(Pasta_Impressao)
            If Verifica_Arquivo_Valido(Arquivo) Then
                Texto_Arquivo.Text = Carrega_Arquivo_Valido(Arquivo)
                Dim Impresso As Boolean = Imprime_Arquivo(Me, Ferramenta, BarraProgresso, lblPorta, lblOrigem, lblModelo, lblRetorno, lblTipoRetorno, lbldestinoAuxiliar, lblPortaAuxiliar, lblModeloAuxiliar, Texto_Arquivo)
                Adiciona_Lista_Impressos(Lista_Impressos, lblOrigem.Text, lblPorta.Text, If(Impresso, "Impresso", "Não impresso. " & Mensagem), 0)
                If Impresso Then IO.File.Delete(Arquivo)
            End If
        Next
    End Sub
End Class
