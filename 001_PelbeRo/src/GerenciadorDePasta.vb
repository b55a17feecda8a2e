''' <summary>
''' Watches the recordings folder and its subfolders: a recording (.wav or .mp3) deleted by hand
''' registers its call as deleted. A .wav that the MP3 conversion replaced is no call's file any more,
''' so its deletion marks nothing.
''' </summary>
Public Class GerenciadorDePasta

    Dim _Observador As FileSystemWatcher = Nothing

    Public Sub New()
        UtilLog.GereLog("Iniciando gerenciador da pasta de gravações.")
        Dim Pasta As String = Directory.CreateDirectory(UtilServicos.ObtenhaServicoDeConfiguracao.ObtenhaConfiguracaoDeGravacao.CaminhoArquivoDeAudio).FullName
        _Observador = New FileSystemWatcher(Pasta) With {.IncludeSubdirectories = True, .NotifyFilter = NotifyFilters.FileName}
        AddHandler _Observador.Deleted, AddressOf GravacaoApagada
        _Observador.EnableRaisingEvents = True
    End Sub

    Private Sub GravacaoApagada(ByVal sender As Object, ByVal e As FileSystemEventArgs)
        Try
            Dim Extensao As String = Path.GetExtension(e.FullPath).ToLowerInvariant()
            If Extensao = ".wav" OrElse Extensao = ".mp3" Then
                If UtilServicos.ObtenhaServicoDeLigacaoDeletada.RegistreLigacaoDeletada(e.FullPath) > 0 Then
                    UtilLog.GereLog("Gravação apagada, ligação registrada como deletada: " & e.FullPath)
                End If
            End If
        Catch ex As Exception
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", e.FullPath)
        End Try
    End Sub

End Class
