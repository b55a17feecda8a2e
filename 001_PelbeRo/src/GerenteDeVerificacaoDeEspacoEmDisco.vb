''' <summary>
''' Every 60 seconds, checks the free space of the drive that holds the recordings folder. Below
''' 500 MB it logs and sends the e-mail notification, once until the space recovers.
''' </summary>
Public Class GerenteDeVerificacaoDeEspacoEmDisco

    Dim _TimerEspaco As Timers.Timer = Nothing
    ''' <summary>
    ''' Five hundred MB in bytes, 500 × 1024 × 1024 = 524,288,000. The L suffix makes the product
    ''' Long from the first factor. It is a field, not a constant, so the tests can set it through
    ''' reflection.
    ''' </summary>
    Dim _EspacoMinimo As Long = 500L * 1024 * 1024
    ''' <summary>
    ''' Set by the first low reading and cleared by the first reading at or above the limit, so a
    ''' run of low readings logs and notifies only once.
    ''' </summary>
    Dim _EspacoInsuficienteNotificado As Boolean = False

    Public Sub New()
        UtilLog.GereLog("Iniciando gerenciador de espaço em disco.")
        _TimerEspaco = New Timers.Timer(60000)
        AddHandler _TimerEspaco.Elapsed, AddressOf VerifiqueEspacoEmDisco
        _TimerEspaco.Start()
    End Sub

    Private Sub VerifiqueEspacoEmDisco()
        Try
            ' The timer stays stopped while the check runs, and Finally restarts it, so passes
            ' never overlap and an exception still leaves the timer running.
            _TimerEspaco.Stop()
            Dim Pasta As String = Path.GetFullPath(UtilServicos.ObtenhaServicoDeConfiguracao.ObtenhaConfiguracaoDeGravacao.CaminhoArquivoDeAudio)
            Dim EspacoLivre As Long = ObtenhaUnidade(Pasta).AvailableFreeSpace
            ' The comparison is strict: free space exactly equal to the limit counts as enough.
            If EspacoLivre < _EspacoMinimo Then
                If Not _EspacoInsuficienteNotificado Then
                    ' Integer division rounds down: 524,287,999 free bytes shows as 499 MB.
                    UtilLog.GereLog("Espaço em disco insuficiente para as gravações (" & Pasta & "): " & (EspacoLivre \ (1024 * 1024)) & " MB livres.")
                    UtilServicos.ObtenhaServicoDeNotificacao.NotifiqueEspacoEmDiscoInsuficiente(Pasta, EspacoLivre)
                    ' The flag is set only after the notification returns. If the notification
                    ' throws, the next pass tries again.
                    _EspacoInsuficienteNotificado = True
                End If
            ElseIf _EspacoInsuficienteNotificado Then
                UtilLog.GereLog("Espaço em disco para as gravações recuperado (" & Pasta & ").")
                _EspacoInsuficienteNotificado = False
            End If
        Catch ex As Exception
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
        Finally
            _TimerEspaco.Start()
        End Try
    End Sub

    ''' <summary>The drive whose root is the longest start of the folder's path.</summary>
    Private Function ObtenhaUnidade(ByVal Pasta As String) As DriveInfo
        Dim Separador As Char = Path.DirectorySeparatorChar
        ' Both paths end with exactly one separator before the comparison, so a root /mnt/a does
        ' not match /mnt/ab, and the root / (which trims to empty) becomes / and matches every
        ' path. The longest matching root wins, and First throws when none matches, which the
        ' caller's Catch logs.
        Return DriveInfo.GetDrives().
            Where(Function(d) (Pasta.TrimEnd(Separador) & Separador).StartsWith(d.RootDirectory.FullName.TrimEnd(Separador) & Separador, StringComparison.OrdinalIgnoreCase)).
            OrderByDescending(Function(d) d.RootDirectory.FullName.Length).First()
    End Function

End Class
