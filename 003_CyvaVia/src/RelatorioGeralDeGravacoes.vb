''' <summary>
''' The figures of the general recordings report (GerarPDF) over a list of calls: counts, total
''' times and percentages of the whole and of each type (made, received, missed, unidentified).
''' Canal 0 takes every call; any other channel only that channel's calls.
''' </summary>
Public Class RelatorioGeralDeGravacoes

    Public Sub New(ByVal Ligacoes As List(Of Ligacao), ByVal Canal As Integer)
        Me.Canal = Canal
        ' With Canal = 0 every call is kept. Otherwise only calls whose NumeroDoCanal equals Canal
        ' are kept.
        Dim Lista As List(Of Ligacao) = Ligacoes.Where(Function(l) Canal = 0 OrElse l.NumeroDoCanal = Canal).ToList()
        ' Picks the calls of one type. Calls of any other type, such as LigacaoParaModem or
        ' ChamadaPerdida, count in the totals but in no type. So the four type counts can add up
        ' to less than QtdeTotalGravacoes.
        Dim DoTipo = Function(Tipo As TipoDeLigacao) Lista.Where(Function(l) l.TipoLigacao = Tipo).ToList()
        Dim Efetuadas As List(Of Ligacao) = DoTipo(TipoDeLigacao.ChamadaEfetuada)
        Dim Recebidas As List(Of Ligacao) = DoTipo(TipoDeLigacao.ChamadaRecebida)
        Dim NaoAtendidas As List(Of Ligacao) = DoTipo(TipoDeLigacao.ChamadaNaoAtendida)
        Dim SemIdentificacao As List(Of Ligacao) = DoTipo(TipoDeLigacao.ChamadaSemIdentificacao)

        ' Must be set before FormatePercentual is called below, because each percentage divides by
        ' it.
        QtdeTotalGravacoes = Lista.Count
        QtdeTotalEfetuadas = Efetuadas.Count
        QtdeTotalRecebidas = Recebidas.Count
        QtdeTotalNaoAtendida = NaoAtendidas.Count
        QtdeTotalSemIdentificacao = SemIdentificacao.Count

        ' All the kept calls' seconds together, whatever their type.
        TempoTotalLigacoes = SomeTempo(Lista)
        TempoTotalLigacoesEfetuadas = SomeTempo(Efetuadas)
        TempoTotalLigacoesRecebidas = SomeTempo(Recebidas)
        TempoTotalLigacoesNaoAtendidas = SomeTempo(NaoAtendidas)
        TempoTotalLigacoesSemIdent = SomeTempo(SemIdentificacao)

        PercentualChamadasFeitasFormatadoTotal = FormatePercentual(QtdeTotalEfetuadas)
        PercentualChamadasRecebidasFormatadoTotal = FormatePercentual(QtdeTotalRecebidas)
        PercentualChamadasPerdidasTotal = FormatePercentual(QtdeTotalNaoAtendida)
        PercentualChamadasSemIdentificacaoTotal = FormatePercentual(QtdeTotalSemIdentificacao)
    End Sub

    Public ReadOnly Property Canal As Integer

    Public ReadOnly Property QtdeTotalGravacoes As Integer
    Public ReadOnly Property QtdeTotalEfetuadas As Integer
    Public ReadOnly Property QtdeTotalRecebidas As Integer
    Public ReadOnly Property QtdeTotalNaoAtendida As Integer
    Public ReadOnly Property QtdeTotalSemIdentificacao As Integer

    Public ReadOnly Property TempoTotalLigacoes As TimeSpan
    Public ReadOnly Property TempoTotalLigacoesEfetuadas As TimeSpan
    Public ReadOnly Property TempoTotalLigacoesRecebidas As TimeSpan
    Public ReadOnly Property TempoTotalLigacoesNaoAtendidas As TimeSpan
    Public ReadOnly Property TempoTotalLigacoesSemIdent As TimeSpan

    ''' <summary>Share of all the calls, as "25.00%" (in the current culture's decimal separator).</summary>
    Public ReadOnly Property PercentualChamadasFeitasFormatadoTotal As String
    Public ReadOnly Property PercentualChamadasRecebidasFormatadoTotal As String
    Public ReadOnly Property PercentualChamadasPerdidasTotal As String
    Public ReadOnly Property PercentualChamadasSemIdentificacaoTotal As String

    Private Function SomeTempo(ByVal Lista As List(Of Ligacao)) As TimeSpan
        ' Summing as Long means many long calls cannot overflow Integer. Each LigacaoDuracao is
        ' read as seconds.
        Return TimeSpan.FromSeconds(Lista.Sum(Function(l) CLng(l.LigacaoDuracao)))
    End Function

    Private Function FormatePercentual(ByVal Qtde As Integer) As String
        ' With no calls the share is 0 rather than a division by zero. For example, 3 of 8 calls
        ' gives 3 × 100 / 8 = 37.5, shown as "37.50%".
        Dim Percentual As Double = If(QtdeTotalGravacoes = 0, 0, Qtde * 100.0 / QtdeTotalGravacoes)
        Return Percentual.ToString("0.00") & "%"
    End Function

End Class
