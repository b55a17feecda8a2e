''' <summary>The packet parsing that the recorder's jobs rest on.</summary>
Public Class ProtocoloTests

    <Fact>
    Public Sub PacotesDoGravadorSaoSeparadosDasAmostras()
        ' A packet starts with &HFF and a type (6). The byte 3 is the length of the serial text
        ' "GRV" that follows.
        Dim Serial As Byte() = {&HFF, 6, 3, AscW("G"c), AscW("R"c), AscW("V"c)}
        ' Only 1, 2 and the 3 after the packet &HFF 7 99 are left as audio. Every other byte
        ' belongs to a packet.
        Dim Protocolo = UtilBufferSerial.ObtenhaProtocoloMonolinha(New Byte() {1, 2, &HFF, 7, 99, 3}.Concat(Serial).Concat({&HFF, 9, 1, 40, 180, 170}).ToArray())
        Assert.Equal(New Byte() {1, 2, 3}, Protocolo.BufferAudio)
        Assert.True(Protocolo.ProtocoloPossuiOk)
        Assert.Equal("GRV", Protocolo.Serial)
        Assert.True(Protocolo.ConfigTensaoOk)
        Assert.Equal(40, Protocolo.ValorAmostraInUseFlash)
        Assert.Equal(170, Protocolo.ValorAmostraAtualDoPino)
    End Sub

    <Fact>
    Public Sub PacoteCortadoOuDeTipoDesconhecidoDescartaORestoDoBuffer()
        ' A packet of unknown type 5 drops everything after it, so no audio is left.
        Assert.Empty(UtilBufferSerial.ObtenhaProtocoloMonolinha({&HFF, 5, 1, 2}).BufferAudio)
        ' The byte 9 before &HFF is audio. The stop packet needs five bytes but gets three, yet it
        ' still counts as a stop, and its last byte is not audio.
        Dim Cortado = UtilBufferSerial.ObtenhaProtocoloMonolinha({9, &HFF, 4, 1})
        Assert.True(Cortado.PossuiStop)
        Assert.Equal(New Byte() {9}, Cortado.BufferAudio)
    End Sub

    <Theory>
    <InlineData("1133334444", "1133334444")>
    <InlineData("11933334444", "11933334444")>
    <InlineData("11A3334444", Nothing)>
    <InlineData("1193334444", "1193334444")>
    <InlineData("11", Nothing)>
    Public Sub BinaFskPrecisaDaDataDeHojeEDeDezOuOnzeDigitos(ByVal Numero As String, ByVal Esperado As String)
        ' The FSK text is the current MMddHHmm followed by the number. Only 10 or 11 digits are
        ' accepted; a letter or too few digits give no number and no FSK flag.
        Dim Texto As Byte() = Text.Encoding.ASCII.GetBytes(Now.ToString("MMddHHmm") & Numero)
        Dim Protocolo = UtilBufferSerial.ObtenhaProtocoloMonolinha(New Byte() {&HFF, 1, Texto.Length}.Concat(Texto).ToArray())
        Assert.Equal(Esperado, Protocolo.BinaFsk)
        Assert.Equal(Esperado IsNot Nothing, Protocolo.ProtocoloPossuiFsk)
    End Sub

End Class

''' <summary>Minimum and maximum call time, from the recording settings.</summary>
Public Class TempoMinimoTests
    Inherits TesteDoGravador

    Public Sub New()
        ' Calls shorter than 5 seconds must leave nothing behind.
        MyBase.New(MinimoSegundos:=5)
    End Sub

    <Fact>
    Public Sub LigacaoAbaixoDoMinimoNaoDeixaArquivoNemLigacaoPendente()
        ' 200 samples at 8000 per second is far below the 5 s minimum.
        Envie(Audio(100))
        Envie(Audio(100))
        Envie(PARADA)
        Assert.Empty(Gravacoes(".rec"))
        Assert.Empty(Gravacoes(".wav"))
        Assert.Empty(Pendentes())
    End Sub

End Class

Public Class TempoMaximoTests
    Inherits TesteDoGravador

    Public Sub New()
        ' A call may last at most 1 minute.
        MyBase.New(MaximoMinutos:=1)
    End Sub

    <Fact>
    Public Sub LigacaoNoTempoMaximoEhFechadaComSuaOcorrencia()
        Envie(Audio(100))
        Envie(Audio(100))
        ' Reads the manager's private open call and moves its start a minute back. This makes the
        ' next packet find the maximum already reached.
        Dim Ligacao = CType(GetType(GerenteDeGravacao).GetField("_Ligacao", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Gerente), Ligacao)
        Ligacao.DataDeInicioLigacao = Now.AddMinutes(-1)
        Envie(Audio(100))
        ' The packet after that closes the call with occurrence code 3.
        Assert.Equal(3, Assert.Single(Pendentes()).CodigoOcorrenciaDuranteGravacao)
    End Sub

End Class
