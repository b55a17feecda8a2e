Namespace Utilidades

    ''' <summary>The one-line recorder's last line events and samples, for diagnosis.</summary>
    Public Class DebugMonolinha
        Public Property Canal As String = ""
        Public Property Data As Date
        Public Property ehRing As Boolean
        Public Property ehDtmf As Boolean
        Public Property ehFsk As Boolean
        Public Property ehOk As Boolean
        Public Property ehCaboDesconectado As Boolean
        Public Property ehStop As Boolean
        Public Property InUse As Boolean
        Public Property EstavaEmUso As Boolean
        Public Property BinaDtmf As String = ""
        Public Property BinaFsk As String = ""
        Public Property CountRing As Integer
        Public Property ValorAmostraAtual As Integer
        Public Property ValorAmostraEmUsoFlash As Integer
        Public Property ValorAmostraSemUsoFlash As Integer
        Public Property ConfigTensaoOk As Boolean
    End Class

    ''' <summary>
    ''' The debug record, in debug_monolinha\debug_monolinha.xml in the program's folder, where the
    ''' recorder also reads its channel. A new record while none is saved; Nothing when it can't be read.
    ''' </summary>
    Public Class ServicoDeDebugMonolinha

        Private Shared Function ObtenhaCaminho() As String
            Return Path.Combine(UtilDiretorio.ObtenhaDiretorioDaAplicacao(), "debug_monolinha\debug_monolinha.xml")
        End Function

        Public Function ObtenhaDebugMonolinha() As DebugMonolinha
            Try
                Return If(UtilArquivoXml.ObtenhaObjetoDoXml(ObtenhaCaminho(), GetType(DebugMonolinha)), New DebugMonolinha())
            Catch ex As Exception
                LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "ObtenhaDebugMonolinha")
                Return Nothing
            End Try
        End Function

        Public Sub SalveDebugMonolinha(ByVal Debug As DebugMonolinha)
            UtilArquivoXml.GraveObjetoNoXml(ObtenhaCaminho(), Debug)
        End Sub

    End Class

    ''' <summary>The debug settings service; the recorder only constructs it.</summary>
    Public Class ServicoDeConfiguracaoDebugMonolinha
    End Class

End Namespace
