Imports System.Net.Mail

''' <summary>
''' E-mail notifications through the SMTP server in xml/email.xml (none sent while it is absent).
''' </summary>
Public Class ServicoDeNotificacao

    Public Sub NotifiqueLinhaDesconectada(ByVal Produto As ProdutosLansaro, ByVal Canal As Integer, ByVal Serial As String)
        ' The time shown is Now when this method runs, formatted dd/MM/yyyy HH:mm:ss.
        EnvieEmail("Linha desconectada", "A linha do canal " & Canal & " do gravador " & Serial & " (" & Produto.ToString() & ") foi desconectada em " & Now.ToString("dd/MM/yyyy HH:mm:ss") & ".")
    End Sub

    Public Sub NotifiquePercaConexaoHardware(ByVal Produto As ProdutosLansaro, ByVal Serial As String)
        EnvieEmail("Perda de conexão com o gravador", "O gravador " & Serial & " (" & Produto.ToString() & ") perdeu a conexão em " & Now.ToString("dd/MM/yyyy HH:mm:ss") & ".")
    End Sub

    Public Sub NotifiqueEspacoEmDiscoInsuficiente(ByVal Pasta As String, ByVal EspacoLivre As Long)
        ' Bytes become whole MB by integer division, so 1,572,864 bytes give 1 MB.
        EnvieEmail("Espaço em disco insuficiente", "O disco das gravações (" & Pasta & ") tem apenas " & (EspacoLivre \ (1024 * 1024)) & " MB livres em " & Now.ToString("dd/MM/yyyy HH:mm:ss") & ".")
    End Sub

    Private Sub EnvieEmail(ByVal Assunto As String, ByVal Corpo As String)
        Try
            ' The settings are read on every send. When Config is Nothing, no mail goes out and
            ' nothing is logged.
            Dim Config As ConfiguracaoEmail = UtilArquivoXml.ObtenhaObjetoDoXml(UtilArquivoXml.ObtenhaCaminhoXml("email.xml"), GetType(ConfiguracaoEmail))
            If Config Is Nothing Then Exit Sub
            ' Timeout is in milliseconds, so a send is given ten seconds.
            Using Smtp As New SmtpClient(Config.ServidorSmtp, Config.Porta) With {.Timeout = 10000},
                  Msg As New MailMessage(Config.Remetente, Config.Destinatarios, "Lansaro - " & Assunto, Corpo)
                Smtp.Send(Msg)
            End Using
        Catch ex As Exception
            ' Any failure, including one while reading the settings, is logged with the subject as
            ' complement and never reaches the caller.
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "ServicoDeNotificacao", Assunto)
        End Try
    End Sub

End Class
