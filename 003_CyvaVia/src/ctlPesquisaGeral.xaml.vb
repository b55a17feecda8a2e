' Gathers call-search criteria and shows the found calls in a grid. The criteria are a date range,
' four call-type check boxes, a user channel, a contact, a phone number and a free-text field. The
' control passes itself to a lazily created controller, which runs the searches; the grid work
' goes through UtilGrid. The two search styles are kept apart: changing an advanced criterion
' empties the free-text field, and focusing the free-text field resets the advanced criteria.
' Header icons and labels reset the form and ask the controller for one fixed filter. Clicks in
' the grid are routed by column index: column 6 marks the call important, column 7 opens the
' observation screen, and double clicks on columns 0, 1, 2, 4 and 5 play the call.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class ctlPesquisaGeral


    ''' <summary>
    ''' Stays Nothing until ObtenhaControlador first runs. Code that needs the controller should
    ''' call ObtenhaControlador rather than read this field.
    ''' </summary>
    Dim _Controlador As ControladorDeTelaDePesquisaDeLigacao
    ''' <summary>
    ''' The default dates are written before the grid is set up, so both date boxes already hold
    ''' today's value when UtilGrid receives the control.
    ''' </summary>
    Private Sub UserControl_Initialized(sender As Object, e As System.EventArgs) Handles Me.Initialized

        MostreDataInicioFimPesquisaAvancada()
        UtilGrid.InicieGrid(Me)
    End Sub


    ''' <summary>
    ''' Definir os valores inicial do datapicker de pesquisa avançada de acordo com o dia atual do sistema
    ''' </summary>
    Public Sub MostreDataInicioFimPesquisaAvancada()

        ' Both ends of the range start on the current day. The string goes back through the
        ' setters below, which read it as dd/MM/yyyy.
        DataInicio = Now.ToString("dd/MM/yyyy")
        DataFim = Now.ToString("dd/MM/yyyy")
    End Sub



#Region "Propriedades do formulário"
    ''' <summary>
    ''' Returns the box text exactly as it stands, with no check. It is only sure to be dd/MM/yyyy
    ''' when it was written through this setter.
    ''' </summary>
    Public Property DataInicio() As String
        Get

            Return txtDataInicio.Text
        End Get
        Set(ByVal value As String)
            ' The text box is written before parsing. If the value is not a dd/MM/yyyy date, the
            ' text already holds it when the parse throws.
            txtDataInicio.Text = value
            ' The "/" in the format stands for the current culture's date separator, and the
            ' ToString calls that build these strings use the same culture. The round trip
            ' therefore agrees: under a culture whose separator is a dot, both sides use dots.
            ' Only DisplayDate moves, which changes the month the calendar shows. SelectedDate is
            ' left alone, so this setter does not raise SelectedDateChanged and cannot re-enter
            ' the picker handlers.
            Me.DatePickInicio.DisplayDate = Date.ParseExact(value, "dd/MM/yyyy", Globalization.CultureInfo.CurrentCulture)
        End Set
    End Property
    Public Property DataFim() As String
        Get

            Return txtDataFim.Text
        End Get
        Set(ByVal value As String)
            txtDataFim.Text = value
            ' Same parse and calendar positioning as DataInicio, applied to the end of the range.
            Me.DatePickFim.DisplayDate = Date.ParseExact(value, "dd/MM/yyyy", Globalization.CultureInfo.CurrentCulture)
        End Set
    End Property
    Public Property Recebida() As Boolean
        Get
            ' IsChecked is a nullable Boolean and is narrowed to Boolean here. The four check-box
            ' properties assume two-state boxes that always hold a value.
            Return chkRecebida.IsChecked
        End Get
        Set(ByVal value As Boolean)
            chkRecebida.IsChecked = value
        End Set
    End Property
    Public Property Efetuada() As Boolean
        Get
            Return chkEfetuada.IsChecked
        End Get
        Set(ByVal value As Boolean)
            chkEfetuada.IsChecked = value
        End Set
    End Property
    Public Property NaoAtendidas() As Boolean
        Get
            Return chkNaoAtendida.IsChecked
        End Get
        Set(ByVal value As Boolean)
            chkNaoAtendida.IsChecked = value
        End Set
    End Property
    Public Property ApenasImportantes() As Boolean
        Get
            Return chkImportante.IsChecked
        End Get
        Set(ByVal value As Boolean)
            chkImportante.IsChecked = value
        End Set
    End Property
    Public Property PesquisaGeral() As String
        Get
            Return txtPEsquisaGeral.Text
        End Get
        Set(ByVal value As String)
            txtPEsquisaGeral.Text = value
        End Set
    End Property
    Public Property Telefone() As String
        Get
            Return txtTelefone.Text
        End Get
        Set(ByVal value As String)
            txtTelefone.Text = value
        End Set
    End Property
    ''' <summary>
    ''' Returns 0 when no user is selected, and also when the selected user's CanalDoUsuario is
    ''' Nothing. Otherwise it returns that channel.
    ''' </summary>
    Public ReadOnly Property CanalSelecionado() As Integer
        Get
            If cboUsuario.SelectedItem Is Nothing Then Return 0
            Dim CanalDoUsuario = TryCast(cboUsuario.SelectedItem, Lansaro_Componentes.ObjetosDeNegocio.UsuarioDoCanal).CanalDoUsuario
            If CanalDoUsuario Is Nothing Then Return 0

            Return CanalDoUsuario
        End Get
    End Property
    ''' <summary>
    ''' The getter gives 0 for no selection or a contact whose code is Nothing. The setter is empty,
    ''' so the value always comes from the contact combo's SelectedItem and never from
    ''' SelectedValue.
    ''' </summary>
    Public Property CodigoContato() As Integer
        Get
            If cboContato.SelectedItem Is Nothing Then Return 0
            Dim cod = TryCast(cboContato.SelectedItem, Lansaro_Componentes.ObjetosDeNegocio.Contato).CodigoDoContato

            If cod Is Nothing Then Return 0


            Return cod
        End Get
        Set(value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' The controller hands its search results here. UtilGrid fills the same grid that the click
    ''' handlers below read back through ObtenhaLigacaoDaGrid.
    ''' </summary>
    Public Sub CarregaGridDeLigacoes(ByVal Lista As List(Of Lansaro_Componentes.ObjetosDeNegocio.Ligacao))

        UtilGrid.PreenchaGrid(Lista)

    End Sub


#End Region


    Private Sub gridLigacoes_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gridLigacoes.MouseDoubleClick

        ' Columns 6 and 7 already act on a single click in gridLigacoes_PreviewMouseLeftButtonUp.
        ' A double click there returns early so the call is not also played.
        If UtilGrid.ObtenhaColunaSelecionada = 6 OrElse _
                   UtilGrid.ObtenhaColunaSelecionada = 7 Then Return

        ' Column 3, and any index outside the listed ones, falls through without playing anything.
        If UtilGrid.ObtenhaColunaSelecionada = 0 OrElse UtilGrid.ObtenhaColunaSelecionada = 1 OrElse UtilGrid.ObtenhaColunaSelecionada = 2 OrElse _
        UtilGrid.ObtenhaColunaSelecionada = 4 OrElse UtilGrid.ObtenhaColunaSelecionada = 5 Then


            ' Ignores double clicks that did not land inside a cell, such as clicks on a header or
            ' on empty grid space.
            If Not ehClickNaGrid(e) Then Return

            Dim Ligacao As Lansaro_Componentes.ObjetosDeNegocio.Ligacao = UtilGrid.ObtenhaLigacaoDaGrid


            ' ObtenhaLigacaoDaGrid can give Nothing, for example when no row is selected. Nothing
            ' is played in that case.
            If Not Ligacao Is Nothing Then

                UtilPlayer.ToqueLigacao(Ligacao, False)


            End If
        End If

    End Sub
    ''' <summary>
    ''' Looks at the element directly under the mouse. Returns True only when it is a
    ''' FrameworkElement whose logical Parent is a DataGridCell, such as the text element inside a
    ''' cell. Returns False when nothing is under the mouse or the element is not a
    ''' FrameworkElement.
    ''' </summary>
    Private Function ehClickNaGrid(ByVal e As System.Windows.Input.MouseButtonEventArgs) As Boolean

        Dim MouseOverElement As IInputElement = e.MouseDevice.DirectlyOver

        If MouseOverElement Is Nothing OrElse (Not TypeOf (MouseOverElement) Is FrameworkElement) Then

            Return False

        Else

            Return TypeOf (DirectCast(MouseOverElement, FrameworkElement).Parent) Is DataGridCell

        End If


    End Function
    Private Sub DatePickInicio_SelectedDateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles DatePickInicio.SelectedDateChanged
        ' The picker's choice is copied into the read-only text box, which is what DataInicio
        ' returns to the search. A cleared picker leaves the box as it was.
        If Not Me.DatePickInicio.SelectedDate.HasValue Then Return
        ' Going through the DataInicio setter also moves the calendar's displayed month to the
        ' chosen date.
        DataInicio = Me.DatePickInicio.SelectedDate.Value.ToString("dd/MM/yyyy")
        ' A new date is an advanced criterion, so the free-text search is emptied.
        LimpePesquisaGeral()
    End Sub

    Private Sub DatePickFim_SelectedDateChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles DatePickFim.SelectedDateChanged
        ' A cleared end picker also leaves the end-date box unchanged.
        If Not Me.DatePickFim.SelectedDate.HasValue Then Return
        DataFim = Me.DatePickFim.SelectedDate.Value.ToString("dd/MM/yyyy")
        LimpePesquisaGeral()
    End Sub

    ''' <summary>
    ''' Closing the user list counts as changing a criterion, even if the same user stays selected.
    ''' </summary>
    Private Sub cboUsuario_DropDownClosed(sender As Object, e As System.EventArgs) Handles cboUsuario.DropDownClosed

        LimpePesquisaGeral()
    End Sub

    Private Sub cboUsuario_DropDownOpened(sender As Object, e As System.EventArgs) Handles cboUsuario.DropDownOpened


        ' The user list is rebuilt on every open, so it reflects the text typed in the combo at
        ' that moment.
        CarregueComboUsuario()
    End Sub

    ''' <summary>
    ''' A preview mouse-up means a single click is enough for columns 6 and 7. The two checks are
    ''' independent, and each one asks UtilGrid for the current column again.
    ''' </summary>
    Private Sub gridLigacoes_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gridLigacoes.PreviewMouseLeftButtonUp


        If UtilGrid.ObtenhaColunaSelecionada = 6 Then
            UtilGrid.MarqueLigacaoComoImportante()
        End If

        If UtilGrid.ObtenhaColunaSelecionada = 7 Then
            MostreTelaDeObservacao()
        End If
    End Sub
    Private Sub MostreTelaDeObservacao()

        Dim Ligacao As Lansaro_Componentes.ObjetosDeNegocio.Ligacao = UtilGrid.ObtenhaLigacaoDaGrid
        ' The call selected in the grid goes straight to the observation screen.
        UtilAbreTela.MostreTelaCadastroObs(Ligacao)
    End Sub
    Private Sub CarregueComboUsuario()
        ' The combo's current text is passed along with two False flags. What the flags mean is
        ' decided inside UtilUsuarioCanal.
        UtilUsuarioCanal.CarregueComboUsuarioCanal(cboUsuario, cboUsuario.Text, False, False)
    End Sub


    Private Sub cboContato_DropDownClosed(sender As Object, e As System.EventArgs) Handles cboContato.DropDownClosed
        ' The free text is cleared even when no contact was picked. A positive CodigoContato means
        ' a real contact is chosen; the phone box is then emptied and locked, so only one of
        ' contact or phone filters the search.
        LimpePesquisaGeral()
        If CodigoContato > 0 Then

            txtTelefone.IsEnabled = False
            txtTelefone.Clear()
        End If
    End Sub

    Private Sub cboContato_DropDownOpened(sender As Object, e As System.EventArgs) Handles cboContato.DropDownOpened
        ' Dropping the old list first clears the selection, which raises SelectionChanged and
        ' re-enables the phone box before the new list arrives.
        cboContato.ItemsSource = Nothing
        CarregueComboContato()
    End Sub
    Private Sub CarregueComboContato()

        Dim ListaDeContatos As List(Of Lansaro_Componentes.ObjetosDeNegocio.Contato)

        ' The controller filters contacts by whatever is typed in the combo, so the text works as
        ' a search prefix for the list.
        ListaDeContatos = ObtenhaControlador.ObtenhaListaDeContatos(cboContato.Text)

        Me.cboContato.ItemsSource = ListaDeContatos
        ' The list shows NomeDoContato and uses CodigoDoContato as the value. CodigoContato,
        ' however, reads SelectedItem directly.
        Me.cboContato.DisplayMemberPath = "NomeDoContato"
        Me.cboContato.SelectedValuePath = "CodigoDoContato"

    End Sub

    ''' <summary>
    ''' Creates the controller once, passing this control, and reuses it afterwards. Searches,
    ''' contact lookup and the playlist all share this single instance.
    ''' </summary>
    Private Function ObtenhaControlador() As ControladorDeTelaDePesquisaDeLigacao

        If _Controlador Is Nothing Then
            _Controlador = New ControladorDeTelaDePesquisaDeLigacao(Me)
        End If

        Return _Controlador
    End Function

    Public Sub LimpePesquisaGeral()

        ' Called by nearly every criterion change so that an old free-text query is not mixed with
        ' the new advanced criteria.
        PesquisaGeral = String.Empty
    End Sub


    ''' <summary>
    ''' É chamado quando clica nos checkbox  de tipos de 
    ''' ligação do formulário de pesquisa avançada
    ''' Limpa o campo de pesquisa geral
    ''' </summary>
    Private Sub chkRecebida_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkRecebida.Checked
        ' Each check-box handler clears the free-text field. Programmatic changes raise these
        ' handlers too, for example the resets in LimpaTelaPesquisaGeral and
        ' DesmarqueOpcoesTipoChamada.
        LimpePesquisaGeral()

    End Sub
    Private Sub chkRecebida_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkRecebida.Unchecked

        LimpePesquisaGeral()
    End Sub
    Private Sub chkEfetuada_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkEfetuada.Checked
        LimpePesquisaGeral()

    End Sub
    Private Sub chkEfetuada_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkEfetuada.Unchecked

        LimpePesquisaGeral()
    End Sub
    Private Sub chkNaoAtendida_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkNaoAtendida.Checked
        LimpePesquisaGeral()

    End Sub
    Private Sub chkNaoAtendida_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkNaoAtendida.Unchecked

        LimpePesquisaGeral()
    End Sub

    Private Sub chkImportante_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkImportante.Checked
        LimpePesquisaGeral()

    End Sub
    Private Sub chkImportante_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles chkImportante.Unchecked

        LimpePesquisaGeral()
    End Sub

    Private Sub txtTelefone_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtTelefone.LostFocus

        ' Leaving an empty phone box keeps the free text. Only a typed number makes the search a
        ' phone search.
        If Not String.IsNullOrEmpty(Me.txtTelefone.Text) Then

            LimpePesquisaGeral()

        End If
    End Sub

#Region "Barra de botões superior"

#Region "Botão de busca"

    Private Sub ImgBusca_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImgBusca.MouseEnter
        ' Every hover handler in this control sets the hand cursor on enter. Setting Cursor to
        ' Nothing on leave lets the inherited default cursor show again.
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub ImgBusca_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImgBusca.MouseLeave
        Cursor = Nothing
    End Sub

    Private Sub ImgBusca_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ImgBusca.MouseLeftButtonDown

        ' Only the first press of a click sequence runs the search, so a double click does not
        ' search twice.
        If e.ClickCount = 1 Then
            ObtenhaControlador.ExecutePesquisaDeLigacoes()
        End If

    End Sub
#End Region


#Region "Menu 3 Pontinhos"

    Private Sub txtPEsquisaGeral_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtPEsquisaGeral.GotFocus
        ' Focusing the free-text box resets every advanced criterion and also empties this box, so
        ' any earlier text is lost each time it gains focus. The date range is kept.
        LimpaTelaPesquisaGeral()

    End Sub
    Private Sub ToqueListaDeReproducao()
        ' The controller decides which calls go into the playlist.
        ObtenhaControlador.ToqueListaDeReproducao()
    End Sub
    Private Sub EnvieLigacoesPara()

        Try

            ' Any exception from sending the calls is logged with an empty context string. Its
            ' full text, including the stack trace from ex.ToString, is then shown in a warning
            ' box, so the failure does not propagate.
            UtilGrid.EnvieLigacoesPara()
        Catch ex As Exception
            Lansaro_Componentes.Excessoes.LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "")
            UtilMsgBox.ExibaMsgAdvertencia(ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Clears everything except the dates. Dropping both ItemsSource lists makes the combos reload
    ''' on their next open. Setting the check boxes to False raises their Unchecked handlers, which
    ''' clear the free text again.
    ''' </summary>
    Public Sub LimpaTelaPesquisaGeral()

        cboUsuario.ItemsSource = Nothing
        cboUsuario.Text = ""
        cboContato.ItemsSource = Nothing
        cboContato.Text = ""
        Recebida = False
        Efetuada = False
        NaoAtendidas = False
        ApenasImportantes = False
        Telefone = ""
        PesquisaGeral = ""
    End Sub
#End Region

#End Region

#Region "cabeçalho"

#Region "Controles do Cabeçalho "
    Private Sub lblRecebida_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblRecebida.MouseEnter
        ' The header legend labels and icons all use the same hand-cursor hover pattern.
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub lblRecebida_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblRecebida.MouseLeave
        Cursor = Nothing
    End Sub
    Private Sub ImageObs_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImageObs.MouseEnter
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub ImageObs_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImageObs.MouseLeave
        Cursor = Nothing
    End Sub
    Private Sub ImageSemIdent_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImageSemIdent.MouseEnter
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub ImageSemIdent_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImageSemIdent.MouseLeave
        Cursor = Nothing
    End Sub

    Private Sub ImageRecebida_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImageRecebida.MouseEnter
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub ImageRecebida_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImageRecebida.MouseLeave
        Cursor = Nothing
    End Sub
    Private Sub ImageEfetuada_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImageEfetuada.MouseEnter
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub ImageEfetuada_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImageEfetuada.MouseLeave
        Cursor = Nothing
    End Sub
    Private Sub ImageNaoAtendida_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImageNaoAtendida.MouseEnter
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub ImageNaoAtendida_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImageNaoAtendida.MouseLeave
        Cursor = Nothing
    End Sub
    Private Sub ImageImportante_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImageImportante.MouseEnter
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub ImageImportante_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ImageImportante.MouseLeave
        Cursor = Nothing
    End Sub

    Private Sub ImageEfetuada_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ImageEfetuada.MouseLeftButtonDown
        ' The header icons act only on the first click. Most label handlers below have no
        ' ClickCount check and run on every press.
        If e.ClickCount > 1 Then Return
        CarregueLigacoesCliqueChamadasEfetuadas()
    End Sub
    Private Sub ImageRecebida_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ImageRecebida.MouseLeftButtonDown
        If e.ClickCount > 1 Then Return
        CarregueLigacoesCliqueChamadasRecebidas()
    End Sub
    Private Sub ImageNaoAtendida_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ImageNaoAtendida.MouseLeftButtonDown
        If e.ClickCount > 1 Then Return
        CarregueLigacoesCliqueChamadasPerdidas()
    End Sub
    Private Sub ImageImportante_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ImageImportante.MouseLeftButtonDown
        If e.ClickCount > 1 Then Return
        CarregueLigacoesCliqueChamadasImportantes()
    End Sub
    Private Sub ImageSemIdent_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ImageSemIdent.MouseLeftButtonDown
        If e.ClickCount > 1 Then Return
        CarregueLigacoesCliqueChamadaSemIdentificacao()
    End Sub
    Private Sub ImageObs_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ImageObs.MouseLeftButtonDown
        If e.ClickCount > 1 Then Return
        ' The observation icon maps to the sixth controller flag, while the importante icon maps
        ' to the fifth flag.
        CarregueLigacoesImportantes()
    End Sub
    Private Sub lblRecebida_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles lblRecebida.MouseLeftButtonDown
        If e.ClickCount > 1 Then Return
        ' The Recebida label does check ClickCount, unlike the other labels.
        CarregueLigacoesCliqueChamadasRecebidas()
    End Sub

    Private Sub lblEfetuada_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblEfetuada.MouseEnter
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub lblEfetuada_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblEfetuada.MouseLeave
        Cursor = Nothing
    End Sub

    Private Sub lblEfetuada_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblEfetuada.MouseLeftButtonDown
        ' There is no ClickCount check here, so each press of a double click starts its own
        ' search.
        CarregueLigacoesCliqueChamadasEfetuadas()
    End Sub

    Private Sub lblNaoAtendida_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblNaoAtendida.MouseEnter
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub lblNaoAtendida_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblNaoAtendida.MouseLeave
        Cursor = Nothing
    End Sub

    Private Sub lblNaoAtendida_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblNaoAtendida.MouseLeftButtonDown
        ' Also runs on every press, and requests the third flag just as the NaoAtendida icon does.
        CarregueLigacoesCliqueChamadasPerdidas()
    End Sub

    Private Sub lblSemIdent_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblSemIdent.MouseEnter
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub lblSemIdent_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblSemIdent.MouseLeave
        Cursor = Nothing
    End Sub

    Private Sub lblImportante_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblImportante.MouseEnter
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub lblImportante_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblImportante.MouseLeave
        Cursor = Nothing
    End Sub

    Private Sub lblImportante_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblImportante.MouseLeftButtonDown
        ' Requests the fifth flag, the same filter as the ImageImportante icon.
        CarregueLigacoesCliqueChamadasImportantes()
    End Sub

    Private Sub lblSemIdent_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblSemIdent.MouseLeftButtonDown
        ' Requests the fourth flag, the same filter as the ImageSemIdent icon.
        CarregueLigacoesCliqueChamadaSemIdentificacao()
    End Sub

    Private Sub lblObs_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblObs.MouseEnter
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub lblObs_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles lblObs.MouseLeave
        Cursor = Nothing
    End Sub

    Private Sub lblObs_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lblObs.MouseLeftButtonDown
        ' The observation label, like the observation icon, requests the sixth flag.
        CarregueLigacoesImportantes()
    End Sub
#End Region

#Region "Métodos do Cabeçalho "
    ''' <summary>
    ''' Carrega apenas ligações recebidas
    ''' </summary>
    Private Sub CarregueLigacoesCliqueChamadasRecebidas()

        ' The form is reset first, so no leftover contact, user, phone or free text remains when
        ' the legend filter runs.
        LimpaTelaPesquisaGeral()
        DesmarqueOpcoesTipoChamada()
        ' The six flags are positional, and each legend method sets exactly one. This one sets the
        ' first; Efetuadas sets the second, Perdidas the third, SemIdentificacao the fourth,
        ' ChamadasImportantes the fifth and Importantes the sixth.
        ObtenhaControlador.ExecutePesquisaDeLigacoesCliqueLegenda(True, False, False, False, False, False)

    End Sub
    Private Sub CarregueLigacoesCliqueChamadasEfetuadas()

        LimpaTelaPesquisaGeral()
        DesmarqueOpcoesTipoChamada()
        ' Second flag only.
        ObtenhaControlador.ExecutePesquisaDeLigacoesCliqueLegenda(False, True, False, False, False, False)

    End Sub
    Private Sub CarregueLigacoesCliqueChamadasPerdidas()

        LimpaTelaPesquisaGeral()
        DesmarqueOpcoesTipoChamada()
        ' Third flag only.
        ObtenhaControlador.ExecutePesquisaDeLigacoesCliqueLegenda(False, False, True, False, False, False)
    End Sub
    Private Sub CarregueLigacoesCliqueChamadasImportantes()

        LimpaTelaPesquisaGeral()
        DesmarqueOpcoesTipoChamada()
        ' Fifth flag only. The fourth belongs to the no-identification filter.
        ObtenhaControlador.ExecutePesquisaDeLigacoesCliqueLegenda(False, False, False, False, True, False)
    End Sub
    Private Sub CarregueLigacoesCliqueChamadaSemIdentificacao()

        LimpaTelaPesquisaGeral()
        DesmarqueOpcoesTipoChamada()
        ' Fourth flag only.
        ObtenhaControlador.ExecutePesquisaDeLigacoesCliqueLegenda(False, False, False, True, False, False)
    End Sub

    Private Sub CarregueLigacoesImportantes()

        LimpaTelaPesquisaGeral()
        DesmarqueOpcoesTipoChamada()
        ' Sixth flag only, reached from the observation icon and label.
        ObtenhaControlador.ExecutePesquisaDeLigacoesCliqueLegenda(False, False, False, False, False, True)
    End Sub

    Private Sub DesmarqueOpcoesTipoChamada()
        ' A box that was checked raises Unchecked here and clears the free text. A box that was
        ' already unchecked raises nothing.
        Recebida = False
        Efetuada = False
        NaoAtendidas = False
        ApenasImportantes = False

    End Sub


#End Region

#End Region


    Private Sub cboContato_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboContato.SelectionChanged
        ' Any change of contact selection, including the one caused by clearing the list, unlocks
        ' the phone box. DropDownClosed locks it again if the final choice has a positive code.
        txtTelefone.IsEnabled = True
    End Sub

    ''' <summary>
    ''' A failed load of the search image is absorbed here with no action.
    ''' </summary>
    Private Sub ImgBusca_ImageFailed(sender As Object, e As System.Windows.ExceptionRoutedEventArgs) Handles ImgBusca.ImageFailed

    End Sub

    ''' <summary>
    ''' Executa a pesquisa de ligações ao pressionar Enter
    ''' </summary>
    Private Sub ctlPesquisaGeral_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown


        ' KeyDown bubbles up from the child controls, so Enter pressed in a text box reaches this
        ' handler unless the child marks the key handled. Unlike the legend clicks, this search
        ' keeps the criteria as entered.
        If e.Key = Key.Enter Then


            ObtenhaControlador.ExecutePesquisaDeLigacoes()

        End If


    End Sub

    Private Sub imgHelp_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles imgHelp.MouseEnter
        Cursor = Windows.Input.Cursors.Hand
    End Sub

    Private Sub imgHelp_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles imgHelp.MouseLeave
        Cursor = Nothing
    End Sub

    Private Sub imgHelp_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles imgHelp.MouseLeftButtonDown
        ' Opens the help screen on the topic selected by this enum value.
        UtilAbreTela.AbraTelaAjuda(EnumeradoresSup.Help.ComoPesquisarTodas)
    End Sub
End Class
