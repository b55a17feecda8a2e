Namespace Servicos

    ''' <summary>The hardware connections, one per product and serial, in xml/conexoes_hardware.xml.</summary>
    Public Class ServicoDeConexaoDeHardware

        Private Const ARQUIVO As String = "conexoes_hardware.xml"

        Public Function ObtenhaConexoesDeHardware() As List(Of ConexaoDeHardware)
            ' Reads the whole list from the file in the XML configuration folder; the read yields
            ' Nothing while the file does not exist.
            Dim Lista As List(Of ConexaoDeHardware) = UtilArquivoXml.ObtenhaObjetoDoXml(UtilArquivoXml.ObtenhaCaminhoXml(ARQUIVO), GetType(List(Of ConexaoDeHardware)))
            ' An absent file gives an empty list, so callers can filter or add without a null
            ' check.
            Return If(Lista, New List(Of ConexaoDeHardware))
        End Function

        Public Function ObtenhaHardwaresConectados() As List(Of ConexaoDeHardware)
            Return ObtenhaConexoesDeHardware().Where(Function(c) c.EstaConectado).ToList()
        End Function

        Public Sub GraveConexaoHardware(ByVal Conexao As ConexaoDeHardware)
            ' The lock on the type object stops two writers in this process from reading the same
            ' old list, where one would overwrite the other's entry.
            SyncLock GetType(ServicoDeConexaoDeHardware)
                Dim Lista As List(Of ConexaoDeHardware) = ObtenhaConexoesDeHardware()
                ' Removing by product and serial before adding keeps one entry per pair; saving
                ' the same pair twice leaves only the later one.
                Lista.RemoveAll(Function(c) c.ProdutoLansaro = Conexao.ProdutoLansaro AndAlso c.Serial = Conexao.Serial)
                Lista.Add(Conexao)
                UtilArquivoXml.GraveObjetoNoXml(UtilArquivoXml.ObtenhaCaminhoXml(ARQUIVO), Lista)
            End SyncLock
        End Sub

    End Class

End Namespace
