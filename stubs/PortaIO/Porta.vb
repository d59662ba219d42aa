' Stand-in do componente de E/S de portas (serial, paralela) que o gerenciador cria com
' CreateObject("PortaIO.Porta"). Não é o componente real: abre a porta pelo nome como um arquivo
' na pasta de trabalho, como o Windows abre COM1 ou LPT1, e acrescenta a ele os dados.
<Runtime.InteropServices.ProgId("PortaIO.Porta")>
Public Class Porta
    Private Arquivo As IO.FileStream

    Public Function Open(ByVal NomePorta As String, ByVal Config As String) As Integer
        Close()
        Try
            Arquivo = New IO.FileStream(NomePorta, IO.FileMode.Append, IO.FileAccess.Write)
            Return 1
        Catch
            Return 0
        End Try
    End Function

    Public Function WriteData(ByVal Dados As String, Optional ByVal Tamanho As Integer = -1) As Integer
        If Arquivo Is Nothing Then Return 0
        Dim Bytes As Byte() = Text.Encoding.GetEncoding(1252).GetBytes(Dados)
        Arquivo.Write(Bytes, 0, If(Tamanho < 0, Bytes.Length, Math.Min(Tamanho, Bytes.Length)))
        Arquivo.Flush()
        Return 1
    End Function

    Public Sub Close()
        If Arquivo IsNot Nothing Then Arquivo.Close()
        Arquivo = Nothing
    End Sub

    Public Sub Sleep(ByVal Milissegundos As Integer)
        Threading.Thread.Sleep(Milissegundos)
    End Sub

    Public Sub SetHandshaking(ByVal Modo As Integer)
    End Sub

    ' Espaço disponível, fim de transmissão e escrita concluída.
    Public ReadOnly Property SerialStatus() As Integer
        Get
            Return If(Arquivo Is Nothing, -1, &H10000 Or &H20000 Or &H80000)
        End Get
    End Property

    ' Impressora pronta: &H80, sem CTS, ring nem DSR.
    Public ReadOnly Property ParallelStatus() As Integer
        Get
            Return If(Arquivo Is Nothing, -1, &H80)
        End Get
    End Property
End Class
