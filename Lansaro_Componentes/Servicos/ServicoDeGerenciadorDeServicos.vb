Namespace Servicos

    ''' <summary>
    ''' What PelbeRo's watchdog keeps running: the executables listed in
    ''' xml/executaveis_monitorados.xml (a list of ArquivoExeParaMonitoramento, written by hand).
    ''' </summary>
    Public Class ServicoDeGerenciadorDeServicos

        Private Const ARQUIVO As String = "executaveis_monitorados.xml"

        ''' <summary>The listed executables; an empty list while the file is absent.</summary>
        Public Function ObtenhaArquivosExeParaMonitoramento() As List(Of ArquivoExeParaMonitoramento)
            Dim Lista As List(Of ArquivoExeParaMonitoramento) = UtilArquivoXml.ObtenhaObjetoDoXml(UtilArquivoXml.ObtenhaCaminhoXml(ARQUIVO), GetType(List(Of ArquivoExeParaMonitoramento)))
            Return If(Lista, New List(Of ArquivoExeParaMonitoramento))
        End Function

    End Class

End Namespace
