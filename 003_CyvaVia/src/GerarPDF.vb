' Builds the recorded-calls report as an A4 PDF with iTextSharp, either as a summary of counts,
' times and percentages or as a detailed list of individual calls. Each public entry point stores
' the report data, opens a writer on a new file and attaches a page-event object. That object
' calls back into CrieCabecalho and CrieEspacos at the start of every page. The entry point then
' adds a title table and one large table whose layout depends on exact cell counts. The Document
' is created once in the constructor and shared by every method, and each entry point closes it in
' Finally whether or not building succeeded.
Imports System.IO
Imports Lansaro_Componentes
Imports Lansaro_Componentes.Excessoes
Imports Lansaro_Componentes.Enumeradores
Imports Lansaro_Componentes.ObjetosDeNegocio
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' Gerencia os PDFs gerados pelo sistema
''' </summary>
Public Class GerarPDF

#Region " Membros privados "

    'Relatório Geral de Gravações
    Private _Relatorio As RelatorioGeralDeGravacoes

    ''' <summary>
    ''' Shared by every method; content added between Open and Close by any helper lands in the same
    ''' output file.
    ''' </summary>
    Private _Documento As Document
    ''' <summary>
    ''' Writer bound to _Documento and the output file stream; page events receive it as their
    ''' writer argument.
    ''' </summary>
    Private _Writer As PdfWriter

    ''' <summary>
    ''' Relative widths of the five summary columns, in proportion 20:18:3:19:50. The narrow third
    ''' column is a gutter between the two label/value pairs of each breakdown row, and every block
    ''' added to this table must come in multiples of five cells so rows stay aligned.
    ''' </summary>
    Private _TamanhoColunasDadosConsultaSimples() As Single = {20, 18, 3, 19, 50}
    ''' <summary>
    ''' Relative widths of the six detailed columns (user, type, date, hour, duration, phone); the
    ''' phone column gets 15 of 55 parts. Every block added to this table must total a multiple of
    ''' six cells so each call row starts at the first column.
    ''' </summary>
    Private _TamanhoColunasDadosConsultaDetalhada() As Single = {8, 8, 8, 8, 8, 15}

    ''' <summary>
    ''' Bottom-border width, in points, drawn under subtitle text.
    ''' </summary>
    Private _EspessuraBordaExterna As Single = 0.1
    Private _EspessuraBordaInterna As Single = 0.05
    ''' <summary>
    ''' Set once the title table has been added to the first page.
    ''' </summary>
    Private _CabecalhoPagina1Inserido As Boolean = False

    ''' <summary>
    ''' Labels and titles use 7-point bold Helvetica.
    ''' </summary>
    Private _Fonte_Negrito As iTextSharp.text.Font = New iTextSharp.text.Font(iTextSharp.text.Font.HELVETICA, _
                                                                              7, _
                                                                              iTextSharp.text.Font.BOLD, _
                                                                              iTextSharp.text.BaseColor.BLACK)

    ''' <summary>
    ''' Values use 7-point Courier, whose fixed character width keeps digits of dates and durations
    ''' lined up from row to row.
    ''' </summary>
    Private _Fonte_Normal As iTextSharp.text.Font = New iTextSharp.text.Font(iTextSharp.text.Font.COURIER, _
                                                                             7, _
                                                                             iTextSharp.text.Font.NORMAL, _
                                                                             iTextSharp.text.BaseColor.BLACK)

    ''' <summary>
    ''' Path of the image drawn at the top of each page; it is read from disk on every page start,
    ''' so the file must stay available while the PDF is built.
    ''' </summary>
    Private _DiretorioImagemCabecalho As String
#End Region

#Region " Construtor "

    ''' <summary>
    ''' Only stores the image path and creates the Document; no file is opened until an entry point
    ''' runs.
    ''' </summary>
    Public Sub New(ByVal DiretorioImagemCabecalho As String)
        MyBase.New()
        _Documento = New Document()
        _DiretorioImagemCabecalho = DiretorioImagemCabecalho
    End Sub

#End Region

#Region " Métodos Públicos "

    ''' <summary>
    ''' Writes the summary report to the file at Diretorio, replacing any existing file because of
    ''' FileMode.Create. Errors are logged and shown to the user as a warning instead of
    ''' propagating, so the caller gets no exception when generation fails.
    ''' </summary>
    Public Sub GereArquivoPDFSimples(ByVal Diretorio As String, _
                                     ByVal Relatorio As RelatorioGeralDeGravacoes, _
                                     ByVal DataInicio As Date, _
                                     ByVal DataFim As Date)

        Try

            ' Must be stored before any table is built, since the summary helpers read the totals
            ' and the channel from _Relatorio rather than from parameters.
            _Relatorio = Relatorio

            _Writer = PdfWriter.GetInstance(_Documento, _
                                            New FileStream(Diretorio, _
                                                           FileMode.Create))

            ' Attached before Open so that the first page, like every later one, gets the header
            ' drawing and spacing from OnStartPage.
            _Writer.PageEvent = New PdfPageEvents(Me)

            _Documento.Open()
            _Documento.SetPageSize(PageSize.A4)

            ' Title goes first, then the summary table; later content flows below the space
            ' reserved at page start.
            CrieTituloRelatorio()

            ImprimaDadosDaConsulta(DataInicio, DataFim)

        Catch ex As Exception

            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "")
            UtilMsgBox.ExibaMsgAdvertencia(ex.ToString())

        Finally

            ' Runs even after an error so the PDF is finished and its stream released.
            _Documento.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Same flow as GereArquivoPDFSimples, but the body is the detailed per-call table. The date
    ''' range is only printed in the heading; the listed calls come from the last search, not from
    ''' Relatorio or the dates.
    ''' </summary>
    Public Sub GereArquivoPdfCompleto(ByVal Diretorio As String, _
                                      ByVal Relatorio As RelatorioGeralDeGravacoes, _
                                      ByVal DataInicio As Date, _
                                      ByVal DataFim As Date)

        Try

            _Relatorio = Relatorio

            _Writer = PdfWriter.GetInstance(_Documento, _
                                            New FileStream(Diretorio, _
                                                           FileMode.Create))

            _Writer.PageEvent = New PdfPageEvents(Me)

            _Documento.Open()
            _Documento.SetPageSize(PageSize.A4)

            CrieTituloRelatorio()

            ImprimaDadosDaConsultaRelatorioDetalhado(DataInicio, DataFim)

        Catch ex As Exception

            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "")
            UtilMsgBox.ExibaMsgAdvertencia(ex.ToString())

        Finally

            _Documento.Close()

        End Try

    End Sub

#End Region

#Region " Métodos privados "


#Region " Criação dos Subtitulos "

    ''' <summary>
    ''' Builds a two-column table split 55:45 with the title alone in the first cell, right-aligned
    ''' so it ends at the column boundary; the six blank cells after it add vertical space below the
    ''' title.
    ''' </summary>
    Private Sub CrieTituloRelatorio()

        Dim Tabela As PdfPTable
        Dim Coluna As PdfPCell
        Dim Tam() As Single = {55, 45}
        Tabela = New PdfPTable(Tam)

        Coluna = CriaCelulas("Relatório Geral de Gravações", 0, 0, 0, 0, _Fonte_Negrito, False)
        Coluna.HorizontalAlignment = Element.ALIGN_RIGHT
        Tabela.AddCell(Coluna)
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())

        _Documento.Add(Tabela)
        _CabecalhoPagina1Inserido = True

    End Sub
    ''' <summary>
    ''' Adds a 17:83 two-column table with the text in the narrow first cell, underlined by a bottom
    ''' border of _EspessuraBordaExterna points; the blank cells pad the space below.
    ''' </summary>
    Private Sub CrieSubTitulo(ByVal Texto As String)

        Dim Tabela As PdfPTable
        Dim Coluna As PdfPCell
        Dim Tam() As Single = {17, 83}
        Tabela = New PdfPTable(Tam)

        Coluna = CriaCelulas(Texto, 0, 0, 0, _EspessuraBordaExterna, _Fonte_Negrito, False)
        Coluna.HorizontalAlignment = Element.ALIGN_LEFT
        Tabela.AddCell(Coluna)
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())

        _Documento.Add(Tabela)

    End Sub

#End Region

#Region " Cabeçalho e observações "
    ''' <summary>
    ''' Direct content of the page being started; drawing on it uses absolute page coordinates and
    ''' does not move the flowing content.
    ''' </summary>
    Dim _PdfContent As PdfContentByte
    ''' <summary>
    ''' Called from PdfPageEvents.OnStartPage for every page; draws the header image and a
    ''' horizontal rule straight onto the page, outside the flow of tables. On A4 (595 x 842 points)
    ''' the image table is 595 - 178 = 417 points wide, placed 89 points from the left so equal
    ''' margins remain on both sides, with its top at 840; the rule runs from x 30 to 565 at y 807.
    ''' </summary>
    Public Sub CrieCabecalho(writer As PdfWriter, document As Document)

        Dim Imagem As Image
        Dim Coluna As PdfPCell
        Dim Tabela As PdfPTable

        Imagem = Image.GetInstance(_DiretorioImagemCabecalho)
        Imagem.Alignment = Image.MIDDLE_ALIGN

        ' The True argument scales the image to fit the cell, so its printed width follows
        ' TotalWidth rather than its own pixel size.
        Coluna = New PdfPCell(Imagem, True)
        Coluna.Border = 0

        Dim Tam() As Single = {100}
        Tabela = New PdfPTable(Tam)
        Tabela.AddCell(Coluna)
        ' WriteSelectedRows needs an absolute TotalWidth; subtracting 178 leaves 89 points on each
        ' side, matching the x offset below.
        Tabela.TotalWidth = document.PageSize.Width - 178
        ' Rows 0 to -1 means all rows; y is the table's top edge, 2 points under the page top.
        Tabela.WriteSelectedRows(0, -1, 89, document.PageSize.Height - 2, writer.DirectContent)

        _PdfContent = writer.DirectContent
        _PdfContent.MoveTo(30, document.PageSize.Height - 35)
        _PdfContent.LineTo(document.PageSize.Width - 30, document.PageSize.Height - 35)
        _PdfContent.Stroke()

    End Sub

#End Region


    ''' <summary>
    ''' Adds a one-column table of five empty borderless cells to the flowing content as blank
    ''' vertical space. It is called at each page start after the header, and once through
    ''' CrieEspaco before the report body.
    ''' </summary>
    Public Sub CrieEspacos(ByVal document As Document)

        Dim Tam() As Single = {100}
        Dim Tabela As PdfPTable = New PdfPTable(Tam)
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())

        document.Add(Tabela)

    End Sub

    ''' <summary>
    ''' Creates a text cell with its four border widths given in points (0 means no border) and
    ''' 1.5-point padding. The cell is centred when AlinhaCentro is True and left-aligned otherwise.
    ''' Callers may overwrite the alignment afterwards, as the title does with right alignment.
    ''' </summary>
    Private Function CriaCelulas(ByVal Descricao As String, _
                                 ByVal BordaEsquerda As Single, _
                                 ByVal BordaDireita As Single, _
                                 ByVal BordaTopo As Single, _
                                 ByVal BordaAbaixo As Single, _
                                 ByVal Fonte As iTextSharp.text.Font, _
                                 Optional ByVal AlinhaCentro As Boolean = False) As PdfPCell

        Dim Coluna As PdfPCell

        Coluna = New PdfPCell(New Phrase(Descricao, Fonte))
        Coluna.BorderWidthBottom = 0
        Coluna.BorderWidthRight = BordaDireita
        Coluna.BorderWidthLeft = BordaEsquerda
        Coluna.BorderWidthTop = BordaTopo
        Coluna.BorderWidthBottom = BordaAbaixo
        Coluna.Padding = 1.5
        If AlinhaCentro = True Then
            Coluna.HorizontalAlignment = Element.ALIGN_CENTER
        Else
            Coluna.HorizontalAlignment = Element.ALIGN_LEFT
        End If

        Return Coluna

    End Function

    ''' <summary>
    ''' Empty borderless cell used to fill column slots and to add blank rows; it still takes one
    ''' slot, so each call shifts the following cells one column to the right.
    ''' </summary>
    Private Function CrieCelulaEmBranco() As PdfPCell

        Dim Coluna As PdfPCell = New PdfPCell(New Phrase("", _Fonte_Normal))
        Coluna.BorderWidthBottom = 0
        Coluna.BorderWidthRight = 0
        Coluna.BorderWidthLeft = 0
        Coluna.BorderWidthTop = 0
        Coluna.BorderWidthBottom = 0
        Coluna.Padding = 1.5
        Coluna.HorizontalAlignment = Element.ALIGN_CENTER

        Return Coluna

    End Function

#Region " Métodos privados para impressão do conteúdo do Relatório Geral de Gravações "

    ''' <summary>
    ''' Builds the summary table from a space block, the heading rows, and then the count, time and
    ''' percentage sections in that order, and adds the whole table once at the end. Each section
    ''' adds a multiple of five cells; the heading, for example, adds 5 + 5 + 5 + 5 + 15 = 35 cells,
    ''' or 7 full rows, so the next section starts at column one.
    ''' </summary>
    Public Sub ImprimaDadosDaConsulta(ByVal DataInicio As DateTime, ByVal DataFim As DateTime)

        CrieEspaco(1)
        Dim Tabela As PdfPTable = New PdfPTable(_TamanhoColunasDadosConsultaSimples)
        MostreInformacoesIniciaisRelatorioSimples(DataInicio, DataFim, Tabela)
        MostreRelatorioQtdeGrv(Tabela)
        MostreRelatorioTempo(Tabela)
        MostreRelatorioPercentual(Tabela)

        _Documento.Add(Tabela)

    End Sub

    ''' <summary>
    ''' Builds the detailed table. The heading adds 48 cells and the fixed titles 18, both multiples
    ''' of six, so each call then adds exactly one six-cell row of user, type, date, hour, duration
    ''' and phone. An empty list leaves only the heading and column titles.
    ''' </summary>
    Public Sub ImprimaDadosDaConsultaRelatorioDetalhado(ByVal DataInicio As DateTime, ByVal DataFim As DateTime)

        CrieEspaco(1)
        Dim Tabela As PdfPTable = New PdfPTable(_TamanhoColunasDadosConsultaDetalhada)
        MostreInformacoesIniciaisRelatorioDetalhado(DataInicio, DataFim, Tabela)
        CrieCelulasFixas(Tabela)

        ' Calls come from the last search held by UtilPesquisaDeLigacao, so that search must have
        ' run first.
        Dim ListaLigacoes As List(Of Ligacao) = UtilPesquisaDeLigacao.ObtenhaLigacoesDaUltimaPesquisa()

        For Each Ligacao As Ligacao In ListaLigacoes

            Tabela.AddCell(CriaCelulas(ObtenhaNomeUsuarioCanal(Ligacao.NumeroDoCanal), 0, 0, 0, 0, _Fonte_Normal, False))
            Tabela.AddCell(CriaCelulas(ObtenhaDescricaoTipoLigacao(Ligacao.TipoLigacao), 0, 0, 0, 0, _Fonte_Normal, False))
            ' Date, hour and duration are centred; user, type and phone stay left-aligned like
            ' their titles.
            Tabela.AddCell(CriaCelulas(Ligacao.DataDeInicioLigacao.ToString("dd/MM/yyyy"), 0, 0, 0, 0, _Fonte_Normal, True))
            Tabela.AddCell(CriaCelulas(Ligacao.HoraInicioLigacao.ToString("HH:mm:ss"), 0, 0, 0, 0, _Fonte_Normal, True))
            Tabela.AddCell(CriaCelulas(ObtenhaDuracaoFormatada(Ligacao.LigacaoDuracao), 0, 0, 0, 0, _Fonte_Normal, True))
            Tabela.AddCell(CriaCelulas(Ligacao.NumeroDaBina, 0, 0, 0, 0, _Fonte_Normal, False))
        Next

        _Documento.Add(Tabela)

    End Sub

    ''' <summary>
    ''' Converts seconds to HH:mm:ss, whole days counted in the hours. For example, 3725 gives
    ''' "01:02:05" and 90061 gives "25:01:01".
    ''' </summary>
    Private Function ObtenhaDuracaoFormatada(ByVal Duracao As Integer) As String

        Dim Ts As TimeSpan = New TimeSpan(0, 0, Duracao)

        ' TotalHours includes whole days, unlike the hour field of the TimeSpan format, so
        ' durations of a day or more still show their total hours; "00" pads to at least two
        ' digits, and 100 hours or more print three. The backslashes make the colons literal.
        Return Int(Ts.TotalHours).ToString("00") & Ts.ToString("\:mm\:ss")

    End Function

    ''' <summary>
    ''' Maps the call type to its printed label; any value not listed yields an empty string,
    ''' leaving the Tipo cell blank.
    ''' </summary>
    Private Function ObtenhaDescricaoTipoLigacao(ByVal Tipo As TipoDeLigacao) As String

        Select Case Tipo

            Case TipoDeLigacao.ChamadaEfetuada

                Return "Efetuada"

            Case TipoDeLigacao.ChamadaRecebida

                Return "Recebida"

            Case TipoDeLigacao.ChamadaNaoAtendida

                Return "Não Atendida"

            Case TipoDeLigacao.ChamadaSemIdentificacao

                Return "Sem Identificação"

            Case Else

                Return String.Empty

        End Select

    End Function

    ''' <summary>
    ''' Returns the registered user's name for the channel, or a fallback such as "Canal 5" for
    ''' channel 5 when no user is found.
    ''' </summary>
    Private Function ObtenhaNomeUsuarioCanal(ByVal Canal As Integer) As String

        Dim UsuCanal As UsuarioDoCanal = UtilUsuarioCanal.ObtenhaUsuarioCanal(Canal)

        If UsuCanal Is Nothing = False Then

            Return UsuCanal.NomeDoUsuario

        End If

        Return String.Concat("Canal ", Canal)

    End Function

    ''' <summary>
    ''' Adds the six bold column titles, then two blanks and two five-cell skips; 6 + 2 + 10 = 18
    ''' cells make three full rows, so the titles fill one row followed by two blank rows before the
    ''' first call.
    ''' </summary>
    Private Sub CrieCelulasFixas(ByVal Tabela As PdfPTable)

        Tabela.AddCell(CriaCelulas("Usuário ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas("Tipo ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas("Data ", 0, 0, 0, 0, _Fonte_Negrito, True))
        Tabela.AddCell(CriaCelulas("Hora ", 0, 0, 0, 0, _Fonte_Negrito, True))
        Tabela.AddCell(CriaCelulas("Duração ", 0, 0, 0, 0, _Fonte_Negrito, True))
        Tabela.AddCell(CriaCelulas("Telefone ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CrieCelulaEmBranco)
        Tabela.AddCell(CrieCelulaEmBranco)

        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)

    End Sub

    ''' <summary>
    ''' Percentage section: a total row and a row with a rule in the first column, then two rows of
    ''' label/value pairs split by the narrow gutter column, for example Efetuadas, value, blank,
    ''' Recebidas, value. Values are printed as the already formatted strings the report provides.
    ''' The six trailing skips add 30 blank cells of space after the section.
    ''' </summary>
    Private Sub MostreRelatorioPercentual(ByVal Tabela As PdfPTable)

        Tabela.AddCell(CriaCelulas("Total (Percentual) ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CriaCelulas("_________________", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        PuleUmaLinha(Tabela)

        Tabela.AddCell(CriaCelulas("Efetuadas:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(_Relatorio.PercentualChamadasFeitasFormatadoTotal, 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CriaCelulas("Recebidas:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(_Relatorio.PercentualChamadasRecebidasFormatadoTotal, 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CriaCelulas("Não Atendidas:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(_Relatorio.PercentualChamadasPerdidasTotal, 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CriaCelulas("Sem Identificação:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(_Relatorio.PercentualChamadasSemIdentificacaoTotal, 0, 0, 0, 0, _Fonte_Normal, False))

        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)

    End Sub

    ''' <summary>
    ''' Time section, laid out like the percentage one, with each TimeSpan total shown as
    ''' hours:minutes:seconds by ObtenhaDuracaoFormatada. TotalSeconds is a Double narrowed to the
    ''' Integer parameter, which rounds fractional seconds to a whole number.
    ''' </summary>
    Private Sub MostreRelatorioTempo(ByVal Tabela As PdfPTable)

        Tabela.AddCell(CriaCelulas("Total (Tempo): ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(ObtenhaDuracaoFormatada(_Relatorio.TempoTotalLigacoes.TotalSeconds), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CriaCelulas("_________________", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        PuleUmaLinha(Tabela)

        Tabela.AddCell(CriaCelulas("Efetuadas:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(ObtenhaDuracaoFormatada(_Relatorio.TempoTotalLigacoesEfetuadas.TotalSeconds), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CriaCelulas("Recebidas:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(ObtenhaDuracaoFormatada(_Relatorio.TempoTotalLigacoesRecebidas.TotalSeconds), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CriaCelulas("Não Atendidas:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(ObtenhaDuracaoFormatada(_Relatorio.TempoTotalLigacoesNaoAtendidas.TotalSeconds), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CriaCelulas("Sem Identificação:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(ObtenhaDuracaoFormatada(_Relatorio.TempoTotalLigacoesSemIdent.TotalSeconds), 0, 0, 0, 0, _Fonte_Normal, False))
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)

    End Sub

    ''' <summary>
    ''' Count section, with the same row pattern as the time and percentage sections; integer totals
    ''' are printed as plain numbers.
    ''' </summary>
    Private Sub MostreRelatorioQtdeGrv(ByVal Tabela As PdfPTable)

        Tabela.AddCell(CriaCelulas("Total (Qtde): ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(_Relatorio.QtdeTotalGravacoes.ToString(), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CriaCelulas("_________________", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        PuleUmaLinha(Tabela)

        Tabela.AddCell(CriaCelulas("Efetuadas:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(_Relatorio.QtdeTotalEfetuadas.ToString(), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CriaCelulas("Recebidas:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(_Relatorio.QtdeTotalRecebidas.ToString(), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CriaCelulas("Não Atendidas:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(_Relatorio.QtdeTotalNaoAtendida.ToString(), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CriaCelulas("Sem Identificação:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(_Relatorio.QtdeTotalSemIdentificacao.ToString(), 0, 0, 0, 0, _Fonte_Normal, False))
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)

    End Sub

    Private Sub MostreInformacoesIniciaisRelatorioDetalhado(ByVal DataInicio As Date, _
                                                            ByVal DataFim As Date, _
                                                            ByVal Tabela As PdfPTable)

        Tabela.AddCell(CriaCelulas("Usuário\Canal:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(If(_Relatorio.Canal = 0, "Todos", ObtenhaNomeUsuarioCanal(_Relatorio.Canal)), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        PuleUmaLinha(Tabela)

        Tabela.AddCell(CriaCelulas("Data Inicio: ", 0, 0, 0, 0, _Fonte_Negrito, False))
        ' In a .NET custom format the slash is the current culture's date separator.
        Tabela.AddCell(CriaCelulas(DataInicio.ToString("dd/MM/yyyy"), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CriaCelulas("Data Fim: ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(DataFim.ToString("dd/MM/yyyy"), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)

    End Sub

    Private Sub MostreInformacoesIniciaisRelatorioSimples(ByVal DataInicio As Date, ByVal DataFim As Date, ByVal Tabela As PdfPTable)

        Tabela.AddCell(CriaCelulas("Usuário\Canal:  ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(If(_Relatorio.Canal = 0, "Todos", ObtenhaNomeUsuarioCanal(_Relatorio.Canal)), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        PuleUmaLinha(Tabela)

        Tabela.AddCell(CriaCelulas("Data Inicio: ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(DataInicio.ToString("dd/MM/yyyy"), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CriaCelulas("Data Fim: ", 0, 0, 0, 0, _Fonte_Negrito, False))
        Tabela.AddCell(CriaCelulas(DataFim.ToString("dd/MM/yyyy"), 0, 0, 0, 0, _Fonte_Normal, False))
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)
        PuleUmaLinha(Tabela)

    End Sub

    ''' <summary>
    ''' Adds five blank cells, one full row in the five-column summary table; in the six-column
    ''' detailed table it is not a full row, so callers there balance the count with extra blanks.
    ''' </summary>
    Private Sub PuleUmaLinha(ByVal Tabela As PdfPTable)

        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())
        Tabela.AddCell(CrieCelulaEmBranco())

    End Sub

    ''' <summary>
    ''' Calls CrieEspacos Qtde times; zero or a negative value adds nothing.
    ''' </summary>
    Private Sub CrieEspaco(ByVal Qtde As Integer)

        For i As Integer = 1 To Qtde
            CrieEspacos(_Documento)
        Next

    End Sub

#End Region

#End Region

End Class
