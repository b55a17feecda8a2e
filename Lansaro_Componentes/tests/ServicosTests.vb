<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The settings and XML records the programs share through the data folder.</summary>
Public Class ServicosTests

    ''' <summary>
    ''' Every test gets its own empty data folder under temp. The variable is process-wide, so test
    ''' parallelization is turned off for the assembly.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("LANSARO_DADOS", Path.Combine(Path.GetTempPath(), "lansaro_" & Guid.NewGuid().ToString("N")))
    End Sub

    <Fact>
    Public Sub ConfiguracoesAusentesDaoOsPadroesESalvasVoltamComoForam()
        Dim Servico As New ServicoDeConfiguracaoGeral()
        ' With nothing saved yet, the audio path defaults to Gravacoes inside the data folder.
        Assert.Equal(Path.Combine(UtilDiretorio.ObtenhaDiretorioDeDados(), "Gravacoes"), Servico.ObtenhaConfiguracaoDeGravacao.CaminhoArquivoDeAudio)
        Servico.GraveConfiguracaoDeGravacao(New ConfiguracaoGravacao With {.CaminhoArquivoDeAudio = "/srv/gravacoes", .TempoDuracaoMaximaGravacao = 30})
        Assert.Equal("/srv/gravacoes", Servico.ObtenhaConfiguracaoDeGravacao.CaminhoArquivoDeAudio)
        Assert.Equal(30, Servico.ObtenhaConfiguracaoDeGravacao.TempoDuracaoMaximaGravacao)

        ' Database settings go through shared methods, and a fresh folder reports MySql.
        Assert.Equal(TipoDeBanco.MySql, ServicoDeConfiguracaoBancoDeDados.ObtenhaConfiguracaoBancoDeDados().TipoBanco)
        ServicoDeConfiguracaoBancoDeDados.GraveConfiguracaoBancoDeDados(New ConfiguracaoBancoDeDados(TipoDeBanco.SqlServer, ""))
        Assert.Equal(TipoDeBanco.SqlServer, ServicoDeConfiguracaoBancoDeDados.ObtenhaConfiguracaoBancoDeDados().TipoBanco)
    End Sub

    <Fact>
    Public Sub ConexaoDeHardwareEhUmaPorProdutoESerial()
        Dim Servico As New ServicoDeConexaoDeHardware()
        Servico.GraveConexaoHardware(New ConexaoDeHardware(ProdutosLansaro.Monolinha, "A1", "/dev/ttyUSB0", Now, True))
        Servico.GraveConexaoHardware(New ConexaoDeHardware(ProdutosLansaro.GravadorE1, "A1", "/dev/ttyUSB1", Now, True))
        ' This repeats Monolinha with serial A1 but marks it disconnected, so it replaces the
        ' first record. Two records remain, and only GravadorE1 is connected.
        Servico.GraveConexaoHardware(New ConexaoDeHardware(ProdutosLansaro.Monolinha, "A1", "/dev/ttyUSB0", Now, False))
        Assert.Equal(2, Servico.ObtenhaConexoesDeHardware().Count)
        Assert.Equal(ProdutosLansaro.GravadorE1, Assert.Single(Servico.ObtenhaHardwaresConectados()).ProdutoLansaro)
    End Sub

    <Fact>
    Public Sub LigacoesEmCursoSaoLidasPorProdutoOuTodasComZero()
        Dim Servico As New ServicoDeLigacao()
        Servico.RegistreListaLigacaoEmCurso(1, New List(Of LigacaoEmAndamento) From {UtilLigacaoEmAndamento.ObtenhaNovaLigacao(1, 1, False)}, "")
        Servico.RegistreListaLigacaoEmCurso(3, New List(Of LigacaoEmAndamento) From {UtilLigacaoEmAndamento.ObtenhaNovaLigacao(3, 1, False), UtilLigacaoEmAndamento.ObtenhaNovaLigacao(3, 2, False)}, "")
        ' Product 0 means all products, so 1 entry plus 2 entries gives 3.
        Assert.Equal(3, Servico.ObtenhaListaLigacaoEmCurso(0).Count)
        Assert.All(Servico.ObtenhaListaLigacaoEmCurso(3), Sub(l) Assert.Equal(3, l.SoftwareGerador))
        ' Registering product 3 left product 1's single entry untouched.
        Assert.Single(Servico.ObtenhaListaLigacaoEmCurso(1))
    End Sub

End Class
