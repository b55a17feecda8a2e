Namespace Enumeradores

    ''' <summary>
    ''' Products of the suite. Monolinha and GravadorMonoUsb are the same recorder (SolreVex.exe).
    ''' 0 stands for an unknown product.
    ''' </summary>
    Public Enum ProdutosLansaro
        GravadorMonoUsb = 1
        Monolinha = 1
        GravadorMultiLinhas = 2
        GravadorE1 = 3
        GravadorAnalogico = 4
        GravadorVoip = 5
        GerenciadorServicos = 6
    End Enum

    ''' <summary>
    ''' Named occurrences. The recorders also use the literal codes 1 (start), 2 (port found),
    ''' 3 (maximum time), 5 (cable unplugged) and 7 (connection lost).
    ''' </summary>
    Public Enum ListaOcorrencias
        GravacaoFinalizada = 8
        PlacaAdicionada = 9
        MudancaDeEstado = 10
        PlacaRemovida = 11
    End Enum

    ''' <summary>
    ''' The recorder's LigacaoFeita is the report's ChamadaEfetuada, and ChamadaPerdida is
    ''' ChamadaNaoAtendida. 0 is also the type of an idle in-progress entry.
    ''' </summary>
    Public Enum TipoDeLigacao
        ChamadaSemIdentificacao = 0
        ChamadaRecebida = 1
        LigacaoFeita = 2
        ChamadaEfetuada = 2
        ChamadaPerdida = 3
        ChamadaNaoAtendida = 3
        LigacaoFeitaForaDoHorarioOuFeriado = 5
        LigacaoParaModem = 6
    End Enum

    Public Enum TipoDeBanco
        NENHUM = 0
        Access = 1
        MySql = 2
        SqlServer = 3
    End Enum

    Public Enum ProtocoloFuncaoMonolinha
        Fsk = 1
        Dtmf = 2
        Ring = 3
        [Stop] = 4
        Serial = 6
        Ok = 7
        CaboDesconectado = 8
        ConfigTensao = 9
    End Enum

End Namespace
