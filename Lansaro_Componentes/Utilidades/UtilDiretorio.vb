Namespace Utilidades

    ''' <summary>
    ''' The suite's folders. The data folder is LANSARO_DADOS where it is set, else
    ''' &lt;CommonApplicationData&gt;/Lansaro.
    ''' </summary>
    Public Class UtilDiretorio

        ''' <summary>
        ''' The data folder is only worked out here, not created; callers create the subfolders they
        ''' need beneath it.
        ''' </summary>
        Public Shared Function ObtenhaDiretorioDeDados() As String
            Dim Dados As String = Environment.GetEnvironmentVariable("LANSARO_DADOS")
            If String.IsNullOrEmpty(Dados) Then
                Dados = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Lansaro")
            End If
            Return Dados
        End Function

        Public Shared Function ObtenhaDiretorioDaAplicacao() As String
            ' BaseDirectory is the folder the running assembly was loaded from, which need not be
            ' the process's current working directory.
            Return AppDomain.CurrentDomain.BaseDirectory
        End Function

        Public Shared Function ObtenhaDiretorioXmlConfiguracao() As String
            ' Directory.CreateDirectory returns the existing folder without error, so every call
            ' is harmless and yields the full path of the xml folder.
            Return Directory.CreateDirectory(Path.Combine(ObtenhaDiretorioDeDados(), "xml")).FullName
        End Function

        ''' <summary>&lt;Caminho&gt;/yyyy/MM/dd for today, created when missing.</summary>
        Public Shared Function ObtenhaDiretorioDoDia(ByVal Caminho As String) As String
            ' Each part is zero-padded, so day folders sort correctly as text, and every missing
            ' level is created in one call.
            Return Directory.CreateDirectory(Path.Combine(Caminho, Now.ToString("yyyy"), Now.ToString("MM"), Now.ToString("dd"))).FullName
        End Function

        Public Shared Function DiretorioEhValido(ByVal Caminho As String) As Boolean
            ' Blank or whitespace-only paths are rejected before the file system is touched, and a
            ' path to a file returns False.
            Return Not String.IsNullOrWhiteSpace(Caminho) AndAlso Directory.Exists(Caminho)
        End Function

    End Class

End Namespace
