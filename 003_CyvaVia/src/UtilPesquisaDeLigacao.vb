''' <summary>
''' Keeps the calls of the last search, which the grid shows and the complete PDF report lists.
''' </summary>
Public Class UtilPesquisaDeLigacao

    Private Shared _UltimaPesquisa As New List(Of Ligacao)

    ''' <summary>Keeps the list as the last search and gives it back.</summary>
    Public Shared Function GuardeUltimaPesquisa(ByVal Lista As List(Of Ligacao)) As List(Of Ligacao)
        _UltimaPesquisa = Lista
        Return Lista
    End Function

    Public Shared Function ObtenhaLigacoesDaUltimaPesquisa() As List(Of Ligacao)
        Return _UltimaPesquisa
    End Function

End Class
