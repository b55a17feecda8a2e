' Every three seconds, a timer reads the executables that the service manager lists and starts
' each one that has no running process, launching it from the application directory. Before the
' launch, the WAV file tied to that executable is finalized. In-progress calls whose generating
' software matches the executable's product are then registered again through a call service.
' After the launch, an occurrence is recorded for that product if a process with the name is now
' running. On the first pass, while _EhPrimeiraExecucao is still True, no occurrence is recorded.
Imports System.Timers
Imports Lansaro_Componentes.Utilidades
Imports System.IO
Imports Lansaro_Componentes.Servicos
Imports Lansaro_Componentes.ObjetosDeNegocio

Public Class GerenteDeVerificacaoDeExecutaveis

    Dim _TimerExecutaveis As Timers.Timer = Nothing
    ''' <summary>
    ''' Set to False in the Finally of the first pass, even if that pass threw, so occurrences are
    ''' recorded only from the second pass onward.
    ''' </summary>
    Dim _EhPrimeiraExecucao As Boolean = True
    Public Sub New()
        UtilLog.GereLog("Iniciando gerenciador de executáveis.")
        CrieTimerVerificacaoExecutaveis()
    End Sub

    Private Sub CrieTimerVerificacaoExecutaveis()
        ' The interval is 3000 ms, three seconds, and the timer keeps firing because AutoReset is
        ' left at its default of True.
        _TimerExecutaveis = New Timers.Timer(3000)
        AddHandler _TimerExecutaveis.Elapsed, AddressOf MonitoreExecutaveisLansaro
        _TimerExecutaveis.Start()
    End Sub

    Private Sub MonitoreExecutaveisLansaro()
        Try
            ' Stopping the timer keeps further ticks from piling up while a slow pass is still
            ' walking the list.
            _TimerExecutaveis.Stop()
            MonitoreExeLansaro()
        Catch ex As Exception
            ' An exception from any executable ends the rest of the pass, and the remaining
            ' entries are checked only on the next tick.
            Lansaro_Componentes.Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
        Finally
            ' Restarting in Finally means a failing pass never stops monitoring.
            _TimerExecutaveis.Start()
            _EhPrimeiraExecucao = False
        End Try

    End Sub

    Private Sub MonitoreExeLansaro()
        Dim ListaArquivosParaMonitoramento As List(Of Lansaro_Componentes.ObjetosDeNegocio.ArquivoExeParaMonitoramento) = UtilServicos.ObtenhaServicoDeGerenciadorDeServicos.ObtenhaArquivosExeParaMonitoramento()
        For Each ArquivoParaMonitoramento As Lansaro_Componentes.ObjetosDeNegocio.ArquivoExeParaMonitoramento In ListaArquivosParaMonitoramento
            ' The check matches by process name only, so any process with that name counts as
            ' running, whatever its path.
            If (Not ArquivoEstaEmExecucao(ArquivoParaMonitoramento.NomeDoArquivo)) Then
                ExecuteArquivo(ArquivoParaMonitoramento.NomeDoArquivo)
            End If
        Next
    End Sub

    Private Sub ExecuteArquivo(ByVal NomeArquivo As String)
        ' Names are resolved relative to the application directory, and a listed file that does
        ' not exist there is skipped without any log.
        Dim Arquivo = New FileInfo(Path.Combine(Lansaro_Componentes.Utilidades.UtilDiretorio.ObtenhaDiretorioDaAplicacao(), NomeArquivo))
        If (Arquivo.Exists) Then
            ' The calls are finalized before the new process starts, and the occurrence is
            ' recorded only after Process.Start returns.
            FinalizeLigacoesEmCursoPorFechamentoSoftGravacao(Arquivo.Name)
            Process.Start(Arquivo.FullName)
            GereOcorrenciaFechamentoSoftwareGravacao(Arquivo.Name)
        End If
    End Sub

    Private Sub FinalizeLigacoesEmCursoPorFechamentoSoftGravacao(NomeArquivo As String)
        UtilArquivoWavLansaro.FinalizeArquivoWavFechamentoDoSoftGravacao(NomeArquivo)
        Dim SrvLigacao As New ServicoDeLigacao
        Dim ListaLigacoesEmAndamento As List(Of LigacaoEmAndamento) = UtilServicos.ObtenhaServicoDeLigacao.ObtenhaListaLigacaoEmCurso(0)
        ' An unknown file name yields 0, so only calls whose SoftwareGerador equals 0 would be
        ' registered again.
        Dim IdProd As Integer = ObtenhaProdutoPeloNomeDoArquivoExe(NomeArquivo)
        For Each LigacaoEmAndamento As LigacaoEmAndamento In ListaLigacoesEmAndamento
            If IdProd.Equals(LigacaoEmAndamento.SoftwareGerador) Then
                SrvLigacao.RegistreLigacaoEmAndamento(LigacaoEmAndamento)
            End If
        Next
    End Sub

    Private Sub GereOcorrenciaFechamentoSoftwareGravacao(ByVal NomeArquivo As String)
        ' The check runs right after Process.Start, so it depends on the new process already being
        ' visible by name.
        If (ArquivoEstaEmExecucao(NomeArquivo)) AndAlso Not _EhPrimeiraExecucao Then
            Dim Prod As Integer = ObtenhaProdutoPeloNomeDoArquivoExe(NomeArquivo)
            ' A product with no case here, such as GravadorAnalogico or the 0 returned for an
            ' unknown name, throws after its process was already started, and
            ' MonitoreExecutaveisLansaro logs the exception.
            Select Case Prod
                Case Lansaro_Componentes.Enumeradores.ProdutosLansaro.GravadorMonoUsb
                    UtilServicos.ObtenhaServicoOcorrencia.RegistreOcorrencia(New Lansaro_Componentes.ObjetosDeNegocio.Ocorrencia(Lansaro_Componentes.Enumeradores.ListaOcorrencias.GravacaoFinalizada, Prod, "", Now, Now, 0))
                Case Lansaro_Componentes.Enumeradores.ProdutosLansaro.GravadorMultiLinhas
                    UtilServicos.ObtenhaServicoOcorrencia.RegistreOcorrencia(New Lansaro_Componentes.ObjetosDeNegocio.Ocorrencia(Lansaro_Componentes.Enumeradores.ListaOcorrencias.PlacaAdicionada, Prod, "", Now, Now, 0))
                Case Lansaro_Componentes.Enumeradores.ProdutosLansaro.GravadorE1
                    UtilServicos.ObtenhaServicoOcorrencia.RegistreOcorrencia(New Lansaro_Componentes.ObjetosDeNegocio.Ocorrencia(Lansaro_Componentes.Enumeradores.ListaOcorrencias.MudancaDeEstado, Prod, "", Now, Now, 0))
                Case Lansaro_Componentes.Enumeradores.ProdutosLansaro.GravadorVoip
                    UtilServicos.ObtenhaServicoOcorrencia.RegistreOcorrencia(New Lansaro_Componentes.ObjetosDeNegocio.Ocorrencia(Lansaro_Componentes.Enumeradores.ListaOcorrencias.PlacaRemovida, Prod, "", Now, Now, 0))
                Case Else
                    Throw New ApplicationException("Ocorrencia de fechamento do software de gravação não implementada para este produto: " & Prod)
            End Select
        End If
    End Sub

    Private Function ObtenhaProdutoPeloNomeDoArquivoExe(ByVal Nome As String) As Integer
        ' The match is exact and case-sensitive on the file name with its extension. For example,
        ' "solrevex.exe" falls through and returns 0.
        Select Case Nome
            Case "SolreVex.exe"
                Return Lansaro_Componentes.Enumeradores.ProdutosLansaro.GravadorMonoUsb
            Case "Lansaro_Gravador_Multilinhas.exe"
                Return Lansaro_Componentes.Enumeradores.ProdutosLansaro.GravadorMultiLinhas
            Case "Lansaro_Gravador_E1.exe"
                Return Lansaro_Componentes.Enumeradores.ProdutosLansaro.GravadorE1
            Case "Lansaro_Gravador_Analogico.exe"
                Return Lansaro_Componentes.Enumeradores.ProdutosLansaro.GravadorAnalogico
            Case "Lansaro_Gravador_Voip.exe"
                Return Lansaro_Componentes.Enumeradores.ProdutosLansaro.GravadorVoip

        End Select
        Return 0
    End Function

    Private Function ArquivoEstaEmExecucao(ByVal Arquivo As String) As Boolean
        Dim Processos() As Process
        Dim Quantidade As Integer
        ' GetProcessesByName takes the name without its extension. For example,
        ' "Lansaro_Gravador_E1.exe" becomes "Lansaro_Gravador_E1". Every ".exe" in the name is
        ' removed, not only the last one.
        Processos = Process.GetProcessesByName(Trim(Arquivo.Replace(".exe", "")))
        Quantidade = Processos.Count()
        ' True when at least one process with that name exists.
        Return Quantidade > 0
    End Function

End Class
