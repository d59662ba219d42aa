' Stand-in do SQL Server para o número de controle de impressão; não é o SQL Server. Escuta em
' 127.0.0.1 na porta dada, fala do TDS 7.4 só o que o SqlClient usa e entrega o SQL ao SQLite
' (Mono.Data.Sqlite), reescrevendo antes o T-SQL que o SQLite não tem.
' Uso: mono ServidorSql.exe porta esquema.sql banco.db (o esquema roda quando o banco é novo).
Module ServidorSql
    Private Banco As String
    Private Ultimo_Descritor As Long
    Private ReadOnly PreLogin As Byte() = {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                                           15, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0}

    Sub Main(ByVal Args As String())
        Banco = "Data Source=" & Args(2)
        Dim Novo As Boolean = Not File.Exists(Args(2))
        Using Conexao As New SqliteConnection(Banco)
            Conexao.Open()
            If Novo Then Call New SqliteCommand(Reescreve(File.ReadAllText(Args(1))), Conexao).ExecuteNonQuery()
        End Using
        Dim Ouvinte As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, CInt(Args(0)))
        Ouvinte.Start()
        Do
            Dim Cliente As Net.Sockets.TcpClient = Ouvinte.AcceptTcpClient()
            Call New Threading.Thread(Sub() Atende(Cliente)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Function Reescreve(ByVal Sql As String) As String
        Sql = Regex.Replace(Sql, "CONVERT\s*\(\s*DATETIME\s*,\s*('[^']*')\s*,\s*102\s*\)", "$1", RegexOptions.IgnoreCase)
        Return Regex.Replace(Sql, "INT\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY", RegexOptions.IgnoreCase)
    End Function

    Private Sub Atende(ByVal Cliente As Net.Sockets.TcpClient)
        Dim Fluxo As Stream = Cliente.GetStream()
        Dim Conexao As New SqliteConnection(Banco)
        Dim Descritor As Byte() = {}
        Try
            Conexao.Open()
            Do
                Dim Tipo As Byte
                Dim Dados As Byte() = Le_Mensagem(Fluxo, Tipo)
                Dim Resposta As New MemoryStream()
                Try
                    Responde(New BinaryWriter(Resposta), Tipo, Dados, Conexao, Descritor)
                Catch Ex As Exception
                    ' Every failure goes back as a single error token numbered 50000, with state 1
                    ' and class 16, whereas SQL Server reports each error's own number and
                    ' severity.
                    Resposta = New MemoryStream()
                    Dim W As New BinaryWriter(Resposta)
                    Dim Texto As Byte() = Encoding.Unicode.GetBytes(Ex.Message)
                    W.Write(CByte(&HAA)) : W.Write(CShort(14 + Texto.Length)) : W.Write(50000) : W.Write(CByte(1)) : W.Write(CByte(16))
                    W.Write(CShort(Texto.Length \ 2)) : W.Write(Texto) : W.Write(CShort(0)) : W.Write(0)
                    Done(W, 2, 0)
                End Try
                Envia(Fluxo, Resposta.ToArray())
            Loop
        Catch Ex As EndOfStreamException
        Finally
            Conexao.Close()
            Cliente.Close()
        End Try
    End Sub

    Private Sub Responde(ByVal W As BinaryWriter, ByVal Tipo As Byte, ByVal Dados As Byte(), ByVal Conexao As SqliteConnection, ByRef Descritor As Byte())
        ' Message types other than these four, such as an attention, get an empty reply body,
        ' unlike SQL Server.
        Select Case Tipo
            Case &H12
                W.Write(PreLogin)
            ' The login packet's contents are never read, so any user name and password are
            ' accepted, unlike SQL Server.
            Case &H10
                Dim Nome As Byte() = Encoding.Unicode.GetBytes("ServidorSql")
                W.Write(CByte(&HAD)) : W.Write(CShort(10 + Nome.Length)) : W.Write(New Byte() {1, &H74, 0, 0, 4})
                W.Write(CByte(Nome.Length \ 2)) : W.Write(Nome) : W.Write(New Byte() {1, 0, 0, 0})
                Done(W, 0, 0)
            Case &HE
                ' 5 inicia, 7 confirma, 8 desfaz a transação.
                Dim Pedido As Short = BitConverter.ToInt16(Dados, BitConverter.ToInt32(Dados, 0))
                ' Any transaction request besides begin and commit runs ROLLBACK here, while SQL
                ' Server distinguishes further request types such as savepoints.
                Call New SqliteCommand(If(Pedido = 5, "BEGIN", If(Pedido = 7, "COMMIT", "ROLLBACK")), Conexao).ExecuteNonQuery()
                Dim Antigo As Byte() = If(Pedido = 5, New Byte() {}, Descritor)
                Descritor = If(Pedido = 5, BitConverter.GetBytes(Threading.Interlocked.Increment(Ultimo_Descritor)), New Byte() {})
                W.Write(CByte(&HE3)) : W.Write(CShort(3 + Descritor.Length + Antigo.Length)) : W.Write(CByte(If(Pedido = 5, 8, Pedido + 2)))
                W.Write(CByte(Descritor.Length)) : W.Write(Descritor) : W.Write(CByte(Antigo.Length)) : W.Write(Antigo)
                Done(W, 0, 0)
            Case &H1
                Dim Inicio As Integer = BitConverter.ToInt32(Dados, 0)
                Dim Sql As String = Reescreve(Encoding.Unicode.GetString(Dados, Inicio, Dados.Length - Inicio))
                Using Leitor As SqliteDataReader = New SqliteCommand(Sql, Conexao).ExecuteReader()
                    Dim Linhas As Long = 0
                    If Leitor.FieldCount > 0 Then
                        Dim Inteiro(Leitor.FieldCount - 1) As Boolean
                        W.Write(CByte(&H81)) : W.Write(CShort(Leitor.FieldCount))
                        For C As Integer = 0 To Leitor.FieldCount - 1
                            Dim Tipo_Campo As TypeCode = Type.GetTypeCode(Leitor.GetFieldType(C))
                            ' Integer-like columns all go out as one 8-byte integer type and every
                            ' other column as Unicode text, whereas SQL Server sends each column's
                            ' declared type.
                            Inteiro(C) = Tipo_Campo >= TypeCode.Boolean And Tipo_Campo <= TypeCode.UInt64 And Tipo_Campo <> TypeCode.Char
                            Dim Nome As Byte() = Encoding.Unicode.GetBytes(Leitor.GetName(C))
                            W.Write(0) : W.Write(CShort(1))
                            W.Write(If(Inteiro(C), New Byte() {&H26, 8}, New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}))
                            W.Write(CByte(Nome.Length \ 2)) : W.Write(Nome)
                        Next
                        While Leitor.Read()
                            Linhas += 1
                            W.Write(CByte(&HD1))
                            For C As Integer = 0 To Leitor.FieldCount - 1
                                If Leitor.IsDBNull(C) Then
                                    W.Write(If(Inteiro(C), New Byte() {0}, New Byte() {&HFF, &HFF}))
                                ElseIf Inteiro(C) Then
                                    W.Write(CByte(8)) : W.Write(Convert.ToInt64(Leitor.GetValue(C)))
                                Else
                                    Dim Texto As Byte() = Encoding.Unicode.GetBytes(Leitor.GetString(C))
                                    W.Write(CShort(Texto.Length)) : W.Write(Texto)
                                End If
                            Next
                        End While
                    End If
                    Done(W, &H10, If(Leitor.FieldCount > 0, Linhas, Leitor.RecordsAffected))
                End Using
        End Select
    End Sub

    Private Sub Done(ByVal W As BinaryWriter, ByVal Status As Short, ByVal Linhas As Long)
        W.Write(CByte(&HFD)) : W.Write(Status) : W.Write(CShort(0)) : W.Write(Linhas)
    End Sub

    Private Function Le_Mensagem(ByVal Fluxo As Stream, ByRef Tipo As Byte) As Byte()
        Dim Mensagem As New MemoryStream()
        Dim Cabecalho As Byte()
        Do
            Cabecalho = Le_Bytes(Fluxo, 8)
            Tipo = Cabecalho(0)
            Dim Corpo As Byte() = Le_Bytes(Fluxo, Cabecalho(2) * 256 + Cabecalho(3) - 8)
            Mensagem.Write(Corpo, 0, Corpo.Length)
        Loop Until (Cabecalho(1) And 1) = 1
        Return Mensagem.ToArray()
    End Function

    Private Function Le_Bytes(ByVal Fluxo As Stream, ByVal Tamanho As Integer) As Byte()
        Dim Bytes(Tamanho - 1) As Byte
        Dim Lidos As Integer = 0
        While Lidos < Tamanho
            Dim Lido As Integer = Fluxo.Read(Bytes, Lidos, Tamanho - Lidos)
            If Lido = 0 Then Throw New EndOfStreamException()
            Lidos += Lido
        End While
        Return Bytes
    End Function

    Private Sub Envia(ByVal Fluxo As Stream, ByVal Dados As Byte())
        Dim Inicio, Pacote As Integer
        Do
            Dim Tamanho As Integer = Math.Min(4088, Dados.Length - Inicio)
            Pacote += 1
            Fluxo.Write(New Byte() {4, If(Inicio + Tamanho >= Dados.Length, 1, 0), (Tamanho + 8) \ 256, (Tamanho + 8) Mod 256, 0, 0, Pacote Mod 256, 0}, 0, 8)
            Fluxo.Write(Dados, Inicio, Tamanho)
            Inicio += Tamanho
        Loop Until Inicio >= Dados.Length
    End Sub
End Module
