Namespace Excessoes

    ''' <summary>Records exceptions in Log/Excessoes.log in the data folder.</summary>
    Public Class LansaroGerenciadorDeExcessoes

        Public Shared Sub RegistreExcessao(ByVal ex As Exception, ByVal Descricao As String, Optional ByVal Complemento As String = "")
            ' Trim clears the spaces left at the ends when Descricao is empty, and the empty Catch
            ' keeps a failed log write from reaching the caller.
            Try
                UtilLogSistema.EscrevaLinha("Excessoes.log", String.Join(" ", Descricao, Complemento, ex.ToString()).Trim())
            Catch
            End Try
        End Sub

    End Class

End Namespace
