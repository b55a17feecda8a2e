' Starts the service's managers in a fixed order and, when the service stops, marks connected
' hardware as disconnected. Each Inicie method only constructs a manager into a local variable,
' and any work happens inside that manager's constructor, such as the timer of
' GerenteDeVerificacaoDeExecutaveis. GerenteGeral keeps no reference to the managers, and stopping
' does not halt their timers.
Imports Lansaro_Componentes.ObjetosDeNegocio
Imports Lansaro_Componentes.Servicos

Public Class GerenteGeral

    ''' <summary>
    ''' If one constructor throws, the managers after it in this sequence are not started.
    ''' </summary>
    Sub InicieGerenteGeralDeGravacao()
        InicieGerenteDeExecutaveis()
        InicieGerenteDeEspacoEmDisco()
        InicieGerenteViradaDeMes()
        InicieGerenteEnvioBancoDeDados()
        InicieGerenteConversaoMp3()
        InicieEspiaoDePasta()
        InicieDecodificadorFsk()
    End Sub

    Private Sub InicieGerenteDeExecutaveis()
        Dim Gerente As New GerenteDeVerificacaoDeExecutaveis
    End Sub

    Private Sub InicieGerenteDeEspacoEmDisco()
        Dim Gerente As New GerenteDeVerificacaoDeEspacoEmDisco
    End Sub

    Private Sub InicieGerenteViradaDeMes()
        Dim Gerente As New GerenteDeVerificacaoDeViradaDeMes
    End Sub

    Private Sub InicieGerenteEnvioBancoDeDados()
        Dim Gerente As New GerenteDeEnvioBancoDeDados
    End Sub

    Private Sub InicieGerenteConversaoMp3()
        Dim Gerente As New GerenteDeConversaoMp3
    End Sub

    Private Sub InicieEspiaoDePasta()
        Dim Gerente As New GerenciadorDePasta
    End Sub

    Private Sub InicieDecodificadorFsk()
        Dim Gerente As New GerenciadorDeFsk
    End Sub

    Public Sub FinalizeGerenciadorDeServicos()
        UtilLog.GereLog("Finalizando Gerenciador de Serviços - Lansaro.")
        FinalizeConexaoDeHardware()
    End Sub

    Private Sub FinalizeConexaoDeHardware()
        ' Each hardware connection reported as connected is set to not connected and saved
        ' separately, so an error on one leaves the later ones unsaved.
        Dim SrvConexaoDeHardware As New ServicoDeConexaoDeHardware
        Dim ListaConexaoDeHardware As List(Of ConexaoDeHardware) = SrvConexaoDeHardware.ObtenhaHardwaresConectados
        For Each Conexao As ConexaoDeHardware In ListaConexaoDeHardware
            Conexao.EstaConectado = False
            SrvConexaoDeHardware.GraveConexaoHardware(Conexao)
        Next
    End Sub

End Class
