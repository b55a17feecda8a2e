' Finds the serial port where the single-line recorder answers and sends text commands to it.
' IniciePortaSerial collects every port name that opens at 128000 baud and tries each one in turn
' as _Porta. It keeps the first port where sending "V" and waiting 50 ms leaves
' _VerificacaoDeConexao True, then sends "S". Incoming bytes are read in DataReceived and passed
' on raw through TrateBufferSerial, so decoding them is left to listeners. Nothing in this class
' sets _VerificacaoDeConexao to True, so a listener has to do that for any port to pass.
Imports System.IO.Ports
Imports Lansaro_Componentes.Excessoes
Imports System.Timers

Public Class Serial

    ''' <summary>
    ''' Declared WithEvents, so DataReceived follows whichever port is assigned here, and
    ''' reassigning the field moves the handler to the new port.
    ''' </summary>
    Public WithEvents _Porta As SerialPort = Nothing
    Public Event InformePortaSerialEncontrada(ByVal Porta As String, ByVal Serial As String)
    ''' <summary>
    ''' Carries the bytes read from the port plus the count actually read. Listeners should use the
    ''' count rather than the array length.
    ''' </summary>
    Public Event TrateBufferSerial(ByVal Buffer() As Byte, ByVal Qtde As Integer)

    Private _TimerCmd As Timers.Timer

    '###Variáveis quer armazenas as informaçoes do Gravador Monolinha
    Private _Serial As String = String.Empty
    Private _Buffer() As Byte = New Byte() {}

    ''' <summary>
    ''' Cleared by ValidaPorta before each "V" is sent, and it has to be True again once the 50 ms
    ''' wait ends for the port to be accepted.
    ''' </summary>
    Public _VerificacaoDeConexao As Boolean = False
    Public _VerificarConexao As Boolean = False

    ''' <summary>
    ''' Limits ConfigureTimerComando's self-call to one extra level.
    ''' </summary>
    Private _ehReinicioTimerComando As Boolean

    ''' <summary>
    ''' One-level recursion guards for AbrePortaSerial and FechaPortaSerial, reset to False on every
    ''' exit path.
    ''' </summary>
    Private _ehTestePortaAberta As Boolean = False
    Private _ehTestePortaFechada As Boolean = False

    Private _AguardaComando As Boolean

    ''' <summary>
    ''' When a timer already exists, it is replaced by a new stopped 100 ms timer wired to
    ''' FinalizaTimerCmd. When none exists, one is created and the method calls itself once to reach
    ''' that first branch. Either path ends with _AguardaComando cleared.
    ''' </summary>
    Private Sub ConfigureTimerComando()
        Try

            If _TimerCmd Is Nothing = False Then
                _TimerCmd = New Timers.Timer()
                _TimerCmd.Interval = 100
                AddHandler _TimerCmd.Elapsed, AddressOf FinalizaTimerCmd
                _TimerCmd.Stop()
            Else
                If _ehReinicioTimerComando = False Then
                    _ehReinicioTimerComando = True
                    _TimerCmd = New Timers.Timer()
                    ConfigureTimerComando()
                End If
            End If
            _AguardaComando = False
            _ehReinicioTimerComando = False
        Catch ex As Exception
            _AguardaComando = False
            _ehReinicioTimerComando = False
        End Try
    End Sub
    ''' <summary>
    ''' Marks a command as pending and starts the timer, whose Elapsed handler clears the mark 100
    ''' ms later. If Start throws, the timer is rebuilt.
    ''' </summary>
    Private Sub InicieTimerCmd()
        Try
            _AguardaComando = True
            _TimerCmd.Start()
        Catch ex As Exception
            _AguardaComando = False
            ConfigureTimerComando()
        End Try
    End Sub
    ''' <summary>
    ''' If Stop throws, the timer is rebuilt, and rebuilding clears _AguardaComando again.
    ''' </summary>
    Private Sub FinalizaTimerCmd()
        Try
            _AguardaComando = False
            _TimerCmd.Stop()
        Catch ex As Exception
            _AguardaComando = True
            ConfigureTimerComando()
        End Try
    End Sub

    '###Verifica se é a mesma porta

    Private Sub FinalizeDemaisPortas(ByVal Lista As List(Of SerialPort))
        ' Does nothing when no port is chosen. Otherwise it closes and disposes each candidate
        ' whose name differs from _Porta's name, compared case-insensitively.
        If _Porta Is Nothing Then Exit Sub
        For Each Porta As SerialPort In Lista
            If String.Equals(Porta.PortName, _Porta.PortName, StringComparison.CurrentCultureIgnoreCase) = False Then
                If Porta.IsOpen Then Porta.Close()
                Porta.Dispose()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps only the names ObtenhaPortaSerial could open. Each returned port is already closed
    ''' again.
    ''' </summary>
    Private Function ObtenhaListaDePortasParaTeste() As List(Of SerialPort)
        Dim Lista As New List(Of SerialPort)
        Dim PortaSerial As SerialPort = Nothing
        For Each NomeDaPorta As String In SerialPort.GetPortNames
            PortaSerial = ObtenhaPortaSerial(NomeDaPorta)
            If PortaSerial Is Nothing Then
                Continue For
            End If
            Lista.Add(PortaSerial)
        Next
        Return Lista
    End Function

    Private Function ObtenhaPortaSerial(ByVal NomeDaPorta As String) As SerialPort
        Dim PortaSerial As SerialPort = Nothing
        Try
            ' Probes the port by opening and immediately closing it at 128000 baud. Any exception,
            ' such as a port already in use, yields Nothing.
            PortaSerial = New SerialPort(NomeDaPorta, 128000)
            If PortaSerial Is Nothing = False Then
                PortaSerial.Open()
                If PortaSerial.IsOpen Then
                    PortaSerial.Close()
                    Return PortaSerial
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            If PortaSerial Is Nothing = False Then
                PortaSerial = Nothing
            End If
            Return Nothing
        End Try
    End Function

    Private Function CheckPorta() As Boolean
        If ValidaPorta() = False Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Handshake: sends "V", sleeps 50 ms, then checks the flag. DataReceived runs on another
    ''' thread, so the reply has to be handled inside that window. On success "S" is sent without
    ''' checking the result, and True is returned.
    ''' </summary>
    Private Function ValidaPorta() As Boolean
        _VerificacaoDeConexao = False
        If EnvieComando("V") Then ' Informa Versão do Equipamento (Obriga a Validar a conexao)
            AguardaTempoComando()
            If _VerificacaoDeConexao Then
                EnvieComando("S")
                Return True
            End If
        End If
        Return False
    End Function

    '###Rotina que receberá o buffer vindo do Serial
    Public Sub DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs) Handles _Porta.DataReceived
        Dim BufferLido As Byte() = New Byte() {}
        Dim Port As SerialPort = DirectCast(sender, SerialPort)
        ' The count is taken once. ReDim to count-1 gives exactly that many elements: 12 available
        ' bytes become ReDim(11), a 12-element array.
        Dim QtdeDisponivel As Integer = Port.BytesToRead
        ReDim BufferLido(QtdeDisponivel - 1)
        Dim QtdeLida As Integer
        If Port.BytesToRead > 0 Then
            ' Read may return fewer bytes than asked, so the real count is raised along with the
            ' buffer.
            QtdeLida = Port.Read(BufferLido, 0, QtdeDisponivel)
            RaiseEvent TrateBufferSerial(BufferLido, QtdeLida)
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the port ends up open. After opening a closed port, it calls itself once.
    ''' That second pass returns True if IsOpen is now set; otherwise it tries Open again and falls
    ''' through to False. Nothing or any exception gives False.
    ''' </summary>
    Public Function AbrePortaSerial(ByRef PortaSerial As SerialPort) As Boolean
        Try
            If PortaSerial Is Nothing = False Then
                If PortaSerial.IsOpen = False Then
                    PortaSerial.Open()
                    If _ehTestePortaAberta = False Then
                        _ehTestePortaAberta = True
                        Return AbrePortaSerial(PortaSerial)
                    End If
                Else
                    _ehTestePortaAberta = False
                    Return True
                End If
            End If
            _ehTestePortaAberta = False
            Return False
        Catch ex As Exception
            _ehTestePortaAberta = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True in every case, exceptions included. After closing, one guarded self-call closes
    ''' again if the port still reports open.
    ''' </summary>
    Public Function FechaPortaSerial(ByRef PortaSerial As SerialPort) As Boolean
        Try
            If PortaSerial Is Nothing = False Then
                If PortaSerial.IsOpen Then
                    PortaSerial.Close()
                    If _ehTestePortaFechada = False Then
                        _ehTestePortaFechada = True
                        Return FechaPortaSerial(PortaSerial)
                    End If
                End If
            End If
            _ehTestePortaFechada = False
            Return True
        Catch ex As Exception
            _ehTestePortaFechada = False
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Drops the current port, then handles each candidate in turn. Assigning it to _Porta moves
    ''' the DataReceived handler to it, and it is opened, given 300 ms, and put through the
    ''' handshake. The first port that passes stays open in _Porta; ports that fail are closed and
    ''' cleared, and ports whose Open throws are skipped.
    ''' </summary>
    Public Sub IniciePortaSerial()
        Try
            FinalizePortaSerial()
            Dim Lista As List(Of SerialPort) = ObtenhaListaDePortasParaTeste()
            For Each Porta As SerialPort In Lista
                _Porta = Porta
                Try
                    _Porta.Open()
                    System.Threading.Thread.Sleep(300)
                Catch ex As Exception
                    Continue For
                End Try
                '###Qual se voltar forem os dados do monolinha
                If CheckPorta() Then
                    Exit Sub
                Else
                    FinalizePortaSerial()
                End If
            Next
        Catch ex As Exception
            _AguardaComando = False
        End Try
    End Sub

    ''' <summary>
    ''' Closes the port and releases the reference, so a later EnvieComando returns False until
    ''' IniciePortaSerial picks a port again.
    ''' </summary>
    Private Sub FinalizePortaSerial()
        If _Porta Is Nothing = False Then
            FechaPortaSerial(_Porta)
            _Porta = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A fixed 50 ms pause that serves as the reply window for ValidaPorta.
    ''' </summary>
    Private Sub AguardaTempoComando()
        Try
            System.Threading.Thread.Sleep(50)
        Catch ex As Exception
            _AguardaComando = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens the port first if needed, then writes the text with no terminator, using SerialPort's
    ''' configured encoding (ASCII by default). Returns False when _Porta is Nothing, cannot be
    ''' opened, or Write throws.
    ''' </summary>
    Public Function EnvieComando(Cmd As String) As Boolean
        Try
            If AbrePortaSerial(_Porta) Then
                _Porta.Write(Cmd)
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
