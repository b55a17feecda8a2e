''' <summary>
''' Collects presence flags, an FSK caller ID, a serial, pin sample values and ConfigTensaoOk in
''' plain properties, plus a caller ID list and an audio byte buffer that only grow. ListaDeBinas
''' hands out the list created in the constructor, so callers can change it directly.
''' AdicioneAmostraBuffer enlarges the array by one with ReDim Preserve before storing, and CByte
''' throws OverflowException outside 0 to 255; the new slot then stays 0 and _CountAmostra is
''' unchanged, so the next sample overwrites it. Example: adding 200 then 15 gives {200, 15}, and
''' EstaGravando turns True with the first added slot.
''' </summary>
Public Class ProtocoloMonolinhaUsb
    Public Sub New()
        _ListaBina = New List(Of String)
    End Sub
    Private _ListaBina As List(Of String)
    Private _ProtocoloPossuiOk As Boolean
    Public Property ProtocoloPossuiOk() As Boolean
        Get
            Return _ProtocoloPossuiOk
        End Get
        Set(ByVal value As Boolean)
            _ProtocoloPossuiOk = value
        End Set
    End Property

    Private _ProtocoloPossuiRing As Boolean
    Public Property ProtocoloPossuiRing() As Boolean
        Get
            Return _ProtocoloPossuiRing
        End Get
        Set(ByVal value As Boolean)
            _ProtocoloPossuiRing = value
        End Set
    End Property

    Private _ProtocoloPossuiFsk As Boolean
    Public Property ProtocoloPossuiFsk() As Boolean
        Get
            Return _ProtocoloPossuiFsk
        End Get
        Set(ByVal value As Boolean)
            _ProtocoloPossuiFsk = value
        End Set
    End Property

    Private _ProtocoloPossuiDtmf As Boolean
    Public Property ProtocoloPossuiDtmf() As Boolean
        Get
            Return _ProtocoloPossuiDtmf
        End Get
        Set(ByVal value As Boolean)
            _ProtocoloPossuiDtmf = value
        End Set
    End Property

    Private _PossuiSerial As Boolean
    Public Property PossuiSerial() As Boolean
        Get
            Return _PossuiSerial
        End Get
        Set(ByVal value As Boolean)
            _PossuiSerial = value
        End Set
    End Property

    Private _PossuiStop As Boolean
    Public Property PossuiStop() As Boolean
        Get
            Return _PossuiStop
        End Get
        Set(ByVal value As Boolean)
            _PossuiStop = value
        End Set
    End Property

    Private _BinaFsk As String
    Public Property BinaFsk() As String
        Get
            Return _BinaFsk
        End Get
        Set(ByVal value As String)
            _BinaFsk = value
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

    Private _PossuiCaboDesconectado As Boolean
    Public Property PossuiCaboDesconectado() As Boolean
        Get
            Return _PossuiCaboDesconectado
        End Get
        Set(ByVal value As Boolean)
            _PossuiCaboDesconectado = value
        End Set
    End Property

    Private _ValorAmostraAtualDoPino As Integer
    Public Property ValorAmostraAtualDoPino() As Integer
        Get
            Return _ValorAmostraAtualDoPino
        End Get
        Set(ByVal value As Integer)
            _ValorAmostraAtualDoPino = value
        End Set
    End Property
    Private _ValorAmostraInUse As Integer
    Public Property ValorAmostraInUseFlash() As Integer
        Get
            Return _ValorAmostraInUse
        End Get
        Set(ByVal value As Integer)
            _ValorAmostraInUse = value
        End Set
    End Property

    Private _ValorAmostraSemUso As Integer
    Public Property ValorAmostraSemUsoFlash() As Integer
        Get
            Return _ValorAmostraSemUso
        End Get
        Set(ByVal value As Integer)
            _ValorAmostraSemUso = value
        End Set
    End Property


    Private _ConfigTensaoOk As Boolean
    Public Property ConfigTensaoOk() As Boolean
        Get
            Return _ConfigTensaoOk
        End Get
        Set(ByVal value As Boolean)
            _ConfigTensaoOk = value
        End Set
    End Property
    Public ReadOnly Property EstaGravando() As Boolean
        Get
            Return BufferAudio.Length > 0
        End Get
    End Property
    Private _BufferAudio() As Byte = New Byte() {}
    Public ReadOnly Property BufferAudio() As Byte()
        Get
            Return _BufferAudio
        End Get
    End Property

    Private _CountAmostra As Integer = 0
    Public ReadOnly Property ListaDeBinas() As List(Of String)
        Get
            Return _ListaBina
        End Get
    End Property

    Public Sub AdicioneBina(ByVal Bina As String)
        _ListaBina.Add(Bina)
    End Sub

    Public Sub AdicioneAmostraBuffer(ByVal Amostra As Integer)
        ReDim Preserve _BufferAudio(_CountAmostra)
        _BufferAudio(_CountAmostra) = CByte(Amostra)
        _CountAmostra += 1
    End Sub
End Class
