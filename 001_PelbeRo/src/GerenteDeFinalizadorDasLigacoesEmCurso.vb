''' <summary>
''' Holds no state or behaviour, and its parameterless constructor does nothing.
''' </summary>
Public Class GerenteDeFinalizadorDasLigacoesEmCurso

    Public Sub New()
    End Sub

End Class
