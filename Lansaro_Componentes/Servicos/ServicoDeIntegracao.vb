Imports System.Net.Sockets

Namespace Servicos

    ''' <summary>
    ''' Tells an integrated system of the recorder's events: one UDP datagram per event,
    ''' "&lt;EVENTO&gt;;&lt;produto&gt;;&lt;canal&gt;;&lt;dado&gt;", to the endpoint in xml/integracao.xml (none while it is absent).
    ''' </summary>
    Public Class ServicoDeIntegracao

        ''' <summary>
        ''' The product of every message this instance sends, written as its integer value in the
        ''' second field.
        ''' </summary>
        Private ReadOnly _Produto As ProdutosLansaro

        Public Sub New(ByVal Produto As ProdutosLansaro)
            _Produto = Produto
        End Sub

        Public Sub EnvieMsgErro()
            ' An error has channel 0 and empty data, so its message ends in a separator:
            ' "ERRO;<product>;0;".
            EnvieMsg("ERRO", 0, "")
        End Sub

        Public Sub EnvieMsgBinaRecebida(ByVal Canal As Integer, ByVal Bina As String)
            EnvieMsg("BINA", Canal, Bina)
        End Sub

        Public Sub EnvieMsgChamadaFinalizada(ByVal Canal As Integer, ByVal NomeDoArquivo As String)
            EnvieMsg("FINALIZADA", Canal, NomeDoArquivo)
        End Sub

        Public Sub EnvieMsgGravacaoIniciada(ByVal Canal As Integer)
            EnvieMsg("INICIADA", Canal, "")
        End Sub

        Private Sub EnvieMsg(ByVal Evento As String, ByVal Canal As Integer, ByVal Dado As String)
            Try
                ' The endpoint file is read at each event, so creating, changing or deleting it
                ' takes effect on the next message without a restart.
                Dim Config As ConfiguracaoIntegracao = UtilArquivoXml.ObtenhaObjetoDoXml(UtilArquivoXml.ObtenhaCaminhoXml("integracao.xml"), GetType(ConfiguracaoIntegracao))
                If Config Is Nothing Then Exit Sub
                ' The fields are joined with ";" and encoded as UTF-8: event BINA, product value
                ' 3, channel 2 and data 1234 give "BINA;3;2;1234".
                Dim Msg As Byte() = Text.Encoding.UTF8.GetBytes(String.Join(";", Evento, CInt(_Produto), Canal, Dado))
                Using Udp As New UdpClient()
                    ' UDP has no reply: Send returns once the datagram is handed to the network,
                    ' so a listener that is down goes unnoticed.
                    Udp.Send(Msg, Msg.Length, Config.IP, Config.Porta)
                End Using
            Catch ex As Exception
                ' Any failure, from reading the file to sending, is logged with the event name and
                ' swallowed, so a recorder that reports an event is never interrupted by it.
                LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "ServicoDeIntegracao", Evento)
            End Try
        End Sub

    End Class

    ''' <summary>The real-time listening requests, in xml/escuta_tempo_real.xml.</summary>
    Public Class ServicoDeEscutaEmTempoReal

        Public Function ObtenhaSolicitacoesDeEscutaEmTempoReal() As List(Of EscutaTempoReal)
            Dim Lista As List(Of EscutaTempoReal) = UtilArquivoXml.ObtenhaObjetoDoXml(UtilArquivoXml.ObtenhaCaminhoXml("escuta_tempo_real.xml"), GetType(List(Of EscutaTempoReal)))
            ' An absent file gives an empty list.
            Return If(Lista, New List(Of EscutaTempoReal))
        End Function

    End Class

End Namespace
