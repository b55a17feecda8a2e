Namespace ObjetosDeNegocio

    ''' <summary>
    ''' Holds one occurrence: a code, the product as a plain Integer, the hardware serial, the start
    ''' and end, and the channel. The parameterless constructor leaves SerialDoHardware as "" and
    ''' the rest at their zero values.
    ''' </summary>
    Public Class Ocorrencia

        Public Sub New()
        End Sub

        Public Sub New(ByVal Codigo As Integer, ByVal Produto As Integer, ByVal SerialDoHardware As String, ByVal DataInicio As Date, ByVal DataFim As Date, ByVal Canal As Integer)
            Me.Codigo = Codigo
            Me.Produto = Produto
            Me.SerialDoHardware = SerialDoHardware
            Me.DataInicio = DataInicio
            Me.DataFim = DataFim
            Me.Canal = Canal
        End Sub

        Public Property Codigo As Integer
        Public Property Produto As Integer
        Public Property SerialDoHardware As String = ""
        Public Property DataInicio As Date
        Public Property DataFim As Date
        Public Property Canal As Integer

    End Class

End Namespace
