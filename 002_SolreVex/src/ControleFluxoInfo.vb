''' <summary>
''' Carries four independent flags, EstaTratandoDtmf, EstaTratandoFsk, EstaTratandoRing and
''' EstaTratandoChamadaPerdida, as plain settable properties with no checks or change events. The
''' constructor sets only the first three; EstaTratandoChamadaPerdida starts False and changes only
''' through its own setter, so callers that need it must set it after construction.
''' </summary>
Public Class ControleFluxoInfo

    Public Sub New(ByVal TrataDtmf As Boolean, ByVal TrataFsk As Boolean, ByVal TrataRing As Boolean)
        EstaTratandoDtmf = TrataDtmf
        EstaTratandoFsk = TrataFsk
        EstaTratandoRing = TrataRing

    End Sub

    Private _EstaTratandoDtmf As Boolean
    Public Property EstaTratandoDtmf() As Boolean
        Get
            Return _EstaTratandoDtmf
        End Get
        Set(ByVal value As Boolean)
            _EstaTratandoDtmf = value
        End Set
    End Property

    Private _EstaTratandoFsk As Boolean
    Public Property EstaTratandoFsk() As Boolean
        Get
            Return _EstaTratandoFsk
        End Get
        Set(ByVal value As Boolean)
            _EstaTratandoFsk = value
        End Set
    End Property

    Private _EstaTratandoRing As Boolean
    Public Property EstaTratandoRing() As Boolean
        Get
            Return _EstaTratandoRing
        End Get
        Set(ByVal value As Boolean)
            _EstaTratandoRing = value
        End Set
    End Property

    Private _EstaTratandoChamadaPerdida As Boolean
    Public Property EstaTratandoChamadaPerdida() As Boolean
        Get
            Return _EstaTratandoChamadaPerdida
        End Get
        Set(ByVal value As Boolean)
            _EstaTratandoChamadaPerdida = value
        End Set
    End Property
End Class
