Namespace ObjetosDeNegocio

    ''' <summary>
    ''' A recorder's in-progress entry for one channel, published for the supervisors and for the
    ''' watchdog. ChamadaEmMemoria is True when it holds an open call.
    ''' </summary>
    Public Class LigacaoEmAndamento

        Public Sub New()
        End Sub

        Public Sub New(ByVal Ligacao As Ligacao)
            SoftwareGerador = Ligacao.SoftwareGerador
            Canal = Ligacao.NumeroDoCanal
            Bina = Ligacao.NumeroDaBina
            TipoDeLigacao = Ligacao.TipoLigacao
            DataDeInicio = Ligacao.DataDeInicioLigacao
            NomeDoArquivo = Ligacao.NomeDoArquivo
            SerialDoHardWare = Ligacao.SerialDoHardware
        End Sub

        Public Property SoftwareGerador As Integer
        Public Property Canal As Integer
        Public Property ChamadaEmMemoria As Boolean
        Public Property Bina As String = ""
        Public Property TipoDeLigacao As TipoDeLigacao
        Public Property DataDeInicio As Date
        Public Property NomeDoArquivo As String = ""
        Public Property Ocorrencia As Integer
        Public Property SerialDoHardWare As String = ""

    End Class

End Namespace
