' Records phone calls from a recorder device on a serial port. Each packet from the device drives
' the state of one call: the call is created, its audio is written to a WAV file, and it is
' finalized into storage. TrateBufferSerial decodes each packet and passes it to handlers for OK
' replies, the device serial, audio, ring, DTMF and FSK caller ID, cable disconnection and stop.
' Three repeating timers run alongside it: a 2.2-second connection check, a 1.3-second update that
' publishes the call in progress, and an 8-second ring timeout that turns an unanswered ring into
' a missed call. The packet handler and the timer handlers share _Ligacao, the audio buffers and
' the flow flags under _TravaLigacao, and the timers start only once InicieGravadorMonolinha is
' called.
Imports Lansaro_Componentes
Imports Lansaro_Componentes.Enumeradores
Imports Lansaro_Componentes.Excessoes
Imports Lansaro_Componentes.ObjetosDeNegocio
Imports Lansaro_Componentes.Servicos
Imports Lansaro_Componentes.Utilidades
Imports System.Threading
Imports System.Timers

Public Class GerenteDeGravacao

    ''' <summary>
    ''' Raises TrateBufferSerial for each packet read from the port; it is created lazily by
    ''' ObtenhaPortaSerial.
    ''' </summary>
    Private WithEvents _Serial As Serial = Nothing
    Private _NumeroSerialGravador As String = String.Empty
    Private _NomeDaPortaSerialAtual As String = String.Empty


    ''' <summary>
    ''' The call currently open. Nothing means no call, and most handlers branch on this before
    ''' touching call state.
    ''' </summary>
    Private _Ligacao As Ligacao = Nothing
    ''' <summary>
    ''' Filled from the debug controller at construction, then overwritten by the constructor
    ''' argument.
    ''' </summary>
    Public _Canal As Integer = ControleDebugMonolinha.obterCanal()
    Private _LigAndamentoSupervisor As New LigacaoEmAndamento()
    Private _TaxaTransferencia As Integer = 0
    ''' <summary>
    ''' Refreshed on every OK packet; EnvieTesteConexao treats six or more seconds since this time
    ''' as a lost connection.
    ''' </summary>
    Private _DataUltimaVerificacaoConexao As Date = Now()
    Private _EstaConectado As Boolean = False
    Private _ProtocoloMonolinha As New ProtocoloMonolinhaUsb
    Private _TimerRing As Timers.Timer = Nothing
    Private _TimerEnvieTesteDeConexao As Timers.Timer
    Private _TimerVerificacaoDeConexaoComHardware As Timers.Timer

    Private _TimerBinaIntegracao As Timers.Timer

    Private _TimerAtualizeXml As Timers.Timer
    ''' <summary>
    ''' Number of rings seen for the open call. A stop packet finalizes the call only while this is
    ''' zero, and audio resets it to zero.
    ''' </summary>
    Private _CountRing As Integer = 0
    ''' <summary>
    ''' Flags that mark which caller-ID or ring handler is running, plus whether a call opened by
    ''' DTMF is still waiting to become a missed call. PodeFinalizarLigacao reads them.
    ''' </summary>
    Private _ControleFluxo As New ControleFluxoInfo(False, False, False)
    Private _TimerTaxa As Timers.Timer

    ''' <summary>
    ''' These two flags make each kind of e-mail notification go out once per episode. The
    ''' connection flag clears when the port is found again, and the line flag clears on a stop
    ''' packet.
    ''' </summary>
    Private _NotificouPercaConexao As Boolean
    Private _NotificouLinhaDesconectada As Boolean

    ''' <summary>
    ''' Highest problem code currently active (7, 5 or 3 as set during recording), or 0. It is
    ''' published with the supervisor record.
    ''' </summary>
    Private _Ocorrencia As Integer
    Private _ListaDeLigacoesEmAndamento As List(Of LigacaoEmAndamento)
    Private _ConfigGravacao As ConfiguracaoGravacao = Nothing
    ''' <summary>
    ''' Last snapshot published or finished. Its caller ID and call type are carried into the empty
    ''' record published when no call is open.
    ''' </summary>
    Private _UltimaLigacaoEmAndamentoSupervisor As LigacaoEmAndamento

    Public _SistemaIniciado As Boolean = False
    Private _SrvDeLigacao As Servicos.ServicoDeLigacao = Nothing
    Private _ServicoDeIntegracao As ServicoDeIntegracao = Nothing
    Private _ServicoDeEscutaEmTempoReal As ServicoDeEscutaEmTempoReal = Nothing
    Private _ServicoDeOcorrencia As Servicos.ServicoDeOcorrencia = Nothing
    Private _ServicoDeConexaoDeHardware As Servicos.ServicoDeConexaoDeHardware = Nothing
    Private _SrvNotificacao As ServicoDeNotificacao = Nothing
    Private _UDPEscutaTempoReal As UDPEscutaTempoReal = Nothing
    Private WithEvents _ControleDebugMonolinha As ControleDebugMonolinha = Nothing

    ''' <summary>
    ''' Recursion guards for the Configure methods, so that a timer that is Nothing is rebuilt only
    ''' once per call.
    ''' </summary>
    Private _ehReinicioTimerRing As Boolean
    Private _ehReinicioTimerEnvieTesteDeConexao As Boolean
    Private _ehReinicioTimerAtualizaXml As Boolean
    Private _DataUltimaAtualizacaoLigacaoEmCurso As DateTime
    ''' <summary>
    ''' Audio collected for real-time listening; it is sent and emptied at 20000 bytes.
    ''' </summary>
    Private _BufferAcumuladoTempoReal As Byte() = New Byte() {}
    ''' <summary>
    ''' Audio collected for the WAV file; it is written once it passes 40000 bytes, and again at the
    ''' end of the call.
    ''' </summary>
    Private _BufferAcumuladoAudio As Byte() = New Byte() {}
    ' Serial packets and the ring, supervisor and caller-ID timers run on different threads; each
    ' holds this lock while it reads or changes the open call and its buffers.
    Private ReadOnly _TravaLigacao As New Object

    ''' <summary>
    ''' This getter and the ones below share one pattern: each creates its service or helper on
    ''' first use and returns the same instance afterward.
    ''' </summary>
    Private Function ObtenhaControladorDebug() As ControleDebugMonolinha
        If _ControleDebugMonolinha Is Nothing Then
            _ControleDebugMonolinha = New ControleDebugMonolinha()

        End If
        Return _ControleDebugMonolinha
    End Function

    Private Function ObtenhaConfiguracaoGrv() As ConfiguracaoGravacao
        If _ConfigGravacao Is Nothing Then
            _ConfigGravacao = New ServicoDeConfiguracaoGeral().ObtenhaConfiguracaoDeGravacao
        End If

        Return _ConfigGravacao

    End Function
    Private Function ObtenhaServicoDeLigacao() As ServicoDeLigacao
        If _SrvDeLigacao Is Nothing Then

            _SrvDeLigacao = New ServicoDeLigacao

        End If
        Return _SrvDeLigacao
    End Function
    Private Function ObtenhaServicoDeIntegracao() As ServicoDeIntegracao
        If _ServicoDeIntegracao Is Nothing Then
            _ServicoDeIntegracao = New ServicoDeIntegracao(ProdutosLansaro.Monolinha)
        End If
        Return _ServicoDeIntegracao
    End Function
    Private Function ObtenhaServicoEscutaTempoReal() As ServicoDeEscutaEmTempoReal
        If _ServicoDeEscutaEmTempoReal Is Nothing Then
            _ServicoDeEscutaEmTempoReal = New ServicoDeEscutaEmTempoReal
        End If
        Return _ServicoDeEscutaEmTempoReal
    End Function
    Private Function ObtenhaServicoDeOcorrencia() As Servicos.ServicoDeOcorrencia
        If _ServicoDeOcorrencia Is Nothing Then
            _ServicoDeOcorrencia = New Servicos.ServicoDeOcorrencia
        End If
        Return _ServicoDeOcorrencia
    End Function
    Private Function ObtenhaServicoDeConexaoDeHardware() As Servicos.ServicoDeConexaoDeHardware
        If _ServicoDeConexaoDeHardware Is Nothing Then
            _ServicoDeConexaoDeHardware = New Servicos.ServicoDeConexaoDeHardware
        End If
        Return _ServicoDeConexaoDeHardware
    End Function
    Private Function ObtenhaServicoDeNotificacao() As ServicoDeNotificacao
        If _SrvNotificacao Is Nothing Then
            _SrvNotificacao = New ServicoDeNotificacao
        End If
        Return _SrvNotificacao
    End Function
    Private Function ObtenhaUDPEscutaTempoReal() As UDPEscutaTempoReal
        If _UDPEscutaTempoReal Is Nothing Then
            _UDPEscutaTempoReal = New UDPEscutaTempoReal
        End If

        Return _UDPEscutaTempoReal
    End Function

    ''' <summary>
    ''' Builds the connection-check and supervisor timers, which start running at once, and the ring
    ''' timer, which is left stopped until a ring or DTMF arrives.
    ''' </summary>
    Private Sub InicieTodosTimers()
        ConfigureTimerEnvioVerifConexao()
        ConfigureTimerAtualizeXml()
        ConfigureTimerRing()
    End Sub
    ''' <summary>
    ''' If stopping any timer throws, all timers are configured again so the manager keeps running.
    ''' </summary>
    Private Sub FinalizeTodosTimers()
        Try
            FinalizeTimerEnvieTesteDeConexao()
            FinalizeTimerRing()
            FinalizeTimerAtualizeXml()
        Catch ex As Exception
            InicieTodosTimers()
        End Try

    End Sub

#Region " TimerRing "
    ''' <summary>
    ''' When the field is Nothing, the else branch sets the guard, assigns a bare timer and calls
    ''' itself once. That nested call takes the first branch and replaces the bare timer with one
    ''' that has the 8-second interval and the handler attached, kept stopped. The guard is cleared
    ''' on every exit.
    ''' </summary>
    Private Sub ConfigureTimerRing()
        Try

            If _TimerRing IsNot Nothing Then

                _TimerRing = New System.Timers.Timer()
                _TimerRing.Interval = 8000
                AddHandler _TimerRing.Elapsed, AddressOf VerifiqueSeInicioChamadaRecebida
                _TimerRing.Stop()
            Else


                If Not Me._ehReinicioTimerRing Then
                    Me._ehReinicioTimerRing = True
                    _TimerRing = New System.Timers.Timer()
                    Call ConfigureTimerRing()


                End If

            End If
            Me._ehReinicioTimerRing = False

        Catch ex As Exception
            Me._ehReinicioTimerRing = False


        End Try
    End Sub
    ''' <summary>
    ''' The catch path covers a timer that is Nothing. Configuring then leaves the ring timer
    ''' stopped, so this call does not start it.
    ''' </summary>
    Private Sub InicieTimerRing()

        Try
            _TimerRing.Start()
        Catch ex As Exception
            ConfigureTimerRing()
        End Try
    End Sub
    ''' <summary>
    ''' Stop followed by Start restarts the countdown, so the 8 seconds are measured from the latest
    ''' ring.
    ''' </summary>
    Private Sub ReinicieTimerRing()

        Try
            _TimerRing.Stop()
            _TimerRing.Start()
        Catch ex As Exception
            ConfigureTimerRing()
        End Try
    End Sub
    Private Sub FinalizeTimerRing()
        Try
            _TimerRing.Stop()
        Catch ex As Exception
            ConfigureTimerRing()
        End Try

    End Sub


#End Region

#Region " TimerEnvieTesteDeConexao "
    ''' <summary>
    ''' Uses the same rebuild-once pattern as ConfigureTimerRing, but this timer starts running as
    ''' soon as it is built.
    ''' </summary>
    Private Sub ConfigureTimerEnvioVerifConexao()
        Try

            If _TimerEnvieTesteDeConexao IsNot Nothing Then

                _TimerEnvieTesteDeConexao = New System.Timers.Timer()
                _TimerEnvieTesteDeConexao.Interval = 2200
                AddHandler _TimerEnvieTesteDeConexao.Elapsed, AddressOf EnvieTesteConexao
                _TimerEnvieTesteDeConexao.Start()
            Else

                If Not Me._ehReinicioTimerEnvieTesteDeConexao Then
                    Me._ehReinicioTimerEnvieTesteDeConexao = True
                    _TimerEnvieTesteDeConexao = New System.Timers.Timer()
                    ConfigureTimerEnvioVerifConexao()


                End If
            End If
            Me._ehReinicioTimerEnvieTesteDeConexao = False
        Catch ex As Exception

            Me._ehReinicioTimerEnvieTesteDeConexao = False


        End Try


    End Sub
    ''' <summary>
    ''' Starting, restarting and stopping all fall back to rebuilding the timer when the call
    ''' throws.
    ''' </summary>
    Private Sub InicieTimerEnvieTesteDeConexao()

        Try
            _TimerEnvieTesteDeConexao.Start()
        Catch ex As Exception
            ConfigureTimerEnvioVerifConexao()
        End Try
    End Sub
    Private Sub ReinicieTimerEnvieTesteDeConexao()
        Try
            _TimerEnvieTesteDeConexao.Stop()
            _TimerEnvieTesteDeConexao.Start()
        Catch ex As Exception
            ConfigureTimerEnvioVerifConexao()
        End Try
    End Sub
    Private Sub FinalizeTimerEnvieTesteDeConexao()
        Try
            _TimerEnvieTesteDeConexao.Stop()
        Catch ex As Exception
            ConfigureTimerEnvioVerifConexao()
        End Try

    End Sub
#End Region

#Region "TimerAtualizeXml"

    ''' <summary>
    ''' Uses the same pattern again. The guard is set after the nested call, which takes the first
    ''' branch and so does not recurse further.
    ''' </summary>
    Private Sub ConfigureTimerAtualizeXml()
        Try

            If _TimerAtualizeXml IsNot Nothing Then

                _TimerAtualizeXml = New System.Timers.Timer()
                _TimerAtualizeXml.Interval = 1300
                AddHandler _TimerAtualizeXml.Elapsed, AddressOf AtualizeLigAndamentoSupervisor
                _TimerAtualizeXml.Start()
            Else
                If Not Me._ehReinicioTimerAtualizaXml Then
                    _TimerAtualizeXml = New System.Timers.Timer()
                    ConfigureTimerAtualizeXml()
                    Me._ehReinicioTimerAtualizaXml = True

                End If

            End If
            Me._ehReinicioTimerAtualizaXml = False
        Catch ex As Exception
            Me._ehReinicioTimerAtualizaXml = False


        End Try
    End Sub
    Private Sub InicieTimerAtualizeXml()

        Try
            _TimerAtualizeXml.Start()
        Catch ex As Exception
            ConfigureTimerAtualizeXml()
        End Try
    End Sub
    Private Sub ReinicieTimerAtualizeXml()
        Try
            _TimerAtualizeXml.Stop()
            _TimerAtualizeXml.Start()
        Catch ex As Exception
            ConfigureTimerAtualizeXml()
        End Try
    End Sub
    Private Sub FinalizeTimerAtualizeXml()
        Try
            _TimerAtualizeXml.Stop()
        Catch ex As Exception
            ConfigureTimerAtualizeXml()
        End Try

    End Sub
#End Region


    ''' <summary>
    ''' Lazily creates the serial wrapper. EnvieTesteConexao relies on it to reopen the port.
    ''' </summary>
    Private Function ObtenhaPortaSerial() As Serial
        If _Serial Is Nothing Then
            _Serial = New Serial()
        End If
        Return _Serial
    End Function

    ''' <summary>
    ''' Only the channel is set here; nothing runs until InicieGravadorMonolinha starts the timers.
    ''' </summary>
    Sub New(ByVal canal As Integer)

        _Canal = canal


    End Sub

    ''' <summary>
    ''' Runs on the serial thread for every packet and holds _TravaLigacao throughout. The checks
    ''' run in a fixed order: OK, serial, audio, ring, DTMF, FSK, cable, stop. One packet can
    ''' therefore, for example, write audio and then end the call. OndeEsta records the last step
    ''' reached so that an exception log shows where it failed.
    ''' </summary>
    Public Sub TrateBufferSerial(ByVal Buffer() As Byte, ByVal Qtde As Integer) Handles _Serial.TrateBufferSerial
        Dim OndeEsta As String = "Vazio"
        Monitor.Enter(_TravaLigacao)
        Try
            OndeEsta = "ProtocoloMono"
            Dim Protocolo As ProtocoloMonolinhaUsb = UtilBufferSerial.ObtenhaProtocoloMonolinha(Buffer)
            ' The last decoded packet is kept even when decoding returns Nothing.
            _ProtocoloMonolinha = Protocolo
            OndeEsta = "ObtenhaProtocoloMonolinha"
            If Protocolo IsNot Nothing Then

                If Protocolo.ProtocoloPossuiOk Then
                    OndeEsta = "ProtocoloPossuiOk"
                    ' Refreshing this timestamp is what keeps EnvieTesteConexao from treating the
                    ' device as lost.
                    _DataUltimaVerificacaoConexao = Now()
                    _EstaConectado = True
                    _SistemaIniciado = True
                    _Serial._VerificacaoDeConexao = True
                    ObtenhaControladorDebug.DebugOk(Protocolo.ValorAmostraAtualDoPino)


                End If

                If Protocolo.PossuiSerial Then

                    InformePortaSerialEncontrada(_Serial._Porta.PortName, Protocolo.Serial)

                End If

                ' Audio is handled only when the same packet carries no stop, so a packet that
                ' closes the call does not also write audio.
                If Protocolo.EstaGravando = True AndAlso Protocolo.PossuiStop = False Then

                    OndeEsta = "TrateAudio"
                    TrateAudio(Protocolo.BufferAudio, Protocolo.BufferAudio.Length)
                    ' Once audio flows, the ring count is cleared; this lets a later stop packet
                    ' finalize the call.
                    _CountRing = 0
                    ObtenhaControladorDebug.DebugInUse()
                    OndeEsta = "EstaGravando"
                    ' Clears code 5 only if it is the active code, so a higher code such as 7 is
                    ' left in place.
                    RemovaOcorrencia(5)


                End If

                If Protocolo.ProtocoloPossuiRing Then
                    OndeEsta = "ProtocoloPossuiRing"
                    TrateRing()
                    ObtenhaControladorDebug.DebugRing(_CountRing)


                End If
                If Protocolo.ProtocoloPossuiDtmf Then
                    OndeEsta = "ProtocoloPossuiDtmf"
                    TrateBinaDtmf(Protocolo.ListaDeBinas)
                    ObtenhaControladorDebug.DebugBinaDtmf(ObtenhaBina(Protocolo.ListaDeBinas))

                End If

                If Protocolo.ProtocoloPossuiFsk Then
                    OndeEsta = "ProtocoloPossuiFsk"
                    TrateFsk(Protocolo.BinaFsk)
                    ObtenhaControladorDebug.DebugBinaFsk(Protocolo.BinaFsk)


                End If

                ' A disconnected phone cable closes the call with problem code 5, raises code 5,
                ' and sends the line-disconnected e-mail once.
                If Protocolo.PossuiCaboDesconectado Then
                    OndeEsta = "PossuiCaboDesconectado"
                    FinalizeGravacao(False, True, False, False)
                    ObtenhaControladorDebug.DebugCaboDesconectado()
                    AtualizeOcorrencia(5)
                    EnvieEmailsLinhaDesconectadaOuPercaConexao(True, False)


                End If

                If Protocolo.PossuiStop Then
                    OndeEsta = "PossuiStop"
                    ' While rings are counted and no audio has arrived, a stop is ignored here.
                    ' The ring timer's handler decides instead whether the call becomes a missed
                    ' call.
                    If _CountRing < 1 Then
                        FinalizeGravacao(False, False, False, False)
                    End If
                    ObtenhaControladorDebug.DebugStop(Protocolo.ValorAmostraInUseFlash, Protocolo.ValorAmostraSemUsoFlash)
                    _NotificouLinhaDesconectada = False
                    RemovaOcorrencia(5)
                End If

                If Protocolo.ConfigTensaoOk Then
                    OndeEsta = "ConfigTensaoOk"
                    ObtenhaControladorDebug.DebugConfigTensao(Protocolo.ValorAmostraInUseFlash, Protocolo.ValorAmostraSemUsoFlash, Protocolo.ValorAmostraAtualDoPino)

                End If

            End If
        Catch ex As Exception
            Console.WriteLine(ex)
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
            Console.WriteLine(">>>TrateBufferSerial\" & OndeEsta & "<<<")


        Finally
            Monitor.Exit(_TravaLigacao)
        End Try
    End Sub

    ''' <summary>
    ''' Called when a packet carries the device serial. It records the port and serial, marks the
    ''' device connected, registers problem code 2 and stores the connection.
    ''' </summary>
    Public Sub InformePortaSerialEncontrada(ByVal Porta As String, ByVal Serial As String)
        Try
            Console.Clear()
            Console.WriteLine("")
            Console.WriteLine("Gravador encontrado na porta " & Porta)
            Console.WriteLine("")
            Console.WriteLine("Serial do Gravador: " & Serial)
            Console.WriteLine("")
            Console.WriteLine("")

            ' Clearing this flag lets the next connection loss send a new notification.
            _NotificouPercaConexao = False
            _NomeDaPortaSerialAtual = Porta
            _NumeroSerialGravador = Serial
            _EstaConectado = True
            _SistemaIniciado = True
            ObtenhaServicoDeOcorrencia.RegistreOcorrencia(New Ocorrencia(2, ProdutosLansaro.Monolinha, Serial, Now, Now, 1))
            ObtenhaServicoDeConexaoDeHardware.GraveConexaoHardware(New ConexaoDeHardware(ProdutosLansaro.Monolinha, Serial, Porta, Now, True))
        Catch ex As Exception
            Console.WriteLine(ex)
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
            Console.WriteLine(">>>InformePortaSerialEncontrada<<<")
        End Try
    End Sub
    Public Sub ConsoleInformeGravadorSemConexao()
        Console.Clear()
        Console.WriteLine("")
        Console.WriteLine("Gravador Sem Conexao porta " & _NomeDaPortaSerialAtual)
        Console.WriteLine("")
        Console.WriteLine("Serial do Gravador: " & _NumeroSerialGravador)
        Console.WriteLine("")
        Console.WriteLine("")

    End Sub
    ''' <summary>
    ''' Registers problem code 1 and starts the timers. On any exception it waits 5 seconds and
    ''' calls itself again, so it keeps retrying until it succeeds.
    ''' </summary>
    Public Sub InicieGravadorMonolinha()
        Try

            Console.WriteLine(">>> Inicie Gravador Monolinha...<<<")
            ObtenhaControladorDebug()
            ObtenhaServicoDeOcorrencia.RegistreOcorrencia(New Ocorrencia(1, ProdutosLansaro.Monolinha, _NumeroSerialGravador, Now, Now, 1))
            InicieTodosTimers()

        Catch ex As Exception
            Console.WriteLine(ex)
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
            Console.WriteLine(">>> Não foi possível iniciar gravador...<<<")
            Thread.Sleep(5000)
            InicieGravadorMonolinha()
        End Try
    End Sub


    ''' <summary>
    ''' Runs every 2.2 seconds on a timer thread. Both repeating timers are stopped first and
    ''' restarted at the end, including on failure, so the check cannot overlap itself or the
    ''' supervisor update.
    ''' </summary>
    Private Sub EnvieTesteConexao()

        Try
            FinalizeTimerEnvieTesteDeConexao()
            FinalizeTimerAtualizeXml()

            ' Example: the last OK arrived at 10:00:00. At 10:00:06 the difference is 6, so the
            ' device is reported lost and the port is reopened. At 10:00:04 the "V" command is
            ' sent instead.
            If (DateDiff(DateInterval.Second, _DataUltimaVerificacaoConexao, Now) >= 6) Or _EstaConectado = False Then

                _EstaConectado = False
                InformaHardWaresDesconectados()
                ObtenhaPortaSerial.IniciePortaSerial()
                ' Resetting the timestamp gives the reopened port another six seconds to answer
                ' before the next reopen.
                _DataUltimaVerificacaoConexao = Now()

            Else
                RemovaOcorrencia(7)
                ObtenhaPortaSerial.EnvieComando("V")

            End If
            InicieTimerAtualizeXml()
            InicieTimerEnvieTesteDeConexao()
        Catch ex As Exception
            InicieTimerAtualizeXml()
            InicieTimerEnvieTesteDeConexao()
        End Try
    End Sub
    ''' <summary>
    ''' Raises problem code 7, so the code registered below is at least 7. The e-mail is sent only
    ''' after the system has once received an OK or a serial. Every stored connection for this
    ''' product is then marked disconnected, and an error on one item does not stop the loop.
    ''' </summary>
    Private Sub InformaHardWaresDesconectados()
        ConsoleInformeGravadorSemConexao()
        Dim Lista As List(Of ConexaoDeHardware) = ObtenhaServicoDeConexaoDeHardware.ObtenhaHardwaresConectados
        AtualizeOcorrencia(7)

        If _SistemaIniciado Then

            EnvieEmailsLinhaDesconectadaOuPercaConexao(False, True)

        End If

        ObtenhaServicoDeOcorrencia.RegistreOcorrencia(New Ocorrencia(_Ocorrencia, ProdutosLansaro.Monolinha, _NumeroSerialGravador, Now, Now, 1))

        ObtenhaServicoDeIntegracao.EnvieMsgErro()
        For Each Conexao As ConexaoDeHardware In Lista
            Try
                If Conexao.ProdutoLansaro = ProdutosLansaro.Monolinha Then
                    Conexao.EstaConectado = False
                    ObtenhaServicoDeConexaoDeHardware.GraveConexaoHardware(Conexao)

                End If
            Catch ex As Exception

            End Try


        Next

    End Sub
    ''' <summary>
    ''' Raised by the debug controller. The "T" command is sent only while the device is marked
    ''' connected.
    ''' </summary>
    Public Sub EnvieComandoConfiguraTensaoDaLinha() Handles _ControleDebugMonolinha.EnvieComandoConfiguraTensaoDaLinha
        If _EstaConectado Then
            _Serial.EnvieComando("T")


        End If
    End Sub
    ''' <summary>
    ''' Runs every 1.3 seconds under the call lock and stops its own timer while it works. With an
    ''' open call, it publishes a snapshot of that call flagged as in memory. Otherwise it publishes
    ''' a fresh empty record that carries over the caller ID and type of the last call.
    ''' </summary>
    Private Sub AtualizeLigAndamentoSupervisor()

        Monitor.Enter(_TravaLigacao)
        Try
            FinalizeTimerAtualizeXml()
            If Not _Ligacao Is Nothing Then
                _LigAndamentoSupervisor = New LigacaoEmAndamento(_Ligacao)
                _LigAndamentoSupervisor.ChamadaEmMemoria = True
                _UltimaLigacaoEmAndamentoSupervisor = _LigAndamentoSupervisor
            Else


                _LigAndamentoSupervisor = UtilLigacaoEmAndamento.ObtenhaNovaLigacao(ProdutosLansaro.Monolinha, _Canal, False)
                If Not _UltimaLigacaoEmAndamentoSupervisor Is Nothing Then

                    _LigAndamentoSupervisor.Bina = _UltimaLigacaoEmAndamentoSupervisor.Bina
                    _LigAndamentoSupervisor.TipoDeLigacao = _UltimaLigacaoEmAndamentoSupervisor.TipoDeLigacao

                End If

            End If


            _LigAndamentoSupervisor.Ocorrencia = _Ocorrencia
            _LigAndamentoSupervisor.SerialDoHardWare = _NumeroSerialGravador
            RegistreLigacaoEmAndamento(_LigAndamentoSupervisor)
            InicieTimerAtualizeXml()
        Catch ex As Exception
            InicieTimerAtualizeXml()
        Finally
            Monitor.Exit(_TravaLigacao)
        End Try

    End Sub
    ''' <summary>
    ''' The published list always holds exactly one entry, because it is cleared and refilled with
    ''' the given record.
    ''' </summary>
    Private Sub RegistreLigacaoEmAndamento(ByVal LigacaoEmAndamento As LigacaoEmAndamento)
        If _ListaDeLigacoesEmAndamento Is Nothing Then
            _ListaDeLigacoesEmAndamento = New List(Of LigacaoEmAndamento)

        End If
        _ListaDeLigacoesEmAndamento.Clear()
        _ListaDeLigacoesEmAndamento.Add(LigacaoEmAndamento)

        ObtenhaServicoDeLigacao.RegistreListaLigacaoEmCurso(ProdutosLansaro.Monolinha, _ListaDeLigacoesEmAndamento, "")

    End Sub
    ''' <summary>
    ''' Keeps the highest code. Example: with 5 active, 7 replaces it, and a later 3 is ignored.
    ''' </summary>
    Private Sub AtualizeOcorrencia(ByVal Ocorrencia As Integer)

        If Ocorrencia > _Ocorrencia Then
            _Ocorrencia = Ocorrencia
        End If
    End Sub
    ''' <summary>
    ''' Clears the active code only when it matches. Example: with 7 active, removing 5 leaves 7.
    ''' </summary>
    Private Sub RemovaOcorrencia(ByVal Ocorrencia As Integer)

        If _Ocorrencia = Ocorrencia Then
            _Ocorrencia = 0

        End If
    End Sub

    Private Sub GereLogPercaConexao(ByVal ehPercaDeConexao As Boolean)

        If _Ligacao Is Nothing Then
        Else
            If ehPercaDeConexao Then
                UtilLogSistema.GereLog("Perca de Conexão com o Hardware, Arquivo que estava sendo gravado: " & _Ligacao.NomeDoArquivo, ProdutosLansaro.Monolinha)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Errors are logged here and do not stop the rest of the finalizing steps.
    ''' </summary>
    Private Sub GraveNoBancoDeDados(ByVal ehChamadaPerdida As Boolean)
        Try

            If _Ligacao Is Nothing Then
            Else
                ' Calls whose file name contains ".rec" are never stored, and neither are calls
                ' under the minimum time. Errors here are logged, and the rest of finalizing goes
                ' on.
                If _Ligacao.NomeDoArquivo.Contains(".rec") = False AndAlso LigacaoRespeitouTempoMinimoDeLigacao(_Ligacao.DataDeInicioLigacao, ehChamadaPerdida) Then
                    ObtenhaServicoDeLigacao.CadastreLigacao(0, _Ligacao, "")
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex)
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
            Console.WriteLine(">>>GraveNoBancoDeDados<<<")
        End Try
    End Sub
    ''' <summary>
    ''' If the call began less than 20 seconds ago and is not of type LigacaoFeita, the caller ID is
    ''' sent again before the call-finished message. Otherwise only the call-finished message goes
    ''' out.
    ''' </summary>
    Private Sub AtualizaSupervisoresIntegracao()

        Try

            If _Ligacao Is Nothing Then
            Else
                If DateDiff(DateInterval.Second, _Ligacao.DataDeInicioLigacao, Now) < 20 AndAlso _Ligacao.TipoLigacao <> TipoDeLigacao.LigacaoFeita Then

                    ObtenhaServicoDeIntegracao.EnvieMsgBinaRecebida(_Ligacao.NumeroDoCanal, _Ligacao.NumeroDaBina)


                End If

                ObtenhaServicoDeIntegracao.EnvieMsgchamadaFinalizada(_Ligacao.NumeroDoCanal, _Ligacao.NomeDoArquivo)

            End If

        Catch ex As Exception
            Console.WriteLine(ex)
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
            Console.WriteLine(">>>AtualizaSupervisoresIntegracao<<<")


        End Try

    End Sub

    ''' <summary>
    ''' When several causes are passed, the first one wins in the order 7 (connection loss), 5
    ''' (cable), 3 (maximum time); with none, the code is 0.
    ''' </summary>
    Private Sub ColoqueOcorrenciaGravacao(ByVal ehPercaDeConexao As Boolean, ByVal ehDesconexaoCaboTelefone As Boolean, ByVal ehEstouroTempoMaximo As Boolean)
        Try

            If _Ligacao Is Nothing Then
            Else

                If ehPercaDeConexao Then
                    _Ligacao.CodigoOcorrenciaDuranteGravacao = 7
                Else
                    If ehDesconexaoCaboTelefone Then
                        _Ligacao.CodigoOcorrenciaDuranteGravacao = 5
                    Else
                        If ehEstouroTempoMaximo Then
                            _Ligacao.CodigoOcorrenciaDuranteGravacao = 3
                        Else
                            _Ligacao.CodigoOcorrenciaDuranteGravacao = 0

                        End If

                    End If
                End If


            End If
        Catch ex As Exception
            Console.WriteLine(ex)
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
            Console.WriteLine(">>>ColoqueOcorrenciaGravacao<<<")

        End Try
    End Sub
    ''' <summary>
    ''' Real-time audio is sent in chunks of at least 20000 bytes, to each listening request whose
    ''' channel matches. The chunk is discarded afterward even when nobody is listening.
    ''' </summary>
    Private Sub VerifiqueEscutaEmTempoReal(ByVal Canal As Integer, ByVal BufferAudio() As Byte, ByVal Qtde As Integer)

        AcumuleBufferEscutaTempoReal(BufferAudio)

        If Me._BufferAcumuladoTempoReal.Length >= 20000 Then
            Dim Lista As List(Of EscutaTempoReal) = ObtenhaServicoEscutaTempoReal.ObtenhaSolicitacoesDeEscutaEmTempoReal()
            For Each Solicitacao As EscutaTempoReal In Lista
                If Solicitacao.Canal = Canal Then
                    ObtenhaUDPEscutaTempoReal().EnvieBufferPCM(Solicitacao.IPSolicitante, Solicitacao.Porta, Me._BufferAcumuladoTempoReal, _BufferAcumuladoTempoReal.Length)

                End If

            Next
            Me._BufferAcumuladoTempoReal = New Byte() {}
        End If

    End Sub
    Private Sub AtualizeChamadaEmCursoUDPIntegracao()

        If Not _Ligacao Is Nothing Then
            ObtenhaServicoDeIntegracao.EnvieMsgGravacaoIniciada(_Ligacao.NumeroDoCanal)


        End If

    End Sub

    ''' <summary>
    ''' Each notification goes out only on its first trigger. Its flag must be cleared elsewhere
    ''' before it can be sent again.
    ''' </summary>
    Private Sub EnvieEmailsLinhaDesconectadaOuPercaConexao(ByVal ehLinhaDesconectada As Boolean, ByVal ehPercaConexao As Boolean)

        If ehLinhaDesconectada AndAlso Not _NotificouLinhaDesconectada Then
            ObtenhaServicoDeNotificacao.NotifiqueLinhaDesconectada(ProdutosLansaro.Monolinha, 1, _NumeroSerialGravador)
            _NotificouLinhaDesconectada = True

        End If

        If ehPercaConexao AndAlso Not _NotificouPercaConexao Then
            ObtenhaServicoDeNotificacao.NotifiquePercaConexaoHardware(ProdutosLansaro.Monolinha, _NumeroSerialGravador)
            _NotificouPercaConexao = True

        End If
    End Sub

    ''' <summary>
    ''' The order matters: the call object must exist before its WAV file is opened, and the
    ''' caller-ID trimming works on the digits stored when the call was created. The Buffer argument
    ''' is not passed on, so the packet that opens a call is not written.
    ''' </summary>
    Private Sub InicieNovaLigacao(ByVal Buffer As Byte(), ByVal Tipo As TipoDeLigacao, Optional ByVal Bina As String = "")

        Console.WriteLine(">>> Nova Ligação...")
        CrieNovaLigacao(Tipo, Bina)
        Console.WriteLine(">>> InicieArquivoWav")
        InicieArquivoWav()
        RetirePrimeiroCaracterBinaRecebida()
        AtualizeChamadaEmCursoUDPIntegracao()


    End Sub
    ''' <summary>
    ''' The start and end times both begin as now. AtualizeDataInicioFimChamadaRecebida may move
    ''' them later.
    ''' </summary>
    Private Sub CrieNovaLigacao(ByVal Tipo As TipoDeLigacao, Optional ByVal Bina As String = "")
        _Ligacao = New Ligacao("", "", _Canal, Tipo, Bina, New List(Of Contato), "", _NumeroSerialGravador, ProdutosLansaro.Monolinha, Now, Nothing, Now, Nothing, 0, False, False, "", 0, "", "")

    End Sub
    Private Sub AtualizeLigacaoIniciada()

        If _Ligacao IsNot Nothing Then
            _Ligacao.IniciouGravacao = True

        End If
    End Sub
    Private Sub AtualizeTipoLigacao()

        If Not _Ligacao Is Nothing Then

            If _CountRing > 0 Then

                _Ligacao.TipoLigacao = TipoDeLigacao.LigacaoFeita

            ElseIf Not String.IsNullOrEmpty(_Ligacao.NumeroDaBina) Then

                _Ligacao.TipoLigacao = TipoDeLigacao.ChamadaRecebida

            Else
                _Ligacao.TipoLigacao = TipoDeLigacao.LigacaoFeitaForaDoHorarioOuFeriado
            End If


        End If

    End Sub
    ''' <summary>
    ''' Resets the start time once, when audio first flows on a call opened by a ring or DTMF.
    ''' Example: a ring at 10:00:00 and audio at 10:00:12 make the start 10:00:12, so the minimum
    ''' and maximum times count from the moment audio begins.
    ''' </summary>
    Private Sub AtualizeDataInicioFimChamadaRecebida()

        If Not _Ligacao Is Nothing Then
            If Not _Ligacao.AtualizouDataInicioChamadaRecebida Then
                If _Ligacao.TipoLigacao = TipoDeLigacao.LigacaoFeita OrElse _Ligacao.TipoLigacao = TipoDeLigacao.ChamadaPerdida Then
                    _Ligacao.DataDeInicioLigacao = Now()
                    _Ligacao.DataDeFimDaLigacao = Now()
                    _Ligacao.AtualizouDataInicioChamadaRecebida = True
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' DateDiff counts minute boundaries crossed, not elapsed minutes. Example: start 10:00:59, now
    ''' 10:01:00 gives 1. With a maximum of 1, that already counts as exceeded. With no
    ''' configuration or a maximum of 0, the call never exceeds.
    ''' </summary>
    Private Function LigacaoEstourouTempoMaximoDeLigacao(ByVal InicioDaLigacao As DateTime) As Boolean

        Dim TempoGasto As Integer = 0

        If Not ObtenhaConfiguracaoGrv() Is Nothing AndAlso ObtenhaConfiguracaoGrv.TempoDuracaoMaximaGravacao > 0 Then
            TempoGasto = DateDiff(DateInterval.Minute, InicioDaLigacao, Now)
            Return TempoGasto >= ObtenhaConfiguracaoGrv.TempoDuracaoMaximaGravacao
        Else
            Return False

        End If
    End Function

    ''' <summary>
    ''' Steps run in a dependent order. The problem code and end time are set first. Leftover audio
    ''' is flushed unless the call was missed, and only then is the WAV file closed. Integration
    ''' messages are sent and the call is stored while _Ligacao still exists, and the state is reset
    ''' last.
    ''' </summary>
    Private Sub FinalizeGravacao(ByVal ehPercaConexao As Boolean, ByVal ehDesconexaoCaboTel As Boolean, ByVal ehEstouroTempoMAx As Boolean, ByVal ehChamadaPerdida As Boolean)

        Try

            If Not _Ligacao Is Nothing AndAlso PodeFinalizarLigacao(ehPercaConexao, ehDesconexaoCaboTel, ehEstouroTempoMAx, ehChamadaPerdida) Then

                Console.WriteLine(">>> Finalizando Gravacao....")
                If ehChamadaPerdida Then
                    Console.WriteLine(">>> Finalizando Gravacao....")
                End If

                Console.WriteLine(">>> Ocorrencias.... ")
                Console.WriteLine(">>> ehPercaConexao = " & Str(ehPercaConexao))
                Console.WriteLine(">>> ehDesconexaoCaboTel = " & Str(ehDesconexaoCaboTel))
                Console.WriteLine(">>> ehEstouroTempoMAx = " & Str(ehEstouroTempoMAx))
                Console.WriteLine(">>> ehChamadaPerdida = " & Str(ehChamadaPerdida))
                ColoqueOcorrenciaGravacao(ehPercaConexao, ehDesconexaoCaboTel, ehEstouroTempoMAx)

                AtualizeDataEHoraFimLigacao()

                If Not ehChamadaPerdida Then
                    EscrevaBufferArquivo(_BufferAcumuladoAudio, True)
                End If

                FinalizaArquivoWav(ehChamadaPerdida)

                AtualizaSupervisoresIntegracao()

                GraveNoBancoDeDados(ehChamadaPerdida)

                GereLogPercaConexao(ehPercaConexao)

                FinalizeVariaveisDeControle()
            End If

        Catch ex As Exception
            Console.WriteLine(ex)
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
            Console.WriteLine(">>>FinalizeGravacao<<<")

        End Try
    End Sub
    ''' <summary>
    ''' A call whose recording has started always finishes. Before recording, connection loss, cable
    ''' loss or a missed call also finish it. A plain stop does not while a DTMF-opened call is
    ''' waiting to become a missed call. Maximum time does not while a ring or caller-ID handler is
    ''' running. Any other case finishes.
    ''' </summary>
    Private Function PodeFinalizarLigacao(ByVal ehPercaConexao As Boolean, ByVal ehDesconexaoCaboTel As Boolean, ByVal ehEstouroTempoMAx As Boolean, ByVal ehChamadaPerdida As Boolean) As Boolean


        If _Ligacao.IniciouGravacao Then
            Return True
        Else


            If ehPercaConexao Then
                Return True
            Else
                If ehDesconexaoCaboTel Then
                    Return True
                Else
                    If ehChamadaPerdida Then
                        Return True


                    Else
                        If _ControleFluxo.EstaTratandoChamadaPerdida Then

                            Return False
                        Else
                            If ehEstouroTempoMAx Then
                                If _ControleFluxo.EstaTratandoFsk = True Or _ControleFluxo.EstaTratandoDtmf = True Or _ControleFluxo.EstaTratandoRing = True Then
                                    Return False

                                Else
                                    Return True

                                End If

                            Else

                                Return True

                            End If

                        End If

                    End If


                End If
            End If

        End If


    End Function
    ''' <summary>
    ''' Missed calls always pass. With no configuration or a minimum of 0 every call passes.
    ''' Otherwise the elapsed seconds must be strictly greater than the minimum. Example: with a
    ''' minimum of 5, exactly 5 seconds fails and 6 passes.
    ''' </summary>
    Private Function LigacaoRespeitouTempoMinimoDeLigacao(ByVal InicioDaLigacao As DateTime, ByVal ehChamadaPerdida As Boolean) As Boolean

        If ehChamadaPerdida Then
            Return True
        End If

        Dim TempoGasto As Integer = 0

        If Not ObtenhaConfiguracaoGrv() Is Nothing AndAlso ObtenhaConfiguracaoGrv.TempoDuracaoMinimaGravacao > 0 Then
            TempoGasto = DateDiff(DateInterval.Second, InicioDaLigacao, Now)
            Return TempoGasto > ObtenhaConfiguracaoGrv.TempoDuracaoMinimaGravacao
        Else
            Return True

        End If
    End Function
    Private Sub AtualizeDataEHoraFimLigacao()
        If _Ligacao Is Nothing Then
        Else


            _Ligacao.DataDeFimDaLigacao = Now()
            _Ligacao.HoraDeFimDaLigacao = Now()
        End If

    End Sub
    ''' <summary>
    ''' The finished call is kept as the last snapshot so that the supervisor record can still show
    ''' its caller ID. Then all per-call state is cleared for the next call.
    ''' </summary>
    Private Sub FinalizeVariaveisDeControle()
        _UltimaLigacaoEmAndamentoSupervisor = New LigacaoEmAndamento(_Ligacao)

        _Ligacao = Nothing
        _LigAndamentoSupervisor = Nothing
        _CountRing = 0
        _ControleFluxo.EstaTratandoRing = False
        _ControleFluxo.EstaTratandoFsk = False
        _ControleFluxo.EstaTratandoDtmf = False
        _ControleFluxo.EstaTratandoChamadaPerdida = False
        _BufferAcumuladoAudio = New Byte() {}
        Me._BufferAcumuladoTempoReal = New Byte() {}

    End Sub

    ''' <summary>
    ''' First, a call still not recording after 3 seconds is closed as missed. Digits are then
    ''' rejected for a recording call of type LigacaoFeita, or for any recording call at least 20
    ''' seconds old. Accepted digits are appended to the open call. If no call is open, a new one is
    ''' opened, the ring timer is started, and the call is marked as a possible missed call.
    ''' </summary>
    Private Sub TrateBinaDtmf(ByVal Bina As List(Of String))

        _ControleFluxo.EstaTratandoDtmf = True
        Dim Buffer As Byte() = New Byte() {}
        Try
            VerifiqueSeEhBinaDeOutraLigacaoChamadaRecebida()
            If RejeitaBina(Bina) Then
                Exit Sub
            End If

            If Not _Ligacao Is Nothing Then

                ' Each digit restarts the integration timer, so the caller ID is sent only after
                ' the digits stop arriving.
                VerifiqueTimerBinaIntegracao(_Ligacao.TipoLigacao = TipoDeLigacao.LigacaoFeita)
                _Ligacao.NumeroDaBina = _Ligacao.NumeroDaBina & ObtenhaBina(Bina)
                ' Digits that arrive after recording has started mark the call as received.
                If _Ligacao.IniciouGravacao Then
                    _Ligacao.TipoLigacao = TipoDeLigacao.ChamadaRecebida

                End If

            Else

                InicieTimerRing()
                _ControleFluxo.EstaTratandoChamadaPerdida = True
                InicieNovaLigacao(Buffer, TipoDeLigacao.LigacaoFeita, ObtenhaBina(Bina))

            End If
            _ControleFluxo.EstaTratandoDtmf = False
        Catch ex As Exception
            Console.WriteLine(ex)
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
            Console.WriteLine(">>>TrateBinaDtmf<<<")
            _ControleFluxo.EstaTratandoDtmf = False

        End Try

    End Sub
    ''' <summary>
    ''' Passing True gives 1 second and False gives 20 seconds. The interval is fixed when the timer
    ''' is created; later calls only restart it.
    ''' </summary>
    Private Sub VerifiqueTimerBinaIntegracao(ByVal ehChamadaRecebida As Boolean)

        If _TimerBinaIntegracao Is Nothing Then
            _TimerBinaIntegracao = New Timers.Timer
            _TimerBinaIntegracao.Interval = If(ehChamadaRecebida, 1000, 20000)
            AddHandler _TimerBinaIntegracao.Elapsed, AddressOf EnvieBinaDtmfIntegracao
            _TimerBinaIntegracao.Start()

        Else
            _TimerBinaIntegracao.Stop()
            _TimerBinaIntegracao.Start()

        End If

    End Sub
    ''' <summary>
    ''' Runs on a timer thread under the call lock. It sends the collected caller ID once, then
    ''' stops the timer and drops it so that the next digit creates a new one.
    ''' </summary>
    Private Sub EnvieBinaDtmfIntegracao()

        SyncLock _TravaLigacao
            If Not _Ligacao Is Nothing Then

                ObtenhaServicoDeIntegracao.EnvieMsgBinaRecebida(_Ligacao.NumeroDoCanal, _Ligacao.NumeroDaBina)

            End If

            If Not _TimerBinaIntegracao Is Nothing Then

                _TimerBinaIntegracao.Stop()
                _TimerBinaIntegracao = Nothing

            End If
        End SyncLock

    End Sub
    ''' <summary>
    ''' Joins the digit strings in order; an empty list gives "".
    ''' </summary>
    Private Function ObtenhaBina(ByVal Lista As List(Of String)) As String

        Dim Bina As String = ""

        For Each Num As String In Lista

            Bina = Bina & Num

        Next

        Return Bina
    End Function
    Private Sub VerifiqueSeEhBinaDeOutraLigacaoChamadaFeita()


        If _Ligacao Is Nothing Then
        Else
            Dim Buffer() As Byte = New Byte() {}
            If _Ligacao.IniciouGravacao AndAlso _Ligacao.TipoLigacao = TipoDeLigacao.LigacaoFeita AndAlso Not _TimerRing Is Nothing Then

                FinalizeGravacao(False, False, False, True)
                InicieNovaLigacao(Buffer, TipoDeLigacao.LigacaoParaModem, "")

            End If

        End If
    End Sub
    ''' <summary>
    ''' A call that opened without recording and is 3 or more seconds old is treated as a missed
    ''' call before new digits are applied. A call that has started recording is left alone.
    ''' </summary>
    Private Sub VerifiqueSeEhBinaDeOutraLigacaoChamadaRecebida()


        If _Ligacao Is Nothing Then
        Else
            If _Ligacao.IniciouGravacao Then
                Exit Sub
            End If
            If DateDiff(DateInterval.Second, _Ligacao.DataDeInicioLigacao, Now) >= 3 Then

                FinalizeGravacao(False, False, False, True)

            End If

        End If
    End Sub
    ''' <summary>
    ''' With no open call, digits are always accepted.
    ''' </summary>
    Private Function RejeitaBina(ByVal Bina As List(Of String)) As Boolean
        If _Ligacao Is Nothing Then
            Return False
        Else
            If _Ligacao.TipoLigacao = TipoDeLigacao.LigacaoFeita Then
                If _Ligacao.IniciouGravacao Then
                    Return True
                End If
            End If

            Return _Ligacao.IniciouGravacao AndAlso DateDiff(DateInterval.Second, _Ligacao.DataDeInicioLigacao, Now) >= 20
        End If

    End Function
    ''' <summary>
    ''' Only DTMF caller IDs on calls of type LigacaoFeita are trimmed. Example: "91234" becomes
    ''' "1234". FSK IDs and empty IDs are left unchanged.
    ''' </summary>
    Private Sub RetirePrimeiroCaracterBinaRecebida()

        If _Ligacao Is Nothing Then
        Else
            If _Ligacao.TipoLigacao = TipoDeLigacao.LigacaoFeita AndAlso Not _Ligacao.BinaEhFsk Then
                If Not String.IsNullOrEmpty(_Ligacao.NumeroDaBina) Then
                    _Ligacao.NumeroDaBina = _Ligacao.NumeroDaBina.Substring(1)

                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' The FSK caller ID is stored only when the call has no caller ID yet, so digits received
    ''' earlier are kept. When stored, it is sent to integration at once.
    ''' </summary>
    Private Sub TrateFsk(ByVal Bina As String)

        _ControleFluxo.EstaTratandoFsk = True

        If Not _Ligacao Is Nothing Then

            If String.IsNullOrEmpty(_Ligacao.NumeroDaBina) Then
                _Ligacao.NumeroDaBina = Bina
                _Ligacao.BinaEhFsk = True
                _Ligacao.DecodificouFsk = True
                ObtenhaServicoDeIntegracao.EnvieMsgBinaRecebida(_Ligacao.NumeroDoCanal, _Ligacao.NumeroDaBina)

            End If

        Else
            Console.WriteLine("não criou ligação")


        End If

        _ControleFluxo.EstaTratandoFsk = False


    End Sub

    ''' <summary>
    ''' Each ring counts, restarts the 8-second ring timeout, and opens a call if none is open.
    ''' Later rings only log the caller ID collected so far.
    ''' </summary>
    Private Sub TrateRing()


        _ControleFluxo.EstaTratandoRing = True
        _CountRing += 1



        Console.WriteLine(">>> Chamando... " & Str(_CountRing))
        ReinicieTimerRing()
        If _Ligacao Is Nothing Then
            Dim Buffer As Byte() = New Byte() {}
            InicieNovaLigacao(Buffer, TipoDeLigacao.LigacaoFeita)
        Else
            Console.WriteLine(">>> Bina = " & _Ligacao.NumeroDaBina)

        End If

        _ControleFluxo.EstaTratandoRing = False

    End Sub

    ''' <summary>
    ''' Fires 8 seconds after the last ring, on a timer thread, under the call lock. If a call is
    ''' open but never began recording, it is closed as a missed call and the debug caller ID is
    ''' cleared.
    ''' </summary>
    Private Sub VerifiqueSeInicioChamadaRecebida()


        SyncLock _TravaLigacao
            FinalizeTimerRing()

            If _Ligacao Is Nothing OrElse _Ligacao.IniciouGravacao Then
            Else
                FinalizeGravacao(False, False, False, True)
                ObtenhaControladorDebug.LimpaBinaChamadaPerdida()

            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' The file goes into the folder for the current day under the configured audio path.
    ''' </summary>
    Private Sub InicieArquivoWav()

        If Not _Ligacao Is Nothing Then
            _Ligacao.InicieArquivoWav(UtilDiretorio.ObtenhaDiretorioDoDia(ObtenhaConfiguracaoGrv.CaminhoArquivoDeAudio), ProdutosLansaro.Monolinha)
        End If
    End Sub

    ''' <summary>
    ''' The first audio packet with no call open creates a call of type LigacaoParaModem. Later
    ''' packets mark recording as started, adjust the start time once, and check the maximum time
    ''' before writing. If that check ends the call, the write below finds no call and does nothing.
    ''' </summary>
    Private Sub TrateAudio(ByVal Buffer() As Byte, ByVal Qtde As Integer)

        If _Ligacao Is Nothing Then
            InicieNovaLigacao(Buffer, TipoDeLigacao.LigacaoParaModem)
        Else
            AtualizeLigacaoIniciada()
            AtualizeDataInicioFimChamadaRecebida()
            VerifiqueEstouroTempoMaximo()
            EscrevaBufferArquivo(Buffer, False)
        End If
    End Sub
    ''' <summary>
    ''' ReDim takes an upper bound, so adding Length minus 1 grows the array by exactly the incoming
    ''' size. Example: 0 bytes held plus 160 new gives bound 159 and length 160. The copy then
    ''' starts at 160 - 160 = 0.
    ''' </summary>
    Private Sub AcumuleBufferEscutaTempoReal(ByVal BufferAtual As Byte())
        Dim QtdeRealEscrever As Integer = BufferAtual.Length

        ReDim Preserve Me._BufferAcumuladoTempoReal(Me._BufferAcumuladoTempoReal.Length + (QtdeRealEscrever - 1))
        System.Buffer.BlockCopy(BufferAtual, 0, Me._BufferAcumuladoTempoReal, Me._BufferAcumuladoTempoReal.Length - QtdeRealEscrever,
                   QtdeRealEscrever)
    End Sub
    ''' <summary>
    ''' Grows the array the same way as the real-time buffer, appending the new bytes at the end.
    ''' </summary>
    Private Sub AcumuleBufferAudio(ByVal BufferAtual As Byte())
        Dim QtdeRealEscrever As Integer = BufferAtual.Length

        ReDim Preserve Me._BufferAcumuladoAudio(Me._BufferAcumuladoAudio.Length + (QtdeRealEscrever - 1))
        System.Buffer.BlockCopy(BufferAtual, 0, Me._BufferAcumuladoAudio, Me._BufferAcumuladoAudio.Length - QtdeRealEscrever,
                   QtdeRealEscrever)
    End Sub
    ''' <summary>
    ''' Every buffer also feeds real-time listening. During the call, audio is written in blocks
    ''' above 40000 bytes. At the end of the call, whatever has collected is written regardless of
    ''' size, and FinalizeGravacao passes the collected buffer itself as BufferAtual.
    ''' </summary>
    Private Sub EscrevaBufferArquivo(ByVal BufferAtual As Byte(), ByVal ehFimLigacao As Boolean)
        If _Ligacao IsNot Nothing Then
            VerifiqueEscutaEmTempoReal(_Canal, BufferAtual, BufferAtual.Length)
            'acumule bufferAudio
            If Not ehFimLigacao Then
                AcumuleBufferAudio(BufferAtual)

                If _BufferAcumuladoAudio.Length > 40000 Then
                    _Ligacao.EscrevaBufferArquivoWav(_BufferAcumuladoAudio, _BufferAcumuladoAudio.Length)
                    _BufferAcumuladoAudio = New Byte() {}

                End If


            Else
                _Ligacao.EscrevaBufferArquivoWav(_BufferAcumuladoAudio, _BufferAcumuladoAudio.Length)
                _BufferAcumuladoAudio = New Byte() {}

            End If

        End If

    End Sub
    ''' <summary>
    ''' Closes the call with problem code 3 once the configured maximum is reached, subject to
    ''' PodeFinalizarLigacao.
    ''' </summary>
    Private Sub VerifiqueEstouroTempoMaximo()

        If _Ligacao Is Nothing Then
        Else
            If LigacaoEstourouTempoMaximoDeLigacao(_Ligacao.DataDeInicioLigacao) Then
                FinalizeGravacao(False, False, True, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The file is closed with the result of the minimum-time check for the call.
    ''' </summary>
    Private Sub FinalizaArquivoWav(ByVal ehChamadaPerdida As Boolean)
        Try

            If _Ligacao Is Nothing Then
                Exit Sub
            End If
            ' For a missed call, the written sample count is reset and the type is set to
            ' ChamadaPerdida before the file is closed.
            If ehChamadaPerdida Then
                _Ligacao.ResetQtdeSamplersEscritos()
                _Ligacao.TipoLigacao = TipoDeLigacao.ChamadaPerdida
            End If
            _Ligacao.FinalizeArquivoWav(False, LigacaoRespeitouTempoMinimoDeLigacao(_Ligacao.DataDeInicioLigacao, ehChamadaPerdida), Nothing)

        Catch ex As Exception
            Console.WriteLine(ex)
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
            Console.WriteLine(">>>FinalizaArquivoWav<<<")
        End Try
    End Sub

End Class
