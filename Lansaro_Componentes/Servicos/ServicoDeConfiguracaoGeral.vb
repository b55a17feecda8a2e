Namespace Servicos

    ''' <summary>The recording settings, in xml/configuracao_gravacao.xml (defaults when absent).</summary>
    Public Class ServicoDeConfiguracaoGeral

        Private Const ARQUIVO As String = "configuracao_gravacao.xml"

        Public Function ObtenhaConfiguracaoDeGravacao() As ConfiguracaoGravacao
            ' The file is read again on every call with nothing cached, so a change that
            ' GraveConfiguracaoDeGravacao saves is seen by the next call.
            Dim Config As ConfiguracaoGravacao = UtilArquivoXml.ObtenhaObjetoDoXml(UtilArquivoXml.ObtenhaCaminhoXml(ARQUIVO), GetType(ConfiguracaoGravacao))
            ' An absent file yields a ConfiguracaoGravacao with its constructor's defaults.
            Return If(Config, New ConfiguracaoGravacao())
        End Function

        Public Sub GraveConfiguracaoDeGravacao(ByVal Config As ConfiguracaoGravacao)
            UtilArquivoXml.GraveObjetoNoXml(UtilArquivoXml.ObtenhaCaminhoXml(ARQUIVO), Config)
        End Sub

    End Class

End Namespace
