''' <summary>
''' The channel users (the usuario_canal table) for the search control and the reports.
''' </summary>
Public Class UtilUsuarioCanal

    ''' <summary>
    ''' Fills the combo with the users whose name holds the typed text. IncluaTodos puts a "Todos"
    ''' entry (no channel) first; SelecioneOPrimeiro selects the first entry.
    ''' </summary>
    Public Shared Sub CarregueComboUsuarioCanal(ByVal Combo As ComboBox, ByVal Texto As String, ByVal IncluaTodos As Boolean, ByVal SelecioneOPrimeiro As Boolean)
        Dim Lista As List(Of UsuarioDoCanal) = New ServicoDePesquisaDeLigacao().ObtenhaUsuariosDoCanal(Texto)
        If IncluaTodos Then Lista.Insert(0, New UsuarioDoCanal With {.NomeDoUsuario = "Todos"})
        Combo.ItemsSource = Lista
        Combo.DisplayMemberPath = "NomeDoUsuario"
        If SelecioneOPrimeiro AndAlso Lista.Count > 0 Then Combo.SelectedIndex = 0
    End Sub

    ''' <summary>The user of the channel, or Nothing when the channel has none.</summary>
    Public Shared Function ObtenhaUsuarioCanal(ByVal Canal As Integer) As UsuarioDoCanal
        Return New ServicoDePesquisaDeLigacao().ObtenhaUsuarioDoCanal(Canal)
    End Function

End Class
