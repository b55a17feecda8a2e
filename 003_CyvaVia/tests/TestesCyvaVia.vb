<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Calls stored for the tests (January and February 1990, in ligacao_199001, ligacao_199002 and the
''' total table), a channel user and a contact; all removed at the end. Each call's recording is
''' Prefixo &amp; letter &amp; ".wav", so Letras(list) names the calls a search found, in order.
''' </summary>
Public Class LigacoesDeTeste
    Implements IDisposable

    ''' <summary>
    ''' Eight hex characters of a new GUID. Put into the prefix, the user's name and the contact's
    ''' name, they let searches by those texts reach only this run's rows.
    ''' </summary>
    Public ReadOnly Chave As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Letras reads the character right after this prefix as the call's letter, and Limpe's LIKE
    ''' '/tmp/cyvavia-%' also matches an earlier run's paths.
    ''' </summary>
    Public ReadOnly Prefixo As String = "/tmp/cyvavia-" & Chave & "/"
    ''' <summary>
    ''' C gets "77" &amp; Fone1, which holds Fone1 but isn't equal to it. A LIKE search on Fone1
    ''' finds C, but the contact lookup, which needs an exact phone, does not.
    ''' </summary>
    Public ReadOnly Fone1 As String = "55" & New Random().Next(10000000, 99999999)
    Public ReadOnly Fone2 As String = "66" & New Random().Next(10000000, 99999999)
    Public ReadOnly Property Usuario As String = "Usuario" & Chave
    Public ReadOnly Property Contato As String = "CyvaVia contato " & Chave

    ''' <summary>
    ''' Points the process-wide LANSARO_DADOS at a new, uniquely named temp folder. The assembly
    ''' attribute turns off parallel tests, so that folder stays in force until the next call.
    ''' </summary>
    Public Shared Function NovaPastaDeDados() As String
        Dim Pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "cyvavia-" & Guid.NewGuid().ToString("N"))).FullName
        Environment.SetEnvironmentVariable("LANSARO_DADOS", Pasta)
        Return Pasta
    End Function

    ''' <summary>
    ''' Limpe runs first so an interrupted run's leftovers can't add letters or a second matching
    ''' contact. A, C and E (received, missed, received) are on channel 987601; B (made, important,
    ''' with a note) and D (unidentified) are on 987602.
    ''' </summary>
    Public Sub New()
        Limpe()
        Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
            Dim Jan As String = UtilBancoDeDados.CrieTabelaMes(Conexao, New Date(1990, 1, 1))
            Dim Fev As String = UtilBancoDeDados.CrieTabelaMes(Conexao, New Date(1990, 2, 1))
            Insira(Conexao, Jan, "A", New Date(1990, 1, 10, 10, 0, 0), 987601, TipoDeLigacao.ChamadaRecebida, Fone1, 60, False, "")
            Insira(Conexao, "ligacao", "B", New Date(1990, 1, 15, 11, 0, 0), 987602, TipoDeLigacao.ChamadaEfetuada, Fone2, 120, True, "nota " & Chave)
            Insira(Conexao, Jan, "C", New Date(1990, 1, 31, 23, 59, 59), 987601, TipoDeLigacao.ChamadaNaoAtendida, "77" & Fone1, 30, False, "")
            Insira(Conexao, Jan, "D", New Date(1990, 1, 5, 8, 0, 0), 987602, TipoDeLigacao.ChamadaSemIdentificacao, "", 10, False, "")
            Insira(Conexao, Jan, "E", New Date(1990, 1, 12, 9, 0, 0), 987601, TipoDeLigacao.ChamadaRecebida, Fone1, 5, False, "")
            ' Insira has no deleted flag, so E is marked afterwards. Searches keep only deletada =
            ' 0, so E never shows.
            UtilBancoDeDados.CrieComando(Conexao, "UPDATE " & Jan & " SET deletada = 1 WHERE arquivo = @p0", Prefixo & "E.wav").ExecuteNonQuery()
            ' F starts exactly at the exclusive end that a 31 January search uses,
            ' DataFim.Date.AddDays(1), so January searches leave it out.
            Insira(Conexao, Fev, "F", New Date(1990, 2, 1, 0, 0, 0), 987601, TipoDeLigacao.ChamadaRecebida, Fone1, 5, False, "")
            Insira(Conexao, "ligacao", "G", New Date(1990, 2, 2, 0, 0, 0), 987602, TipoDeLigacao.ChamadaEfetuada, Fone2, 5, False, "")
            ' Only 987601 gets a user; ContatosEUsuariosDoCanal checks that 987602 has none.
            UtilBancoDeDados.CrieComando(Conexao, "INSERT INTO usuario_canal (canal, nome) VALUES (987601, @p0)", Usuario).ExecuteNonQuery()
            UtilBancoDeDados.CrieComando(Conexao, "INSERT INTO contato (nome, telefone) VALUES (@p0, @p1)", Contato, Fone1).ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Insira(ByVal Conexao As DbConnection, ByVal Tabela As String, ByVal Letra As String, ByVal Inicio As Date, ByVal Canal As Integer,
                       ByVal Tipo As TipoDeLigacao, ByVal Bina As String, ByVal Duracao As Integer, ByVal Importante As Boolean, ByVal Obs As String)
        ' The end is Inicio plus Duracao seconds, in both the date and the hour fields. Contact
        ' and user names are stored empty, so any name a search returns comes from its lookups.
        UtilBancoDeDados.InsiraLigacao(Conexao, Tabela, New Ligacao("", Prefixo & Letra & ".wav", Canal, Tipo, Bina, New List(Of Contato), Obs, "", 1,
                                                                     Inicio, Inicio.AddSeconds(Duracao), Inicio, Inicio.AddSeconds(Duracao), Duracao, Importante, False, "", 0, "", ""))
    End Sub

    ''' <summary>The letters of this fixture's calls in the list, in its order.</summary>
    Public Function Letras(ByVal Lista As List(Of Ligacao)) As String
        ' Paths without this fixture's prefix are skipped and letters keep list order: Prefixo &
        ' "D.wav" then Prefixo & "A.wav" give "DA", and an empty list gives "".
        Return String.Concat(Lista.Where(Function(l) l.NomeDoArquivo.StartsWith(Prefixo)).Select(Function(l) l.NomeDoArquivo.Substring(Prefixo.Length, 1)))
    End Function

    ''' <summary>
    ''' xUnit disposes the class fixture once, after all of TestesCyvaVia's tests.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Limpe()
    End Sub

    ''' <summary>Removes what this or an interrupted earlier run stored.</summary>
    Private Sub Limpe()
        NovaPastaDeDados()
        Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
            ' Month tables are dropped whole on the next line, so only the total table needs its
            ' rows deleted by path.
            UtilBancoDeDados.CrieComando(Conexao, "DELETE FROM ligacao WHERE arquivo LIKE '/tmp/cyvavia-%'").ExecuteNonQuery()
            UtilBancoDeDados.CrieComando(Conexao, "DROP TABLE IF EXISTS ligacao_199001, ligacao_199002").ExecuteNonQuery()
            UtilBancoDeDados.CrieComando(Conexao, "DELETE FROM usuario_canal WHERE canal IN (987601, 987602)").ExecuteNonQuery()
            UtilBancoDeDados.CrieComando(Conexao, "DELETE FROM contato WHERE nome LIKE 'CyvaVia contato %'").ExecuteNonQuery()
        End Using
    End Sub

End Class

''' <summary>
''' xUnit builds one LigacoesDeTeste for the class and passes it to each test's constructor, while
''' every test gets a new instance and so its own Dados folder.
''' </summary>
Public Class TestesCyvaVia
    Implements IClassFixture(Of LigacoesDeTeste)

    Private ReadOnly L As LigacoesDeTeste
    Private ReadOnly Servico As New ServicoDePesquisaDeLigacao
    Private ReadOnly Dados As String = LigacoesDeTeste.NovaPastaDeDados()
    Private ReadOnly Jan1 As New Date(1990, 1, 1), Jan31 As New Date(1990, 1, 31)

    Public Sub New(ByVal Ligacoes As LigacoesDeTeste)
        L = Ligacoes
    End Sub

    <Fact>
    Public Sub Dialogo_GravaCaminhoETipoDeBancoELeDeVolta()
        Dim Config As ConfiguracaoGravacao = New ServicoDeConfiguracaoGeral().ObtenhaConfiguracaoDeGravacao
        Dim Pasta As String = Directory.CreateDirectory(Path.Combine(Dados, "grv")).FullName
        Assert.False(UtilDiretorio.DiretorioEhValido(""))
        Assert.False(UtilDiretorio.DiretorioEhValido(Path.Combine(Pasta, "nao_existe")))
        Assert.True(UtilDiretorio.DiretorioEhValido(Pasta))
        Config.CaminhoArquivoDeAudio = Pasta
        Call New ServicoDeConfiguracaoGeral().GraveConfiguracaoDeGravacao(Config)
        ServicoDeConfiguracaoBancoDeDados.GraveConfiguracaoBancoDeDados(New ConfiguracaoBancoDeDados(TipoDeBanco.SqlServer, ""))

        Dim Lida As ConfiguracaoGravacao = New ServicoDeConfiguracaoGeral().ObtenhaConfiguracaoDeGravacao
        Assert.Equal(Pasta, Lida.CaminhoArquivoDeAudio)
        Assert.Equal(Config.TempoDuracaoMaximaGravacao, Lida.TempoDuracaoMaximaGravacao)
        ' 3 is the value of TipoDeBanco.SqlServer, the type written above.
        Assert.Equal(3, CInt(ServicoDeConfiguracaoBancoDeDados.ObtenhaConfiguracaoBancoDeDados().TipoBanco))
    End Sub

    <Fact>
    Public Sub PesquisaAvancada_PeriodoInteiroSemApagadasEComFiltros()
        ' Total and month tables, oldest first; the deleted E and February's F are left out, and
        ' C at 23:59:59 of the last day is in.
        Dim Todas As List(Of Ligacao) = Servico.PesquiseLigacoes(Jan1, Jan31, False, False, False, False, "", 0, 0)
        ' Starts are D on the 5th, A the 10th, B the 15th and C the 31st. Pesquise merges the
        ' total and month tables and sorts by start, so B from the total table lands between A and
        ' C.
        Assert.Equal("DABC", L.Letras(Todas))
        Dim A As Ligacao = Todas.First(Function(x) x.NomeDoArquivo.EndsWith("A.wav"))
        ' These names were stored empty and are filled from channel 987601's user and from the
        ' contact whose phone equals A's caller ID.
        Assert.Equal(L.Usuario, A.NomeDoUsuarioDoCanal)
        Assert.Equal(L.Contato, A.NomeDoContato)

        ' tipo IN (1) gives A alone, E being deleted and F outside the period; adding NaoAtendida
        ' also lets in C.
        Assert.Equal("A", L.Letras(Servico.PesquiseLigacoes(Jan1, Jan31, True, False, False, False, "", 0, 0)))
        Assert.Equal("AC", L.Letras(Servico.PesquiseLigacoes(Jan1, Jan31, True, False, True, False, "", 0, 0)))
        Assert.Equal("B", L.Letras(Servico.PesquiseLigacoes(Jan1, Jan31, False, False, False, True, "", 0, 0)))
        ' Substring(3) drops "66" and one random digit, and the LIKE with % on both sides still
        ' finds B's caller ID.
        Assert.Equal("B", L.Letras(Servico.PesquiseLigacoes(Jan1, Jan31, False, False, False, False, L.Fone2.Substring(3), 0, 0)))
        Assert.Equal("AC", L.Letras(Servico.PesquiseLigacoes(Jan1, Jan31, False, False, False, False, "", 987601, 0)))
        Dim Contato As Contato = Servico.ObtenhaContatos(L.Contato).Single()
        Assert.Equal(L.Fone1, Contato.Telefone)
        ' The caller ID must equal the contact's phone, so C's "77" & Fone1 is out.
        Assert.Equal("A", L.Letras(Servico.PesquiseLigacoes(Jan1, Jan31, False, False, False, False, "", 0, Contato.CodigoDoContato)))
        ' Filters are joined by AND, and no call is on 987602 with Fone1 as its caller ID.
        Assert.Equal("", L.Letras(Servico.PesquiseLigacoes(Jan1, Jan31, False, False, False, False, "", 987602, Contato.CodigoDoContato)))
    End Sub

    <Fact>
    Public Sub PesquisaGeral_PorNotaUsuarioContatoECanal()
        Assert.Equal("B", L.Letras(Servico.PesquiseLigacoes("nota " & L.Chave)))
        ' The general search has no period, so February's F joins A and C, the calls of the user's
        ' channel.
        Assert.Equal("ACF", L.Letras(Servico.PesquiseLigacoes(L.Usuario)))
        ' The phone must match exactly, giving A and F but not C.
        Assert.Equal("AF", L.Letras(Servico.PesquiseLigacoes(L.Contato)))
        Assert.Equal("BG", L.Letras(Servico.PesquiseLigacoes(L.Fone2)))
        ' The trimmed text parses as 987602, so canal = 987602 selects D, B and G, sorted by
        ' start.
        Assert.Equal("DBG", L.Letras(Servico.PesquiseLigacoes(" 987602 ")))
    End Sub

    <Fact>
    Public Sub PesquisaPorLegenda_UmTipoNoPeriodo()
        Assert.Equal("A", L.Letras(Servico.PesquiseLigacoesPorLegenda(Jan1, Jan31, True, False, False, False, False, False)))
        Assert.Equal("B", L.Letras(Servico.PesquiseLigacoesPorLegenda(Jan1, Jan31, False, True, False, False, False, False)))
        Assert.Equal("C", L.Letras(Servico.PesquiseLigacoesPorLegenda(Jan1, Jan31, False, False, True, False, False, False)))
        Assert.Equal("D", L.Letras(Servico.PesquiseLigacoesPorLegenda(Jan1, Jan31, False, False, False, True, False, False)))
        Assert.Equal("B", L.Letras(Servico.PesquiseLigacoesPorLegenda(Jan1, Jan31, False, False, False, False, True, False)))
        ' Only B has a note; Insira stored "" for the rest.
        Assert.Equal("B", L.Letras(Servico.PesquiseLigacoesPorLegenda(Jan1, Jan31, False, False, False, False, False, True)))
    End Sub

    <Fact>
    Public Sub MarcaImportanteESalvaNota_NaTabelaQueGuardaALigacao()
        ' F is in a month table, G in the total table.
        Dim Fev As New Date(1990, 2, 1), Fev2 As New Date(1990, 2, 2)
        ' AtualizeLigacao runs the UPDATE on every call table, so F's month table and G's total
        ' table both change.
        Servico.MarqueImportante(L.Prefixo & "F.wav", True)
        Servico.MarqueImportante(L.Prefixo & "G.wav", True)
        Servico.SalveObservacao(L.Prefixo & "G.wav", "retornar")
        ' The end bound is midnight of 3 February, so F and G are both inside.
        Assert.Equal("FG", L.Letras(Servico.PesquiseLigacoesPorLegenda(Fev, Fev2, False, False, False, False, True, False)))
        Dim ComNota As List(Of Ligacao) = Servico.PesquiseLigacoesPorLegenda(Fev, Fev2, False, False, False, False, False, True)
        Assert.Equal("G", L.Letras(ComNota))
        Assert.Equal("retornar", ComNota.Last().Observacao)
        ' F is unmarked again, while G keeps its mark and note, which no other assertion uses.
        Servico.MarqueImportante(L.Prefixo & "F.wav", False)
        Assert.Equal("G", L.Letras(Servico.PesquiseLigacoesPorLegenda(Fev, Fev2, False, False, False, False, True, False)))
    End Sub

    <Fact>
    Public Sub ContatosEUsuariosDoCanal()
        Assert.Equal(L.Usuario, Servico.ObtenhaUsuariosDoCanal(L.Chave).Single().NomeDoUsuario)
        Assert.Equal(L.Usuario, UtilUsuarioCanal.ObtenhaUsuarioCanal(987601).NomeDoUsuario)
        ' 987602 has no usuario_canal row, so FirstOrDefault gives Nothing.
        Assert.Null(UtilUsuarioCanal.ObtenhaUsuarioCanal(987602))
    End Sub

    <Fact>
    Public Sub Relatorio_ContagensTemposEPercentuais()
        Dim Nova = Function(Canal As Integer, Tipo As TipoDeLigacao, Segundos As Integer) New Ligacao With {.NumeroDoCanal = Canal, .TipoLigacao = Tipo, .LigacaoDuracao = Segundos}
        Dim Lista As New List(Of Ligacao) From {
            Nova(1, TipoDeLigacao.LigacaoFeita, 60), Nova(1, TipoDeLigacao.ChamadaEfetuada, 30), Nova(2, TipoDeLigacao.ChamadaRecebida, 90000),
            Nova(1, TipoDeLigacao.ChamadaPerdida, 0), Nova(2, TipoDeLigacao.LigacaoParaModem, 10)}
        ' Channel 0 counts every call; a channel number keeps only that channel's calls, three for
        ' channel 1.
        Dim Todos As New RelatorioGeralDeGravacoes(Lista, 0)
        ' LigacaoFeita and ChamadaEfetuada share value 2, and ChamadaPerdida equals
        ' ChamadaNaoAtendida, so made counts 2 and missed counts 1. The modem call counts only in
        ' the total.
        Assert.Equal({5, 2, 1, 1, 0}, {Todos.QtdeTotalGravacoes, Todos.QtdeTotalEfetuadas, Todos.QtdeTotalRecebidas, Todos.QtdeTotalNaoAtendida, Todos.QtdeTotalSemIdentificacao})
        ' 60 + 30 + 90000 + 0 + 10 = 90100 s, and the made calls give 60 + 30 = 90 s.
        Assert.Equal(TimeSpan.FromSeconds(90100), Todos.TempoTotalLigacoes)
        Assert.Equal(TimeSpan.FromSeconds(90), Todos.TempoTotalLigacoesEfetuadas)
        Assert.Equal(TimeSpan.FromSeconds(90000), Todos.TempoTotalLigacoesRecebidas)
        Assert.Equal(TimeSpan.Zero, Todos.TempoTotalLigacoesSemIdent)
        ' 2 made of 5 is 40% and 1 missed of 5 is 20%. The expected strings use the same "0.00"
        ' pattern, so their decimal separator follows the current culture.
        Assert.Equal((40.0).ToString("0.00") & "%", Todos.PercentualChamadasFeitasFormatadoTotal)
        Assert.Equal((20.0).ToString("0.00") & "%", Todos.PercentualChamadasPerdidasTotal)

        Dim Canal1 As New RelatorioGeralDeGravacoes(Lista, 1)
        Assert.Equal(3, Canal1.QtdeTotalGravacoes)
        ' 2 made of 3 calls is 66.666…, rounded to 66.67.
        Assert.Equal((66.67).ToString("0.00") & "%", Canal1.PercentualChamadasFeitasFormatadoTotal)
        Assert.Equal((0.0).ToString("0.00") & "%", New RelatorioGeralDeGravacoes(Lista, 3).PercentualChamadasRecebidasFormatadoTotal)
    End Sub

    <Fact>
    Public Sub Pdfs_SimplesECompletoDaUltimaPesquisa()
        Dim Imagem As String = Path.Combine(Dados, "cabecalho.png")
        ' Writes the fixed bytes as the header image that GerarPDF takes.
        File.WriteAllBytes(Imagem, Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNkaPhfDwAFfAJ/k2XyFwAAAABJRU5ErkJggg=="))
        Dim Lista As List(Of Ligacao) = UtilPesquisaDeLigacao.GuardeUltimaPesquisa(Servico.PesquiseLigacoes(Jan1, Jan31, False, False, False, False, "", 0, 0))
        Dim Simples As String = Path.Combine(Dados, "simples.pdf"), Completo As String = Path.Combine(Dados, "completo.pdf")

        Call New GerarPDF(Imagem).GereArquivoPDFSimples(Simples, New RelatorioGeralDeGravacoes(Lista, 987601), Jan1, Jan31)
        Call New GerarPDF(Imagem).GereArquivoPdfCompleto(Completo, New RelatorioGeralDeGravacoes(Lista, 0), Jan1, Jan31)

        ' Channel 987601 holds A (received, 60 s) and C (missed, 30 s): half each, and its user's name.
        Dim TextoSimples As String = TextoDoPdf(Simples)
        Assert.Contains(L.Usuario, TextoSimples)
        ' A's 60 s plus C's 30 s = 90 s = 00:01:30, and one received of two calls is 50%.
        Assert.Contains("(00:01:30)", TextoSimples)
        Assert.Contains("(" & (50.0).ToString("0.00") & "%)", TextoSimples)
        ' One row a call of the last search: D's channel has no user, B's phone and duration.
        Dim TextoCompleto As String = TextoDoPdf(Completo)
        Assert.Contains("(Todos)", TextoCompleto)
        Assert.Contains("(Canal 987602)", TextoCompleto)
        Assert.Contains("(" & L.Fone2 & ")", TextoCompleto)
        Assert.Contains("(00:02:00)", TextoCompleto)
        ' A total of a day or more keeps its whole days in the hours.
        Dim Longa As New List(Of Ligacao) From {New Ligacao With {.NumeroDoCanal = 1, .TipoLigacao = TipoDeLigacao.ChamadaRecebida, .LigacaoDuracao = 90061}}
        Dim Longo As String = Path.Combine(Dados, "longo.pdf")
        Call New GerarPDF(Imagem).GereArquivoPDFSimples(Longo, New RelatorioGeralDeGravacoes(Longa, 0), Jan1, Jan31)
        Assert.Contains("(25:01:01)", TextoDoPdf(Longo))
    End Sub

    ''' <summary>The first page's content stream, whose text shows as (string) Tj.</summary>
    Private Function TextoDoPdf(ByVal Arquivo As String) As String
        Dim Leitor As New iTextSharp.text.pdf.PdfReader(Arquivo)
        ' Turns the page's raw content bytes into a string with that code page so Assert.Contains
        ' can find the literal "(…)" strings; later pages aren't read.
        Return Text.Encoding.GetEncoding(28591).GetString(Leitor.GetPageContent(1))
    End Function

End Class
