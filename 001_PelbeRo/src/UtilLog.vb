' Writes a message through the system logger, tagged with the GerenciadorServicos product.
Imports Lansaro_Componentes.Utilidades

Public Class UtilLog
    Public Shared Sub GereLog(ByVal Msg As String)
        UtilLogSistema.GereLog(Msg, Lansaro_Componentes.Enumeradores.ProdutosLansaro.GerenciadorServicos)
    End Sub
End Class
