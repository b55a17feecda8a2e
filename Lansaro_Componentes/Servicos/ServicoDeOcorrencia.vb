Namespace Servicos

    ''' <summary>The occurrences, appended to xml/ocorrencias.xml.</summary>
    Public Class ServicoDeOcorrencia

        Private Const ARQUIVO As String = "ocorrencias.xml"

        Public Function ObtenhaOcorrencias() As List(Of Ocorrencia)
            Dim Lista As List(Of Ocorrencia) = UtilArquivoXml.ObtenhaObjetoDoXml(UtilArquivoXml.ObtenhaCaminhoXml(ARQUIVO), GetType(List(Of Ocorrencia)))
            Return If(Lista, New List(Of Ocorrencia))
        End Function

        Public Function RegistreOcorrencia(ByVal Ocorrencia As Ocorrencia) As Boolean
            ' The type lock stops two appends in this process from reading the same list, which
            ' would lose one occurrence.
            SyncLock GetType(ServicoDeOcorrencia)
                Dim Lista As List(Of Ocorrencia) = ObtenhaOcorrencias()
                ' Each call rewrites the whole file with one more entry, so each write grows with
                ' the number of occurrences kept.
                Lista.Add(Ocorrencia)
                UtilArquivoXml.GraveObjetoNoXml(UtilArquivoXml.ObtenhaCaminhoXml(ARQUIVO), Lista)
            End SyncLock
            ' True whenever nothing was thrown; a failure to read or write propagates as an
            ' exception rather than a False.
            Return True
        End Function

    End Class

End Namespace
