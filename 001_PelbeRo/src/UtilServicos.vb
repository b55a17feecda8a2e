Imports Lansaro_Componentes.Servicos

''' <summary>
''' Each getter builds its service on first call and then returns that same shared instance,
''' including to callers on different timer threads.
''' </summary>
Public Class UtilServicos

    ''' <summary>
    ''' This field has no explicit initializer, but it starts as Nothing like the others because a
    ''' Shared reference field defaults to Nothing. Each field here is assigned only inside its own
    ''' getter and is never cleared, so once a service is built it stays for the rest of the
    ''' process.
    ''' </summary>
    Private Shared _SrvDeOcorrencia As ServicoDeOcorrencia
    Private Shared _ServicoGerenciador As ServicoDeGerenciadorDeServicos = Nothing
    ''' <summary>
    ''' Shared by every caller in the process. The executables manager still builds a separate
    ''' ServicoDeLigacao to register calls.
    ''' </summary>
    Private Shared _SrvDeLigacao As ServicoDeLigacao = Nothing
    Private Shared _ServicoDeConfigGeral As ServicoDeConfiguracaoGeral = Nothing
    Private Shared _SrvProdutoInstalado As ServicoDeProdutoLansaro = Nothing
    Private Shared _ServicoDeNotificacao As Lansaro_Componentes.ServicoDeNotificacao = Nothing
    Private Shared _ServicoDeMigracao As ServicoDeMigracaoDeLigacao = Nothing
    Private Shared _ServicoDePesquisa As Lansaro_Componentes.ServicoDePesquisaDeLigacao = Nothing
    Private Shared _SrvDeLigacaoDeletada As ServicoDeLigacaoDeletada = Nothing

    ''' <summary>
    ''' Every getter below follows the same steps: test the field for Nothing, build the service
    ''' with its parameterless constructor, store it, and return the stored reference. Any state a
    ''' caller changes on the returned object is therefore seen by every later caller of the same
    ''' getter.
    ''' </summary>
    Public Shared Function ObtenhaServicoDeGerenciadorDeServicos() As ServicoDeGerenciadorDeServicos
        If (_ServicoGerenciador Is Nothing) Then
            _ServicoGerenciador = New ServicoDeGerenciadorDeServicos
        End If
        Return _ServicoGerenciador
    End Function

    Public Shared Function ObtenhaServicoOcorrencia() As ServicoDeOcorrencia
        If (_SrvDeOcorrencia Is Nothing) Then
            _SrvDeOcorrencia = New ServicoDeOcorrencia
        End If
        Return _SrvDeOcorrencia
    End Function

    ''' <summary>
    ''' A caller that needs a connection service not shared with the rest of the process has to
    ''' construct its own instance rather than call this getter.
    ''' </summary>
    Public Shared Function ObtenhaServicoDeLigacao() As ServicoDeLigacao
        If (_SrvDeLigacao Is Nothing) Then
            _SrvDeLigacao = New ServicoDeLigacao
        End If
        Return _SrvDeLigacao
    End Function

    Public Shared Function ObtenhaServicoDeConfiguracao() As ServicoDeConfiguracaoGeral
        If (_ServicoDeConfigGeral Is Nothing) Then
            _ServicoDeConfigGeral = New ServicoDeConfiguracaoGeral
        End If
        Return _ServicoDeConfigGeral
    End Function

    ''' <summary>
    ''' No getter calls another, so the order of first calls between getters does not matter.
    ''' </summary>
    Public Shared Function ObtenhaServicoDeProdutoInstalado() As ServicoDeProdutoLansaro
        If (_SrvProdutoInstalado Is Nothing) Then
            _SrvProdutoInstalado = New ServicoDeProdutoLansaro
        End If
        Return _SrvProdutoInstalado
    End Function

    Public Shared Function ObtenhaServicoDeNotificacao() As Lansaro_Componentes.ServicoDeNotificacao
        If (_ServicoDeNotificacao Is Nothing) Then
            _ServicoDeNotificacao = New Lansaro_Componentes.ServicoDeNotificacao
        End If
        Return _ServicoDeNotificacao
    End Function

    Public Shared Function ObtenhaServicoDeMigracao() As ServicoDeMigracaoDeLigacao
        If (_ServicoDeMigracao Is Nothing) Then
            _ServicoDeMigracao = New ServicoDeMigracaoDeLigacao
        End If
        Return _ServicoDeMigracao
    End Function

    Public Shared Function ObtenhaServicoDePesquisaDeLigacao() As Lansaro_Componentes.ServicoDePesquisaDeLigacao
        If (_ServicoDePesquisa Is Nothing) Then
            _ServicoDePesquisa = New Lansaro_Componentes.ServicoDePesquisaDeLigacao
        End If
        Return _ServicoDePesquisa
    End Function

    ''' <summary>
    ''' The explicit Servicos prefix names the same type that the Imports already brings in, so this
    ''' return type matches the _SrvDeLigacaoDeletada field, which is declared without the prefix.
    ''' </summary>
    Public Shared Function ObtenhaServicoDeLigacaoDeletada() As Lansaro_Componentes.Servicos.ServicoDeLigacaoDeletada
        If (_SrvDeLigacaoDeletada Is Nothing) Then
            _SrvDeLigacaoDeletada = New Lansaro_Componentes.Servicos.ServicoDeLigacaoDeletada
        End If
        Return _SrvDeLigacaoDeletada
    End Function

End Class
