' Stand-in for the USB recorder device (the one-line "Monolinha USB"). It plays the device on one end
' of a pseudo-terminal pair made by socat (see iniciar.sh): it answers the host's command bytes V, S
' and T, and sends the packets a line produces when told so, one command a line, on a named pipe.
' Packet layouts are the ones 002_SolreVex/src/UtilBufferSerial.vb parses: every packet starts with
' FF, every other byte is an audio sample, so samples are never FF.
'
' Usage: GravadorUsb <device end of the pty> <command pipe> [serial number]

Module GravadorUsb

    Private Const AmostraEmUso As Byte = 40
    Private Const AmostraSemUso As Byte = 180
    Private Const AmostraDoPino As Byte = 180
    Private Const PausaAposPacote As Integer = 30

    Private _Saida As FileStream
    Private ReadOnly _Trava As New Object
    Private _Serial As String = "GRV00001"
    Private _Mudo As Boolean = False

    Function Main(ByVal Argumentos() As String) As Integer
        If Argumentos.Length < 2 Then
            Console.Error.WriteLine("uso: GravadorUsb <dispositivo> <comandos> [serial]")
            Return 2
        End If
        If Argumentos.Length > 2 Then _Serial = Argumentos(2)

        ' Two streams on the same pty, so that answers and commands can be written while a read waits.
        Dim Entrada As New FileStream(Argumentos(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        _Saida = New FileStream(Argumentos(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Dim Leitor As New Thread(Sub() RespondaComandosDoHost(Entrada))
        Leitor.IsBackground = True
        Leitor.Start()

        Console.WriteLine("pronto: serial " & _Serial)
        Do
            ' Opening a named pipe waits for a writer; its end of file comes when that writer closes.
            Using Comandos As New StreamReader(Argumentos(1))
                Dim Linha As String = Comandos.ReadLine()
                Do While Linha IsNot Nothing
                    ExecuteComando(Linha.Trim())
                    Linha = Comandos.ReadLine()
                Loop
            End Using
        Loop
    End Function

    Private Sub RespondaComandosDoHost(ByVal Entrada As FileStream)
        Try
            Dim Comando As Integer = Entrada.ReadByte()
            Do While Comando >= 0
                If _Mudo = False Then
                    Select Case ChrW(Comando)
                        Case "V"c
                            EnviePacote(&HFF, 7, AmostraDoPino)
                        Case "S"c
                            Dim Texto() As Byte = Encoding.ASCII.GetBytes(_Serial)
                            EnviePacote(New Byte() {&HFF, 6, Texto.Length}.Concat(Texto).ToArray())
                        Case "T"c
                            EnviePacote(&HFF, 9, 1, AmostraEmUso, AmostraSemUso, AmostraDoPino)
                    End Select
                End If
                Console.WriteLine("host: " & ChrW(Comando) & If(_Mudo, " (mudo)", ""))
                Comando = Entrada.ReadByte()
            Loop
        Catch ex As IOException
        End Try
        Console.WriteLine("pty fechado")
        Environment.Exit(0)
    End Sub

    Private Sub ExecuteComando(ByVal Linha As String)
        Dim Partes() As String = Linha.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If Partes.Length = 0 Then Exit Sub
        Dim Argumento As String = If(Partes.Length > 1, Partes(1), "")
        Console.WriteLine("comando: " & Linha)
        Select Case Partes(0).ToLowerInvariant()
            Case "ring"
                EnviePacote(&HFF, 3)
            Case "dtmf"
                For Each Digito As Char In Argumento
                    EnviePacote(&HFF, 2, 0, AscW(Digito))
                Next
            Case "fsk"
                EnvieFsk(Argumento)
            Case "audio"
                EnvieAudio(If(Argumento = "", 1, Val(Argumento)))
            Case "stop"
                EnviePacote(&HFF, 4, AmostraEmUso, AmostraSemUso, AmostraDoPino)
            Case "cabo"
                EnviePacote(&HFF, 8, AmostraEmUso, AmostraSemUso, AmostraDoPino)
            Case "mudo"
                _Mudo = True
            Case "responde"
                _Mudo = False
            Case Else
                Console.WriteLine("comando desconhecido: " & Linha)
        End Select
    End Sub

    ''' <summary>
    ''' The text is today's local MMddHHmm followed by the number. SolreVex takes 11 characters when
    ''' the number's third is 9, else 10 digits.
    ''' </summary>
    Private Sub EnvieFsk(ByVal Numero As String)
        Dim Esperado As Integer = If(Numero.Length > 2 AndAlso Numero(2) = "9"c, 11, 10)
        If Numero.Length <> Esperado Then Console.WriteLine("aviso: o host espera " & Esperado & " digitos em " & Numero)
        Dim Texto() As Byte = Encoding.ASCII.GetBytes(Now.ToString("MMddHHmm") & Numero)
        EnviePacote(New Byte() {&HFF, 1, Texto.Length}.Concat(Texto).ToArray())
    End Sub

    ''' <summary>
    ''' A 400 Hz tone as 8-bit unsigned samples at 8000 a second, 0 to 254, in blocks of 800 every 100 ms.
    ''' </summary>
    Private Sub EnvieAudio(ByVal Segundos As Double)
        Dim Bloco(799) As Byte
        For i As Integer = 0 To Bloco.Length - 1
            Bloco(i) = 127 + Math.Round(127 * Math.Sin(2 * Math.PI * 400 * i / 8000))
        Next
        For Pedaco As Integer = 1 To CInt(Segundos * 10)
            Escreva(Bloco)
            Thread.Sleep(100)
        Next
    End Sub

    ''' <summary>
    ''' A control packet goes in one write, followed by a short pause, so that the host does not
    ''' read it cut in two.
    ''' </summary>
    Private Sub EnviePacote(ByVal ParamArray Pacote() As Byte)
        Escreva(Pacote)
        Thread.Sleep(PausaAposPacote)
    End Sub

    Private Sub Escreva(ByVal Bytes() As Byte)
        SyncLock _Trava
            _Saida.Write(Bytes, 0, Bytes.Length)
            _Saida.Flush()
        End SyncLock
    End Sub

End Module
