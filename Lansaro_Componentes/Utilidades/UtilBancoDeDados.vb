Namespace Utilidades

    ''' <summary>
    ''' The call tables: ligacao (total) and ligacao_AAAAMM (one per month), and the mapping between
    ''' their rows and Ligacao. Every value goes in as a parameter (@p0, @p1...).
    ''' </summary>
    Public Class UtilBancoDeDados

        Public Const TABELA_TOTAL As String = "ligacao"
        ''' <summary>
        ''' These are the columns shared by inserts and copies; codigo is absent so the database
        ''' assigns it.
        ''' </summary>
        Private Const COLUNAS As String = "arquivo, canal, tipo, bina, observacao, serial, software, data_inicio, data_fim, duracao, importante, fsk_verificado, ocorrencia, deletada"

        Public Shared Function CrieComando(ByVal Conexao As DbConnection, ByVal Sql As String, ByVal ParamArray Valores() As Object) As DbCommand
            Dim Comando As DbCommand = Conexao.CreateCommand()
            Comando.CommandText = Sql
            For i As Integer = 0 To Valores.Length - 1
                Dim Parametro As DbParameter = Comando.CreateParameter()
                Parametro.ParameterName = "@p" & i
                ' Nothing becomes DBNull.Value, so a missing value is stored as SQL NULL.
                Parametro.Value = If(Valores(i), DBNull.Value)
                Comando.Parameters.Add(Parametro)
            Next
            Return Comando
        End Function

        Public Shared Function ObtenhaNomeTabelaMes(ByVal Data As Date) As String
            ' The name is ligacao_ followed by four year digits and two month digits; this fixed
            ' width makes string order match date order, which the sorting and the migration's
            ' CompareOrdinal rely on.
            Return TABELA_TOTAL & "_" & Data.ToString("yyyyMM")
        End Function

        ''' <summary>The month table of the date, created like ligacao when missing.</summary>
        Public Shared Function CrieTabelaMes(ByVal Conexao As DbConnection, ByVal Data As Date) As String
            Dim Tabela As String = ObtenhaNomeTabelaMes(Data)
            ' CREATE TABLE ... LIKE gives the month table ligacao's structure, and IF NOT EXISTS
            ' lets the call repeat harmlessly for the same month.
            CrieComando(Conexao, "CREATE TABLE IF NOT EXISTS " & Tabela & " LIKE " & TABELA_TOTAL).ExecuteNonQuery()
            Return Tabela
        End Function

        ''' <summary>The month tables that exist, oldest first.</summary>
        Public Shared Function ObtenhaTabelasMes(ByVal Conexao As DbConnection) As List(Of String)
            Dim Tabelas As New List(Of String)
            ' In LIKE, the escaped underscore matches the literal separator and each of the six
            ' plain underscores exactly one character, so only names of ligacao_ plus six
            ' characters are returned and ligacao itself is not.
            Using Leitor As DbDataReader = CrieComando(Conexao, "SELECT table_name FROM information_schema.tables WHERE table_schema = DATABASE() AND table_name LIKE 'ligacao\_______'").ExecuteReader()
                While Leitor.Read()
                    Tabelas.Add(Leitor.GetString(0))
                End While
            End Using
            ' Sorting the names orders them oldest first, since all share the prefix and a
            ' fixed-width year and month.
            Tabelas.Sort()
            Return Tabelas
        End Function

        ''' <summary>The total table and every month table.</summary>
        Public Shared Function ObtenhaTabelasDeLigacao(ByVal Conexao As DbConnection) As List(Of String)
            Dim Tabelas As List(Of String) = ObtenhaTabelasMes(Conexao)
            ' The total table is put first, ahead of the month tables.
            Tabelas.Insert(0, TABELA_TOTAL)
            Return Tabelas
        End Function

        Public Shared Sub InsiraLigacao(ByVal Conexao As DbConnection, ByVal Tabela As String, ByVal Ligacao As Ligacao)
            ' Thirteen values fill @p0 to @p12 in COLUNAS order, the call type as its integer;
            ' deletada is written as the literal 0.
            CrieComando(Conexao, "INSERT INTO " & Tabela & " (" & COLUNAS & ") VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, 0)",
                        Ligacao.NomeDoArquivo, Ligacao.NumeroDoCanal, CInt(Ligacao.TipoLigacao), Ligacao.NumeroDaBina, Ligacao.Observacao, Ligacao.SerialDoHardware,
                        Ligacao.SoftwareGerador, Ligacao.DataDeInicioLigacao, Ligacao.DataDeFimDaLigacao, Ligacao.LigacaoDuracao, Ligacao.Importante,
                        Ligacao.DecodificouFsk, Ligacao.CodigoOcorrenciaDuranteGravacao).ExecuteNonQuery()
        End Sub

        ''' <summary>Copies every call of one call table into another (each gets a new codigo there).</summary>
        Public Shared Sub CopieLigacoes(ByVal Conexao As DbConnection, ByVal Origem As String, ByVal Destino As String)
            ' A single INSERT ... SELECT that leaves codigo out, so the copies get new codes in
            ' the destination; the source keeps its rows until a caller drops it.
            CrieComando(Conexao, "INSERT INTO " & Destino & " (" & COLUNAS & ") SELECT " & COLUNAS & " FROM " & Origem).ExecuteNonQuery()
        End Sub

        ''' <summary>Rows of a SELECT * over a call table, as calls.</summary>
        Public Shared Function LeiaLigacoes(ByVal Comando As DbCommand) As List(Of Ligacao)
            Dim Lista As New List(Of Ligacao)
            Using Leitor As DbDataReader = Comando.ExecuteReader()
                While Leitor.Read()
                    Dim Inicio As Date = Leitor("data_inicio")
                    ' A null data_fim is read as the start, so such a call's end equals its start
                    ' while duracao is taken as stored.
                    Dim Fim As Date = If(IsDBNull(Leitor("data_fim")), Inicio, Leitor("data_fim"))
                    ' codigo is read as text, the start and the end each fill two date arguments,
                    ' and the contact list starts empty.
                    Lista.Add(New Ligacao(Leitor("codigo").ToString(), Leitor("arquivo"), Leitor("canal"), CInt(Leitor("tipo")), Leitor("bina"), New List(Of Contato),
                                          Leitor("observacao"), Leitor("serial"), Leitor("software"), Inicio, Fim, Inicio, Fim, Leitor("duracao"),
                                          CBool(Leitor("importante")), CBool(Leitor("fsk_verificado")), "", Leitor("ocorrencia"), "", ""))
                End While
            End Using
            Return Lista
        End Function

    End Class

End Namespace
