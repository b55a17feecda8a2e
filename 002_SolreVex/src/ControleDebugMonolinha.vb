' Turns each reported event into an update of the single DebugMonolinha kept in _Debug. Every
' public Debug* method picks a flag set and passes it, with its values, to AtualizeDebug, which
' merges them into the record, takes the channel from the stored record and saves through a lazily
' created ServicoDeDebugMonolinha. DebugInUse writes once per use, until DebugStop clears
' _DebugouInUse. A FileSystemWatcher started in the constructor raises
' EnvieComandoConfiguraTensaoDaLinha when config_debug_monolinha.xml changes anywhere under the
' XML configuration folder. obterCanal stands apart and reads the channel from debug_monolinha.xml
' under the application directory.
Imports Lansaro_Componentes
Imports System.IO
Imports Lansaro_Componentes.Utilidades

Public Class ControleDebugMonolinha
    ''' <summary>
    ''' Once enabled it keeps raising Changed on a thread-pool thread, so handlers of
    ''' EnvieComandoConfiguraTensaoDaLinha run off the caller's thread.
    ''' </summary>
    Private _EspiaoDePastas As FileSystemWatcher

    Public Sub New()
        _Debug = New DebugMonolinha()
        _SrvDebugMonolinha = Nothing
        ConfigureEspiaoDePasta()
    End Sub

    ''' <summary>
    ''' Returns False only when _Debug is Nothing, and then starts a fresh empty record, so the
    ''' event that found it missing is dropped and only the next one is saved.
    ''' </summary>
    Private Function DebugOk() As Boolean
        If _Debug IsNot Nothing Then
            Return True
        Else
            _Debug = New DebugMonolinha()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Set by DebugInUse after its first write and cleared by DebugStop, so a run of in-use reports
    ''' saves a single record.
    ''' </summary>
    Private _DebugouInUse As Boolean

    ''' <summary>
    ''' The record being built; AtualizeDebug changes it in place and stores it back after saving.
    ''' </summary>
    Private _Debug As DebugMonolinha
    Private _SrvDebugMonolinha As ServicoDeConfiguracaoDebugMonolinha
    Private _ServicoDebugMonolinha As ServicoDeDebugMonolinha


    ''' <summary>
    ''' Raised from VerifiqueDebug once per Changed notification for the debug configuration file,
    ''' and a single save of that file can produce more than one.
    ''' </summary>
    Public Event EnvieComandoConfiguraTensaoDaLinha()

    Public Shared Function obterCanal() As Integer
        Dim debug As New DebugMonolinha()
        Try
            debug = UtilArquivoXml.ObtenhaObjetoDoXml(Path.Combine(UtilDiretorio.ObtenhaDiretorioDaAplicacao(), "debug_monolinha\debug_monolinha.xml"), debug.GetType)
            Dim canal As Integer = CInt(Val(debug.Canal))
            ' A result of 0, whether stored as 0 or from text Val cannot read as a number, falls
            ' back to channel 1; any other value, negative ones included, is returned as is.
            If canal = 0 Then
                canal = 1
            End If
            Return canal
        Catch ex As Exception
            ' Any failure while reading or converting the file also yields channel 1, so callers
            ' always get a value.
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Ring, DTMF, FSK and OK updates pass the current ehStop and InUse back in, so those two
    ''' states survive; the event's own flag is set and every other eh flag is cleared.
    ''' </summary>
    Public Sub DebugRing(ByVal CountRing As Integer)
        If Not DebugOk() Then Exit Sub
        AtualizeDebug(_Debug, True, False, False, False, False, _Debug.ehStop, _Debug.InUse, "", "", 0, 0, 0, CountRing, False)
    End Sub

    ''' <summary>
    ''' The digits are appended to what the record already holds, so calls with "1" then "2" leave
    ''' BinaDtmf as "12".
    ''' </summary>
    Public Sub DebugBinaDtmf(ByVal Bina As String)
        If Not DebugOk() Then Exit Sub
        AtualizeDebug(_Debug, False, True, False, False, False, _Debug.ehStop, _Debug.InUse, Bina, "", 0, 0, 0, 0, False)
    End Sub

    Public Sub DebugBinaFsk(ByVal Bina As String)
        If Not DebugOk() Then Exit Sub
        AtualizeDebug(_Debug, False, False, True, False, False, _Debug.ehStop, _Debug.InUse, "", Bina, 0, 0, 0, 0, False)
    End Sub

    Public Sub DebugOk(ByVal ValorAmostraDoPino As Integer)
        If Not DebugOk() Then Exit Sub
        AtualizeDebug(_Debug, False, False, False, True, False, _Debug.ehStop, _Debug.InUse, "", "", ValorAmostraDoPino, 0, 0, 0, False)
    End Sub

    ''' <summary>
    ''' Unlike the events above, a disconnected cable also clears ehStop and InUse in the record.
    ''' </summary>
    Public Sub DebugCaboDesconectado()
        If Not DebugOk() Then Exit Sub
        AtualizeDebug(_Debug, False, False, False, False, True, False, False, "", "", 0, 0, 0, 0, False)
    End Sub

    Public Sub DebugStop(ByVal AmostraEmUsoFlash As Integer, ByVal AmostraSemUsoFlash As Integer)
        If Not DebugOk() Then Exit Sub
        ' Cleared before saving so the stop record carries no caller ID. The ring count is
        ' kept because 0 is passed, unless the line was in use: AtualizeDebug then clears it.
        _Debug.BinaDtmf = ""
        _Debug.BinaFsk = ""
        AtualizeDebug(_Debug, False, False, False, False, False, True, False, "", "", 0, AmostraEmUsoFlash, AmostraSemUsoFlash, 0, False)
        _DebugouInUse = False
    End Sub

    ''' <summary>
    ''' Only here is ConfigTensaoOk passed as True; AtualizeDebug never sets it back to False, so
    ''' the flag stays once set.
    ''' </summary>
    Public Sub DebugConfigTensao(ByVal AmostraEmUsoFlash As Integer, ByVal AmostraSemUsoFlash As Integer, _
                                 ByVal AmostraAtualPino As Integer)
        If Not DebugOk() Then Exit Sub
        AtualizeDebug(_Debug, False, False, False, False, False, False, False, "", "", AmostraAtualPino, AmostraEmUsoFlash, AmostraSemUsoFlash, 0, True)
    End Sub

    Public Sub DebugInUse()
        If Not DebugOk() Then Exit Sub
        If Not _DebugouInUse Then
            AtualizeDebug(_Debug, False, False, False, False, False, False, True, "", "", 0, 0, 0, 0, False)
            _DebugouInUse = True
        End If

    End Sub


    ''' <summary>
    ''' Zero or negative numbers and empty strings mean "keep what the record has", and caller IDs
    ''' are appended rather than replaced. Every caller passes _Debug itself, so changes land on
    ''' that object even if saving then fails.
    ''' </summary>
    Private Sub AtualizeDebug(ByVal Debug As DebugMonolinha, ByVal ehRing As Boolean, ByVal ehDtmf As Boolean, ByVal ehFsk As Boolean, _
                              ByVal ehOk As Boolean, ByVal ehCaboDesconectado As Boolean, ByVal ehStop As Boolean, _
                              ByVal ehInUse As Boolean, ByVal BinaDtmf As String, ByVal BinaFsk As String, _
                              ByVal ValorAmostraAtual As Integer, ByVal ValorAmostraEmUsoFlash As Integer, _
                              ByVal ValorAmostraSemUsoFlash As Integer, ByVal CountRing As Integer, _
                              ByVal ConfigTensaoOk As Boolean)

        Try
            If Not DebugOk() Then Exit Sub
            ' Reads the stored record through the service on every update; if that read yields
            ' Nothing or throws, the Catch ends the update before anything is saved.
            Debug.Canal = ObtenhaDebugMonolinha.Canal
            Debug.Data = Now


            Debug.ehRing = ehRing
            Debug.ehDtmf = ehDtmf
            Debug.ehFsk = ehFsk
            Debug.ehOk = ehOk
            Debug.ehCaboDesconectado = ehCaboDesconectado
            ' Must run before InUse is overwritten, because the stop branch below needs the
            ' previous state. Example: DebugInUse then DebugStop gives EstavaEmUso True and InUse
            ' False.
            Debug.EstavaEmUso = Debug.InUse
            Debug.InUse = ehInUse
            Debug.ehStop = ehStop
            If Not String.IsNullOrEmpty(BinaDtmf) Then
                Debug.BinaDtmf += BinaDtmf
            End If

            If Not String.IsNullOrEmpty(BinaFsk) Then
                Debug.BinaFsk += BinaFsk
            End If

            ' Example: a ring count of 3 is recorded, then a DTMF call passes 0, so the 3 is kept.
            Debug.CountRing = If(CountRing > 0, CountRing, Debug.CountRing)
            Debug.ValorAmostraAtual = If(ValorAmostraAtual > 0, ValorAmostraAtual, Debug.ValorAmostraAtual)
            Debug.ValorAmostraEmUsoFlash = If(ValorAmostraEmUsoFlash > 0, ValorAmostraEmUsoFlash, Debug.ValorAmostraEmUsoFlash)
            Debug.ValorAmostraSemUsoFlash = If(ValorAmostraSemUsoFlash > 0, ValorAmostraSemUsoFlash, Debug.ValorAmostraSemUsoFlash)

            If ConfigTensaoOk Then
                Debug.ConfigTensaoOk = ConfigTensaoOk
            End If

            ' After a stop that followed use, caller IDs and ring count are wiped and EstavaEmUso
            ' is reset so the next call starts clean; a stop without prior use keeps the ring
            ' count.
            If ehStop AndAlso Debug.EstavaEmUso Then
                Debug.BinaFsk = ""
                Debug.BinaDtmf = ""
                Debug.CountRing = 0
                Debug.EstavaEmUso = False
            End If

            ObtenhaServicoDebugMonolinha.SalveDebugMonolinha(Debug)

            _Debug = Debug
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clears the stored record's caller IDs and ring count, and keeps it as _Debug, so the next
    ''' AtualizeDebug does not bring them back. Nothing happens when no record can be read.
    ''' </summary>
    Public Sub LimpaBinaChamadaPerdida()
        ' Starts from the saved record rather than _Debug; anything _Debug held that was never
        ' saved is lost when it is replaced below.
        Dim Debug As DebugMonolinha = ObtenhaDebugMonolinha()
        If Debug Is Nothing Then

        Else
            Debug.BinaFsk = ""
            Debug.BinaDtmf = ""
            Debug.CountRing = 0
            ObtenhaServicoDebugMonolinha.SalveDebugMonolinha(Debug)
            _Debug = Debug
        End If
    End Sub
    Private Sub ConfigureEspiaoDePasta()

        _EspiaoDePastas = New FileSystemWatcher()

        ' Add a folder to monitor.
        _EspiaoDePastas.Path = UtilDiretorio.ObtenhaDiretorioXmlConfiguracao()
        ' Changed reports names relative to Path, so a file in a subfolder arrives with its folder
        ' prefix, which is why VerifiqueDebug matches with Contains.
        _EspiaoDePastas.IncludeSubdirectories = True

        ' Add event handlers.
        AddHandler _EspiaoDePastas.Changed, AddressOf VerifiqueDebug

        ' Events start only from here, and this class never turns them off again.
        _EspiaoDePastas.EnableRaisingEvents = True

    End Sub
    Private Sub VerifiqueDebug(ByVal source As System.Object, ByVal e As System.IO.FileSystemEventArgs)

        ' Contains also matches the file inside a subfolder or with extra text around its name,
        ' for example "sub\config_debug_monolinha.xml".
        If e.Name.Contains("config_debug_monolinha.xml") Then
            RaiseEvent EnvieComandoConfiguraTensaoDaLinha()
        End If
    End Sub

    Private Sub SalvaDebug(ByVal Debug As DebugMonolinha)
        ObtenhaServicoDebugMonolinha.SalveDebugMonolinha(Debug)
    End Sub

    Private Function ObtenhaServicoDeConfiguracaoDeDebug() As ServicoDeConfiguracaoDebugMonolinha
        If _SrvDebugMonolinha Is Nothing Then
            _SrvDebugMonolinha = New ServicoDeConfiguracaoDebugMonolinha()
        End If
        Return _SrvDebugMonolinha
    End Function

    Private Function ObtenhaDebugMonolinha() As DebugMonolinha
        Return ObtenhaServicoDebugMonolinha.ObtenhaDebugMonolinha()
    End Function

    ''' <summary>
    ''' Created on first use and reused for every later load and save.
    ''' </summary>
    Private Function ObtenhaServicoDebugMonolinha() As ServicoDeDebugMonolinha
        If _ServicoDebugMonolinha Is Nothing Then
            _ServicoDebugMonolinha = New ServicoDeDebugMonolinha()
        End If
        Return _ServicoDebugMonolinha
    End Function


End Class
