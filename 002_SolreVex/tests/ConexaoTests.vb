''' <summary>
''' The connection job end to end: SolreVex, started from Module1.Main, against the USB recorder
''' stand-in (stubs/gravador-usb, which needs root, socat and a private mount namespace).
''' </summary>
Public Class ConexaoTests

    Private ReadOnly _Saida As New Text.StringBuilder

    Private Function Saida() As String
        ' Output lines are appended on another thread, so reads and writes share this lock.
        SyncLock _Saida
            Return _Saida.ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' The records are read by their path: this process's LANSARO_DADOS stays as it is, since the
    ''' managers of other tests may still run timers with it.
    ''' </summary>
    Private Shared Function Lista(Of T)(ByVal Dados As String, ByVal Arquivo As String) As List(Of T)
        ' If(…) turns a Nothing result into an empty list.
        Return If(CType(UtilArquivoXml.ObtenhaObjetoDoXml(Path.Combine(Dados, "xml", Arquivo), GetType(List(Of T))), List(Of T)), New List(Of T))
    End Function

    Private Shared Function Conexao(ByVal Dados As String) As ConexaoDeHardware
        ' SingleOrDefault gives Nothing while no connection is recorded and throws if more than
        ' one is recorded. The ?. in the waits below lets them keep polling in that case.
        Return Lista(Of ConexaoDeHardware)(Dados, "conexoes_hardware.xml").SingleOrDefault()
    End Function

    <Fact>
    Public Sub GravadorEhEncontradoNaPortaEDadoComoSemConexaoQuandoDeixaDeResponder()
        Dim Dados As String = Path.Combine(Path.GetTempPath(), "lansaro_" & Guid.NewGuid().ToString("N"))
        ' The device folder sits beside the data folder, sharing its unique name.
        Dim Dispositivo As String = Dados & "_gravador"
        ' Five levels up from the test binaries folder, where the stubs folder is looked for.
        Dim Raiz As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", ".."))
        Dim Info As New ProcessStartInfo("bash") With {.RedirectStandardOutput = True, .RedirectStandardInput = True}
        ' bash runs the script with dotnet and the DLL as its arguments. ArgumentList passes each
        ' one as a separate argument.
        For Each Argumento In {Path.Combine(Raiz, "stubs", "gravador-usb", "iniciar.sh"), "dotnet", Path.Combine(AppContext.BaseDirectory, "SolreVex.dll")}
            Info.ArgumentList.Add(Argumento)
        Next
        ' Set on the child only, as the remark on Lista explains.
        Info.Environment("LANSARO_DADOS") = Dados
        Info.Environment("GRAVADOR_DIR") = Dispositivo
        Dim Debug As String = Path.Combine(AppContext.BaseDirectory, "debug_monolinha\debug_monolinha.xml")
        ' A debug record from an earlier run is removed, so the wait below sees only one written
        ' now.
        File.Delete(Debug)
        Using Smtp As New ServidorSmtp(Dados), Programa As Process = Process.Start(Info)
            AddHandler Programa.OutputDataReceived, Sub(s, e)
                                                        SyncLock _Saida
                                                            _Saida.AppendLine(e.Data)
                                                        End SyncLock
                                                    End Sub
            ' OutputDataReceived fires only after asynchronous reading has begun.
            Programa.BeginOutputReadLine()
            Try
                ' The program gets up to 90 seconds to find the device. The output so far is the
                ' failure message.
                Assert.True(TesteDoGravador.Aguarde(Function() Saida().Contains("Serial do Gravador: GRV00001"), 90), Saida())
                Assert.Contains("Gravador encontrado na porta /dev/ttyUSB9", Saida())
                Assert.True(TesteDoGravador.Aguarde(Function() Conexao(Dados)?.EstaConectado, 5))
                Assert.Contains(Lista(Of Ocorrencia)(Dados, "ocorrencias.xml"), Function(o) o.Codigo = 2 AndAlso o.SerialDoHardware = "GRV00001")

                ' A change of config_debug_monolinha.xml sends T; the device's answer goes into the debug record.
                File.WriteAllText(Path.Combine(Dados, "xml", "config_debug_monolinha.xml"), "<Configuracao />")
                Assert.True(TesteDoGravador.Aguarde(Function() File.Exists(Debug) AndAlso File.ReadAllText(Debug).Contains("<ConfigTensaoOk>true</ConfigTensaoOk>"), 10))

                ' Each line appended to the device's commands file changes how it answers. After
                ' "mudo" it stops answering.
                File.AppendAllText(Path.Combine(Dispositivo, "comandos"), "mudo" & vbLf)
                Assert.True(TesteDoGravador.Aguarde(Function() Saida().Contains("Gravador Sem Conexao porta /dev/ttyUSB9"), 15), Saida())
                Assert.True(TesteDoGravador.Aguarde(Function() Not Conexao(Dados).EstaConectado, 5))
                ' Gives the loss-of-connection e-mail a second to reach the local SMTP server.
                Threading.Thread.Sleep(1000)
                Assert.Contains("O gravador GRV00001 (GravadorMonoUsb) perdeu a conex", Smtp.Recebido())

                ' Only output after this point counts, so the earlier "encontrado" line cannot
                ' satisfy the wait.
                Dim Antes As Integer = Saida().Length
                File.AppendAllText(Path.Combine(Dispositivo, "comandos"), "responde" & vbLf)
                Assert.True(TesteDoGravador.Aguarde(Function() Saida().Substring(Antes).Contains("Gravador encontrado na porta /dev/ttyUSB9"), 15), Saida())
            Finally
                ' Kill(True) ends the whole process tree, including what the script started.
                Programa.Kill(True)
            End Try
        End Using
    End Sub

End Class
