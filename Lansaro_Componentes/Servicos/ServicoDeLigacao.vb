Namespace Servicos

    ''' <summary>
    ''' The recorders' calls: each product's in-progress entries (xml/ligacoes_em_curso_&lt;produto&gt;.xml)
    ''' and the finished calls waiting for the database, one file each in xml/LigacoesPendentes.
    ''' </summary>
    Public Class ServicoDeLigacao

        Private Const PREFIXO_EM_CURSO As String = "ligacoes_em_curso_"

        Public Shared Function ObtenhaDiretorioLigacoesPendentes() As String
            Return Directory.CreateDirectory(UtilArquivoXml.ObtenhaCaminhoXml("LigacoesPendentes")).FullName
        End Function

        ''' <summary>Every in-progress entry of the product, or of every product for 0.</summary>
        Public Function ObtenhaListaLigacaoEmCurso(ByVal Produto As Integer) As List(Of LigacaoEmAndamento)
            Dim Lista As New List(Of LigacaoEmAndamento)
            Dim Padrao As String = PREFIXO_EM_CURSO & If(Produto = 0, "*", Produto.ToString()) & ".xml"
            For Each Arquivo As String In Directory.GetFiles(UtilDiretorio.ObtenhaDiretorioXmlConfiguracao(), Padrao)
                Lista.AddRange(UtilArquivoXml.ObtenhaObjetoDoXml(Arquivo, GetType(List(Of LigacaoEmAndamento))))
            Next
            Return Lista
        End Function

        Public Sub RegistreListaLigacaoEmCurso(ByVal Produto As Integer, ByVal Lista As List(Of LigacaoEmAndamento), ByVal Complemento As String)
            UtilArquivoXml.GraveObjetoNoXml(UtilArquivoXml.ObtenhaCaminhoXml(PREFIXO_EM_CURSO & Produto & ".xml"), Lista)
        End Sub

        ''' <summary>
        ''' Registers the call held by an in-progress entry of a recorder that stopped: its recording,
        ''' already finalized as .wav, becomes a pending call, and the entry no longer holds it.
        ''' </summary>
        Public Sub RegistreLigacaoEmAndamento(ByVal LigacaoEmAndamento As LigacaoEmAndamento)
            If Not LigacaoEmAndamento.ChamadaEmMemoria Then Exit Sub
            Dim NomeWav As String = Path.ChangeExtension(LigacaoEmAndamento.NomeDoArquivo, ".wav")
            If File.Exists(NomeWav) Then
                Dim Duracao As Integer = CInt((New FileInfo(NomeWav).Length - UtilArquivoWavLansaro.TAMANHO_CABECALHO) \ UtilArquivoWavLansaro.AMOSTRAS_POR_SEGUNDO)
                Dim Ligacao As New Ligacao("", NomeWav, LigacaoEmAndamento.Canal, LigacaoEmAndamento.TipoDeLigacao, LigacaoEmAndamento.Bina, New List(Of Contato), "",
                                           LigacaoEmAndamento.SerialDoHardWare, LigacaoEmAndamento.SoftwareGerador, LigacaoEmAndamento.DataDeInicio, LigacaoEmAndamento.DataDeInicio.AddSeconds(Duracao),
                                           LigacaoEmAndamento.DataDeInicio, LigacaoEmAndamento.DataDeInicio.AddSeconds(Duracao), Duracao, False, False, "", LigacaoEmAndamento.Ocorrencia, "", "")
                CadastreLigacao(LigacaoEmAndamento.SoftwareGerador, Ligacao, "")
            End If
            Dim Lista As List(Of LigacaoEmAndamento) = ObtenhaListaLigacaoEmCurso(LigacaoEmAndamento.SoftwareGerador)
            For Each Entrada As LigacaoEmAndamento In Lista.Where(Function(l) l.NomeDoArquivo = LigacaoEmAndamento.NomeDoArquivo)
                Entrada.ChamadaEmMemoria = False
            Next
            RegistreListaLigacaoEmCurso(LigacaoEmAndamento.SoftwareGerador, Lista, "")
        End Sub

        ''' <summary>Writes a finished call as a pending call; PelbeRo takes it to the database.</summary>
        Public Sub CadastreLigacao(ByVal Produto As Integer, ByVal Ligacao As Ligacao, ByVal Complemento As String)
            Dim Nome As String = Now.ToString("yyyyMMddHHmmssfff") & "_" & Guid.NewGuid().ToString("N") & ".xml"
            UtilArquivoXml.GraveObjetoNoXml(Path.Combine(ObtenhaDiretorioLigacoesPendentes(), Nome), Ligacao)
        End Sub

    End Class

End Namespace
