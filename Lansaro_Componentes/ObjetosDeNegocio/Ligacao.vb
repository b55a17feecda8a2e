Namespace ObjetosDeNegocio

    ''' <summary>
    ''' One call: its data and its recording. The recording is written as
    ''' &lt;program&gt;_&lt;canal&gt;_&lt;yyyyMMdd_HHmmss&gt;.rec (a WAV file whose header sizes are filled in
    ''' at the end) and becomes .wav when finalized. NomeDoArquivo holds the full path.
    ''' </summary>
    Public Class Ligacao

        ''' <summary>
        ''' The parameterless constructor sets Contatos to an empty list; the other constructor
        ''' stores whatever list it is given, Nothing included.
        ''' </summary>
        Public Sub New()
            Contatos = New List(Of Contato)
        End Sub

        ''' <summary>
        ''' Arguments go into the properties of the same names. IniciouGravacao,
        ''' AtualizouDataInicioChamadaRecebida, BinaEhFsk and QtdeSamplersEscritos stay at False and
        ''' 0.
        ''' </summary>
        Public Sub New(ByVal Codigo As String, ByVal NomeDoArquivo As String, ByVal NumeroDoCanal As Integer, ByVal TipoLigacao As TipoDeLigacao,
                       ByVal NumeroDaBina As String, ByVal Contatos As List(Of Contato), ByVal Observacao As String, ByVal SerialDoHardware As String,
                       ByVal SoftwareGerador As Integer, ByVal DataDeInicioLigacao As Date, ByVal DataDeFimDaLigacao As Date, ByVal HoraInicioLigacao As Date,
                       ByVal HoraDeFimDaLigacao As Date, ByVal LigacaoDuracao As Integer, ByVal Importante As Boolean, ByVal DecodificouFsk As Boolean,
                       ByVal Ramal As String, ByVal CodigoOcorrenciaDuranteGravacao As Integer, ByVal NomeDoContato As String, ByVal NomeDoUsuarioDoCanal As String)
            Me.Codigo = Codigo
            Me.NomeDoArquivo = NomeDoArquivo
            Me.NumeroDoCanal = NumeroDoCanal
            Me.TipoLigacao = TipoLigacao
            Me.NumeroDaBina = NumeroDaBina
            Me.Contatos = Contatos
            Me.Observacao = Observacao
            Me.SerialDoHardware = SerialDoHardware
            Me.SoftwareGerador = SoftwareGerador
            Me.DataDeInicioLigacao = DataDeInicioLigacao
            Me.DataDeFimDaLigacao = DataDeFimDaLigacao
            Me.HoraInicioLigacao = HoraInicioLigacao
            Me.HoraDeFimDaLigacao = HoraDeFimDaLigacao
            Me.LigacaoDuracao = LigacaoDuracao
            Me.Importante = Importante
            Me.DecodificouFsk = DecodificouFsk
            Me.Ramal = Ramal
            Me.CodigoOcorrenciaDuranteGravacao = CodigoOcorrenciaDuranteGravacao
            Me.NomeDoContato = NomeDoContato
            Me.NomeDoUsuarioDoCanal = NomeDoUsuarioDoCanal
        End Sub

        ''' <summary>
        ''' Codigo has no initializer, so after New() it is Nothing, unlike the string properties
        ''' that default to "".
        ''' </summary>
        Public Property Codigo As String
        Public Property NomeDoArquivo As String = ""
        Public Property NumeroDoCanal As Integer
        Public Property TipoLigacao As TipoDeLigacao
        Public Property NumeroDaBina As String = ""
        Public Property Contatos As List(Of Contato)
        Public Property Observacao As String = ""
        Public Property SerialDoHardware As String = ""
        Public Property SoftwareGerador As Integer
        Public Property DataDeInicioLigacao As Date
        Public Property DataDeFimDaLigacao As Date
        Public Property HoraInicioLigacao As Date
        Public Property HoraDeFimDaLigacao As Date
        ''' <summary>Seconds of recorded audio.</summary>
        Public Property LigacaoDuracao As Integer
        Public Property Importante As Boolean
        Public Property DecodificouFsk As Boolean
        Public Property Ramal As String = ""
        Public Property CodigoOcorrenciaDuranteGravacao As Integer
        Public Property NomeDoContato As String = ""
        Public Property NomeDoUsuarioDoCanal As String = ""
        Public Property IniciouGravacao As Boolean
        Public Property AtualizouDataInicioChamadaRecebida As Boolean
        Public Property BinaEhFsk As Boolean
        ''' <summary>Samples written to the recording since it was opened.</summary>
        Public Property QtdeSamplersEscritos As Long

        ''' <summary>
        ''' DataDeInicioLigacao and NumeroDoCanal must be set first: channel 3 gives
        ''' &lt;process&gt;_3_&lt;yyyyMMdd_HHmmss&gt;.rec in Diretorio. Two calls on a channel
        ''' starting in the same second get the same name, and WriteAllBytes replaces a file already
        ''' there. The header starts with size 0 and the counter is reset, so later writes count
        ''' from the header's end.
        ''' </summary>
        Public Sub InicieArquivoWav(ByVal Diretorio As String, ByVal Produto As ProdutosLansaro)
            ' Stores the enum's value, so Monolinha and GravadorMonoUsb both give 1.
            SoftwareGerador = Produto
            NomeDoArquivo = Path.Combine(Diretorio, Process.GetCurrentProcess().ProcessName & "_" & NumeroDoCanal & "_" & DataDeInicioLigacao.ToString("yyyyMMdd_HHmmss") & ".rec")
            QtdeSamplersEscritos = 0
            File.WriteAllBytes(NomeDoArquivo, UtilArquivoWavLansaro.ObtenhaCabecalhoWav(0))
        End Sub

        ''' <summary>
        ''' Opens the file in append mode on every call, so the header stays in front and each
        ''' buffer follows the last. The counter grows by Qtde, the bytes written from Buffer.
        ''' </summary>
        Public Sub EscrevaBufferArquivoWav(ByVal Buffer As Byte(), ByVal Qtde As Integer)
            Using Arquivo As New FileStream(NomeDoArquivo, FileMode.Append, FileAccess.Write)
                Arquivo.Write(Buffer, 0, Qtde)
            End Using
            QtdeSamplersEscritos += Qtde
        End Sub

        ''' <summary>
        ''' Only the counter changes. The file keeps its data, but the duration and header sizes at
        ''' finalization count only later writes.
        ''' </summary>
        Public Sub ResetQtdeSamplersEscritos()
            QtdeSamplersEscritos = 0
        End Sub

        ''' <summary>
        ''' Writes BufferFinal (when given), the sizes into the header, and renames the file to .wav.
        ''' A discarded call, or one below the minimum time, has its file deleted instead.
        ''' </summary>
        Public Sub FinalizeArquivoWav(ByVal Descartar As Boolean, ByVal RespeitouTempoMinimo As Boolean, ByVal BufferFinal As Byte())
            ' The final buffer is written first so its length counts in the duration and header
            ' sizes.
            If BufferFinal IsNot Nothing Then EscrevaBufferArquivoWav(BufferFinal, BufferFinal.Length)
            ' Integer division truncates: with N samples per second, 2.5 N counted give 2 seconds.
            ' The duration is set even for a discarded call.
            LigacaoDuracao = CInt(QtdeSamplersEscritos \ UtilArquivoWavLansaro.AMOSTRAS_POR_SEGUNDO)
            If Descartar OrElse Not RespeitouTempoMinimo Then
                ' After this, NomeDoArquivo keeps the .rec path of the file just deleted.
                File.Delete(NomeDoArquivo)
            Else
                ' The returned path, the .wav name, replaces NomeDoArquivo so it points at the
                ' finished recording.
                NomeDoArquivo = UtilArquivoWavLansaro.FinalizeArquivoWav(NomeDoArquivo, QtdeSamplersEscritos)
            End If
        End Sub

    End Class

End Namespace
