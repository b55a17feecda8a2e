''' <summary>
''' Every 60 seconds, decodes the caller ID (bina) of the stored calls that have none and whose FSK
''' was not examined yet, from the first seconds of their recording; each call is then marked
''' examined (fsk_verificado = 1), whether a number was found or not.
''' </summary>
Public Class GerenciadorDeFsk

    Const SEGUNDOS_EXAMINADOS As Integer = 10
    Const AMOSTRAS_POR_BIT As Double = UtilArquivoWavLansaro.AMOSTRAS_POR_SEGUNDO / 1200
    Const FREQUENCIA_MARCA As Integer = 1300
    Const FREQUENCIA_ESPACO As Integer = 2100
    ''' <summary>Energy below which a space tone is taken as silence (about 6 steps of amplitude).</summary>
    Const ENERGIA_MINIMA As Double = 400

    Dim _TimerFsk As Timers.Timer = Nothing

    Public Sub New()
        UtilLog.GereLog("Iniciando decodificador de bina FSK.")
        _TimerFsk = New Timers.Timer(60000)
        AddHandler _TimerFsk.Elapsed, AddressOf DecodifiqueLigacoes
        _TimerFsk.Start()
    End Sub

    Private Sub DecodifiqueLigacoes()
        Try
            _TimerFsk.Stop()
            Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
                For Each Tabela As String In UtilBancoDeDados.ObtenhaTabelasDeLigacao(Conexao)
                    Dim Ligacoes As List(Of Ligacao) = UtilBancoDeDados.LeiaLigacoes(UtilBancoDeDados.CrieComando(Conexao,
                        "SELECT * FROM " & Tabela & " WHERE bina = '' AND fsk_verificado = 0"))
                    For Each Ligacao As Ligacao In Ligacoes
                        Dim Bina As String = ""
                        Try
                            Bina = DecodifiqueBina(LeiaInicioDaGravacao(Ligacao.NomeDoArquivo))
                        Catch ex As Exception
                            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "Decodificação de bina FSK", Ligacao.NomeDoArquivo)
                        End Try
                        UtilBancoDeDados.CrieComando(Conexao, "UPDATE " & Tabela & " SET bina = @p0, fsk_verificado = 1 WHERE codigo = @p1", Bina, CInt(Ligacao.Codigo)).ExecuteNonQuery()
                        If Bina <> "" Then UtilLog.GereLog("Bina decodificada por FSK: " & Bina & " (" & Ligacao.NomeDoArquivo & ")")
                    Next
                Next
            End Using
        Catch ex As Exception
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
        Finally
            _TimerFsk.Start()
        End Try
    End Sub

    Private Function LeiaInicioDaGravacao(ByVal NomeDoArquivo As String) As Byte()
        Using Leitor As New BinaryReader(New FileStream(NomeDoArquivo, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Leitor.BaseStream.Seek(UtilArquivoWavLansaro.TAMANHO_CABECALHO, SeekOrigin.Begin)
            Return Leitor.ReadBytes(SEGUNDOS_EXAMINADOS * UtilArquivoWavLansaro.AMOSTRAS_POR_SEGUNDO)
        End Using
    End Function

    ''' <summary>
    ''' The caller ID in 8-bit unsigned samples at 8000 Hz carrying 1200-baud FSK (V.23: 1300 Hz mark,
    ''' 2100 Hz space), bytes sent async 8N1: the message's length byte, then its text, MMddHHmm followed
    ''' by the number. "" when no such message is found.
    ''' </summary>
    Public Shared Function DecodifiqueBina(ByVal Amostras() As Byte) As String
        Dim Bytes As List(Of Byte) = LeiaBytes(DemoduleFsk(Amostras))
        For i As Integer = 0 To Bytes.Count - 1
            Dim Tamanho As Integer = Bytes(i)
            If Tamanho > 8 AndAlso i + Tamanho < Bytes.Count Then
                Dim Texto As String = New String(Bytes.Skip(i + 1).Take(Tamanho).Select(Function(b) ChrW(b)).ToArray())
                If Texto.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then Return Texto.Substring(8)
            End If
        Next
        Return ""
    End Function

    ''' <summary>Per sample, the bit heard around it: False for the space tone, True for mark or silence.</summary>
    Private Shared Function DemoduleFsk(ByVal Amostras() As Byte) As Boolean()
        Dim Bits(Amostras.Length - 1) As Boolean
        For n As Integer = 0 To Amostras.Length - 1
            ' A window of 7 samples, about one bit, centred on the sample.
            Dim Inicio As Integer = Math.Max(0, n - 3)
            Dim Fim As Integer = Math.Min(Amostras.Length - 1, n + 3)
            Dim Espaco As Double = Energia(Amostras, Inicio, Fim, FREQUENCIA_ESPACO)
            Bits(n) = Not (Espaco > ENERGIA_MINIMA AndAlso Espaco > Energia(Amostras, Inicio, Fim, FREQUENCIA_MARCA))
        Next
        Return Bits
    End Function

    Private Shared Function Energia(ByVal Amostras() As Byte, ByVal Inicio As Integer, ByVal Fim As Integer, ByVal Frequencia As Integer) As Double
        Dim Real As Double = 0
        Dim Imaginaria As Double = 0
        For k As Integer = Inicio To Fim
            Dim Fase As Double = 2 * Math.PI * Frequencia * k / UtilArquivoWavLansaro.AMOSTRAS_POR_SEGUNDO
            Real += (CInt(Amostras(k)) - 128) * Math.Cos(Fase)
            Imaginaria += (CInt(Amostras(k)) - 128) * Math.Sin(Fase)
        Next
        Return Real * Real + Imaginaria * Imaginaria
    End Function

    ''' <summary>The async 8N1 bytes in the bits: a start bit (space), 8 data bits from the least significant, a stop bit (mark).</summary>
    Private Shared Function LeiaBytes(ByVal Bits() As Boolean) As List(Of Byte)
        Dim Bytes As New List(Of Byte)
        Dim n As Integer = 1
        While n + 10 * AMOSTRAS_POR_BIT < Bits.Length
            If Bits(n - 1) AndAlso Not Bits(n) AndAlso Not Bits(MeioDoBit(n, 0)) AndAlso Bits(MeioDoBit(n, 9)) Then
                Dim Valor As Integer = 0
                For b As Integer = 0 To 7
                    If Bits(MeioDoBit(n, b + 1)) Then Valor = Valor Or (1 << b)
                Next
                Bytes.Add(CByte(Valor))
                n = MeioDoBit(n, 9)
            End If
            n += 1
        End While
        Return Bytes
    End Function

    Private Shared Function MeioDoBit(ByVal InicioDoByte As Integer, ByVal Bit As Integer) As Integer
        Return InicioDoByte + CInt(Math.Floor((Bit + 0.5) * AMOSTRAS_POR_BIT))
    End Function

End Class
