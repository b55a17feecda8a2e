' Lets the user choose the folder where recorded audio is kept and pick a database type, handing
' loading and saving to a controller created on first use. When the window loads, the controller
' fills ConfiguracaoAtual and the three radio buttons, and the path box gets focus. Enter or the
' save button runs SalveNovoCaminho, while Escape or the exit button closes the window. The
' properties read and write the text box and radio buttons directly, so the controller sees and
' changes the screen state only through them.
Imports System.Windows
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Controls

Imports Lansaro_Componentes.Gerenciadores

Imports System

Imports Lansaro_Componentes.ObjetosDeNegocio
Imports Lansaro_Componentes.Enumeradores

Imports Components.UI.PrintManager
Imports Components.ConvertersUC
Imports Components.CustumControls
Imports System.Windows.Input

Public Class AlterarCaminhoGrv

#Region "Atributos"

  Private _ConfigAtual As ConfiguracaoGravacao

  Private _Controlador As ControladorDeTelaAlterarCaminhoGrv

#End Region

#Region "Eventos"

  Private Sub AlterarCaminhoGrv_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
    If (e.Key = Key.Enter) Then
      ObtenhaControlador.SalveNovoCaminho()
    End If

    If (e.Key = Key.Escape) Then
      Me.Close()
    End If
  End Sub

  Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    CarregueConfigAtual()
    ' Focus goes to the path box after the settings are filled in, so the user can edit the loaded
    ' path at once.
    Me.TxtDirGrv.Focus()
  End Sub

  Private Sub CarregueConfigAtual()
    ObtenhaControlador.CarregueConfigAtual()
  End Sub

#End Region

#Region "Propriedades"

  Public Property ConfiguracaoAtual As ConfiguracaoGravacao
    Get
      Return _ConfigAtual
    End Get
    Set(value As ConfiguracaoGravacao)
      _ConfigAtual = value
      ' Setting the configuration also copies its audio path into the text box, so the value must
      ' not be Nothing.
      Me.NovoCaminho = value.CaminhoArquivoDeAudio
    End Set
  End Property

  Public Property NovoCaminho As String
    Get
      Return Me.TxtDirGrv.Text
    End Get
    Set(value As String)
      Me.TxtDirGrv.Text = value
    End Set
  End Property

  Public Property ehAcess() As Boolean
    Get
      Return Me.rdAccess.IsChecked
    End Get
    Set(ByVal value As Boolean)
      Me.rdAccess.IsChecked = value
    End Set
  End Property
  Public Property ehSqlServer() As Boolean
    Get
      Return Me.rdSqlServer.IsChecked
    End Get
    Set(ByVal value As Boolean)
      Me.rdSqlServer.IsChecked = value
    End Set
  End Property

  Public Property ehMySql() As Boolean
    Get
      Return Me.rdMySql.IsChecked
    End Get
    Set(ByVal value As Boolean)
      Me.rdMySql.IsChecked = value
    End Set
  End Property

#End Region

#Region "Manipulação de botões"

  Private Sub btoSair_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btoSair.Click
    Me.Close()
  End Sub

  Private Sub btoDir_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btoDir.Click
    ' Uses the Windows Forms folder dialog from WPF, and the path changes only on OK, so Cancel
    ' keeps the current text.
    Dim objBrowser As New System.Windows.Forms.FolderBrowserDialog
    If objBrowser.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
      Me.NovoCaminho = objBrowser.SelectedPath
    End If
  End Sub

#End Region

  Private Sub btoSalvar_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btoSalvar.Click
    ObtenhaControlador.SalveNovoCaminho()
  End Sub

#Region "Métodos gerais"

  ''' <summary>
  ''' Creates one controller bound to this window on first use, so loading, saving and key handling
  ''' all share the same instance.
  ''' </summary>
  Private Function ObtenhaControlador() As ControladorDeTelaAlterarCaminhoGrv
    If (_Controlador Is Nothing) Then
      _Controlador = New ControladorDeTelaAlterarCaminhoGrv(Me)
    End If
    Return _Controlador
  End Function

  ''' <summary>
  ''' The controller calls this after failed validation to empty the path and put the cursor back in
  ''' it.
  ''' </summary>
  Public Sub LimpaTela()
    Me.NovoCaminho = ""
    Me.TxtDirGrv.Focus()
  End Sub

#End Region

End Class
