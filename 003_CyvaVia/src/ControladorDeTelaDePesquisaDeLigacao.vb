''' <summary>
''' Runs the searches of one search control (ctlPesquisaGeral) and shows their calls in its grid. Every
''' search is kept as the last search (UtilPesquisaDeLigacao). Its public methods report any
''' exception in a warning box instead of passing it on.
''' </summary>
Public Class ControladorDeTelaDePesquisaDeLigacao

    Private _Tela As ctlPesquisaGeral
    Private _Servico As New ServicoDePesquisaDeLigacao

    Public Sub New(ByVal Tela As ctlPesquisaGeral)
        _Tela = Tela
    End Sub

    ''' <summary>
    ''' The general search when its text is filled in, else the advanced filters: date range,
    ''' types, important only, phone, channel user and contact.
    ''' </summary>
    Public Sub ExecutePesquisaDeLigacoes()
        Try
            Dim Lista As List(Of Ligacao)
            If Not String.IsNullOrWhiteSpace(_Tela.PesquisaGeral) Then
                Lista = _Servico.PesquiseLigacoes(_Tela.PesquisaGeral)
            Else
                Lista = _Servico.PesquiseLigacoes(ObtenhaData(_Tela.DataInicio), ObtenhaData(_Tela.DataFim), _Tela.Recebida, _Tela.Efetuada,
                                                  _Tela.NaoAtendidas, _Tela.ApenasImportantes, _Tela.Telefone, _Tela.CanalSelecionado, _Tela.CodigoContato)
            End If
            _Tela.CarregaGridDeLigacoes(UtilPesquisaDeLigacao.GuardeUltimaPesquisa(Lista))
        Catch ex As Exception
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "")
            UtilMsgBox.ExibaMsgAdvertencia(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The calls of one legend within the date range. The flags are received, made, missed,
    ''' unidentified, important, and with a note.
    ''' </summary>
    Public Sub ExecutePesquisaDeLigacoesCliqueLegenda(ByVal Recebida As Boolean, ByVal Efetuada As Boolean, ByVal NaoAtendida As Boolean,
                                                      ByVal SemIdentificacao As Boolean, ByVal Importante As Boolean, ByVal ComObservacao As Boolean)
        Try
            Dim Lista As List(Of Ligacao) = _Servico.PesquiseLigacoesPorLegenda(ObtenhaData(_Tela.DataInicio), ObtenhaData(_Tela.DataFim), Recebida, Efetuada,
                                                                               NaoAtendida, SemIdentificacao, Importante, ComObservacao)
            _Tela.CarregaGridDeLigacoes(UtilPesquisaDeLigacao.GuardeUltimaPesquisa(Lista))
        Catch ex As Exception
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "")
            UtilMsgBox.ExibaMsgAdvertencia(ex.ToString)
        End Try
    End Sub

    ''' <summary>The contacts whose name holds the typed text (an empty list when the database fails).</summary>
    Public Function ObtenhaListaDeContatos(ByVal Texto As String) As List(Of Contato)
        Try
            Return _Servico.ObtenhaContatos(Texto)
        Catch ex As Exception
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "")
            UtilMsgBox.ExibaMsgAdvertencia(ex.ToString)
            Return New List(Of Contato)
        End Try
    End Function

    ''' <summary>
    ''' Plays the selected calls one after another, each when the player of the one before closes,
    ''' away from the screen's thread.
    ''' </summary>
    Public Sub ToqueListaDeReproducao()
        Dim Selecionadas As List(Of Ligacao) = UtilGrid.ObtenhaLigacoesSelecionadas()
        Task.Run(Sub()
                     Try
                         For Each Ligacao As Ligacao In Selecionadas
                             UtilPlayer.ToqueLigacao(Ligacao, True)
                         Next
                     Catch ex As Exception
                         LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "")
                         UtilMsgBox.ExibaMsgAdvertencia(ex.ToString)
                     End Try
                 End Sub)
    End Sub

    ''' <summary>The control's dates are written as dd/MM/yyyy in the current culture.</summary>
    Private Function ObtenhaData(ByVal Texto As String) As Date
        Return Date.ParseExact(Texto, "dd/MM/yyyy", Globalization.CultureInfo.CurrentCulture)
    End Function

End Class
