''' <summary>
''' Plays recordings with the system's player (the program the system opens the file with).
''' </summary>
Public Class UtilPlayer

    ''' <summary>
    ''' Opens the call's recording. With AguardeTermino it returns only when the player closes, so
    ''' that calls can be played one after another.
    ''' </summary>
    Public Shared Sub ToqueLigacao(ByVal Ligacao As Ligacao, ByVal AguardeTermino As Boolean)
        If Not File.Exists(Ligacao.NomeDoArquivo) Then
            UtilMsgBox.ExibaMsgAdvertencia("A gravação não foi encontrada: " & Ligacao.NomeDoArquivo)
            Exit Sub
        End If
        Dim Player As Process = Process.Start(New ProcessStartInfo(Ligacao.NomeDoArquivo) With {.UseShellExecute = True})
        If AguardeTermino AndAlso Player IsNot Nothing Then Player.WaitForExit()
    End Sub

End Class
