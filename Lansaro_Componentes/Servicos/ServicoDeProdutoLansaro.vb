Namespace Servicos

    ''' <summary>The installed products. PelbeRo only constructs it.</summary>
    Public Class ServicoDeProdutoLansaro
    End Class

End Namespace
