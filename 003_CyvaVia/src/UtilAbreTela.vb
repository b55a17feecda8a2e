''' <summary>
''' The small screens the search control opens: the note of a call and the help documents.
''' </summary>
Public Class UtilAbreTela

    ''' <summary>
    ''' Asks for the call's note with the Visual Basic input box and saves it. An empty answer
    ''' (which is also what Cancel gives) leaves the note as it was.
    ''' </summary>
    Public Shared Sub MostreTelaCadastroObs(ByVal Ligacao As Ligacao)
        If Ligacao Is Nothing Then Exit Sub
        Try
            Dim Observacao As String = Interaction.InputBox("Observação da ligação:", "Observação", Ligacao.Observacao)
            If String.IsNullOrEmpty(Observacao) OrElse Observacao = Ligacao.Observacao Then Exit Sub
            Call New ServicoDePesquisaDeLigacao().SalveObservacao(Ligacao.NomeDoArquivo, Observacao)
            Ligacao.Observacao = Observacao
            UtilGrid.AtualizeGrid()
        Catch ex As Exception
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "")
            UtilMsgBox.ExibaMsgAdvertencia(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the topic's XPS document, from the Ajuda folder beside the program, with the system's
    ''' viewer.
    ''' </summary>
    Public Shared Sub AbraTelaAjuda(ByVal Topico As EnumeradoresSup.Help)
        Dim Arquivo As String = Path.Combine(UtilDiretorio.ObtenhaDiretorioDaAplicacao(), "Ajuda", ObtenhaArquivoAjuda(Topico))
        If Not File.Exists(Arquivo) Then
            UtilMsgBox.ExibaMsgAdvertencia("A ajuda não foi encontrada: " & Arquivo)
            Exit Sub
        End If
        Process.Start(New ProcessStartInfo(Arquivo) With {.UseShellExecute = True})
    End Sub

    Private Shared Function ObtenhaArquivoAjuda(ByVal Topico As EnumeradoresSup.Help) As String
        Select Case Topico
            Case EnumeradoresSup.Help.ComoPesquisarTodas
                Return ConstantesSupervisorDestkop.COMO_PESQUISAR_TODAS
        End Select
        Return ""
    End Function

End Class
