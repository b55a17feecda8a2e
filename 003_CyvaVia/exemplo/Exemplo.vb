''' <summary>
''' CyvaVia's example: searches the call database for a date range (the advanced search with no
''' other filter), keeps it as the last search and writes the simple and the complete PDF reports,
''' with cabecalho.png as their header image.
''' Use: Exemplo.exe &lt;inicio yyyy-MM-dd&gt; &lt;fim yyyy-MM-dd&gt; [pasta de saída]
''' </summary>
Module Exemplo

    Function Main(ByVal Args As String()) As Integer
        If Args.Length < 2 Then
            Console.WriteLine("Uso: Exemplo.exe <inicio yyyy-MM-dd> <fim yyyy-MM-dd> [pasta de saída]")
            Return 1
        End If
        Dim Inicio As Date = Date.ParseExact(Args(0), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim Fim As Date = Date.ParseExact(Args(1), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim Pasta As String = If(Args.Length > 2, Args(2), ".")
        Dim Imagem As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cabecalho.png")

        Dim Lista As List(Of Ligacao) = UtilPesquisaDeLigacao.GuardeUltimaPesquisa(
            New ServicoDePesquisaDeLigacao().PesquiseLigacoes(Inicio, Fim, False, False, False, False, "", 0, 0))
        Dim Relatorio As New RelatorioGeralDeGravacoes(Lista, 0)
        Console.WriteLine("Ligações de " & Args(0) & " a " & Args(1) & ": " & Relatorio.QtdeTotalGravacoes)
        For Each Ligacao As Ligacao In Lista
            Console.WriteLine("  " & Ligacao.DataDeInicioLigacao.ToString("yyyy-MM-dd HH:mm:ss") & "  canal " & Ligacao.NumeroDoCanal & "  " &
                              Ligacao.TipoLigacao.ToString() & "  " & Ligacao.NumeroDaBina & "  " & Ligacao.LigacaoDuracao & " s")
        Next

        Dim Simples As String = IO.Path.Combine(Pasta, "relatorio_simples.pdf")
        Dim Completo As String = IO.Path.Combine(Pasta, "relatorio_completo.pdf")
        Call New GerarPDF(Imagem).GereArquivoPDFSimples(Simples, Relatorio, Inicio, Fim)
        Call New GerarPDF(Imagem).GereArquivoPdfCompleto(Completo, Relatorio, Inicio, Fim)
        Console.WriteLine("Escritos: " & Simples & ", " & Completo)
        Return 0
    End Function

End Module
