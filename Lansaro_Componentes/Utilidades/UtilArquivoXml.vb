Imports System.Xml.Serialization

Namespace Utilidades

    ''' <summary>Reads and writes one object or list per XML file.</summary>
    Public Class UtilArquivoXml

        Private Shared ReadOnly _Trava As New Object

        ''' <summary>Nothing when the file does not exist.</summary>
        Public Shared Function ObtenhaObjetoDoXml(ByVal Caminho As String, ByVal Tipo As Type) As Object
            SyncLock _Trava
                If Not File.Exists(Caminho) Then Return Nothing
                Using Arquivo As New FileStream(Caminho, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Return New XmlSerializer(Tipo).Deserialize(Arquivo)
                End Using
            End SyncLock
        End Function

        ''' <summary>
        ''' Written to a temporary file that then replaces the file, so another program's reader never
        ''' sees half a file, nor none.
        ''' </summary>
        Public Shared Sub GraveObjetoNoXml(ByVal Caminho As String, ByVal Objeto As Object)
            SyncLock _Trava
                Directory.CreateDirectory(Path.GetDirectoryName(Caminho))
                Dim Temporario As String = Caminho & ".tmp"
                Using Arquivo As New FileStream(Temporario, FileMode.Create)
                    Dim Serializador As New XmlSerializer(Objeto.GetType())
                    Serializador.Serialize(Arquivo, Objeto)
                End Using
                If File.Exists(Caminho) Then
                    File.Replace(Temporario, Caminho, Nothing)
                Else
                    File.Move(Temporario, Caminho)
                End If
            End SyncLock
        End Sub

        Public Shared Function ObtenhaCaminhoXml(ByVal NomeDoArquivo As String) As String
            Return Path.Combine(UtilDiretorio.ObtenhaDiretorioXmlConfiguracao(), NomeDoArquivo)
        End Function

    End Class

End Namespace
