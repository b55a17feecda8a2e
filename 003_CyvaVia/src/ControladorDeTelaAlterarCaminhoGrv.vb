' Loads and saves the recording path and database type for the AlterarCaminhoGrv window, reading
' and writing the screen only through its properties. Loading reads the recording configuration
' and then the database configuration. Saving validates first, then writes the recording
' configuration, then the database configuration, and only then shows success and closes the
' window. Any exception is logged and shown as a warning, and the window stays open.
Imports Lansaro_Componentes
Imports Lansaro_Componentes.Servicos
Imports Lansaro_Componentes.ObjetosDeNegocio
Imports Lansaro_Componentes.Utilidades
Imports Lansaro_Componentes.Excessoes

Public Class ControladorDeTelaAlterarCaminhoGrv

#Region "Atributos"

  Private _Tela As AlterarCaminhoGrv

#End Region

#Region "Construtor"

  Public Sub New(ByVal Tela As AlterarCaminhoGrv)
    Me._Tela = Tela
  End Sub

#End Region

#Region "Métodos gerais"

  Public Sub CarregueConfigAtual()
    Try
      Dim servicoDeConfig As New ServicoDeConfiguracaoGeral
      ' Assigning this runs the window's setter, which also puts the stored audio path into the
      ' text box.
      _Tela.ConfiguracaoAtual = servicoDeConfig.ObtenhaConfiguracaoDeGravacao
      CarregueConfigBanco()
    Catch ex As Exception
      LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "")
      UtilMsgBox.ExibaMsgAdvertencia(ex.ToString)
    End Try
  End Sub

  ''' <summary>
  ''' Any stored type other than Access, SQL Server and MySQL leaves all three unchecked.
  ''' </summary>
  Private Sub CarregueConfigBanco()
    Dim ConfigBanco As ConfiguracaoBancoDeDados = ServicoDeConfiguracaoBancoDeDados.ObtenhaConfiguracaoBancoDeDados()
    _Tela.ehAcess = ConfigBanco.TipoBanco = Enumeradores.TipoDeBanco.Access
    _Tela.ehSqlServer = ConfigBanco.TipoBanco = Enumeradores.TipoDeBanco.SqlServer
    _Tela.ehMySql = ConfigBanco.TipoBanco = Enumeradores.TipoDeBanco.MySql
  End Sub

#End Region

#Region "Salvar novo caminho"

#Region "Métodos gerais"

  Public Sub SalveNovoCaminho()
    Try
      ' TelaOk has already shown the message and cleared the screen, so the method just returns
      ' here.
      If (Not TelaOk()) Then
        Exit Sub
      End If
      Dim servicoDeConfig As New ServicoDeConfiguracaoGeral

      ' Changes the configuration object that was loaded earlier, so its other fields are written
      ' back with their loaded values.
      Dim config As ConfiguracaoGravacao = _Tela.ConfiguracaoAtual
      config.CaminhoArquivoDeAudio = _Tela.NovoCaminho

      servicoDeConfig.GraveConfiguracaoDeGravacao(config)

      ' The recording configuration is written first, so if this call throws, the new path is
      ' already saved but the window stays open.
      SalveConfigBanco()

      UtilMsgBox.ExibaMsgSucesso("Configuração salva com sucesso.")
      Me._Tela.Close()

    Catch ex As Exception
      LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "")
      UtilMsgBox.ExibaMsgAdvertencia(ex.ToString)
    End Try
  End Sub

  Private Sub SalveConfigBanco()
    ' Builds a new database configuration from the selected type and an empty second argument,
    ' instead of changing the loaded one.
    ServicoDeConfiguracaoBancoDeDados.GraveConfiguracaoBancoDeDados(New ConfiguracaoBancoDeDados(ObtenhaTipoBanco(), ""))
  End Sub

  ''' <summary>
  ''' Checks in a set order: Access, then SQL Server, then MySQL. If none is checked, it returns
  ''' NENHUM.
  ''' </summary>
  Private Function ObtenhaTipoBanco() As Enumeradores.TipoDeBanco
    If (_Tela.ehAcess) Then
      Return Enumeradores.TipoDeBanco.Access
    ElseIf (_Tela.ehSqlServer) Then
      Return Enumeradores.TipoDeBanco.SqlServer
    ElseIf (_Tela.ehMySql) Then
      Return Enumeradores.TipoDeBanco.MySql
    End If
    Return Enumeradores.TipoDeBanco.NENHUM
  End Function

  ''' <summary>
  ''' The empty check runs before the directory check, and either failure shows a warning and clears
  ''' the path box.
  ''' </summary>
  Private Function TelaOk() As Boolean
    If (String.IsNullOrEmpty(_Tela.NovoCaminho)) Then
      UtilMsgBox.ExibaMsgAdvertencia("O caminho das gravações deve ser informado.")
      _Tela.LimpaTela()
      Return False
    End If
    If (Not UtilDiretorio.DiretorioEhValido(_Tela.NovoCaminho)) Then
      UtilMsgBox.ExibaMsgAdvertencia("O diretório informado não é válido.")
      _Tela.LimpaTela()
      Return False
    End If
    Return True
  End Function

#End Region

#End Region

End Class
