Namespace Utilidades

    ''' <summary>
    ''' The recordings' WAV format: mono, 8-bit unsigned PCM, 8000 Hz, a 44-byte header.
    ''' </summary>
    Public Class UtilArquivoWavLansaro

        Public Const AMOSTRAS_POR_SEGUNDO As Integer = 8000
        Public Const TAMANHO_CABECALHO As Integer = 44

        Public Shared Function ObtenhaCabecalhoWav(ByVal QtdeAmostras As Long) As Byte()
            Using Memoria As New MemoryStream(), Escritor As New BinaryWriter(Memoria)
                Escritor.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
                Escritor.Write(CInt(36 + QtdeAmostras))
                Escritor.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                Escritor.Write(16)
                Escritor.Write(CShort(1))
                Escritor.Write(CShort(1))
                Escritor.Write(AMOSTRAS_POR_SEGUNDO)
                Escritor.Write(AMOSTRAS_POR_SEGUNDO)
                Escritor.Write(CShort(1))
                Escritor.Write(CShort(8))
                Escritor.Write(Text.Encoding.ASCII.GetBytes("data"))
                Escritor.Write(CInt(QtdeAmostras))
                Escritor.Flush()
                Return Memoria.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Cuts the file to its header and QtdeAmostras samples, writes the sizes into the header and
        ''' renames it from .rec to .wav. Returns the new name.
        ''' </summary>
        Public Shared Function FinalizeArquivoWav(ByVal NomeDoArquivo As String, ByVal QtdeAmostras As Long) As String
            Using Arquivo As New FileStream(NomeDoArquivo, FileMode.Open, FileAccess.Write)
                Arquivo.SetLength(TAMANHO_CABECALHO + QtdeAmostras)
                Arquivo.Write(ObtenhaCabecalhoWav(QtdeAmostras), 0, TAMANHO_CABECALHO)
            End Using
            Dim NomeWav As String = Path.ChangeExtension(NomeDoArquivo, ".wav")
            File.Move(NomeDoArquivo, NomeWav)
            Return NomeWav
        End Function

        ''' <summary>
        ''' Finalizes the .rec files that a recorder left open when it stopped: every
        ''' &lt;program&gt;_*.rec under the recordings folder, its sizes taken from its length.
        ''' </summary>
        Public Shared Sub FinalizeArquivoWavFechamentoDoSoftGravacao(ByVal NomeArquivo As String)
            Dim Pasta As String = New ServicoDeConfiguracaoGeral().ObtenhaConfiguracaoDeGravacao.CaminhoArquivoDeAudio
            If Not Directory.Exists(Pasta) Then Exit Sub
            ' Started through the link SolreVex.exe (Linux), the recorder's process name keeps the ".exe".
            Dim Recs As IEnumerable(Of String) = Directory.GetFiles(Pasta, Path.GetFileNameWithoutExtension(NomeArquivo) & "_*.rec", SearchOption.AllDirectories).
                Concat(Directory.GetFiles(Pasta, NomeArquivo & "_*.rec", SearchOption.AllDirectories)).Distinct()
            For Each Rec As String In Recs
                Try
                    FinalizeArquivoWav(Rec, Math.Max(0, New FileInfo(Rec).Length - TAMANHO_CABECALHO))
                Catch ex As Exception
                    LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "FinalizeArquivoWavFechamentoDoSoftGravacao", Rec)
                End Try
            Next
        End Sub

    End Class

End Namespace
