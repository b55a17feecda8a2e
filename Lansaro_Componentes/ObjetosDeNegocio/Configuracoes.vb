Namespace ObjetosDeNegocio

    ''' <summary>
    ''' Recording settings: the recordings folder, the maximum call time in minutes and the minimum
    ''' in seconds (0 turns a limit off).
    ''' </summary>
    Public Class ConfiguracaoGravacao
        Public Property CaminhoArquivoDeAudio As String = Path.Combine(UtilDiretorio.ObtenhaDiretorioDeDados(), "Gravacoes")
        Public Property TempoDuracaoMaximaGravacao As Integer = 60
        Public Property TempoDuracaoMinimaGravacao As Integer = 2
    End Class

    ''' <summary>
    ''' The database type and its connection string; an empty string is the type's default.
    ''' </summary>
    Public Class ConfiguracaoBancoDeDados

        Public Sub New()
        End Sub

        Public Sub New(ByVal TipoBanco As TipoDeBanco, ByVal StringDeConexao As String)
            Me.TipoBanco = TipoBanco
            Me.StringDeConexao = StringDeConexao
        End Sub

        Public Property TipoBanco As TipoDeBanco = TipoDeBanco.MySql
        Public Property StringDeConexao As String = ""

    End Class

    Public Class ArquivoExeParaMonitoramento
        Public Property NomeDoArquivo As String = ""
    End Class

    ''' <summary>A request to hear a channel live: the PCM goes by UDP to IPSolicitante:Porta.</summary>
    Public Class EscutaTempoReal
        Public Property Canal As Integer
        Public Property IPSolicitante As String = ""
        Public Property Porta As Integer
    End Class

    ''' <summary>Where ServicoDeIntegracao sends its datagrams.</summary>
    Public Class ConfiguracaoIntegracao
        Public Property IP As String = ""
        Public Property Porta As Integer
    End Class

    ''' <summary>The SMTP server and the addresses of the e-mail notifications.</summary>
    Public Class ConfiguracaoEmail
        Public Property ServidorSmtp As String = ""
        Public Property Porta As Integer = 25
        Public Property Remetente As String = ""
        Public Property Destinatarios As String = ""
    End Class

    Public Class Contato
        Public Property CodigoDoContato As Integer?
        Public Property NomeDoContato As String = ""
        Public Property Telefone As String = ""
    End Class

    Public Class UsuarioDoCanal
        Public Property CanalDoUsuario As Integer?
        Public Property NomeDoUsuario As String = ""
    End Class

End Namespace
