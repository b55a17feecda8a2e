' Decodes a buffer from the single-line USB device into a ProtocoloMonolinhaUsb. Bytes are scanned
' in order: any byte other than 0xFF is added as a sample, while 0xFF starts a frame whose next
' byte selects its type. Each Carregue reader fills the matching fields and returns the index of
' its frame's last byte, and the loop's own increment then steps past the frame. A result of -1,
' from an unknown type or a truncated frame, ends the scan, and the fields decoded so far are
' kept.
Imports Lansaro_Componentes.Enumeradores

Public Class UtilBufferSerial

    ''' <summary>
    ''' Always returns a new object; an empty buffer gives one with no samples or flags set. A
    ''' Nothing buffer throws when its Length is read.
    ''' </summary>
    Public Shared Function ObtenhaProtocoloMonolinha(ByVal Buffer() As Byte) As ProtocoloMonolinhaUsb
        Return ObtenhaTodasInformacoesDobuffer(Buffer)
    End Function

    Private Shared Function ObtenhaTodasInformacoesDobuffer(ByVal buffer() As Byte) As ProtocoloMonolinhaUsb
        Dim Protocolo As New ProtocoloMonolinhaUsb
        For i As Integer = 0 To buffer.Length - 1
            If buffer(i) = &HFF Then
                ' VB allows assigning the loop variable, and Next then adds 1. For example, with
                ' FF 07 05 10 at index 0, CarregueOk stores 05 and returns 2, and byte 10 at index
                ' 3 becomes a sample.
                i = ObtenhaTipoFuncaoAndProximoIndice(buffer, i, Protocolo)
                If i < 0 Then Exit For 'Chegou ao fim do protocolo inválido
            Else
                Protocolo.AdicioneAmostraBuffer(buffer(i))
            End If
        Next
        Return Protocolo
    End Function

    'Retorna o Tipo de Função Serial: FSK,DTMF,OK...
    Private Shared Function ObtenhaTipoFuncaoAndProximoIndice(ByVal Buffer() As Byte, ByVal PosicaoAtual As Integer, ByRef Protocolo As ProtocoloMonolinhaUsb) As Integer
        ' Yields -1 when FF is the buffer's last byte or its type byte is not recognised.
        Dim Ret As ProtocoloFuncaoMonolinha? = ObtenhaTipoFuncao(Buffer, PosicaoAtual)
        If Ret.HasValue = False Then
            Return -1
        Else
            Select Case Ret.Value
                Case ProtocoloFuncaoMonolinha.Fsk
                    Return CarregueFsk(Buffer, PosicaoAtual, Protocolo)
                Case ProtocoloFuncaoMonolinha.Dtmf
                    Return CarregueDtmf(Buffer, PosicaoAtual, Protocolo)
                Case ProtocoloFuncaoMonolinha.Ring
                    Return CarregueRing(Buffer, PosicaoAtual, Protocolo)
                Case ProtocoloFuncaoMonolinha.Stop
                    Return CarregueStop(Buffer, PosicaoAtual, Protocolo)
                Case ProtocoloFuncaoMonolinha.Serial
                    Return CarregueSerial(Buffer, PosicaoAtual, Protocolo)
                Case ProtocoloFuncaoMonolinha.Ok
                    Return CarregueOk(Buffer, PosicaoAtual, Protocolo)
                Case ProtocoloFuncaoMonolinha.CaboDesconectado
                    Return CarregueCaboDesconectado(Buffer, PosicaoAtual, Protocolo)
                Case ProtocoloFuncaoMonolinha.ConfigTensao
                    Return CarregueConfigTensao(Buffer, PosicaoAtual, Protocolo)
                Case Else
                    Return -1
            End Select
        End If
    End Function

    ''' <summary>
    ''' Needs bytes P through P+5. ConfigTensaoOk is True only when byte P+2 equals exactly 1. Bytes
    ''' P+3, P+4 and P+5 fill the in-use flash, unused flash and current pin values.
    ''' </summary>
    Private Shared Function CarregueConfigTensao(ByVal Buffer() As Byte, ByVal PosicaoAtual As Integer, ByRef Protocolo As ProtocoloMonolinhaUsb) As Integer
        Dim ProximaPosicao As Integer = PosicaoAtual + 5
        If ProximaPosicao < Buffer.Length Then
            Protocolo.ConfigTensaoOk = Buffer(PosicaoAtual + 2) = 1
            Protocolo.ValorAmostraInUseFlash = Buffer(PosicaoAtual + 3)
            Protocolo.ValorAmostraSemUsoFlash = Buffer(PosicaoAtual + 4)
            Protocolo.ValorAmostraAtualDoPino = Buffer(PosicaoAtual + 5)
            Return ProximaPosicao
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' The frame is just FF and its type byte. ObtenhaTipoFuncao has already required P+1 to lie
    ''' inside the buffer, so this returns P+1.
    ''' </summary>
    Private Shared Function CarregueRing(ByVal Buffer() As Byte, ByVal PosicaoAtual As Integer, ByRef Protocolo As ProtocoloMonolinhaUsb) As Integer
        Protocolo.ProtocoloPossuiRing = True
        Dim ProximaPosicao As Integer = PosicaoAtual + 1
        If ProximaPosicao > Buffer.Length Then
            Return -1
        Else
            Return ProximaPosicao
        End If
    End Function

    ''' <summary>
    ''' The flag is set before the length check, so a frame cut off after its type still marks Ok
    ''' while ending the scan. Byte P+2 holds the current pin value.
    ''' </summary>
    Private Shared Function CarregueOk(ByVal Buffer() As Byte, ByVal PosicaoAtual As Integer, ByRef Protocolo As ProtocoloMonolinhaUsb) As Integer
        Protocolo.ProtocoloPossuiOk = True
        Dim ProximaPosicao As Integer = PosicaoAtual + 2
        If ProximaPosicao >= Buffer.Length Then
            Return -1
        Else
            Protocolo.ValorAmostraAtualDoPino = Buffer(ProximaPosicao)
            Return ProximaPosicao
        End If
    End Function

    ''' <summary>
    ''' Five bytes long, with the flag set even when the frame is truncated. Bytes P+2 to P+4 hold
    ''' the same three values as the tail of a ConfigTensao frame.
    ''' </summary>
    Private Shared Function CarregueStop(ByVal Buffer() As Byte, ByVal PosicaoAtual As Integer, ByRef Protocolo As ProtocoloMonolinhaUsb) As Integer
        Protocolo.PossuiStop = True
        Dim ProximaPosicao As Integer = PosicaoAtual + 4
        If ProximaPosicao >= Buffer.Length Then
            Return -1
        Else
            Protocolo.ValorAmostraInUseFlash = Buffer(PosicaoAtual + 2)
            Protocolo.ValorAmostraSemUsoFlash = Buffer(PosicaoAtual + 3)
            Protocolo.ValorAmostraAtualDoPino = Buffer(PosicaoAtual + 4)
            Return ProximaPosicao
        End If
    End Function

    ''' <summary>
    ''' Same five-byte layout and early flag as CarregueStop, but it marks a disconnected cable.
    ''' </summary>
    Private Shared Function CarregueCaboDesconectado(ByVal Buffer() As Byte, ByVal PosicaoAtual As Integer, ByRef Protocolo As ProtocoloMonolinhaUsb) As Integer
        Protocolo.PossuiCaboDesconectado = True
        Dim ProximaPosicao As Integer = PosicaoAtual + 4
        If ProximaPosicao >= Buffer.Length Then
            Return -1
        Else
            Protocolo.ValorAmostraInUseFlash = Buffer(PosicaoAtual + 2)
            Protocolo.ValorAmostraSemUsoFlash = Buffer(PosicaoAtual + 3)
            Protocolo.ValorAmostraAtualDoPino = Buffer(PosicaoAtual + 4)
            Return ProximaPosicao
        End If
    End Function

    ''' <summary>
    ''' Length-prefixed: byte P+2 holds L, and the L bytes after it are ASCII text. For example, FF
    ''' 06 08 at P=0 puts FimPosicao at 10, so the buffer needs 11 bytes, and the method returns 10.
    ''' PossuiSerial is set even when the frame turns out too short.
    ''' </summary>
    Private Shared Function CarregueSerial(ByVal Buffer() As Byte, ByVal PosicaoAtual As Integer, ByRef Protocolo As ProtocoloMonolinhaUsb) As Integer
        'Começa-se de proximo com 8 digitos
        Dim ProximaPosicao As Integer = PosicaoAtual + 2
        Dim ProximaPosicaoRetorno As Integer = 0
        Protocolo.PossuiSerial = True

        If ProximaPosicao < Buffer.Length Then
            ' L is a byte, so it ranges from 0 to 255. With L=0 the serial becomes empty and the
            ' result is P+2.
            Dim TamBufferSerial As Integer = Buffer(ProximaPosicao)
            Dim FimPosicao As Integer = ProximaPosicao + TamBufferSerial

            If FimPosicao < Buffer.Length Then
                Dim PosicaoIniciaSerial As Integer = PosicaoAtual + 3
                Dim Serial As String = System.Text.Encoding.ASCII.GetString(Buffer, PosicaoIniciaSerial, TamBufferSerial)
                Protocolo.Serial = Serial
                ProximaPosicaoRetorno = PosicaoAtual + 2 + TamBufferSerial
                If ProximaPosicaoRetorno <= Buffer.Length Then
                    Return ProximaPosicaoRetorno
                End If
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Uses the same length-prefixed layout as CarregueSerial. The flag and BinaFsk are set only
    ''' when ObtenhaFsk finds a number, but a frame without one is still skipped as a whole.
    ''' </summary>
    Private Shared Function CarregueFsk(ByVal Buffer() As Byte, ByVal PosicaoAtual As Integer, ByRef Protocolo As ProtocoloMonolinhaUsb) As Integer
        'Começa-se de proximo com 8 digitos
        Dim ProximaPosicao As Integer = PosicaoAtual + 2
        Dim ProximaPosicaoRetorno As Integer = 0

        If ProximaPosicao < Buffer.Length Then
            Dim TamBufferFsk As Integer = Buffer(ProximaPosicao)
            Dim FimPosicao As Integer = ProximaPosicao + TamBufferFsk

            If FimPosicao < Buffer.Length Then
                Dim PosicaoIniciaFsk As Integer = PosicaoAtual + 3
                Dim StringFskDataToda = System.Text.Encoding.ASCII.GetString(Buffer, PosicaoIniciaFsk, TamBufferFsk)
                Dim Fsk As String = ObtenhaFsk(StringFskDataToda)

                If Not String.IsNullOrEmpty(Fsk) Then
                    Protocolo.ProtocoloPossuiFsk = True

                    Protocolo.BinaFsk = Trim(Fsk)
                End If
                ProximaPosicaoRetorno = PosicaoAtual + 2 + TamBufferFsk
                If ProximaPosicaoRetorno <= Buffer.Length Then
                    Return ProximaPosicaoRetorno
                End If
            Else
                Console.WriteLine("Erro fsk: O tamanho total da leitura é menor que o tamanho do buffer..")
            End If
        Else
            Console.WriteLine("Erro fsk: O tamanho total é menor que o tamanho do buffer..")
        End If
        Return -1

    End Function

    ''' <summary>
    ''' Finds the number by today's local month and day formatted as MMdd; the number starts eight
    ''' characters after that text first appears. If MMdd is found at index 2, the number starts at
    ''' 10, so Length must be at least 20. An eleventh character is taken only when Length exceeds
    ''' 20. Text without today's MMdd gives an empty string.
    ''' </summary>
    Private Shared Function ObtenhaFsk(ByVal FskTotal As String) As String
        Dim DataAtual_MMdd As String = Now.ToString("MMdd")

        If FskTotal.Contains(DataAtual_MMdd) Then
            Dim InicioDoNumero As Integer = FskTotal.IndexOf(DataAtual_MMdd) + 8
            Dim FimDosDezDigitos As Integer = InicioDoNumero + 10

            'Fsk de 10 ou 11 digitos
            Dim PosicaoDoTerceiroDigito As Integer = FskTotal.IndexOf(DataAtual_MMdd) + 10

            If FskTotal.Length >= FimDosDezDigitos Then
                Dim TerceiroDigito As String = FskTotal.Substring(PosicaoDoTerceiroDigito, 1)
                Dim FskTotal10Digitos As String = FskTotal.Substring(InicioDoNumero, 10)
                ' When the number's third character is 9 and an eleventh follows, 11 characters
                ' are taken without a numeric check. Otherwise it takes 10, which must be numeric.
                If TerceiroDigito = "9" AndAlso FskTotal.Length > FimDosDezDigitos Then
                    Return FskTotal.Substring(InicioDoNumero, 11)
                ElseIf IsNumeric(FskTotal10Digitos) = True Then
                    Return FskTotal10Digitos
                Else
                    Console.WriteLine("Erro fsk: não númerico")
                End If
            Else
                Console.WriteLine("Erro fsk: não possui tamanho total, valor: " & FskTotal)
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Reads one byte at P+3 as a character code and appends it through AdicioneBina; for example,
    ''' 0x35 appends "5". Byte P+2 is not read, and the result is P+3.
    ''' </summary>
    Private Shared Function CarregueDtmf(ByVal Buffer() As Byte, ByVal PosicaoAtual As Integer, ByRef Protocolo As ProtocoloMonolinhaUsb) As Integer
        Dim ProximaPosicao As Integer = PosicaoAtual + 3
        If ProximaPosicao < Buffer.Length Then
            Protocolo.ProtocoloPossuiDtmf = True

            Protocolo.AdicioneBina(ChrW(Buffer(ProximaPosicao)))
            Dim ProximaPosicaoRetorno As Integer = PosicaoAtual + 3
            If ProximaPosicaoRetorno <= Buffer.Length Then
                Return ProximaPosicaoRetorno
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Obtenha o tipo de função serial
    ''' </summary>
    Private Shared Function ObtenhaTipoFuncao(ByVal Buffer() As Byte, ByVal PosicaoAtual As Integer) As ProtocoloFuncaoMonolinha?
        ' Reads the byte after FF. VB Select cases do not fall through, so type 5, with no
        ' statements, reaches Return Nothing just like 0 or values above 9, and that ends the
        ' scan.
        Dim ProximaPosicao As Integer = PosicaoAtual + 1
        If ProximaPosicao <= Buffer.Length - 1 Then
            Select Case Buffer(ProximaPosicao)
                Case 1 '###Indicativo fsk
                    Return ProtocoloFuncaoMonolinha.Fsk
                Case 2 '###Indicativo DTMF
                    Return ProtocoloFuncaoMonolinha.Dtmf
                Case 3 '###Indicativo Ring
                    Return ProtocoloFuncaoMonolinha.Ring
                Case 4 '###Indicativo Stop
                    Return ProtocoloFuncaoMonolinha.Stop
                Case 5 '###Indicativo String
                Case 6 '###Indicativo Serial
                    Return ProtocoloFuncaoMonolinha.Serial
                Case 7 '###Indicativo 1 - OK
                    Return ProtocoloFuncaoMonolinha.Ok
                Case 8 '###Indicativo 2 - Cabo Desconectado
                    Return ProtocoloFuncaoMonolinha.CaboDesconectado
                Case 9 '###Indicativo 3 - Config Tensao/Limite
                    Return ProtocoloFuncaoMonolinha.ConfigTensao
            End Select
        End If
        ' Nothing in a Nullable return gives no value, so the caller's HasValue check sees False.
        Return Nothing

    End Function

End Class
