<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' PelbeRo's managers, each built as GerenteGeral builds it and its timer handler called at once
''' (the timer is then stopped). The database is the local MariaDB; the rows go to ligacao_200001
''' and ligacao_200002, which these tests create and drop, or carry unique file names.
''' </summary>
Public Class TestesPelbeRo
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own temporary data folder,
    ''' deleted again in Dispose.
    ''' </summary>
    ReadOnly _Dados As String = Path.Combine(Path.GetTempPath(), "pelbero_" & Guid.NewGuid().ToString("N"))
    ReadOnly _Gravacoes As String
    ''' <summary>
    ''' Every manager made through Crie is kept here, so Dispose can reach its timer.
    ''' </summary>
    ReadOnly _Gerentes As New List(Of Object)

    Public Sub New()
        ' Set before the configuration on the next line is read. The rows whose file lies in this
        ' folder are deleted in Dispose.
        Environment.SetEnvironmentVariable("LANSARO_DADOS", _Dados)
        _Gravacoes = New ServicoDeConfiguracaoGeral().ObtenhaConfiguracaoDeGravacao.CaminhoArquivoDeAudio
        ' Leftovers from an interrupted run are dropped, so the tests start from empty month
        ' tables.
        Execute("DROP TABLE IF EXISTS ligacao_200001")
        Execute("DROP TABLE IF EXISTS ligacao_200002")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Gerente As Object In _Gerentes
            ' The managers keep their timers in private instance fields. Disposing each disposable
            ' field stops the timers the constructors started, so they cannot fire into the next
            ' test.
            For Each Campo As FieldInfo In Gerente.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance)
                If TypeOf Campo.GetValue(Gerente) Is IDisposable Then DirectCast(Campo.GetValue(Gerente), IDisposable).Dispose()
            Next
        Next
        Execute("DROP TABLE IF EXISTS ligacao_200001")
        Execute("DROP TABLE IF EXISTS ligacao_200002")
        ' Removes the rows that the migration test moved into the total table, matched by this
        ' instance's folder prefix.
        Execute("DELETE FROM ligacao WHERE arquivo LIKE @p0", _Dados & "%")
        Directory.Delete(_Dados, True)
    End Sub

    <Fact>
    Public Sub EnvioAoBancoGravaAsPendentesNaTabelaDoMesEMantemAsQueFalham()
        Dim Gerente = Crie(Of GerenteDeEnvioBancoDeDados)()
        Dim Arquivo As String = Path.Combine(_Gravacoes, "SolreVex_1_x.wav")
        UtilServicos.ObtenhaServicoDeLigacao.CadastreLigacao(0, New Ligacao With {.NomeDoArquivo = Arquivo, .DataDeInicioLigacao = Now, .DataDeFimDaLigacao = Now, .NumeroDaBina = "1133"}, "")
        ' Unclosed XML that cannot be read. The per-file Catch must log it and leave it in the
        ' folder, while the valid call is still inserted.
        Dim Quebrado As String = Path.Combine(ServicoDeLigacao.ObtenhaDiretorioLigacoesPendentes(), "0_quebrado.xml")
        File.WriteAllText(Quebrado, "<Ligacao>")

        ' The private timer handler runs at once instead of after the 10-second interval.
        Invoque(Gerente, "EnvieLigacoesPendentes")

        Dim Tabela As String = UtilBancoDeDados.ObtenhaNomeTabelaMes(Now)
        Assert.Equal("1133", CStr(Valor("SELECT bina FROM " & Tabela & " WHERE arquivo = @p0", Arquivo)))
        ' The current month table is not dropped in Dispose, so the inserted row is removed here.
        Execute("DELETE FROM " & Tabela & " WHERE arquivo = @p0", Arquivo)
        ' Only the broken file remains, because the valid file was deleted after its insert.
        Assert.Equal({Quebrado}, Directory.GetFiles(ServicoDeLigacao.ObtenhaDiretorioLigacoesPendentes()))
    End Sub

    <Fact>
    Public Sub ViradaDeMesLevaAsTabelasDeMesesAnterioresParaATotal()
        Insira("ligacao_200001", "a.wav", False)
        Insira("ligacao_200002", "b.wav", False)
        ' Keeping every month from 2000-02 on moves only 2000-01.
        UtilServicos.ObtenhaServicoDeMigracao.EnvieDaTabelasMesParaTabelaTotal((Today.Year - 2000) * 12 + Today.Month - 1)
        ' The first migration moves only the older table, so one row reaches the total table.
        Assert.DoesNotContain("ligacao_200001", Tabelas())
        Assert.Contains("ligacao_200002", Tabelas())
        Assert.Equal(1L, CLng(Valor("SELECT COUNT(*) FROM ligacao WHERE arquivo LIKE @p0", _Dados & "%")))

        ' LIKE copies the total table's structure, so a current month table exists when the
        ' month-change check runs.
        Execute("CREATE TABLE IF NOT EXISTS " & UtilBancoDeDados.ObtenhaNomeTabelaMes(Today) & " LIKE ligacao")
        Invoque(Crie(Of GerenteDeVerificacaoDeViradaDeMes)(), "VerifiqueViradaDeMes")
        ' After the check the other old table is gone too, its row counted in the total (now 2),
        ' while the current month table stays.
        Assert.DoesNotContain("ligacao_200002", Tabelas())
        Assert.Contains(UtilBancoDeDados.ObtenhaNomeTabelaMes(Today), Tabelas())
        Assert.Equal(2L, CLng(Valor("SELECT COUNT(*) FROM ligacao WHERE arquivo LIKE @p0", _Dados & "%")))
    End Sub

    <Fact>
    Public Sub VigiaFinalizaGravacaoRegistraLigacaoAbertaEIniciaOPrograma()
        ' Lansaro_Gravador_E1 (product 3) stands for the recorder; its program only marks that it ran.
        Dim Programa As String = Path.Combine(UtilDiretorio.ObtenhaDiretorioDaAplicacao(), "Lansaro_Gravador_E1.exe")
        ' A shell script under the monitored program's name. Its only effect is to create the file
        ' iniciado in the data folder, which the last assertion waits for. chmod makes it
        ' executable.
        File.WriteAllText(Programa, "#!/bin/sh" & vbLf & "touch '" & _Dados & "/iniciado'" & vbLf)
        Process.Start("chmod", "+x " & Programa).WaitForExit()
        UtilArquivoXml.GraveObjetoNoXml(UtilArquivoXml.ObtenhaCaminhoXml("executaveis_monitorados.xml"), New List(Of ArquivoExeParaMonitoramento) From {New ArquivoExeParaMonitoramento With {.NomeDoArquivo = "Lansaro_Gravador_E1.exe"}})
        ' Started through a link named *.exe, a recorder names its recordings with that ".exe".
        Dim Rec As String = Path.Combine(UtilDiretorio.ObtenhaDiretorioDoDia(_Gravacoes), "Lansaro_Gravador_E1.exe_1_20000101_120000.rec")
        ' 8000 zero bytes after the header, one second at 8000 samples per second.
        Grave(Rec, New Byte(7999) {})
        ' An in-progress call on channel 1 of product 3, marked as held in memory and pointing at
        ' the .rec file.
        UtilServicos.ObtenhaServicoDeLigacao.RegistreListaLigacaoEmCurso(3, New List(Of LigacaoEmAndamento) From {
            New LigacaoEmAndamento With {.SoftwareGerador = 3, .Canal = 1, .ChamadaEmMemoria = True, .NomeDoArquivo = Rec, .DataDeInicio = #1/1/2000 12:00:00 PM#}}, "")

        Try
            ' One pass of the monitor must turn the .rec into a .wav, write the pending call,
            ' clear ChamadaEmMemoria and start the program.
            Invoque(Crie(Of GerenteDeVerificacaoDeExecutaveis)(), "MonitoreExecutaveisLansaro")
            Dim Wav As String = Path.ChangeExtension(Rec, ".wav")
            Assert.False(File.Exists(Rec))
            ' 8044 is the 8000 samples plus a 44-byte WAV header.
            Assert.Equal(8044L, New FileInfo(Wav).Length)
            Dim Pendente As Ligacao = UtilArquivoXml.ObtenhaObjetoDoXml(Directory.GetFiles(ServicoDeLigacao.ObtenhaDiretorioLigacoesPendentes()).Single(), GetType(Ligacao))
            Assert.Equal(Wav, Pendente.NomeDoArquivo)
            Assert.Equal(1, Pendente.LigacaoDuracao)
            Assert.False(UtilServicos.ObtenhaServicoDeLigacao.ObtenhaListaLigacaoEmCurso(3).Single().ChamadaEmMemoria)
            ' The program starts asynchronously, so SpinUntil polls for its mark file for up to
            ' 5000 ms.
            Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(Path.Combine(_Dados, "iniciado")), 5000))
        Finally
            ' The script is deleted even when an assertion fails, so it does not stay in the
            ' application folder.
            File.Delete(Programa)
        End Try
    End Sub

    <Fact>
    Public Sub VigiaMapeiaOsProdutosEFalhaParaProgramaDesconhecidoEmExecucao()
        Dim Vigia = Crie(Of GerenteDeVerificacaoDeExecutaveis)()
        Assert.Equal(1, CInt(Invoque(Vigia, "ObtenhaProdutoPeloNomeDoArquivoExe", "SolreVex.exe")))
        Assert.Equal(5, CInt(Invoque(Vigia, "ObtenhaProdutoPeloNomeDoArquivoExe", "Lansaro_Gravador_Voip.exe")))
        ' The mapping needs the exact name with .exe. Without the extension the result is 0.
        Assert.Equal(0, CInt(Invoque(Vigia, "ObtenhaProdutoPeloNomeDoArquivoExe", "SolreVex")))
        ' The first-run flag is cleared before the closing handler is called.
        GetType(GerenteDeVerificacaoDeExecutaveis).GetField("_EhPrimeiraExecucao", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Vigia, False)
        ' The name of the running test process is unknown to the mapping. The handler's
        ' ApplicationException reaches the test wrapped by reflection in
        ' TargetInvocationException.
        Dim Erro = Assert.Throws(Of TargetInvocationException)(Sub() Invoque(Vigia, "GereOcorrenciaFechamentoSoftwareGravacao", Process.GetCurrentProcess().ProcessName & ".exe"))
        Assert.IsType(Of ApplicationException)(Erro.InnerException)
    End Sub

    <Fact>
    Public Sub EspacoEmDiscoAbaixoDoLimiteAvisaUmaVezAteSeRecuperar()
        Dim Gerente = Crie(Of GerenteDeVerificacaoDeEspacoEmDisco)()
        Dim Limite As FieldInfo = GetType(GerenteDeVerificacaoDeEspacoEmDisco).GetField("_EspacoMinimo", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' With Long.MaxValue any free space is insufficient. Two passes must still log the warning
        ' only once.
        Limite.SetValue(Gerente, Long.MaxValue)
        Invoque(Gerente, "VerifiqueEspacoEmDisco")
        Invoque(Gerente, "VerifiqueEspacoEmDisco")
        ' With 0 no space is below the limit, so the third pass clears the flag and logs the
        ' recovery.
        Limite.SetValue(Gerente, 0L)
        Invoque(Gerente, "VerifiqueEspacoEmDisco")
        Dim Log As String = File.ReadAllText(Path.Combine(_Dados, "Log", "GerenciadorServicos.log"))
        ' Splitting on line feeds and asserting Single with the predicate means exactly one log
        ' line carries the warning.
        Assert.Single(Log.Split({vbLf}, StringSplitOptions.None), Function(l) l.Contains("Espaço em disco insuficiente"))
        Assert.Contains("recuperado", Log)
    End Sub

    <Fact>
    Public Sub FskDecodificaABinaDaGravacaoEMarcaCadaLigacaoExaminada()
        ' The text is 8 + 10 = 18 digits, so the length byte 18 passes the > 8 check, and
        ' Substring(8) leaves the 10-digit number. The second file has only a 1000 Hz tone.
        Grave(Path.Combine(_Dados, "fsk.wav"), AudioFsk("12250845" & "1175678979"))
        Grave(Path.Combine(_Dados, "voz.wav"), Tom(1000, 8000))
        Insira("ligacao_200001", "fsk.wav", False)
        Insira("ligacao_200001", "voz.wav", False)

        Invoque(Crie(Of GerenciadorDeFsk)(), "DecodifiqueLigacoes")

        ' The checksum after the text is the digit "3": the message length keeps it out.
        Assert.Equal("1175678979", CStr(Valor("SELECT bina FROM ligacao_200001 WHERE arquivo = @p0", Path.Combine(_Dados, "fsk.wav"))))
        Assert.Equal("", CStr(Valor("SELECT bina FROM ligacao_200001 WHERE arquivo = @p0", Path.Combine(_Dados, "voz.wav"))))
        ' The voice file yields no number, yet both rows end examined.
        Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM ligacao_200001 WHERE fsk_verificado = 0")))
    End Sub

    <Fact>
    Public Sub ConversaoMp3TrocaOWavDaLigacaoExaminadaPeloMp3()
        Dim Wav As String = Path.Combine(_Dados, "conv.wav")
        Grave(Wav, Tom(440, 8000))
        ' This row is already examined, so the conversion takes it.
        Insira("ligacao_200001", "conv.wav", True)
        ' Not yet examined: the FSK decoder still needs it, unless its caller ID is known already.
        Grave(Path.Combine(_Dados, "espera.wav"), Tom(440, 800))
        Insira("ligacao_200001", "espera.wav", False)
        Grave(Path.Combine(_Dados, "bina.wav"), Tom(440, 800))
        Insira("ligacao_200001", "bina.wav", False)
        ' ExecuteScalar through Valor also runs an UPDATE. The row now has a caller ID but is
        ' still not examined, so it converts as well.
        Valor("UPDATE ligacao_200001 SET bina = '1133334444' WHERE arquivo LIKE '%bina.wav'")

        Invoque(Crie(Of GerenteDeConversaoMp3)(), "ConvertaGravacoes")

        Dim Mp3 As String = Path.ChangeExtension(Wav, ".mp3")
        Assert.False(File.Exists(Wav))
        Assert.True(New FileInfo(Mp3).Length > 0)
        ' The row now names the .mp3, with the .wav deleted.
        Assert.Equal(Mp3, CStr(Valor("SELECT arquivo FROM ligacao_200001 WHERE arquivo LIKE '%conv.%'")))
        Assert.True(File.Exists(Path.Combine(_Dados, "espera.wav")))
        Assert.True(File.Exists(Path.Combine(_Dados, "bina.mp3")))
    End Sub

    <Fact>
    Public Sub PastaRegistraGravacaoApagadaMasNaoOWavTrocadoPeloMp3()
        Crie(Of GerenciadorDePasta)()
        ' The day folder is created after the watcher starts. IncludeSubdirectories still covers
        ' it.
        Dim Dia As String = Directory.CreateDirectory(Path.Combine(_Gravacoes, "2000", "01", "01")).FullName
        Dim Mp3 As String = Path.Combine(Dia, "conv.mp3")
        Insira("ligacao_200001", Mp3, True)
        File.WriteAllText(Mp3, "")
        ' A .wav that no row names, as a converted recording leaves behind.
        File.WriteAllText(Path.ChangeExtension(Mp3, ".wav"), "")

        File.Delete(Path.ChangeExtension(Mp3, ".wav"))
        ' A missing event cannot be polled for, so the test waits two seconds before asserting
        ' that nothing was marked.
        Threading.Thread.Sleep(2000)
        Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM ligacao_200001 WHERE deletada = 1")))
        File.Delete(Mp3)
        ' Deleting the .mp3 must mark its row, polled for up to 5000 ms.
        Assert.True(Threading.SpinWait.SpinUntil(Function() Valor("SELECT COUNT(*) FROM ligacao_200001 WHERE deletada = 1").Equals(1L), 5000))
    End Sub

    ' --- helpers ---

    Private Function Crie(Of T As New)() As T
        ' The constructor starts the manager's timer. The tests call its handler directly instead.
        Dim Gerente As New T
        _Gerentes.Add(Gerente)
        Return Gerente
    End Function

    Private Shared Function Invoque(ByVal Objeto As Object, ByVal Metodo As String, ByVal ParamArray Argumentos() As Object) As Object
        ' Finds only private instance methods. Exceptions come back wrapped in
        ' TargetInvocationException.
        Return Objeto.GetType().GetMethod(Metodo, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Objeto, Argumentos)
    End Function

    Private Shared Sub Execute(ByVal Sql As String, ByVal ParamArray Valores() As Object)
        Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
            UtilBancoDeDados.CrieComando(Conexao, Sql, Valores).ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Valor(ByVal Sql As String, ByVal ParamArray Valores() As Object) As Object
        Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
            Return UtilBancoDeDados.CrieComando(Conexao, Sql, Valores).ExecuteScalar()
        End Using
    End Function

    Private Shared Function Tabelas() As List(Of String)
        Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
            Return UtilBancoDeDados.ObtenhaTabelasMes(Conexao)
        End Using
    End Function

    ''' <summary>A stored call whose file is Nome in the data folder (or the full path given).</summary>
    Private Sub Insira(ByVal Tabela As String, ByVal Nome As String, ByVal DecodificouFsk As Boolean)
        Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
            ' Skips the 8 characters of "ligacao_" and parses the remaining six digits as yyyyMM,
            ' so the month matches the table name.
            UtilBancoDeDados.CrieTabelaMes(Conexao, Date.ParseExact(Tabela.Substring(8), "yyyyMM", Nothing))
            ' Path.Combine returns Nome unchanged when it is already rooted, which is how a full
            ' path passes through.
            UtilBancoDeDados.InsiraLigacao(Conexao, Tabela, New Ligacao With {.NomeDoArquivo = Path.Combine(_Dados, Nome), .DataDeInicioLigacao = #1/1/2000#, .DecodificouFsk = DecodificouFsk})
        End Using
    End Sub

    Private Shared Sub Grave(ByVal Arquivo As String, ByVal Amostras() As Byte)
        Directory.CreateDirectory(Path.GetDirectoryName(Arquivo))
        ' The header is sized for the sample count, and the raw samples follow it.
        File.WriteAllBytes(Arquivo, UtilArquivoWavLansaro.ObtenhaCabecalhoWav(Amostras.Length).Concat(Amostras).ToArray())
    End Sub

    Private Shared Function Tom(ByVal Frequencia As Integer, ByVal Qtde As Integer) As Byte()
        ' Unsigned 8-bit samples centred on 128 with amplitude 60, so values stay within 68 to
        ' 188. At 8000 samples per second, Tom(1000, 8000) is one second of 8-sample cycles.
        Return Enumerable.Range(0, Qtde).Select(Function(n) CByte(128 + 60 * Math.Sin(2 * Math.PI * Frequencia * n / 8000))).ToArray()
    End Function

    ''' <summary>
    ''' Half a second of silence, then the caller ID as a line sends it: channel seizure (30 x 55h), marks,
    ''' type 04h, length, text and checksum in 8N1 at 1200 baud, V.23 FSK with some noise; then a voice tone.
    ''' </summary>
    Private Shared Function AudioFsk(ByVal Texto As String) As Byte()
        Dim Bits As New List(Of Boolean)
        ' One async 8N1 frame: a start bit (False, space), eight data bits from the least
        ' significant, and a stop bit (True, mark). This is the layout LeiaBytes reads.
        Dim Envie = Sub(Valor As Integer)
                        Bits.Add(False)
                        For b As Integer = 0 To 7
                            Bits.Add(((Valor >> b) And 1) = 1)
                        Next
                        Bits.Add(True)
                    End Sub
        For i As Integer = 1 To 30
            ' 55h is 01010101, so the seizure alternates mark and space.
            Envie(&H55)
        Next
        Bits.AddRange(Enumerable.Repeat(True, 150))
        Dim Mensagem As List(Of Integer) = {4, Texto.Length}.Concat(Texto.Select(Function(c) AscW(c))).ToList()
        ' Mod binds tighter than subtraction, so the checksum makes the sum of all bytes 0 mod
        ' 256. A sum of 300 gives 256 − 44 = 212, and 300 + 212 = 512. A sum that is already a
        ' multiple of 256 gives 0.
        Mensagem.Add((256 - Mensagem.Sum() Mod 256) Mod 256)
        Mensagem.ForEach(Envie)
        Bits.AddRange(Enumerable.Repeat(True, 20))

        ' 4000 samples at 128, half a second of silence.
        Dim Amostras As New List(Of Byte)(Enumerable.Repeat(CByte(128), 4000))
        Dim Fase As Double = 0
        Dim Ruido As New Random(7)
        ' 8000 / 1200 ≈ 6.67 samples per bit, and n * 1200 \ 8000 maps each sample to its bit. For
        ' example, sample 7 falls in bit 1. The phase accumulates, so tone changes have no jumps.
        For n As Integer = 0 To Bits.Count * 8000 \ 1200 - 1
            Fase += 2 * Math.PI * If(Bits(n * 1200 \ 8000), 1300, 2100) / 8000
            ' Amplitude 50 plus noise from −6 to 6 (Next excludes its upper bound) keeps every
            ' value between 72 and 184.
            Amostras.Add(CByte(128 + 50 * Math.Sin(Fase) + Ruido.Next(-6, 7)))
        Next
        Amostras.AddRange(Tom(1000, 4000))
        Return Amostras.ToArray()
    End Function

End Class
