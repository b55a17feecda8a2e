Namespace Servicos

    ''' <summary>Calls whose recording was deleted by hand: kept, marked deletada = 1.</summary>
    Public Class ServicoDeLigacaoDeletada

        ''' <summary>
        ''' Marks the call whose arquivo is the deleted recording, in every call table. Returns how many
        ''' calls were marked (0 when no stored call points at that file).
        ''' </summary>
        Public Function RegistreLigacaoDeletada(ByVal NomeDoArquivo As String) As Integer
            Dim Qtde As Integer = 0
            Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
                For Each Tabela As String In UtilBancoDeDados.ObtenhaTabelasDeLigacao(Conexao)
                    Qtde += UtilBancoDeDados.CrieComando(Conexao, "UPDATE " & Tabela & " SET deletada = 1 WHERE arquivo = @p0", NomeDoArquivo).ExecuteNonQuery()
                Next
            End Using
            Return Qtde
        End Function

    End Class

End Namespace
