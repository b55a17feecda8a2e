<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets its own data folder and a recorder manager fed with the device's bytes, as the
''' serial port hands them to GerenteDeGravacao.TrateBufferSerial.
''' </summary>
Public MustInherit Class TesteDoGravador

    ''' <summary>
    ''' A new GUID folder for each test instance keeps every test's recordings and XML apart.
    ''' </summary>
    Protected ReadOnly Dados As String = Path.Combine(Path.GetTempPath(), "lansaro_" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly Gerente As GerenteDeGravacao

    Protected Sub New(Optional ByVal MinimoSegundos As Integer = 0, Optional ByVal MaximoMinutos As Integer = 60)
        ' The variable belongs to the whole process, which is why the assembly turns off parallel
        ' tests. It is set before the settings are written and the manager is built, since the
        ' tests expect their files under Dados.
        Environment.SetEnvironmentVariable("LANSARO_DADOS", Dados)
        Dim Config As New ConfiguracaoGravacao With {.TempoDuracaoMinimaGravacao = MinimoSegundos, .TempoDuracaoMaximaGravacao = MaximoMinutos}
        Call New ServicoDeConfiguracaoGeral().GraveConfiguracaoDeGravacao(Config)
        Gerente = New GerenteDeGravacao(1)
    End Sub

    Protected Sub Envie(ByVal ParamArray Bytes() As Byte)
        ' The whole array is handed over as a single serial read.
        Gerente.TrateBufferSerial(Bytes, Bytes.Length)
    End Sub

    Protected Shared Function Audio(ByVal Qtde As Integer) As Byte()
        ' 128 is the midpoint of an 8-bit unsigned sample, so these bytes are silence.
        Return Enumerable.Repeat(CByte(128), Qtde).ToArray()
    End Function

    Protected Shared Function Dtmf(ByVal Digito As Char) As Byte()
        Return {&HFF, 2, 0, AscW(Digito)}
    End Function

    Protected Shared Function Fsk(ByVal Numero As String) As Byte()
        ' For an 11-digit number the text is 8 + 11 = 19 bytes, and that length is the packet's
        ' third byte.
        Dim Texto As Byte() = Text.Encoding.ASCII.GetBytes(Now.ToString("MMddHHmm") & Numero)
        Return New Byte() {&HFF, 1, Texto.Length}.Concat(Texto).ToArray()
    End Function

    Protected Shared ReadOnly RING As Byte() = {&HFF, 3}
    ''' <summary>
    ''' The stop and cable-disconnected packets each carry three bytes after their type.
    ''' </summary>
    Protected Shared ReadOnly PARADA As Byte() = {&HFF, 4, 10, 20, 30}
    Protected Shared ReadOnly CABO_DESCONECTADO As Byte() = {&HFF, 8, 10, 20, 30}

    Protected Function Gravacoes(ByVal Extensao As String) As String()
        Dim Pasta As String = Path.Combine(Dados, "Gravacoes")
        ' Before the first recording the folder does not exist yet, so an empty array is returned.
        ' Subfolders are searched too.
        Return If(Directory.Exists(Pasta), Directory.GetFiles(Pasta, "*" & Extensao, SearchOption.AllDirectories), New String() {})
    End Function

    Protected Function Pendentes() As List(Of Ligacao)
        ' Each pending call is one XML file in the pending-calls folder.
        Return Directory.GetFiles(ServicoDeLigacao.ObtenhaDiretorioLigacoesPendentes()).
            Select(Function(a) CType(UtilArquivoXml.ObtenhaObjetoDoXml(a, GetType(Ligacao)), Ligacao)).ToList()
    End Function

    ''' <summary>Waits up to Segundos for the condition, as the recorder's timers act on their own.</summary>
    Friend Shared Function Aguarde(ByVal Condicao As Func(Of Boolean), ByVal Segundos As Integer) As Boolean
        Dim Limite As Date = Now.AddSeconds(Segundos)
        While Not Condicao() AndAlso Now < Limite
            Threading.Thread.Sleep(100)
        End While
        ' The condition is checked once more after the loop, so one met exactly at the deadline
        ' still counts.
        Return Condicao()
    End Function

    ''' <summary>A UDP listener on this machine, for the datagrams the recorder sends.</summary>
    Protected Shared Function Ouvinte() As UdpClient
        Dim Udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        ' After 5000 ms Receive throws instead of leaving a test hanging.
        Udp.Client.ReceiveTimeout = 5000
        Return Udp
    End Function

    Protected Shared Function Porta(ByVal Udp As UdpClient) As Integer
        Return CType(Udp.Client.LocalEndPoint, IPEndPoint).Port
    End Function

    Protected Shared Function Receba(ByVal Udp As UdpClient) As Byte()
        Dim Origem As New IPEndPoint(IPAddress.Any, 0)
        Return Udp.Receive(Origem)
    End Function

End Class
