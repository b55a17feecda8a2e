''' <summary>
''' Every 10 seconds, inserts the pending calls (one XML file each, written by
''' ServicoDeLigacao.CadastreLigacao) into the current month table and deletes their files. A file
''' that cannot be inserted stays for the next pass.
''' </summary>
Public Class GerenteDeEnvioBancoDeDados

    Dim _TimerEnvio As Timers.Timer = Nothing

    Public Sub New()
        UtilLog.GereLog("Iniciando gerenciador de envio ao banco de dados.")
        _TimerEnvio = New Timers.Timer(10000)
        AddHandler _TimerEnvio.Elapsed, AddressOf EnvieLigacoesPendentes
        _TimerEnvio.Start()
    End Sub

    Private Sub EnvieLigacoesPendentes()
        Try
            _TimerEnvio.Stop()
            Dim Arquivos() As String = Directory.GetFiles(ServicoDeLigacao.ObtenhaDiretorioLigacoesPendentes(), "*.xml")
            If Arquivos.Length = 0 Then Exit Sub
            ' The names begin with the time they were written, so the calls go in that order.
            Array.Sort(Arquivos)
            Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
                Dim Tabela As String = UtilBancoDeDados.CrieTabelaMes(Conexao, Now)
                For Each Arquivo As String In Arquivos
                    Try
                        Dim Ligacao As Ligacao = UtilArquivoXml.ObtenhaObjetoDoXml(Arquivo, GetType(Ligacao))
                        UtilBancoDeDados.InsiraLigacao(Conexao, Tabela, Ligacao)
                        File.Delete(Arquivo)
                        UtilLog.GereLog("Ligação gravada em " & Tabela & ": " & Ligacao.NomeDoArquivo)
                    Catch ex As Exception
                        LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "Envio de ligação pendente ao banco de dados", Arquivo)
                    End Try
                Next
            End Using
        Catch ex As Exception
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
        Finally
            _TimerEnvio.Start()
        End Try
    End Sub

End Class
