''' <summary>
''' The search control's call grid: its columns, the selected call and column, the important mark
''' and the forwarding of recordings. Columns 6 and 7 are ConstantesSupervisorDestkop's
''' COLUNA_MARCAR_IMPORTANTE and COLUNA_MARCAR_OBS.
''' </summary>
Public Class UtilGrid

    Private Shared _Grid As DataGrid

    ''' <summary>Takes the control's grid and gives it its eight columns.</summary>
    Public Shared Sub InicieGrid(ByVal Tela As ctlPesquisaGeral)
        _Grid = Tela.gridLigacoes
        _Grid.SelectionMode = DataGridSelectionMode.Extended
        _Grid.Columns.Clear()
        AdicioneColuna("Data", "DataDeInicioLigacao", "dd/MM/yyyy")
        AdicioneColuna("Hora", "HoraInicioLigacao", "HH:mm:ss")
        AdicioneColuna("Duração (s)", "LigacaoDuracao", Nothing)
        AdicioneColuna("Telefone", "NumeroDaBina", Nothing)
        AdicioneColuna("Contato", "NomeDoContato", Nothing)
        AdicioneColuna("Usuário", "NomeDoUsuarioDoCanal", Nothing)
        _Grid.Columns.Add(New DataGridCheckBoxColumn With {.Header = "Importante", .Binding = New Binding("Importante")})
        AdicioneColuna("Observação", "Observacao", Nothing)
    End Sub

    Private Shared Sub AdicioneColuna(ByVal Titulo As String, ByVal Propriedade As String, ByVal Formato As String)
        _Grid.Columns.Add(New DataGridTextColumn With {.Header = Titulo, .Binding = New Binding(Propriedade) With {.StringFormat = Formato}})
    End Sub

    Public Shared Sub PreenchaGrid(ByVal Lista As List(Of Ligacao))
        _Grid.ItemsSource = Lista
    End Sub

    ''' <summary>Shows again the calls' changed values.</summary>
    Public Shared Sub AtualizeGrid()
        _Grid.Items.Refresh()
    End Sub

    ''' <summary>The index of the current cell's column, or -1 when there is none.</summary>
    Public Shared ReadOnly Property ObtenhaColunaSelecionada As Integer
        Get
            If _Grid.CurrentCell.Column Is Nothing Then Return -1
            Return _Grid.Columns.IndexOf(_Grid.CurrentCell.Column)
        End Get
    End Property

    ''' <summary>The selected call, or Nothing.</summary>
    Public Shared ReadOnly Property ObtenhaLigacaoDaGrid As Ligacao
        Get
            Return TryCast(_Grid.SelectedItem, Ligacao)
        End Get
    End Property

    Public Shared Function ObtenhaLigacoesSelecionadas() As List(Of Ligacao)
        Return _Grid.SelectedItems.OfType(Of Ligacao)().ToList()
    End Function

    ''' <summary>Turns the selected call's important mark on or off, and saves it.</summary>
    Public Shared Sub MarqueLigacaoComoImportante()
        Dim Ligacao As Ligacao = ObtenhaLigacaoDaGrid
        If Ligacao Is Nothing Then Exit Sub
        Try
            Call New ServicoDePesquisaDeLigacao().MarqueImportante(Ligacao.NomeDoArquivo, Not Ligacao.Importante)
            Ligacao.Importante = Not Ligacao.Importante
            AtualizeGrid()
        Catch ex As Exception
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "")
            UtilMsgBox.ExibaMsgAdvertencia(ex.ToString)
        End Try
    End Sub

    ''' <summary>Copies the selected calls' recordings to a folder the user picks.</summary>
    Public Shared Sub EnvieLigacoesPara()
        Dim Selecionadas As List(Of Ligacao) = ObtenhaLigacoesSelecionadas()
        If Selecionadas.Count = 0 Then Exit Sub
        Using Dialogo As New System.Windows.Forms.FolderBrowserDialog
            If Dialogo.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            For Each Ligacao As Ligacao In Selecionadas
                File.Copy(Ligacao.NomeDoArquivo, Path.Combine(Dialogo.SelectedPath, Path.GetFileName(Ligacao.NomeDoArquivo)), True)
            Next
        End Using
    End Sub

End Class
