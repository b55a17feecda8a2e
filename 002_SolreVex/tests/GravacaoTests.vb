''' <summary>The recorder's jobs, through GerenteDeGravacao as the serial port feeds it.</summary>
Public Class GravacaoTests
    Inherits TesteDoGravador

    <Fact>
    Public Sub AudioAteOStopGravaUmWavEUmaLigacaoPendente()
        Envie(Audio(100))
        ' While the call is open, its recording sits in exactly one .rec file under the Gravacoes
        ' folder.
        Assert.Single(Gravacoes(".rec"))
        Envie(Audio(50000))
        Envie(Audio(8000))
        Envie(PARADA)

        ' The stop leaves no .rec file behind. The recording is now a single .wav file in its
        ' place.
        Assert.Empty(Gravacoes(".rec"))
        Dim Wav As Byte() = File.ReadAllBytes(Assert.Single(Gravacoes(".wav")))
        ' The packet that opens the call is not written: 58000 samples follow the 44-byte header.
        Assert.Equal(44 + 58000, Wav.Length)
        Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(Wav, 0, 4))
        ' The RIFF size at offset 4 is the file length minus the 8 bytes of "RIFF" and the size
        ' itself: 44 + 58000 − 8 = 36 + 58000.
        Assert.Equal(36 + 58000, BitConverter.ToInt32(Wav, 4))
        ' The sample rate at offset 24 is 8000 per second.
        Assert.Equal(8000, BitConverter.ToInt32(Wav, 24))
        ' Bits per sample at offset 34 is 8, so each byte sent as audio is one sample.
        Assert.Equal(CShort(8), BitConverter.ToInt16(Wav, 34))
        ' The data chunk size at offset 40 equals the number of samples written.
        Assert.Equal(58000, BitConverter.ToInt32(Wav, 40))
        ' The finished call is also left as exactly one pending call, read back from its XML.
        Dim Ligacao As Ligacao = Assert.Single(Pendentes())
        Assert.Equal(Gravacoes(".wav")(0), Ligacao.NomeDoArquivo)
        Assert.Equal(TipoDeLigacao.LigacaoParaModem, Ligacao.TipoLigacao)
        ' 58000 samples at 8000 per second is 7.25 s, which is kept as 7 whole seconds. The test
        ' runs far faster than that, so the figure comes from the samples written.
        Assert.Equal(7, Ligacao.LigacaoDuracao)
        ' The channel is the one the base class gives GerenteDeGravacao.
        Assert.Equal(1, Ligacao.NumeroDoCanal)
    End Sub

    <Fact>
    Public Sub RingSemAudioViraChamadaPerdidaDepoisDe8Segundos()
        Envie(RING)
        Envie(RING)
        ' Five seconds after the rings, no missed call has been written yet.
        Threading.Thread.Sleep(5000)
        Assert.Empty(Pendentes())
        ' Within six more seconds it must appear, so the missed call lands between 5 and 11
        ' seconds after the rings.
        Assert.True(Aguarde(Function() Pendentes().Count > 0, 6))
        Dim Ligacao As Ligacao = Assert.Single(Pendentes())
        Assert.Equal(TipoDeLigacao.ChamadaPerdida, Ligacao.TipoLigacao)
        ' A missed call's file holds only the 44-byte WAV header, with no samples.
        Assert.Equal(44, New FileInfo(Ligacao.NomeDoArquivo).Length)
        ' The debug record's ring count, cleared with the missed call, stays cleared at the next event.
        Envie(Audio(100))
        Assert.Equal(0, New ServicoDeDebugMonolinha().ObtenhaDebugMonolinha().CountRing)
    End Sub

    <Fact>
    Public Sub BinaDtmfChegaAoNumeroSemOPrimeiroDigito()
        ' Three DTMF packets arrive in one read: A, 3 and 4. The number kept is "34".
        Envie(Dtmf("A"c).Concat(Dtmf("3"c)).Concat(Dtmf("4"c)).ToArray())
        Envie(Audio(100))
        Envie(PARADA)
        Assert.Equal("34", Assert.Single(Pendentes()).NumeroDaBina)
        ' The next call is no longer held as a missed call: a stop right after its first packet closes
        ' it (a second later, as a file name holds the call's start to the second).
        Threading.Thread.Sleep(1000)
        Envie(Audio(100))
        Envie(PARADA)
        Assert.Equal(2, Pendentes().Count)
    End Sub

    <Fact>
    Public Sub BinaFskChegaAoNumeroDaLigacaoAbertaPeloRing()
        ' The ring opens the call. The FSK packet that follows carries today's MMddHHmm and the
        ' number.
        Envie(RING)
        Envie(Fsk("1133334444"))
        Envie(Audio(100))
        Envie(PARADA)
        Dim Ligacao As Ligacao = Assert.Single(Pendentes())
        Assert.Equal("1133334444", Ligacao.NumeroDaBina)
        Assert.True(Ligacao.DecodificouFsk)
    End Sub

    <Fact>
    Public Sub CaboDesconectadoFechaALigacaoComSuaOcorrenciaEAvisaPorEmail()
        Using Smtp As New ServidorSmtp(Dados)
            Envie(Audio(100))
            Envie(Audio(100))
            ' Two audio packets open the call, then the cable-disconnected packet arrives. The
            ' call is closed with occurrence code 5, and an e-mail is sent.
            Envie(CABO_DESCONECTADO)
            Assert.Equal(5, Assert.Single(Pendentes()).CodigoOcorrenciaDuranteGravacao)
            ' Recebido stops the server before reading, so it has to come last in the test.
            Assert.Contains("Linha desconectada", Smtp.Recebido())
        End Using
    End Sub

    <Fact>
    Public Sub EscutaEmTempoRealEIntegracaoRecebemSeusDatagramas()
        Using Escuta As UdpClient = Ouvinte(), Integracao As UdpClient = Ouvinte()
            ' The real-time listening list sends channel 1's audio to the Escuta socket. The
            ' integration settings send call events to the Integracao socket.
            UtilArquivoXml.GraveObjetoNoXml(UtilArquivoXml.ObtenhaCaminhoXml("escuta_tempo_real.xml"),
                New List(Of EscutaTempoReal) From {New EscutaTempoReal With {.Canal = 1, .IPSolicitante = "127.0.0.1", .Porta = Porta(Escuta)}})
            UtilArquivoXml.GraveObjetoNoXml(UtilArquivoXml.ObtenhaCaminhoXml("integracao.xml"), New ConfiguracaoIntegracao With {.IP = "127.0.0.1", .Porta = Porta(Integracao)})
            Envie(Audio(100))
            ' The first audio packet opens the call and sends "INICIADA;1;1;" as one datagram.
            Assert.Equal("INICIADA;1;1;", Text.Encoding.UTF8.GetString(Receba(Integracao)))
            Envie(Audio(20000))
            ' The 20000 samples of one packet arrive as one 20000-byte datagram.
            Assert.Equal(20000, Receba(Escuta).Length)
            Envie(PARADA)
            ' At the stop, a BINA event with an empty number comes first. Then comes FINALIZADA,
            ' whose text continues with the recording's path under Gravacoes.
            Assert.Equal("BINA;1;1;", Text.Encoding.UTF8.GetString(Receba(Integracao)))
            Assert.StartsWith("FINALIZADA;1;1;" & Path.Combine(Dados, "Gravacoes"), Text.Encoding.UTF8.GetString(Receba(Integracao)))
        End Using
    End Sub

    <Fact>
    Public Sub PublicaALigacaoEmCursoESalvaODebugACadaEvento()
        Gerente.InicieGravadorMonolinha()
        Envie(Audio(100))
        Dim Servico As New ServicoDeLigacao()
        ' Waits up to 5 s for the call in progress to be published, checking every 100 ms.
        Assert.True(Aguarde(Function() Servico.ObtenhaListaLigacaoEmCurso(0).Count > 0, 5))
        Dim Entrada As LigacaoEmAndamento = Assert.Single(Servico.ObtenhaListaLigacaoEmCurso(0))
        Assert.True(Entrada.ChamadaEmMemoria)
        Assert.Equal(1, Entrada.SoftwareGerador)
        ' Exactly one occurrence has code 1, and its product is 1.
        Assert.Equal(1, Assert.Single(New ServicoDeOcorrencia().ObtenhaOcorrencias(), Function(o) o.Codigo = 1).Produto)
        Dim Debug As DebugMonolinha = New ServicoDeDebugMonolinha().ObtenhaDebugMonolinha()
        Assert.True(Debug.InUse)
    End Sub

End Class

''' <summary>Debian's aiosmtpd on this machine, started for one test, with the e-mail settings pointing at it.</summary>
Public Class ServidorSmtp
    Implements IDisposable

    Private ReadOnly _Processo As Process

    Public Sub New(ByVal Dados As String)
        ' Binding to port 0 lets the system pick a free port. The listener is stopped right away
        ' so the SMTP server can bind that port.
        Dim Livre As New TcpListener(IPAddress.Loopback, 0)
        Livre.Start()
        Dim PortaSmtp As Integer = CType(Livre.LocalEndpoint, IPEndPoint).Port
        Livre.Stop()
        _Processo = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" & PortaSmtp) With {.RedirectStandardOutput = True})
        ' Gives the server time to start listening before any test sends mail.
        Threading.Thread.Sleep(1500)
        UtilArquivoXml.GraveObjetoNoXml(Path.Combine(Dados, "xml", "email.xml"),
            New ConfiguracaoEmail With {.ServidorSmtp = "127.0.0.1", .Porta = PortaSmtp, .Remetente = "gravador@lansaro.local", .Destinatarios = "supervisor@lansaro.local"})
    End Sub

    ''' <summary>What the server printed of the messages it got, once it is stopped.</summary>
    Public Function Recebido() As String
        ' The process is killed first because ReadToEnd on its output only returns once the stream
        ' ends.
        _Processo.Kill()
        Dim Texto As String = _Processo.StandardOutput.ReadToEnd()
        ' A body with accents comes in base64: it is added decoded.
        For Each Corpo As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(Texto, "base64\n[^\n]*\n\n([^-]+)")
            ' Takes the text after a "base64" line, one more line and a blank line, up to the
            ' first '-'. Line feeds are removed before decoding it as UTF-8.
            Texto &= Text.Encoding.UTF8.GetString(Convert.FromBase64String(Corpo.Groups(1).Value.Replace(vbLf, "")))
        Next
        Return Texto
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Recebido may already have killed the process, so it is killed only while still running.
        If Not _Processo.HasExited Then _Processo.Kill()
    End Sub

End Class
