''' <summary>
''' The supervisor's own enumerations.
''' </summary>
Public Class EnumeradoresSup

    ''' <summary>Help topics, each an XPS document (see ConstantesSupervisorDestkop).</summary>
    Public Enum Help
        ComoPesquisarTodas
    End Enum

End Class
