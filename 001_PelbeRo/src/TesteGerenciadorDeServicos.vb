Public Class TesteGerenciadorDeServicos
    Sub TesteGerenciador()
        Dim g As New GerenteGeral
        g.InicieGerenteGeralDeGravacao()
        ' Keeps the process alive so the managers' timers keep firing without the service host. It
        ' never returns.
        While 1 = 1

        End While

    End Sub
End Class
