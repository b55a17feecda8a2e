Namespace Servicos

    ''' <summary>Moves old month tables (ligacao_AAAAMM) into the total table (ligacao).</summary>
    Public Class ServicoDeMigracaoDeLigacao

        ''' <summary>
        ''' Copies every month table older than the QtdeMesesMantidos most recent months (1 = only the
        ''' current one stays) into ligacao, then drops it.
        ''' </summary>
        Public Sub EnvieDaTabelasMesParaTabelaTotal(ByVal QtdeMesesMantidos As Integer)
            Dim PrimeiraMantida As String = UtilBancoDeDados.ObtenhaNomeTabelaMes(Today.AddMonths(1 - QtdeMesesMantidos))
            Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
                For Each Tabela As String In UtilBancoDeDados.ObtenhaTabelasMes(Conexao)
                    If String.CompareOrdinal(Tabela, PrimeiraMantida) < 0 Then
                        UtilBancoDeDados.CopieLigacoes(Conexao, Tabela, UtilBancoDeDados.TABELA_TOTAL)
                        UtilBancoDeDados.CrieComando(Conexao, "DROP TABLE " & Tabela).ExecuteNonQuery()
                    End If
                Next
            End Using
        End Sub

    End Class

End Namespace
