Namespace Utilidades

    Public Class UtilLigacaoEmAndamento

        ''' <summary>An in-progress entry for a channel of the given product.</summary>
        Public Shared Function ObtenhaNovaLigacao(ByVal Produto As Integer, ByVal Canal As Integer, ByVal ChamadaEmMemoria As Boolean) As LigacaoEmAndamento
            Return New LigacaoEmAndamento() With {.SoftwareGerador = Produto, .Canal = Canal, .ChamadaEmMemoria = ChamadaEmMemoria}
        End Function

    End Class

End Namespace
