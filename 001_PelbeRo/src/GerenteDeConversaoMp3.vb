''' <summary>
''' Every 60 seconds, converts to MP3 (with the lame program) the .wav recordings of stored calls whose
''' caller ID is known or whose FSK was already examined, points each call at its .mp3 and deletes the .wav.
''' </summary>
Public Class GerenteDeConversaoMp3

    Dim _TimerConversao As Timers.Timer = Nothing

    Public Sub New()
        UtilLog.GereLog("Iniciando gerenciador de conversão para MP3.")
        _TimerConversao = New Timers.Timer(60000)
        AddHandler _TimerConversao.Elapsed, AddressOf ConvertaGravacoes
        _TimerConversao.Start()
    End Sub

    Private Sub ConvertaGravacoes()
        Try
            _TimerConversao.Stop()
            Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
                For Each Tabela As String In UtilBancoDeDados.ObtenhaTabelasDeLigacao(Conexao)
                    Dim Ligacoes As List(Of Ligacao) = UtilBancoDeDados.LeiaLigacoes(UtilBancoDeDados.CrieComando(Conexao,
                        "SELECT * FROM " & Tabela & " WHERE (fsk_verificado = 1 OR bina <> '') AND deletada = 0 AND arquivo LIKE '%.wav'"))
                    For Each Ligacao As Ligacao In Ligacoes
                        Dim Wav As String = Ligacao.NomeDoArquivo
                        Dim Mp3 As String = Path.ChangeExtension(Wav, ".mp3")
                        If File.Exists(Wav) AndAlso ConvertaParaMp3(Wav, Mp3) Then
                            ' The call points at the .mp3 before the .wav goes, so GerenciadorDePasta finds
                            ' no call for the deleted .wav.
                            UtilBancoDeDados.CrieComando(Conexao, "UPDATE " & Tabela & " SET arquivo = @p0 WHERE codigo = @p1", Mp3, CInt(Ligacao.Codigo)).ExecuteNonQuery()
                            File.Delete(Wav)
                            UtilLog.GereLog("Gravação convertida para MP3: " & Mp3)
                        End If
                    Next
                Next
            End Using
        Catch ex As Exception
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
        Finally
            _TimerConversao.Start()
        End Try
    End Sub

    Private Function ConvertaParaMp3(ByVal Wav As String, ByVal Mp3 As String) As Boolean
        Dim Inicio As New ProcessStartInfo("lame", "--quiet """ & Wav & """ """ & Mp3 & """") With {.UseShellExecute = False, .CreateNoWindow = True}
        Using Lame As Process = Process.Start(Inicio)
            Lame.WaitForExit()
            If Lame.ExitCode = 0 AndAlso File.Exists(Mp3) Then Return True
            UtilLog.GereLog("lame falhou (código " & Lame.ExitCode & ") ao converter " & Wav)
            Return False
        End Using
    End Function

End Class
