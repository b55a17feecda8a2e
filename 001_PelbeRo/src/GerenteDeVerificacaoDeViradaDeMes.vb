' Every hour (3,600,000 ms), a timer calls EnvieDaTabelasMesParaTabelaTotal on the migration
' service with the argument 1. The timer is stopped during the call and restarted in Finally. A
' failure is logged and the call runs again an hour later.
Imports Lansaro_Componentes.Utilidades

Public Class GerenteDeVerificacaoDeViradaDeMes
    Dim _TimerViradaDeMes As Timers.Timer = Nothing
    Public Sub New()
        ConfigureTimerViradaDeMes()
    End Sub

    Private Sub ConfigureTimerViradaDeMes()
        _TimerViradaDeMes = New Timers.Timer(3600000)
        AddHandler _TimerViradaDeMes.Elapsed, AddressOf VerifiqueViradaDeMes
        _TimerViradaDeMes.Start()
    End Sub

    Private Sub VerifiqueViradaDeMes()
        Try
            _TimerViradaDeMes.Stop()
            UtilLog.GereLog("Verificando virada de mês..")
            UtilServicos.ObtenhaServicoDeMigracao.EnvieDaTabelasMesParaTabelaTotal(1)
        Catch ex As Exception
            Lansaro_Componentes.Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
            UtilLog.GereLog("Erro ao executar virada de mês: " + ex.ToString)
        Finally
            _TimerViradaDeMes.Start()
            ' This is logged in Finally, so it appears even after an error.
            UtilLog.GereLog("Virada de mês finalizada..")
        End Try
    End Sub
End Class
