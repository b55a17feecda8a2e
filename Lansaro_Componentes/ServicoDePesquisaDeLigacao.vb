''' <summary>
''' The supervisor's searches over the call database: the total table and every month table,
''' deleted calls (deletada = 1) left out, oldest first. Each call found carries the name of its
''' channel's user and of the contact whose phone is its caller ID. Also the contacts, the channel
''' users, and the two things the supervisor changes in a call: its important mark and its note.
''' </summary>
Public Class ServicoDePesquisaDeLigacao

    ''' <summary>
    ''' The general search: the text in the caller ID, the note, the channel user's name or the
    ''' contact's name, or the channel number itself.
    ''' </summary>
    Public Function PesquiseLigacoes(ByVal Texto As String) As List(Of Ligacao)
        Dim Canal As Integer
        If Not Integer.TryParse(Texto.Trim(), Canal) Then Canal = -1
        Return Pesquise("(bina LIKE @p0 OR observacao LIKE @p0 OR canal = @p1" &
                        " OR canal IN (SELECT canal FROM usuario_canal WHERE nome LIKE @p0)" &
                        " OR bina IN (SELECT telefone FROM contato WHERE nome LIKE @p0))",
                        New List(Of Object) From {"%" & Texto.Trim() & "%", Canal})
    End Function

    ''' <summary>
    ''' The advanced search: the days from DataInicio to DataFim; the checked types (none checked
    ''' is every type); only important calls; a phone in the caller ID; a channel (0 = any); a
    ''' contact (0 = any), whose phone must be the caller ID.
    ''' </summary>
    Public Function PesquiseLigacoes(ByVal DataInicio As Date, ByVal DataFim As Date, ByVal Recebida As Boolean, ByVal Efetuada As Boolean,
                                     ByVal NaoAtendida As Boolean, ByVal ApenasImportantes As Boolean, ByVal Telefone As String,
                                     ByVal Canal As Integer, ByVal CodigoContato As Integer) As List(Of Ligacao)
        Dim Valores As New List(Of Object) From {DataInicio.Date, DataFim.Date.AddDays(1)}
        Dim Condicao As String = "data_inicio >= @p0 AND data_inicio < @p1"
        Dim Tipos As New List(Of String)
        If Recebida Then Tipos.Add(Parametro(Valores, CInt(TipoDeLigacao.ChamadaRecebida)))
        If Efetuada Then Tipos.Add(Parametro(Valores, CInt(TipoDeLigacao.ChamadaEfetuada)))
        If NaoAtendida Then Tipos.Add(Parametro(Valores, CInt(TipoDeLigacao.ChamadaNaoAtendida)))
        If Tipos.Count > 0 Then Condicao &= " AND tipo IN (" & String.Join(", ", Tipos) & ")"
        If ApenasImportantes Then Condicao &= " AND importante = 1"
        If Not String.IsNullOrWhiteSpace(Telefone) Then Condicao &= " AND bina LIKE " & Parametro(Valores, "%" & Telefone.Trim() & "%")
        If Canal > 0 Then Condicao &= " AND canal = " & Parametro(Valores, Canal)
        If CodigoContato > 0 Then Condicao &= " AND bina IN (SELECT telefone FROM contato WHERE codigo = " & Parametro(Valores, CodigoContato) & ")"
        Return Pesquise(Condicao, Valores)
    End Function

    ''' <summary>
    ''' A legend's search: the days from DataInicio to DataFim and the calls of the legend whose
    ''' flag is True (received, made, missed, unidentified, important, with a note).
    ''' </summary>
    Public Function PesquiseLigacoesPorLegenda(ByVal DataInicio As Date, ByVal DataFim As Date, ByVal Recebida As Boolean, ByVal Efetuada As Boolean,
                                               ByVal NaoAtendida As Boolean, ByVal SemIdentificacao As Boolean, ByVal Importante As Boolean,
                                               ByVal ComObservacao As Boolean) As List(Of Ligacao)
        Dim Valores As New List(Of Object) From {DataInicio.Date, DataFim.Date.AddDays(1)}
        Dim Condicao As String = "data_inicio >= @p0 AND data_inicio < @p1"
        If Recebida Then Condicao &= " AND tipo = " & Parametro(Valores, CInt(TipoDeLigacao.ChamadaRecebida))
        If Efetuada Then Condicao &= " AND tipo = " & Parametro(Valores, CInt(TipoDeLigacao.ChamadaEfetuada))
        If NaoAtendida Then Condicao &= " AND tipo = " & Parametro(Valores, CInt(TipoDeLigacao.ChamadaNaoAtendida))
        If SemIdentificacao Then Condicao &= " AND tipo = " & Parametro(Valores, CInt(TipoDeLigacao.ChamadaSemIdentificacao))
        If Importante Then Condicao &= " AND importante = 1"
        If ComObservacao Then Condicao &= " AND observacao <> ''"
        Return Pesquise(Condicao, Valores)
    End Function

    ''' <summary>Contacts whose name holds the text, by name.</summary>
    Public Function ObtenhaContatos(ByVal Texto As String) As List(Of Contato)
        Dim Lista As New List(Of Contato)
        Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta(),
              Leitor As DbDataReader = UtilBancoDeDados.CrieComando(Conexao, "SELECT codigo, nome, telefone FROM contato WHERE nome LIKE @p0 ORDER BY nome", "%" & Texto & "%").ExecuteReader()
            While Leitor.Read()
                Lista.Add(New Contato With {.CodigoDoContato = Leitor.GetInt32(0), .NomeDoContato = Leitor.GetString(1), .Telefone = Leitor.GetString(2)})
            End While
        End Using
        Return Lista
    End Function

    ''' <summary>Channel users whose name holds the text, by name.</summary>
    Public Function ObtenhaUsuariosDoCanal(ByVal Texto As String) As List(Of UsuarioDoCanal)
        Return LeiaUsuarios("SELECT canal, nome FROM usuario_canal WHERE nome LIKE @p0 ORDER BY nome", "%" & Texto & "%")
    End Function

    ''' <summary>The user of the channel, or Nothing.</summary>
    Public Function ObtenhaUsuarioDoCanal(ByVal Canal As Integer) As UsuarioDoCanal
        Return LeiaUsuarios("SELECT canal, nome FROM usuario_canal WHERE canal = @p0", Canal).FirstOrDefault()
    End Function

    ''' <summary>Marks or unmarks the call (by its recording's path) in whichever call table holds it.</summary>
    Public Sub MarqueImportante(ByVal NomeDoArquivo As String, ByVal Importante As Boolean)
        AtualizeLigacao("importante = @p1", NomeDoArquivo, Importante)
    End Sub

    ''' <summary>Saves the call's note (by its recording's path) in whichever call table holds it.</summary>
    Public Sub SalveObservacao(ByVal NomeDoArquivo As String, ByVal Observacao As String)
        AtualizeLigacao("observacao = @p1", NomeDoArquivo, Observacao)
    End Sub

    ''' <summary>Adds the value to the list and gives its parameter name.</summary>
    Private Shared Function Parametro(ByVal Valores As List(Of Object), ByVal Valor As Object) As String
        Valores.Add(Valor)
        Return "@p" & (Valores.Count - 1)
    End Function

    Private Function Pesquise(ByVal Condicao As String, ByVal Valores As List(Of Object)) As List(Of Ligacao)
        Dim Lista As New List(Of Ligacao)
        Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
            For Each Tabela As String In UtilBancoDeDados.ObtenhaTabelasDeLigacao(Conexao)
                Lista.AddRange(UtilBancoDeDados.LeiaLigacoes(UtilBancoDeDados.CrieComando(Conexao, "SELECT * FROM " & Tabela & " WHERE deletada = 0 AND " & Condicao, Valores.ToArray())))
            Next
            Dim Usuarios As New Dictionary(Of Integer, String)
            Using Leitor As DbDataReader = UtilBancoDeDados.CrieComando(Conexao, "SELECT canal, nome FROM usuario_canal").ExecuteReader()
                While Leitor.Read()
                    Usuarios(Leitor.GetInt32(0)) = Leitor.GetString(1)
                End While
            End Using
            Dim Contatos As New Dictionary(Of String, String)
            Using Leitor As DbDataReader = UtilBancoDeDados.CrieComando(Conexao, "SELECT telefone, nome FROM contato ORDER BY codigo").ExecuteReader()
                While Leitor.Read()
                    If Not Contatos.ContainsKey(Leitor.GetString(0)) Then Contatos(Leitor.GetString(0)) = Leitor.GetString(1)
                End While
            End Using
            For Each Ligacao As Ligacao In Lista
                If Usuarios.ContainsKey(Ligacao.NumeroDoCanal) Then Ligacao.NomeDoUsuarioDoCanal = Usuarios(Ligacao.NumeroDoCanal)
                If Contatos.ContainsKey(Ligacao.NumeroDaBina) Then Ligacao.NomeDoContato = Contatos(Ligacao.NumeroDaBina)
            Next
        End Using
        Return Lista.OrderBy(Function(l) l.DataDeInicioLigacao).ToList()
    End Function

    Private Function LeiaUsuarios(ByVal Sql As String, ByVal Valor As Object) As List(Of UsuarioDoCanal)
        Dim Lista As New List(Of UsuarioDoCanal)
        Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta(),
              Leitor As DbDataReader = UtilBancoDeDados.CrieComando(Conexao, Sql, Valor).ExecuteReader()
            While Leitor.Read()
                Lista.Add(New UsuarioDoCanal With {.CanalDoUsuario = Leitor.GetInt32(0), .NomeDoUsuario = Leitor.GetString(1)})
            End While
        End Using
        Return Lista
    End Function

    Private Sub AtualizeLigacao(ByVal Atribuicao As String, ByVal NomeDoArquivo As String, ByVal Valor As Object)
        Using Conexao As DbConnection = ServicoDeConfiguracaoBancoDeDados.ObtenhaConexaoAberta()
            For Each Tabela As String In UtilBancoDeDados.ObtenhaTabelasDeLigacao(Conexao)
                UtilBancoDeDados.CrieComando(Conexao, "UPDATE " & Tabela & " SET " & Atribuicao & " WHERE arquivo = @p0", NomeDoArquivo, Valor).ExecuteNonQuery()
            Next
        End Using
    End Sub

End Class
