Imports MySqlConnector

Namespace Servicos

    ''' <summary>
    ''' The database settings, in xml/configuracao_banco.xml (MySql with its default connection when
    ''' absent), and the connection they choose.
    ''' </summary>
    Public Class ServicoDeConfiguracaoBancoDeDados

        Private Const ARQUIVO As String = "configuracao_banco.xml"
        Public Const CONEXAO_PADRAO_MYSQL As String = "Server=localhost;Database=lansaro;User ID=lansaro;Password=lansaro"

        Public Shared Function ObtenhaConfiguracaoBancoDeDados() As ConfiguracaoBancoDeDados
            Dim Config As ConfiguracaoBancoDeDados = UtilArquivoXml.ObtenhaObjetoDoXml(UtilArquivoXml.ObtenhaCaminhoXml(ARQUIVO), GetType(ConfiguracaoBancoDeDados))
            ' With no file, this returns a MySql configuration with an empty connection string;
            ' ObtenhaConexaoAberta then fills in CONEXAO_PADRAO_MYSQL.
            Return If(Config, New ConfiguracaoBancoDeDados(TipoDeBanco.MySql, ""))
        End Function

        ''' <summary>
        ''' Replaces the file whole through GraveObjetoNoXml; nothing is cached, so the next
        ''' ObtenhaConexaoAberta reads the new settings.
        ''' </summary>
        Public Shared Sub GraveConfiguracaoBancoDeDados(ByVal Config As ConfiguracaoBancoDeDados)
            UtilArquivoXml.GraveObjetoNoXml(UtilArquivoXml.ObtenhaCaminhoXml(ARQUIVO), Config)
        End Sub

        ''' <summary>An open connection to the configured database.</summary>
        Public Shared Function ObtenhaConexaoAberta() As DbConnection
            Dim Config As ConfiguracaoBancoDeDados = ObtenhaConfiguracaoBancoDeDados()
            Dim Conexao As DbConnection
            ' Access and SqlServer connections come from the provider factories registered under
            ' those invariant names; any other type, MySql included, uses MySqlConnector directly.
            Select Case Config.TipoBanco
                Case TipoDeBanco.Access
                    Conexao = DbProviderFactories.GetFactory("System.Data.OleDb").CreateConnection()
                Case TipoDeBanco.SqlServer
                    Conexao = DbProviderFactories.GetFactory("System.Data.SqlClient").CreateConnection()
                Case Else
                    Conexao = New MySqlConnection()
                    ' The default string is applied only in this branch and only to the copy just
                    ' read; the file is not rewritten, so it stays without a string.
                    If String.IsNullOrEmpty(Config.StringDeConexao) Then Config.StringDeConexao = CONEXAO_PADRAO_MYSQL
            End Select
            Conexao.ConnectionString = Config.StringDeConexao
            ' The connection is returned already open, and the caller owns it and must dispose it,
            ' as the Using blocks of the database services do.
            Conexao.Open()
            Return Conexao
        End Function

    End Class

End Namespace
