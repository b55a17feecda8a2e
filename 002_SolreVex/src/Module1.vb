''' <summary>
''' Starts the recording system. Main reads the channel from ControleDebugMonolinha.obterCanal.
''' InicieSistema clears the shared manager, and ObtenhaGerente then builds a new GerenteDeGravacao
''' for that channel, whose InicieGravadorMonolinha is called. Any exception is written to the
''' console and logged, and it sets the process exit code to 1.
''' </summary>
Module Module1
    Private _Gerente As GerenteDeGravacao = Nothing

    '###Canal Monolinha será obtido do Programa 
    Private Sub InicieSistema(CanalDoGravador As Integer)
        Try
            If _Gerente Is Nothing Then
                _Gerente = Nothing 'Desenvolvimento
                Console.WriteLine("Iniciando sistema de gravação.")
                Console.WriteLine("")
                Console.WriteLine("Lansaro - Gravador Monolinha Usb.")
                ObtenhaGerente(CanalDoGravador).InicieGravadorMonolinha()
                ' Blocks on console input after the recorder has started, so Main does not return
                ' until input arrives.
                Console.Read()
            Else
                _Gerente = Nothing 'Produção
                ObtenhaGerente(CanalDoGravador).InicieGravadorMonolinha()
            End If
        Catch ex As Exception
            Console.WriteLine(ex)
            Lansaro_Componentes.Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
            Environment.ExitCode = 1
        End Try
    End Sub

    Sub Main(ByVal Canal() As String)
        InicieSistema(ControleDebugMonolinha.obterCanal())
    End Sub

    ''' <summary>
    ''' Creates the manager lazily. The channel argument is used only when the manager is created;
    ''' later calls return the same instance whatever channel they pass.
    ''' </summary>
    Public Function ObtenhaGerente(ByVal Canal As Integer) As GerenteDeGravacao
        If _Gerente Is Nothing Then _Gerente = New GerenteDeGravacao(Canal)
        Return _Gerente
    End Function
End Module
