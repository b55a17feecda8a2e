Namespace ObjetosDeNegocio

    ''' <summary>
    ''' Holds one hardware connection: the product, its serial, its port, when it connected and a
    ''' connected flag. Serial and Porta default to "" rather than Nothing when the parameterless
    ''' constructor is used.
    ''' </summary>
    Public Class ConexaoDeHardware

        Public Sub New()
        End Sub

        Public Sub New(ByVal ProdutoLansaro As ProdutosLansaro, ByVal Serial As String, ByVal Porta As String, ByVal DataDaConexao As Date, ByVal EstaConectado As Boolean)
            Me.ProdutoLansaro = ProdutoLansaro
            Me.Serial = Serial
            Me.Porta = Porta
            Me.DataDaConexao = DataDaConexao
            Me.EstaConectado = EstaConectado
        End Sub

        Public Property ProdutoLansaro As ProdutosLansaro
        Public Property Serial As String = ""
        Public Property Porta As String = ""
        Public Property DataDaConexao As Date
        Public Property EstaConectado As Boolean

    End Class

End Namespace
