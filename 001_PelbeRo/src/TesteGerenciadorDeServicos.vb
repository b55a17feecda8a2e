''' <summary>
''' Starts every manager in-process, then spins forever so their timers keep firing.
''' </summary>
Public Class TesteGerenciadorDeServicos
    Sub TesteGerenciador()
        Dim Gerente As New GerenteGeral
        Gerente.InicieGerenteGeralDeGravacao()
        While 1 = 1

        End While

    End Sub
End Class
