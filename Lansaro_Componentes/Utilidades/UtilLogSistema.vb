Namespace Utilidades

    ''' <summary>Appends lines to Log/&lt;product&gt;.log in the data folder.</summary>
    Public Class UtilLogSistema

        ''' <summary>
        ''' One lock for the whole process, so concurrent callers never interleave their appends to
        ''' a log file.
        ''' </summary>
        Private Shared ReadOnly _Trava As New Object

        Public Shared Sub GereLog(ByVal Msg As String, ByVal Produto As ProdutosLansaro)
            ' The file name is the enum member's name, so Monolinha writes Monolinha.log.
            EscrevaLinha(Produto.ToString() & ".log", Msg)
        End Sub

        Friend Shared Sub EscrevaLinha(ByVal NomeDoArquivo As String, ByVal Msg As String)
            SyncLock _Trava
                ' The folder is resolved again on each line, so a changed LANSARO_DADOS takes
                ' effect at once.
                Dim Pasta As String = Directory.CreateDirectory(Path.Combine(UtilDiretorio.ObtenhaDiretorioDeDados(), "Log")).FullName
                File.AppendAllText(Path.Combine(Pasta, NomeDoArquivo), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Msg & Environment.NewLine)
            End SyncLock
        End Sub

    End Class

End Namespace
