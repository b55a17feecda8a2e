''' <summary>
''' Holds the state of one recording: channel, start time, PCM bytes, caller ID, two call flags,
''' file names and serial, all in plain settable properties. DuracaoGravacao and DataFim are
''' computed on each read: the duration is 0 until AtualizouDataInicio is True, then the whole
''' seconds from DataInicio to Now, and DataFim is DataInicio plus that duration, so it moves with
''' the clock. Example: DataInicio at 10:00:00 read at 10:01:30 gives 90 and 10:01:30, but only once
''' AtualizouDataInicio has been set. BufferPcm starts as an empty array, not Nothing.
''' </summary>
Public Class GravacaoMonolinha
    Private _Canal As Integer
    Public Property Canal() As Integer
        Get
            Return _Canal
        End Get
        Set(ByVal value As Integer)
            _Canal = value
        End Set
    End Property

    Private _DataInicio As Date
    Public Property DataInicio() As Date
        Get
            Return _DataInicio
        End Get
        Set(ByVal value As Date)
            _DataInicio = value
        End Set
    End Property

    Public ReadOnly Property DataFim() As Date
        Get
            Return ObtenhaDataFimLig()
        End Get
    End Property

    Private _Buffer() As Byte = New Byte() {}

    Public Property BufferPcm() As Byte()
        Get
            Return _Buffer
        End Get
        Set(ByVal value As Byte())
            _Buffer = value
        End Set
    End Property

    Private _ehChamadaRecebida As Boolean

    Public Property ehChamadaRecebida() As Boolean
        Get
            Return _ehChamadaRecebida
        End Get
        Set(ByVal value As Boolean)
            _ehChamadaRecebida = value
        End Set
    End Property

    Private _Bina As String
    Public Property Bina() As String
        Get
            Return _Bina
        End Get
        Set(ByVal value As String)
            _Bina = value
        End Set
    End Property

    Private _EstaGravando As Boolean
    Public Property EstaGravando() As Boolean
        Get
            Return _EstaGravando
        End Get
        Set(ByVal value As Boolean)
            _EstaGravando = value
        End Set
    End Property

    Private _AtualizouDataInicio As Boolean
    Public Property AtualizouDataInicio() As Boolean
        Get
            Return _AtualizouDataInicio
        End Get
        Set(ByVal value As Boolean)
            _AtualizouDataInicio = value
        End Set
    End Property

    Public ReadOnly Property DuracaoGravacao() As Long
        Get
            Return ObtenhaDuracaoGravacao()
        End Get
    End Property

    Private _NomeArquivoTemporario As String
    Public Property NomeArquivoTemporario() As String
        Get
            Return _NomeArquivoTemporario
        End Get
        Set(ByVal value As String)
            _NomeArquivoTemporario = value
        End Set
    End Property

    Private _NomeArquivoFinal As String
    Public Property NomeArquivoFinal() As String
        Get
            Return _NomeArquivoFinal
        End Get
        Set(ByVal value As String)
            _NomeArquivoFinal = value
        End Set
    End Property

    Private _EraChamadaRecebida As Boolean
    Public Property EraChamadaRecebida() As Boolean
        Get
            Return _EraChamadaRecebida
        End Get
        Set(ByVal value As Boolean)
            _EraChamadaRecebida = value
        End Set
    End Property


    Private _Serial As String
    Public Property Serial() As String
        Get
            Return _Serial
        End Get
        Set(ByVal value As String)
            _Serial = value
        End Set
    End Property


    Private Function ObtenhaDuracaoGravacao() As Long
        If Not AtualizouDataInicio Then
            Return 0
        End If

        Return DateDiff(DateInterval.Second, DataInicio, Now)
    End Function

    Private Function ObtenhaDataFimLig() As Date
        Return DataInicio.AddSeconds(ObtenhaDuracaoGravacao())
    End Function

End Class
