Imports System.IO
Module Gerenciador_Impressao
    ''' <summary>
    ''' Shared helper instance; both configuration fields below are read through it once, when the
    ''' module is initialized, not on each print.
    ''' </summary>
    Public UsarCLS As ClassesMisterChefNet.ClasseFuncoesGerais = New ClassesMisterChefNet.ClasseFuncoesGerais()
    ''' <summary>
    ''' Compared with "1" before every Application.DoEvents call in Imprime_Arquivo; any other value
    ''' skips those calls.
    ''' </summary>
    Public AplicarDoEvents As String = UsarCLS.LeDadoArquivoIni("Gerenciador Impressao", "Doevents", "1", UsarCLS.arqConfig)
    ''' <summary>
    ''' ASCII control-code mnemonics indexed by code, 0 to 31, so Symbols(27) is "ESC". Two-letter
    ''' names are padded with "&gt;" so every entry is three characters and can be compared with the
    ''' three characters after a "&lt;". ConvertToBin uses the padding to know that the token is one
    ''' character shorter.
    ''' </summary>
    Private Symbols() As String = Split("NUL,SOH,STX,ETX,EOT,ENQ,ACK,BEL,BS>,HT>,LF>,VT>,FF>,CR>,SO>,SI>,DLE,DC1,DC2,DC3,DC4,NAK,SYN,ETB,CAN,EM>,SUB,ESC,FS>,GS>,RS>,US>", ",")
    ''' <summary>
    ''' Latest error text, set by Inserir_Registro when a statement fails and by Imprime_Arquivo
    ''' from Verifica_Status_Porta; Imprime_Arquivo clears it to "" before each check and treats any
    ''' non-empty value as a failure.
    ''' </summary>
    Public Mensagem As String
    ''' <summary>
    ''' Read once at initialization from key "Erro" of the same section, default "0", through
    ''' UsarCLS.CBool2.
    ''' </summary>
    Public GravaErro As Boolean = UsarCLS.CBool2(UsarCLS.LeDadoArquivoIni("GERENCIADOR IMPRESSAO", "Erro", "0", UsarCLS.arqConfig))

    ''' <summary>
    ''' Turns True into 1 and False into 0 for use as a numeric literal in SQL text.
    ''' </summary>
    Public Function Formata_Booleano_Dados(ByVal valor As Boolean) As Integer
        If valor = True Then
            Formata_Booleano_Dados = 1
        Else
            Formata_Booleano_Dados = 0
        End If

    End Function
    ''' <summary>
    ''' Builds a quoted, upper-cased SQL string literal: commas become spaces and single quotes are
    ''' doubled before quoting. Example: "a'b,c" becomes 'A''B C', and an empty string becomes ''.
    ''' Gerar_Numero_Controle_Impresso formats the GUID with this function both when inserting and
    ''' when searching, so the two texts match.
    ''' </summary>
    Public Function Formata_Texto_Dados(ByVal texto As String) As String
        If texto <> "" Then
            texto = Replace(texto, ",", " ")
            texto = Replace(texto, "'", "''")
        End If
        Formata_Texto_Dados = "'" & texto.ToUpper() & "'"
    End Function
    ''' <summary>
    ''' Builds a CONVERT(DATETIME, 'year-month-day', 102) expression, or '' for empty text. Year and
    ''' month come from VB's Year and Month conversions of the string, but the day is taken from the
    ''' first two characters. The text must therefore begin with a two-digit day, in a form the
    ''' current culture parses with the same day and month. Gerar_Numero_Controle_Impresso passes
    ''' Now, which becomes a string in the current culture's date format.
    ''' </summary>
    Public Function Formata_Data_Dados(ByVal texto As String) As String
        If texto = "" Then
            Formata_Data_Dados = "''"
        Else
            Formata_Data_Dados = "CONVERT(DATETIME, '" & Year(texto) & "-" & Month(texto) & "-" & Left(texto, 2) & "', 102)"
        End If
    End Function
    ''' <summary>
    ''' Returns column Campo of the first row produced by SelectCMD, converted to String, or "" when
    ''' the query returns no rows. The connection is closed in Finally on every path, which also
    ''' ends the reader. There is no Catch, so connection and query errors reach the caller.
    ''' </summary>
    Public Function Procura_Campo(ByVal Conexao As String, ByVal SelectCMD As String, ByVal Campo As String) As String
        Dim Resultado As String = ""
        Dim SqlConnection = New SqlClient.SqlConnection(Conexao)
        Dim sqlComm = New SqlClient.SqlCommand(SelectCMD, SqlConnection)
        Dim myReader As SqlClient.SqlDataReader
        Try
            SqlConnection.Open()
            myReader = sqlComm.ExecuteReader()
            If Not myReader.Read() Then
                myReader.Close()
                Procura_Campo = ""
                Exit Function
            End If
            Procura_Campo = myReader.Item(Campo)
        Finally
            SqlConnection.Close()
        End Try
    End Function
    ''' <summary>
    ''' Appends a row with an image index and two extra columns, then scrolls to it and selects it.
    ''' When ten or more rows are present, all are removed first, so a call made on a full list
    ''' leaves just the new row. Returns True once the row is added; errors are not caught.
    ''' </summary>
    Public Function Adiciona_Lista_Impressos(ByVal Lista As System.Windows.Forms.ListView, ByVal Coluna1 As String, ByVal Coluna2 As String, ByVal Coluna3 As String, ByVal Indice_Imagem As Int16) As Boolean
        Adiciona_Lista_Impressos = False
        If Lista.Items.Count >= 10 Then
            Lista.Items.Clear()
        End If
        Dim Novo_Item As ListViewItem = New ListViewItem(Coluna1, Indice_Imagem)
        Novo_Item.SubItems.Add(Coluna2)
        Novo_Item.SubItems.Add(Coluna3)
        Lista.Items.Add(Novo_Item)
        Lista.EnsureVisible(Lista.Items.Count - 1)
        Lista.Items(Lista.Items.Count - 1).Selected = True
        Adiciona_Lista_Impressos = True
    End Function
    ''' <summary>
    ''' Inserts a row into [Status Impressão] for Destino with Impresso 0, the current date and a
    ''' new GUID, then finds that row by the GUID and returns its Contador column. The GUID is the
    ''' only link between the insert and the read. Returns "" when the insert fails, with the error
    ''' left in Mensagem; lookup errors are not caught.
    ''' </summary>
    Public Function Gerar_Numero_Controle_Impresso(ByVal Destino As String) As String
        Gerar_Numero_Controle_Impresso = ""
        Dim myGuid As String = System.Guid.NewGuid.ToString()
        ' Destino only has its single quotes doubled, so unlike text passed through
        ' Formata_Texto_Dados it keeps its case and its commas.
        Dim strinsert As String = "Insert into [Status Impressão] (Destino,Impresso,Data,Guid) Values ('" & Replace(Destino, "'", "''") & "',0," & Formata_Data_Dados(Now) & "," & Formata_Texto_Dados(myGuid) & " )"
        If Inserir_Registro(UsarCLS.ConexaoMDB, strinsert) = False Then
            Gerar_Numero_Controle_Impresso = ""
        Else
            Gerar_Numero_Controle_Impresso = Procura_Campo(UsarCLS.ConexaoMDB, "Select * from [Status Impressão] where GUID=" & Formata_Texto_Dados(myGuid), "Contador")
        End If
    End Function
    ''' <summary>
    ''' Runs one statement inside its own transaction and commits it, returning True. On any
    ''' exception the message goes to Mensagem, the transaction is rolled back if it was begun, and
    ''' False is returned. Finally closes the connection in both cases.
    ''' </summary>
    Public Function Inserir_Registro(ByVal strconn As String, ByVal consulta As String) As Boolean
        Dim cmd As SqlClient.SqlCommand
        Dim tran As SqlClient.SqlTransaction
        Dim sqlConnection1 = New SqlClient.SqlConnection(strconn)
        Try
            cmd = New SqlClient.SqlCommand(consulta, sqlConnection1)
            cmd.Connection.Open()
            tran = sqlConnection1.BeginTransaction
            cmd.Transaction = tran
            cmd.ExecuteNonQuery()
            tran.Commit()
            Inserir_Registro = True
        Catch ex As Exception
            Mensagem = ex.Message()
            If tran IsNot Nothing Then tran.Rollback()
            Inserir_Registro = False
        Finally
            cmd.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Entry points of MP2032.DLL. In this module, IniciaPorta, FechaPorta, ComandoTX, FormataTX,
    ''' HabilitaEsperaImpressao, ConfiguraModeloImpressora and AcionaGuilhotina are called. The open
    ''' and close wrappers treat a result of zero or less as failure, and the write wrappers treat a
    ''' result of zero as failure. Strings are marshalled as ANSI, the default for Declare.
    ''' </summary>
    Public Declare Function IniciaPorta Lib "MP2032.DLL" (ByVal Porta As String) As Integer
    Public Declare Function BematechTX Lib "MP2032.DLL" (ByVal comando As String) As Integer
    Public Declare Function ComandoTX Lib "MP2032.DLL" (ByVal BufTrans As String, ByVal Flag As Integer) As Integer
    Public Declare Function CaracterGrafico Lib "MP2032.DLL" (ByVal BufTrans As String, ByVal TamBufTrans As Integer) As Integer
    Public Declare Function Le_Status Lib "MP2032.DLL" () As Integer
    Public Declare Function AutenticaDoc Lib "MP2032.DLL" (ByVal texto As String, ByVal tempo As Integer) As Integer
    Public Declare Function DocumentInserted Lib "MP2032.DLL" () As Integer
    Public Declare Function FechaPorta Lib "MP2032.DLL" () As Integer
    Public Declare Function Le_Status_Gaveta Lib "MP2032.DLL" () As Integer
    Public Declare Function ConfiguraTamanhoExtrato Lib "MP2032.DLL" (ByVal NumeroLinhas As Integer) As Integer
    Public Declare Function HabilitaExtratoLongo Lib "MP2032.DLL" (ByVal Flag As Integer) As Integer
    Public Declare Function HabilitaEsperaImpressao Lib "MP2032.DLL" (ByVal Flag As Integer) As Integer
    Public Declare Function EsperaImpressao Lib "MP2032.DLL" () As Integer
    Public Declare Function ConfiguraModeloImpressora Lib "MP2032.DLL" (ByVal ModeloImpressora As Integer) As Integer
    Public Declare Function AcionaGuilhotina Lib "MP2032.DLL" (ByVal Modo As Integer) As Integer
    Public Declare Function FormataTX Lib "MP2032.DLL" (ByVal BufTrans As String, ByVal TpoLtra As Integer, ByVal Italic As Integer, ByVal Sublin As Integer, ByVal Expand As Integer, ByVal Enfat As Integer) As Integer
    Public Declare Function HabilitaPresenterRetratil Lib "MP2032.DLL" (ByVal iFlag As Integer) As Integer
    Public Declare Function ProgramaPresenterRetratil Lib "MP2032.DLL" (ByVal iTempo As Integer) As Integer
    Public Declare Function VerificaPapelPresenter Lib "MP2032.DLL" () As Integer
    Public Declare Function ConfiguraCodigoBarras Lib "MP2032.DLL" (ByVal Altura As Integer, ByVal Largura As Integer, ByVal PosicaoCaracteres As Integer, ByVal Fonte As Integer, ByVal Margem As Integer) As Integer
    Public Declare Function ImprimeCodigoBarrasUPCA Lib "MP2032.DLL" (ByVal Codigo As String) As Integer
    Public Declare Function ImprimeCodigoBarrasUPCE Lib "MP2032.DLL" (ByVal Codigo As String) As Integer
    Public Declare Function ImprimeCodigoBarrasEAN13 Lib "MP2032.DLL" (ByVal Codigo As String) As Integer
    Public Declare Function ImprimeCodigoBarrasEAN8 Lib "MP2032.DLL" (ByVal Codigo As String) As Integer
    Public Declare Function ImprimeCodigoBarrasCODE39 Lib "MP2032.DLL" (ByVal Codigo As String) As Integer
    Public Declare Function ImprimeCodigoBarrasCODE93 Lib "MP2032.DLL" (ByVal Codigo As String) As Integer
    Public Declare Function ImprimeCodigoBarrasCODE128 Lib "MP2032.DLL" (ByVal Codigo As String) As Integer
    Public Declare Function ImprimeCodigoBarrasITF Lib "MP2032.DLL" (ByVal Codigo As String) As Integer
    Public Declare Function ImprimeCodigoBarrasCODABAR Lib "MP2032.DLL" (ByVal Codigo As String) As Integer
    Public Declare Function ImprimeCodigoBarrasISBN Lib "MP2032.DLL" (ByVal Codigo As String) As Integer
    Public Declare Function ImprimeCodigoBarrasMSI Lib "MP2032.DLL" (ByVal Codigo As String) As Integer
    Public Declare Function ImprimeCodigoBarrasPLESSEY Lib "MP2032.DLL" (ByVal Codigo As String) As Integer
    Public Declare Function ImprimeCodigoBarrasPDF417 Lib "MP2032.DLL" (ByVal NivelCorrecaoErros As Integer, ByVal Altura As Integer, ByVal Largura As Integer, ByVal Colunas As Integer, ByVal Codigo As String) As Integer
    Public Declare Function ImprimeBitmap Lib "MP2032.DLL" (ByVal Name As String, ByVal mode As Integer) As Integer
    Public Declare Function ImprimeBmpEspecial Lib "MP2032.DLL" (ByVal Name As String, ByVal xScale As Integer, ByVal yScale As Integer, ByVal angle As Integer) As Integer
    Public Declare Function AjustaLarguraPapel Lib "MP2032.DLL" (ByVal width As Integer) As Integer
    Public Declare Function SelectDithering Lib "MP2032.DLL" (ByVal type As Integer) As Integer

    ''' <summary>
    ''' Decodes escape tokens in a print line into control characters and copies other characters
    ''' unchanged. A "&lt;" followed by digits gives the character with that decimal code; a "&lt;"
    ''' followed by a Symbols name gives that name's code. Example "&lt;27&gt;": Val("27&gt;") is
    ''' 27, Pos advances by 3 and the loop by 1, skipping all four characters; "&lt;140&gt;"
    ''' advances 4 plus 1. The counter is a Short, which limits the input to 32767 characters.
    ''' </summary>
    Public Function ConvertToBin(ByVal Strng As String) As String
        Dim Pos As Short
        Dim Char1 As String
        For Pos = 1 To Len(Strng)
            If Mid(Strng, Pos, 1) = "<" Then
                Dim sChar As Integer = Val(Mid(Strng, Pos + 1, 3))
                ' Val gives 0 both for "<0" and for a name, so the first character decides: a
                ' leading "0" means the number zero, and anything else is looked up by name.
                If sChar = 0 And Mid(Strng, Pos + 1, 1) <> "0" Then
                    sChar = 0
                    ' Compares Symbols entries 0 to 30. A token that matches none leaves sChar at
                    ' 31, so "<" followed by three ordinary characters becomes Chr(31) and
                    ' consumes four characters.
                    Do Until Left(Symbols(sChar), 3) = Mid(Strng, Pos + 1, 3)
                        sChar = sChar + 1
                        If sChar > 30 Then Exit Do
                    Loop
                    Char1 = Char1 & Chr(sChar)
                    ' Padded names are two letters plus ">", so "<LF>" is four characters and Pos
                    ' moves by 3. Three-letter names such as "<ESC>" are five characters and Pos
                    ' moves by 4. In both cases the For step adds the last 1.
                    If Right(Symbols(sChar), 1) = ">" Then
                        Pos = Pos + Len(Symbols(sChar))
                    Else
                        Pos = Pos + Len(Symbols(sChar)) + 1
                    End If
                Else
                    ' Skips the digits and the closing ">": one digit moves Pos by 2, two digits
                    ' by 3, three digits by 4, before the For step. A closing ">" is expected
                    ' right after the digits.
                    Char1 = Char1 & Chr(sChar)
                    Pos = Pos + 2
                    If sChar >= 10 Then Pos += 1
                    If sChar >= 100 Then Pos += 1
                End If
            Else
                Char1 = Char1 & Mid(Strng, Pos, 1)
            End If
        Next Pos
        ConvertToBin = Char1
    End Function
    ''' <summary>
    ''' Polls the late-bound port object for status bits and returns "" when the printer may receive
    ''' data, or a message otherwise. Every failure exit except the parallel paper-out case writes a
    ''' "Ponto" marker through Grava_Arquivo_Texto, which replaces the log file's previous content.
    ''' An exception from the object becomes its message.
    ''' </summary>
    Private Function Verifica_Status_Porta(ByVal Ferramenta As Object, ByVal Porta As String, ByVal ModeloImpressora As String) As String
        Try
            ' Bit masks tested against the status value below. The serial path uses only
            ' AsyncSpaceAvail, AsyncEOF and AsyncWriteDone; the parallel path tests AsyncCTSDet,
            ' AsyncReadIP, AsyncRingDet and AsyncDSRDet.
            Dim AsyncSpaceAvail As Object = &H10000
            Dim AsyncEOF As Object = &H20000
            Dim TimeOut As Object = &H40000
            Dim AsyncWriteDone As Object = &H80000
            Dim AsyncRdDone As Object = &H1
            Dim AsyncRLSDet As Object = &H2
            Dim AsyncRingDet As Object = &H4
            Dim AsyncCTSDet As Object = &H8
            Dim AsyncDSRDet As Object = &H10
            Dim AsyncTxEmpty As Object = &H20
            Dim AsyncTxIP As Object = &H40
            Dim AsyncReadIP As Object = &H80
            Dim sts As Long
            ' Serial ports wait in up to three phases. All models wait for the AsyncSpaceAvail
            ' bit. Every model except DARUMA DS600, DARUMA FS300 and BEMATECH then waits for
            ' AsyncEOF. Every model except those three and EPSON TM200 then waits for
            ' AsyncWriteDone. Tentativa_Com is shared by all phases and each retry rereads the
            ' status from the top, so roughly 300 retries in total, 50 or 100 ms apart, are
            ' allowed before the communication message is returned.
            If InStr(UCase(Porta), "COM") > 0 Then
                Dim Tentativa_Com As Short = 0
                While True
                    sts = Ferramenta.SerialStatus
                    ' A status of -1 is taken as a port that could not be opened and ends the
                    ' check at once.
                    If sts = -1 Then
                        Grava_Arquivo_Texto("c:\ms\misterchefnet\statusporta.txt", "Ponto 1")
                        Verifica_Status_Porta = "Problemas ao abrir a porta."
                        Exit Function
                    End If
                    If sts And AsyncSpaceAvail Then
                        Verifica_Status_Porta = ""
                    Else
                        If Tentativa_Com > 300 Then
                            Verifica_Status_Porta = "Problemas de comunicação ou falta de papel."
                            Grava_Arquivo_Texto("c:\ms\misterchefnet\statusporta.txt", "Ponto 10")
                            Exit Function
                        Else
                            ' Both branches count the retry and wait 50 ms, so the model does not
                            ' change this first wait.
                            Select Case ModeloImpressora
                                Case "DARUMA DS600", "DARUMA FS300", "BEMATECH"
                                    Tentativa_Com = Tentativa_Com + 1
                                    Ferramenta.Sleep(50)
                                    Continue While
                                Case Else
                                    Tentativa_Com = Tentativa_Com + 1
                                    Ferramenta.Sleep(50)
                                    Continue While
                            End Select
                        End If
                    End If

                    Select Case ModeloImpressora
                        Case "DARUMA DS600", "DARUMA FS300", "BEMATECH"
                        Case Else
                            If sts And AsyncEOF Then
                                Verifica_Status_Porta = ""

                            Else
                                If Tentativa_Com > 300 Then
                                    Verifica_Status_Porta = "Problemas de comunicação ou falta de papel."
                                    Grava_Arquivo_Texto("c:\ms\misterchefnet\statusporta.txt", "Ponto 2")
                                    Exit Function
                                Else
                                    Tentativa_Com = Tentativa_Com + 1
                                    Ferramenta.Sleep(100)
                                    Continue While
                                End If
                            End If
                    End Select

                    Select Case ModeloImpressora
                        Case "EPSON TM200"
                            Exit While
                        Case "DARUMA DS600" ' Junho/2006
                            Exit While
                        Case "DARUMA FS300"
                            Exit While
                        Case "BEMATECH"
                            Exit While
                        Case Else
                            If sts And AsyncWriteDone Then
                                Verifica_Status_Porta = ""
                                Exit While
                            Else
                                If Tentativa_Com > 300 Then
                                    Verifica_Status_Porta = "Problemas de comunicação ou falta de papel."
                                    Grava_Arquivo_Texto("c:\ms\misterchefnet\statusporta.txt", "Ponto 12")
                                    Exit Function
                                Else
                                    Tentativa_Com = Tentativa_Com + 1
                                    Ferramenta.Sleep(100)
                                    Continue While
                                End If
                            End If
                    End Select
                End While
                ' Leaving the loop means the last passing check has already set the result to "".
                Exit Function
            End If
            ' Any port whose name does not contain "COM" is read as a parallel port. The checks
            ' run in order and the first failing one decides the message: CTS bit set means
            ' offline, ReadIP bit clear means communication or paper trouble, Ring bit set means
            ' out of paper, and DSR bit set means offline.
            sts = Ferramenta.ParallelStatus
            If sts = -1 Then
                Verifica_Status_Porta = "Problemas ao abrir a porta."
                Grava_Arquivo_Texto("c:\ms\misterchefnet\statusporta.txt", "Ponto 4")
                Exit Function
            End If

            Verifica_Status_Porta = ""


            If sts And AsyncCTSDet Then
                Verifica_Status_Porta = "Problemas de comunicação impressora em off line ou desligada."
                Grava_Arquivo_Texto("c:\ms\misterchefnet\statusporta.txt", "Ponto 5")
                Exit Function
            Else
                Verifica_Status_Porta = ""
            End If

            If sts And AsyncReadIP Then
                Verifica_Status_Porta = ""
            Else
                Verifica_Status_Porta = "Problemas de comunicação ou falta de papel."
                Grava_Arquivo_Texto("c:\ms\misterchefnet\statusporta.txt", "Ponto 6")
                Exit Function
            End If

            If sts And AsyncRingDet Then
                Verifica_Status_Porta = "Falta de papel."
                Exit Function
            Else
                Verifica_Status_Porta = ""
            End If

            If sts And AsyncDSRDet Then
                Verifica_Status_Porta = "Problemas de comunicação impressora em off line ou desligada."
                Grava_Arquivo_Texto("c:\ms\misterchefnet\statusporta.txt", "Ponto 7")
                Exit Function
            Else
                Verifica_Status_Porta = ""
            End If


        Catch Ex As Exception
            Verifica_Status_Porta = Ex.Message()
        End Try

    End Function
    Public Function Imprime_Arquivo(ByVal FRM As Object, ByVal Ferramenta As Object, ByVal BarraProgresso As Object, ByVal lblPorta As System.Windows.Forms.Label, ByVal lblOrigem As System.Windows.Forms.Label, ByVal lblModelo As System.Windows.Forms.Label, ByVal lblRetorno As System.Windows.Forms.Label, ByVal lblTipoRetorno As System.Windows.Forms.Label, ByVal lbldestinoAuxiliar As System.Windows.Forms.Label, ByVal lblPortaAuxiliar As System.Windows.Forms.Label, ByVal lblModeloAuxiliar As System.Windows.Forms.Label, ByVal Texto_Arquivo As System.Windows.Forms.TextBox) As Boolean
        Dim Comando As String
        Dim Status_Abertura As Short
        Dim Buzzer As String
        Dim PortaIP As String
        Dim Porta As String
        Dim i As Int16

        BarraProgresso.BarMin = 1
        BarraProgresso.BarMax = 100
        BarraProgresso.BarStep = 25
        BarraProgresso.BarValue = 0
        BarraProgresso.Visible = True

        'Campos usados pela DLL da Bematech:
        Porta = Le_Linha(Texto_Arquivo.Text, 3) 'Porta
        lblPorta.Text = Porta 'Porta
        lblOrigem.Text = Le_Linha(Texto_Arquivo.Text, 1) 'Origem
        lblModelo.Text = Le_Linha(Texto_Arquivo.Text, 4) 'Modelo Impressora
        lblRetorno.Text = Le_Linha(Texto_Arquivo.Text, 6) 'Tipo Retorno
        ' CheckSts = 1 turns on RTS/CTS handshaking, the status polls and the per-model pauses. It
        ' is also passed to the DLL path, where it becomes the text "1" or "0".
        Dim CheckSts As Integer = CInt(Le_Linha(Texto_Arquivo.Text, 5))
        lblTipoRetorno.Text = Le_Linha(Texto_Arquivo.Text, 7) 'Caminho Retorno
        lbldestinoAuxiliar.Text = Le_Linha(Texto_Arquivo.Text, 8) 'Origem Auxiliar
        lblPortaAuxiliar.Text = Le_Linha(Texto_Arquivo.Text, 9) 'Porta Auxiliar
        lblModeloAuxiliar.Text = Le_Linha(Texto_Arquivo.Text, 10) 'Modelo Impressora Auxiliar
        Buzzer = Le_Linha(Texto_Arquivo.Text, 13) 'Buzzer
        PortaIP = Le_Linha(Texto_Arquivo.Text, 14) 'IP da impressora de rede (porta ETH)
        Dim Opcao_Impressao_DLL As String = UsarCLS.LeDadoArquivoIni("GERENCIADOR IMPRESSAO", "UsarDll", "0", UsarCLS.arqConfig)
        ' The DLL route is taken only when the UsarDll option is "1" and the model name contains
        ' "BEMATECH 4000". Imprime_Arquivo_DLL then matches the exact name "BEMATECH 4000 TH"; any
        ' other name containing that text reaches its Case Else, which returns True without
        ' printing.
        If Opcao_Impressao_DLL = "1" And InStr(lblModelo.Text, "BEMATECH 4000") > 0 Then 'Impressão usando Dll - só funciona com a Bematech 4000
            If Imprime_Arquivo_DLL(Texto_Arquivo.Text, lblPorta.Text, PortaIP, lblModelo.Text, Buzzer, CheckSts) Then
                Imprime_Arquivo = True
                Exit Function
            End If
            Imprime_Arquivo = False
            BarraProgresso.Visible = False
            Exit Function
        End If


        Try
            ' Releases a port possibly left open by an earlier job; the error raised when nothing
            ' is open is ignored.
            Ferramenta.Close()
        Catch Ex As Exception

        End Try

        BarraProgresso.BarPerformStep()

        Try
            ' Open returning 0 is treated as failure. The "COM" test here is case-sensitive, while
            ' the later tests use UCase. Handshaking is not set for DARUMA FS300.
            Status_Abertura = Ferramenta.Open(Porta, "")
            If InStr(Porta, "COM") <> 0 Then
                Select Case lblModelo.Text
                    Case "DARUMA FS300"

                    Case Else
                        If CheckSts = 1 Then
                            Ferramenta.SetHandshaking(2) 'rts/cts
                        End If
                End Select
            End If

            If Status_Abertura = 0 Then
                Ferramenta.Close()
                Imprime_Arquivo = False
                BarraProgresso.Visible = False
                Exit Function
            End If

        Catch Ex As Exception
            Try
                Ferramenta.Close()
            Catch exc As Exception

            End Try
            Imprime_Arquivo = False
            BarraProgresso.Visible = False
            Exit Function
        End Try

        BarraProgresso.BarPerformStep()

        Mensagem = ""
        ' Without the status flag the check is skipped and Mensagem stays "", so printing starts
        ' at once.
        If CheckSts = 1 Then
            Mensagem = Verifica_Status_Porta(Ferramenta, Porta, lblModelo.Text)
        End If
        If Mensagem <> "" Then
            Imprime_Arquivo = False
            Ferramenta.Close()
            BarraProgresso.Visible = False
            Exit Function
        End If

        i = 16
        Try
            While Comando <> "999"
                Comando = Le_Linha(Texto_Arquivo.Text, i) 'Le linha a ser impressa
                ' The "999" line ends the job; only DARUMA FS600 gets an extra Chr(7) written
                ' before the loop ends.
                If Comando = "999" Then
                    Select Case lblModelo.Text
                        Case "DARUMA FS600"
                            Status_Abertura = Ferramenta.WriteData(Chr(7))
                            Try
                                If AplicarDoEvents = "1" Then
                                    Application.DoEvents()
                                End If
                            Catch exc As Exception

                            End Try
                    End Select
                    Exit While
                ElseIf Mid(Comando, 1, 3) = "997" Then
                    'Comando de salto de linha para avanço do papel
                    Select Case lblModelo.Text
                        Case "EPSON TM200"
                            Ferramenta.Sleep(300)
                        Case "BEMATECH 2000 TH"
                        Case Else
                    End Select
                    ' A "997nn" line feeds paper: the two characters after "997" give the number
                    ' of CRLF pairs, so "99703" writes three. These are written without
                    ' ConvertToBin, and text that CShort cannot convert raises an exception, which
                    ' the outer Catch turns into a failed job. EPSON TM200 first pauses 300 ms.
                    Dim LinhaComando As String = ""
                    Dim ii As Int16
                    For ii = 1 To CShort(Mid(Comando, 4, 2))
                        LinhaComando = LinhaComando & vbCrLf
                    Next
                    Dim Tentativa As Integer
                    Tentativa = 0
                    ' Writes the feed and, on a serial port with the status flag, checks status
                    ' after every write. A write returning 0 is retried only on an LPT port, up to
                    ' six more times 100 ms apart, before the job fails. On other ports a 0 result
                    ' is not retried and the job goes on.
                    While True
                        Status_Abertura = Ferramenta.WriteData(LinhaComando, LinhaComando.Length)
                        Try
                            If AplicarDoEvents = "1" Then
                                Application.DoEvents()
                            End If
                        Catch exc As Exception

                        End Try

                        Select Case lblModelo.Text
                            Case "DARUMA FS300", "BEMATECH", "MECAF MATRICIAL"
                                If CheckSts = 1 Then
                                    Ferramenta.Sleep(300)
                                End If
                        End Select

                        If InStr(UCase(Porta), "COM") > 0 Then
                            Mensagem = ""
                            If CheckSts = 1 Then
                                Mensagem = Verifica_Status_Porta(Ferramenta, Porta, lblModelo.Text)
                            End If
                            If Mensagem <> "" Then
                                Imprime_Arquivo = False
                                BarraProgresso.Visible = False

                                Try
                                    Ferramenta.Close()
                                Catch exc As Exception

                                End Try

                                Exit Function
                            End If
                        End If

                        If Status_Abertura = 0 Then
                            If InStr(UCase(Porta), "LPT") > 0 Then
                                If Tentativa <= 5 Then
                                    Tentativa = Tentativa + 1
                                    Ferramenta.Sleep(100)
                                    Continue While
                                Else
                                    Ferramenta.Close()
                                    Imprime_Arquivo = False
                                    BarraProgresso.Visible = False
                                    Exit Function
                                End If
                            End If
                        End If
                        Exit While
                    End While
                    ' Moves to the next line directly, so the feed line is not also printed as
                    ' text below.
                    i = i + 1
                    Continue While

                ElseIf Mid(Comando, 1, 3) = "998" Then
                    ' A "998" prefix is removed and the rest is printed as an ordinary line; a
                    ' bare "998" prints an empty line. The DLL path instead calls
                    ' AcionaGuilhotina(0) for such a line and prints nothing from it.
                    Comando = Mid(Comando, 4, Len(Comando) - 3)
                End If
                ' Each line ends with a single LF and passes through ConvertToBin, so tokens such
                ' as "<27>" reach the printer as control characters. A line past the end of the
                ' text reads as "", so a job without "999" prints empty lines until i reaches
                ' 10000.
                Dim TextoDeImpressao As String = ConvertToBin(Comando & vbLf)
                Dim Tentativa1 As Integer
                Tentativa1 = 0

                ' Same write, status and retry rules as for feed lines. The status flag also adds
                ' 300 ms after each line for DARUMA FS300, BEMATECH and MECAF MATRICIAL, and 50 ms
                ' for ELGIN WIND on an LPT port.
                While True
                    Status_Abertura = Ferramenta.WriteData(TextoDeImpressao, TextoDeImpressao.Length)
                    Try
                        If AplicarDoEvents = "1" Then
                            Application.DoEvents()
                        End If
                    Catch exc As Exception

                    End Try

                    Select Case lblModelo.Text
                        Case "DARUMA FS300", "BEMATECH", "MECAF MATRICIAL"
                            If CheckSts = 1 Then
                                Ferramenta.Sleep(300) 'Junho/2006
                            End If
                        Case "ELGIN WIND"
                            If CheckSts = 1 Then
                                If InStr(UCase(Porta), "LPT") > 0 Then
                                    Ferramenta.Sleep(50)
                                End If
                            End If
                    End Select
                    If InStr(UCase(Porta), "COM") > 0 Then
                        Mensagem = ""
                        If CheckSts = 1 Then
                            Mensagem = Verifica_Status_Porta(Ferramenta, Porta, lblModelo.Text)
                        End If
                        If Mensagem <> "" Then
                            Imprime_Arquivo = False
                            BarraProgresso.Visible = False
                            Try
                                Ferramenta.Close()
                            Catch exc As Exception

                            End Try
                            Exit Function
                        End If
                    End If


                    If Status_Abertura = 0 Then
                        If InStr(UCase(Porta), "LPT") > 0 Then
                            If Tentativa1 <= 5 Then
                                Tentativa1 = Tentativa1 + 1
                                Ferramenta.Sleep(100)
                                Continue While
                            Else
                                Ferramenta.Close()
                                Imprime_Arquivo = False
                                BarraProgresso.Visible = False
                                Exit Function
                            End If
                        End If
                    End If
                    Exit While
                End While

                i = i + 1
                If i >= 10000 Then Exit While
            End While

            ' Only BEMATECH 4000 TH acts on the buzzer flag here. With the BipExterno option "0"
            ' the command is empty and a zero-length write is sent; otherwise the three-character
            ' ESC "v" sequence is used, doubled so it goes out twice.
            If Buzzer = "1" Then
                Select Case lblModelo.Text
                    Case "BEMATECH 4000 TH"
                        Dim ComandoBuzzer As String
                        Dim OpcaoEsperaBuzzer As String = UsarCLS.LeDadoArquivoIni("GERENCIADOR IMPRESSAO", "BipExterno", "0", UsarCLS.arqConfig)
                        If OpcaoEsperaBuzzer = "0" Then
                            ComandoBuzzer = ""
                        Else
                            ComandoBuzzer = Chr(27) & "v" & Chr(140)
                        End If
                        ComandoBuzzer = ComandoBuzzer & ComandoBuzzer
                        Status_Abertura = Ferramenta.WriteData(ComandoBuzzer, ComandoBuzzer.Length)
                End Select
            End If
        Catch exc As Exception
            ' Any exception while writing closes the port and fails the job. This Close is not
            ' wrapped, so an error from it reaches the caller.
            Ferramenta.Close()
            Imprime_Arquivo = False
            BarraProgresso.Visible = False
            Exit Function
        End Try

        BarraProgresso.BarPerformStep()
        Try
            ' Errors closing the port after a finished job are ignored, and the job still counts
            ' as printed.
            Ferramenta.Close()
        Catch Ex As Exception

        End Try


        BarraProgresso.BarPerformStep()

        BarraProgresso.Visible = False
        BarraProgresso.barvalue = 0

        Imprime_Arquivo = True

    End Function
    ''' <summary>
    ''' Returns the 1-based line Linha of Texto, reading from the start on every call, so reading
    ''' line n costs n reads. Returns "" for an empty line, for a line past the end (ReadLine gives
    ''' Nothing, whose length is 0), for a Linha below 1, or on any error.
    ''' </summary>
    Public Function Le_Linha(ByVal Texto As String, ByVal Linha As Int16) As String
        Dim Contador As Short
        Dim Leitor As IO.StringReader
        Dim Linha_Lida As String
        Try
            Leitor = New IO.StringReader(Texto)
            For Contador = 1 To Linha
                Linha_Lida = Leitor.ReadLine()
            Next
            If Len(Linha_Lida) = 0 Then
                Return ""
            End If
            Leitor.Close()
        Catch ex As Exception
            Return ""
        End Try
        Le_Linha = Linha_Lida
    End Function
    ''' <summary>
    ''' Rewrites the job with line Linha replaced by Texto and saves it to Caminho. Lines before
    ''' Linha are copied with CRLF, the new text is added, the old line is skipped, and the rest is
    ''' copied. A line starting with "999" is added without CRLF. When that line is last,
    ''' Grava_Arquivo_Texto appends the line break that Verifica_Arquivo_Valido expects.
    ''' </summary>
    Public Function Altera_Linha(ByVal Texto_Completo As String, ByVal Texto As String, ByVal Linha As Int16, ByVal Caminho As String) As String
        Dim Contador As Short
        Dim Leitor As IO.StringReader
        Dim Linha_Lida As String
        Leitor = New IO.StringReader(Texto_Completo)
        Dim Novo_Texto As String
        Try
            Novo_Texto = ""
            For Contador = 1 To (Linha - 1)
                Novo_Texto = Novo_Texto & Leitor.ReadLine() & Chr(13) & Chr(10)
            Next
            Novo_Texto = Novo_Texto & Texto & Chr(13) & Chr(10)
            Linha_Lida = Leitor.ReadLine()
            Try
                Dim LinhaCompletaPedido As String
                LinhaCompletaPedido = ""
                ' The counter continues from Linha, so at most 1001 - Linha further lines are
                ' copied and the saved job holds at most 1001 lines.
                For Contador = Contador To 1000
                    LinhaCompletaPedido = Leitor.ReadLine()
                    If LinhaCompletaPedido Is Nothing Then Exit For
                    If Left(LinhaCompletaPedido, 3) = "999" Then
                        Novo_Texto = Novo_Texto & LinhaCompletaPedido
                    Else
                        Novo_Texto = Novo_Texto & LinhaCompletaPedido & Chr(13) & Chr(10)
                    End If
                Next
            Catch Exc As Exception

            End Try
            Leitor.Close()
            ' The result reaches the caller only through the file. The function's own return value
            ' is set, to "", only when an exception reaches the outer Catch.
            Grava_Arquivo_Texto(Caminho, Novo_Texto)
        Catch ex As Exception
            Return ""
        Finally
            Try
                Leitor.Close()
            Catch Exc As Exception

            End Try
        End Try

    End Function
    ''' <summary>
    ''' Reads the whole file without checking the "999" ending. On error it shows the message in a
    ''' box and returns "".
    ''' </summary>
    Public Function Carrega_Arquivo_Valido(ByVal Arquivo As String) As String
        Dim StreamReader_Arquivo As StreamReader
        Dim Texto_Arquivo As String

        Try
            StreamReader_Arquivo = New StreamReader(Arquivo)
            Texto_Arquivo = StreamReader_Arquivo.ReadToEnd()
            StreamReader_Arquivo.Close()
        Catch Exc As Exception
            Texto_Arquivo = ""
            MsgBox(Exc.Message)
        End Try
        Return Texto_Arquivo
    End Function
    ''' <summary>
    ''' True only when the file can be read and its last five characters begin with "999", meaning
    ''' the text ends in "999" plus exactly two characters such as CRLF. Text ending "999" followed
    ''' by CRLF passes. Text ending in "999" with no line break fails, because its last five
    ''' characters start with CR and LF.
    ''' </summary>
    Public Function Verifica_Arquivo_Valido(ByVal Arquivo As String) As Boolean
        Dim StreamReader_Arquivo As StreamReader
        Dim Texto_Arquivo As String
        Try
            StreamReader_Arquivo = New StreamReader(Arquivo)
            Texto_Arquivo = StreamReader_Arquivo.ReadToEnd()
            If Left(Right(Texto_Arquivo, 5), 3) <> "999" Then
                StreamReader_Arquivo.Close()
                Return False
            End If
            StreamReader_Arquivo.Close()
            Verifica_Arquivo_Valido = True
        Catch Exc As Exception
            Verifica_Arquivo_Valido = False
            MsgBox(Exc.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same "999" test as Verifica_Arquivo_Valido, but silent: returns the text when it passes, and
    ''' "" when it fails or the file cannot be read.
    ''' </summary>
    Public Function Le_Arquivo_Texto(ByVal Arquivo As String) As String
        Dim StreamReader_Arquivo As StreamReader
        Try
            StreamReader_Arquivo = New StreamReader(Arquivo)
            Le_Arquivo_Texto = StreamReader_Arquivo.ReadToEnd()
            If Left(Right(Le_Arquivo_Texto, 5), 3) <> "999" Then
                Le_Arquivo_Texto = ""
                StreamReader_Arquivo.Close()
                Exit Function
            End If
            StreamReader_Arquivo.Close()
        Catch Exc As Exception
            Le_Arquivo_Texto = ""
        End Try
    End Function
    Public Function NomeComputador() As String
        NomeComputador = System.Environment.MachineName
    End Function
    ''' <summary>
    ''' Clears the late-bound control's items, binds Lista as its data source, and selects Indice
    ''' only when the binding produced items.
    ''' </summary>
    Public Function PreencheCombo(ByVal Controle As Object, ByVal Indice As Int32, ByVal Lista As ArrayList)
        Controle.Items.Clear()
        Controle.DataSource = Lista
        If Controle.Items.Count > 0 Then
            Controle.SelectedIndex = Indice
        End If
    End Function
    ''' <summary>
    ''' Replaces the file: deletes any existing copy, then writes strTexto followed by a line break,
    ''' so text ending in "999" passes Verifica_Arquivo_Valido. Returns False on any exception
    ''' instead of raising it.
    ''' </summary>
    Function Grava_Arquivo_Texto(ByVal Arquivo As String, ByVal strTexto As String) As Boolean
        Try
            Dim fiTrava As New FileInfo(Arquivo)
            If fiTrava.Exists Then fiTrava.Delete()
            Dim srTrava As New StreamWriter(Arquivo)
            srTrava.WriteLine(strTexto) : srTrava.Close()
            Return True
        Catch Exc As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Calls FechaPorta and returns False only when it gives zero or less while Checagem is "1";
    ''' with any other Checagem the result is ignored. Exceptions, such as the DLL failing to load,
    ''' are swallowed and give False.
    ''' </summary>
    Public Function Fecha_Porta_Bematech(ByVal Checagem As String) As Boolean
        Dim Status_Abertura As Integer
        Fecha_Porta_Bematech = False
        Try
            Status_Abertura = 1
            Status_Abertura = FechaPorta()
            If Status_Abertura <= 0 And Checagem = "1" Then
                Exit Function
            Else
                Fecha_Porta_Bematech = True
            End If
        Catch Ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Calls IniciaPorta, retrying only when all of these hold: the port is TCP, Checagem is "1",
    ''' the call failed, it returned within 5 seconds, and fewer than 10 retries were made. Quick
    ''' failures are therefore repeated up to 11 calls in all, while a slow failure ends the
    ''' attempts. Example: each call fails after one second, giving 11 calls before giving up.
    ''' </summary>
    Public Function Abre_Porta_Bematech(ByVal Porta As String, ByVal Checagem As String, ByVal PortaTCP As Boolean) As Boolean
        Dim Status_Abertura As Integer
        Abre_Porta_Bematech = False
        Try
            Dim data_inicio As DateTime
            Dim data_fim As DateTime
            Dim Tentativa As Integer
            Tentativa = 0
            While True
                data_inicio = Now
                Status_Abertura = 1
                Status_Abertura = IniciaPorta(Porta)
                data_fim = Now
                Dim diferenca_Segundos As Integer
                diferenca_Segundos = DateDiff(DateInterval.Second, data_inicio, data_fim)
                If Status_Abertura <= 0 And diferenca_Segundos < 5 And PortaTCP = True And Tentativa < 10 And Checagem = "1" Then
                    Tentativa = Tentativa + 1
                Else
                    Exit While
                End If
            End While
            ' A failed open with Checagem "1" still calls FechaPorta before returning False.
            ' Without Checagem "1" the function returns True even when the open failed.
            If Status_Abertura <= 0 And Checagem = "1" Then
                Status_Abertura = FechaPorta()
                Exit Function
            Else
                Abre_Porta_Bematech = True
            End If

        Catch Ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Sends a raw command with ComandoTX. Only a 0 result with Checagem "1" counts as failure, and
    ''' then the port is closed before returning False.
    ''' </summary>
    Public Function Imprime_Comando_Bematech(ByVal Texto As String, ByVal Checagem As String) As Boolean
        Dim Status_Abertura As Integer
        Imprime_Comando_Bematech = False
        Try
            Status_Abertura = 1
            Status_Abertura = ComandoTX(Texto, Texto.Length)
            If Status_Abertura = 0 And Checagem = "1" Then
                Status_Abertura = FechaPorta()
                Exit Function
            Else
                Imprime_Comando_Bematech = True
            End If

        Catch Ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Sends one line through FormataTX with format code 3 and the other flags 0, adding ESC "W"
    ''' "0" after the text. A 0 result with Checagem "1" closes the port and returns False.
    ''' </summary>
    Public Function Imprime_Linha_Bematech(ByVal Texto As String, ByVal Checagem As String) As Boolean
        Dim Status_Abertura As Integer
        Imprime_Linha_Bematech = False
        Try
            Status_Abertura = 1
            Status_Abertura = FormataTX(Texto & Chr(27) & "W" & "0", 3, 0, 0, 0, 0)
            If Status_Abertura = 0 And Checagem = "1" Then
                Status_Abertura = FechaPorta()
                Exit Function
            Else
                Imprime_Linha_Bematech = True
            End If

        Catch Ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Prints the job through MP2032.DLL. For port "ETH" the address from PortaIP is opened in TCP
    ''' mode, which enables the retries in Abre_Porta_Bematech. Any other port is first closed, and
    ''' a failed close with Checagem "1" stops the job. Lines are read from 16 up to "999" as in
    ''' Imprime_Arquivo, but text does not pass through ConvertToBin, so "&lt;27&gt;" tokens are
    ''' sent as literal characters.
    ''' </summary>
    Public Function Imprime_Arquivo_Bematech_DLL(ByVal Texto_Arquivo As String, ByVal Porta As String, ByVal PortaIP As String, ByVal Modelo As String, ByVal Buzzer As String, ByVal Checagem As String) As Boolean
        Try
            Imprime_Arquivo_Bematech_DLL = False
            Dim PortaTCP As Boolean = False
            If Porta = "ETH" Then
                Porta = PortaIP
                PortaTCP = True
            Else
                If Fecha_Porta_Bematech(Checagem) = False Then Exit Function
            End If
            If Abre_Porta_Bematech(Porta, Checagem, PortaTCP) = False Then Exit Function
            Dim ComandoAvancoLinha As String
            ' The model picks the DLL setup, and BEMATECH 4000 TH also gets five spaces before
            ' every text line. A model outside the three names gets no setup, and
            ' ComandoAvancoLinha stays Nothing, which concatenates as an empty string.
            Select Case Modelo
                Case "BEMATECH"
                    HabilitaEsperaImpressao(2)
                    ConfiguraModeloImpressora(1)
                    ComandoAvancoLinha = ""
                Case "BEMATECH 2000 TH"
                    HabilitaEsperaImpressao(1)
                    ConfiguraModeloImpressora(0)
                    ComandoAvancoLinha = ""
                Case "BEMATECH 4000 TH"
                    ConfiguraModeloImpressora(5)
                    ComandoAvancoLinha = "     "
            End Select
            Try
                Dim i As Int16
                i = 16
                Dim Comando As String
                While Comando <> "999"
                    Comando = Le_Linha(Texto_Arquivo, i) 'Le linha a ser impressa
                    If Comando = "999" Then
                        Exit While
                    ElseIf Mid(Comando, 1, 3) = "997" Then
                        'Comando de salto de linha para avanço do papel
                        Dim LinhaComando As String = ""
                        Dim ii As Int16
                        For ii = 1 To CShort(Mid(Comando, 4, 2))
                            LinhaComando = LinhaComando & vbCrLf
                        Next
                        If Imprime_Linha_Bematech(LinhaComando, Checagem) = False Then Exit Function

                    ElseIf Mid(Comando, 1, 3) = "998" Then
                        AcionaGuilhotina(0)
                    Else
                        ' Text lines end with LF followed by CR.
                        If Imprime_Linha_Bematech(ComandoAvancoLinha & Comando & vbLf & vbCr, Checagem) = False Then Exit Function
                    End If
                    i = i + 1
                    If i >= 10000 Then Exit While
                End While

                ' The buzzer command is sent with Checagem "0", so its result never fails the job;
                ' with the BipExterno option "0" an empty command is sent.
                If Buzzer = "1" Then
                    Dim ComandoBuzzer As String
                    Dim OpcaoEsperaBuzzer As String = UsarCLS.LeDadoArquivoIni("GERENCIADOR IMPRESSAO", "BipExterno", "0", UsarCLS.arqConfig)
                    If OpcaoEsperaBuzzer = "0" Then
                        ComandoBuzzer = ""
                        If Imprime_Comando_Bematech(ComandoBuzzer, "0") = False Then
                        End If
                    Else
                        ComandoBuzzer = Chr(27) & "v" & Chr(140)
                        If Imprime_Comando_Bematech(ComandoBuzzer, "0") = False Then
                        End If
                    End If

                End If

                ' Only a successful close returns True; any exception inside leaves the result
                ' False.
                If Fecha_Porta_Bematech(Checagem) = False Then Exit Function
                Return True

            Catch exc As Exception

            End Try

        Catch exc As Exception
        End Try
    End Function
    ''' <summary>
    ''' Routes the job by exact model name: the three Bematech names go to
    ''' Imprime_Arquivo_Bematech_DLL, and any other model returns True without printing. An
    ''' exception returns False.
    ''' </summary>
    Public Function Imprime_Arquivo_DLL(ByVal Texto_Arquivo As String, ByVal Porta As String, ByVal PortaIP As String, ByVal Modelo As String, ByVal Buzzer As String, ByVal Checagem As String) As Boolean
        Try
            Imprime_Arquivo_DLL = False
            Select Case Modelo
                Case "BEMATECH", "BEMATECH 2000 TH", "BEMATECH 4000 TH"
                    If Imprime_Arquivo_Bematech_DLL(Texto_Arquivo, Porta, PortaIP, Modelo, Buzzer, Checagem) = False Then Exit Function
                    Imprime_Arquivo_DLL = True
                Case Else
                    Imprime_Arquivo_DLL = True
            End Select

        Catch exc As Exception
        End Try
    End Function
End Module
